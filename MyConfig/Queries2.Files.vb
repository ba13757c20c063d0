Imports HelpersObnorelPublic
Imports HelpersAutoprov
Imports AutoprovConsts
Imports AutoprovDB = HelpersAutoprov.DB

Partial Public Class Queries2
    Partial Public Class Files

        ''' <summary>
        ''' Lists a scheme's files sorted by FileName ascending. The FileBytes column is selected
        ''' only when getFileBytes is True, so plain listings leave out the file contents.
        ''' </summary>
        Public Shared Function GetFiles(schemeGUID As String, getFileBytes As Boolean) As DataTable
            Dim fieldNames As String = "GUID, FileName, FileSize"
            If getFileBytes Then
                fieldNames &= ", FileBytes"
            End If

            Dim tableName As String = AutoprovDB.GetTableName(dbTables.ninja_files)
            Dim condition As String = "SchemeGUID=@p0"

            ' schemeGUID is bound to @p0 in the condition.
            Return SQL2.SELECT_FROM_TABLE(tableName, fieldNames, "FileName", SQL2.OrderBY.ASC, condition, 0, schemeGUID)
        End Function
    End Class
End Class
