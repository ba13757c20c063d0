Imports HelpersObnorelPublic
Imports AutoprovConsts
Imports HelpersAutoprov
Imports AutoprovDB = HelpersAutoprov.DB

Partial Public Class Queries2
    Partial Public Class Forms
        ''' <summary>
        ''' Resolved once per class load and shared by GetForm.
        ''' </summary>
        Private Shared tableName As String = AutoprovDB.GetTableName(dbTables.ninja_configuration_forms)

        ''' <summary>
        ''' Fetches one form row by matching formGUID against the GUID column.
        ''' </summary>
        Public Shared Function GetForm(formGUID As String) As DataRow
            Return SQL2.SELECT_ROW_FROM_TABLE(tableName, formGUID, "GUID", "")
        End Function
    End Class
End Class
