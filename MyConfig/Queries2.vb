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
    Partial Public Class Common

        ''' <summary>
        ''' Resolves the physical table name for the enum value, then fetches the single row whose
        ''' GUID column equals guidValue; the empty last argument is passed through to
        ''' SQL2.SELECT_ROW_FROM_TABLE unchanged.
        ''' </summary>
        Public Shared Function GetDataRow(dbTable As AutoprovConsts.dbTables, guidValue As String) As DataRow
            Dim tableName As String = HelpersAutoprov.DB.GetTableName(dbTable)
            Return SQL2.SELECT_ROW_FROM_TABLE(tableName, guidValue, "GUID", "")
        End Function

        ''' <summary>
        ''' Duplicate check: counts rows that already hold fieldValue in fieldName, leaving out the
        ''' row whose GUID is dataRowGUID, so an edited row never collides with itself; True when at
        ''' least one other row matches.
        ''' </summary>
        Public Shared Function ExistingValue(dataRowGUID As String, dbTable As dbTables, fieldName As String, fieldValue As String, fieldType As Type) As Boolean
            Dim sql As New StringBuilder()
            Dim tableName As String = HelpersAutoprov.DB.GetTableName(dbTable)

            sql.AppendFormat("SELECT COUNT(*) FROM {0}", tableName)
            ' @p0 is bound to dataRowGUID, the first value handed to GetScalar.
            sql.Append(" WHERE GUID<>@p0")

            ' Any type whose name contains "string", in any case, is compared through parameter
            ' @p1. Other types with numeric text are written in as an integer literal, e.g.
            ' fieldValue "42" on field Port gives " AND Port=42". Non-numeric text falls back to
            ' @p1.
            If fieldType.Name.ToLower().IndexOf("string") > -1 Then
                sql.AppendFormat(" AND {0}=@p1", fieldName)
            Else
                If IsNumeric(fieldValue) Then
                    sql.AppendFormat(" AND {0}={1}", fieldName, CInt(fieldValue))
                Else
                    sql.AppendFormat(" AND {0}=@p1", fieldName)
                End If
            End If

            ' fieldValue is passed as the second value in every case, even when the SQL holds it
            ' as a literal and has no @p1.
            Return SQL2.GetScalar(sql.ToString(), dataRowGUID, fieldValue) > 0
        End Function

        ''' <summary>
        ''' Same duplicate check over two fields at once: another row counts only when both fields
        ''' match. Only a type of exactly Integer is written in as a literal, and CInt runs without
        ''' an IsNumeric test here, so non-numeric text for an Integer field throws.
        ''' </summary>
        Public Shared Function ExistingValue(dataRowGUID As String, dbTable As dbTables, _
                                             fieldName1 As String, fieldValue1 As String, fieldType1 As Type, _
                                             fieldName2 As String, fieldValue2 As String, fieldType2 As Type) As Boolean
            Dim sql As New StringBuilder()
            Dim tableName As String = HelpersAutoprov.DB.GetTableName(dbTable)

            sql.AppendFormat("SELECT COUNT(*) FROM {0}", tableName)
            sql.Append(" WHERE GUID<>@p0")

            If fieldType1 Is GetType(Integer) Then
                sql.AppendFormat(" AND {0}={1}", fieldName1, CInt(fieldValue1))
            Else
                sql.AppendFormat(" AND {0}=@p1", fieldName1)
            End If

            If fieldType2 Is GetType(Integer) Then
                sql.AppendFormat(" AND {0}={1}", fieldName2, CInt(fieldValue2))
            Else
                ' The second field's parameter is @p2, matching its place as the third value
                ' passed below.
                sql.AppendFormat(" AND {0}=@p2", fieldName2)
            End If

            Return SQL2.GetScalar(sql.ToString(), dataRowGUID, fieldValue1, fieldValue2) > 0
        End Function

        ''' <summary>
        ''' Loads every scheme and every params row, then builds the profile list from both tables
        ''' in HelpersAutoprov.Profiles.GetAllProfiles.
        ''' </summary>
        Public Shared Function OBSOLETE_MOVED_TO_LIBRARIES_____GetAllProfiles() As List(Of AutoprovLibs.v2.Structures.AutoprovProfile)
            Dim DT_Schemes As DataTable = Queries2.Schemes.GetAllSchemes()
            Dim DT_Params As DataTable = Queries2.Schemes.GetAllParams()

            Return HelpersAutoprov.Profiles.GetAllProfiles(DT_Schemes, DT_Params)
        End Function

    End Class

    Partial Public Class TEMP

        ''' <summary>
        ''' Both table names are resolved once, when the shared fields initialise, and reused by
        ''' every query in this class.
        ''' </summary>
        Private Shared dbTable_schemes As String = HelpersAutoprov.DB.GetTableName(dbTables.ninja_schemes)
        Private Shared dbTable_files As String = HelpersAutoprov.DB.GetTableName(dbTables.ninja_files)

        ''' <summary>
        ''' Returns the FileBytes of the file named fileName in the scheme whose phoneId matches,
        ''' joining schemes to files on SchemeGUID. Both values are bound as parameters, so names
        ''' with apostrophes, such as the test's "Anna's.bin", are matched as they are.
        ''' </summary>
        Public Shared Function GetFile(phoneId As String, fileName As String) As Byte()
            Dim sql As New StringBuilder()

            sql.AppendFormat("SELECT NF.FileBytes FROM {0} AS NS, {1} AS NF", dbTable_schemes, dbTable_files)
            sql.Append("      WHERE NS.GUID=NF.SchemeGUID")
            sql.Append("  AND NS.phoneId=@p0")
            sql.Append("  AND NF.FileName=@p1")

            Return SQL2.GetScalar(sql, phoneId, fileName)
        End Function

    End Class

End Class
