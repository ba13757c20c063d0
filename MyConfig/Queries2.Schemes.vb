Imports Microsoft.VisualBasic
Imports System.Web.HttpContext
Imports System.Collections.Generic
Imports AutoprovLibs.v2.Structures.DB
Imports AutoprovLibs.v2.Structures
Imports HelpersAutoprov
Imports HelpersObnorelPublic
Imports AutoprovConsts
Imports System.Text

Partial Public Class Queries2
    Partial Public Class Schemes

        ''' <summary>
        ''' Both table names are resolved once, when the class is first used, and every query in
        ''' this class reads them.
        ''' </summary>
        Private Shared _dbTable As String = HelpersAutoprov.DB.GetTableName(dbTables.ninja_schemes)
        Private Shared _dbTableParams As String = HelpersAutoprov.DB.GetTableName(dbTables.ninja_params)

        Public Shared Function GetAllSchemes() As DataTable
            ' Only rows whose Deleted flag is 0 are returned; the filter is passed to
            ' SQL2.SELECT_FROM_TABLE as a condition string.
            Return SQL2.SELECT_FROM_TABLE(_dbTable, "Deleted=0", "")
        End Function

        Public Shared Function GetAllParams() As DataTable
            ' Like GetAllSchemes, this returns only rows with Deleted=0, here from the params
            ' table.
            Return SQL2.SELECT_FROM_TABLE(_dbTableParams, "Deleted=0", "")
        End Function

        ''' <summary>
        ''' Pairs a scheme GUID with that scheme's own poll timer value.
        ''' </summary>
        Public Class SchemePollTimer
            Public Property SchemeGUID As String
            Public Property PollTimer As Integer
        End Class

        ''' <summary>
        ''' Selects schemes that are not deleted, are active and have polling enabled. They must
        ''' also be either open-ended (ValidUntil in year 1899) or not yet expired, and their own
        ''' pollTimer must be strictly greater than the global one. For example, with
        ''' globalPollTimer 300, a scheme with pollTimer 300 is left out and one with 301 is
        ''' included. Only the GUID column is selected, so the returned list holds scheme GUIDs.
        ''' </summary>
        Public Shared Function GetSchemePollTimers(globalPollTimer As Integer) As ArrayList
            Dim condition As String = String.Format("deleted=0 AND active=1 AND disablePoll=0 AND (YEAR(ValidUntil)=1899 OR ValidUntil>=CURDATE()) AND pollTimer>{0}", globalPollTimer)
            Dim sql As String = String.Format("SELECT GUID FROM {0} WHERE {1}", _dbTable, condition)

            Return SQL2.GetArrayList(sql)
        End Function

        Public Shared Function GetPollTimer(schemeGUID As String) As Integer
            ' Reads the PollTimer column of the single scheme matching the GUID, requesting an
            ' Integer result.
            Return SQL2.SELECT_SCALAR_FROM_TABLE(_dbTable, "PollTimer", String.Format("GUID='{0}'", schemeGUID), GetType(Integer))
        End Function

        ''' <summary>
        ''' Joins each brand scheme (IsBrand=1) to its params rows of type ParamsScheme. It returns
        ''' one BrandParamSalt for each row whose cleaned params hold a non-empty \WebApp\ParamSalt
        ''' value.
        ''' </summary>
        Public Shared Function OBSOLETE_MOVED_TO_LIBRARIES_____GetBrandsParamSalts() As List(Of BrandParamSalt)
            Dim sql As New StringBuilder()
            Dim result As New List(Of BrandParamSalt)

            sql.AppendFormat("SELECT SCH.GUID, PAR.params FROM {0} AS SCH, {1} AS PAR", _
                             _dbTable, _
                             _dbTableParams)
            sql.Append(" WHERE SCH.GUID=PAR.SchemeGUID")
            sql.Append(" AND SCH.IsBrand=1")
            sql.AppendFormat(" AND PAR.paramsType={0}", CInt(ParamsTypes.ParamsScheme))

            Dim DT_params As DataTable = SQL2.GetDataTable(sql)
            ' The in-memory LIKE filter keeps only rows whose raw params text mentions the salt
            ' path, so rows without it are never parsed.
            For Each R As DataRow In DT_params.Select(String.Format("params LIKE '%{0}%'", "\WebApp\ParamSalt"))
                Dim paramsClean As String = HelpersAutoprov.Params.GetCleanParams(R("params"), False)

                Dim schemeGUID As String = R("GUID")
                Dim paramSalt As String = HelpersAutoprov.Params.GetParamValue(paramsClean, "\WebApp\ParamSalt")

                ' In VB a string compared with "" treats Nothing as empty, so both missing and
                ' empty salts are skipped here.
                If paramSalt > "" Then
                    result.Add(New BrandParamSalt(schemeGUID, paramSalt))
                End If
            Next

            Return result
        End Function

    End Class
End Class
