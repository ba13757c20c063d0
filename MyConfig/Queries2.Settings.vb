Imports System
Imports System.Web.HttpContext
Imports System.Data.OleDb
Imports AutoprovConsts
Imports HelpersObnorelPublic
Imports AutoprovDB = HelpersAutoprov.DB
Imports log = HelpersAutoprov.Log

Partial Public Class Queries2
    Partial Public Class Settings

        ''' <summary>
        ''' Reads settingValue from the consts row whose SettingType matches the enum's integer,
        ''' e.g. a member valued 3 yields condition SettingType='3'.
        ''' </summary>
        Public Shared Function GetSettingValue(settingType As AutoprovConsts.Intern.SettingType) As String
            Dim DBTable_settings As String = AutoprovDB.GetTableName(dbTables.ninja_consts)
            ' Converting to Integer puts the number, not the member name, into the quoted
            ' condition.
            Dim condition As String = String.Format("SettingType='{0}'", CType(settingType, Integer))

            Return SQL2.SELECT_SCALAR_FROM_TABLE(DBTable_settings, "settingValue", condition, GetType(String))
        End Function

        ''' <summary>
        ''' Same lookup as GetSettingValue, but reads the settingData column as a Byte array for
        ''' binary settings.
        ''' </summary>
        Public Shared Function GetSettingData(settingType As AutoprovConsts.Intern.SettingType) As Byte()
            Dim DBTable_settings As String = AutoprovDB.GetTableName(dbTables.ninja_consts)
            Dim condition As String = String.Format("SettingType='{0}'", CType(settingType, Integer))

            Return SQL2.SELECT_SCALAR_FROM_TABLE(DBTable_settings, "settingData", condition, GetType(Byte()))
        End Function

    End Class
End Class
