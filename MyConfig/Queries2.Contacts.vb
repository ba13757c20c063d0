Imports System.Text.StringBuilder
Imports HelpersObnorelPublic
Imports HelpersAutoprov
Imports AutoprovConsts
Imports AutoprovDB = HelpersAutoprov.DB
Imports log = HelpersAutoprov.Log

Partial Public Class Queries2
    Partial Public Class Contacts

        ''' <summary>
        ''' Returns a two-table DataSet for a scheme: contacts at index 0, renamed to dmContacts,
        ''' and groups at index 1, renamed to dmGroups. An empty schemeGUID returns Nothing before
        ''' any query runs.
        ''' </summary>
        Public Shared Function GetContacts(schemeGUID As String, dmGroups As String, dmContacts As String) As DataSet
            Dim dbTable_schemes As String = AutoprovDB.GetTableName(dbTables.ninja_schemes)
            Dim dbTable_groups As String = AutoprovDB.GetTableName(dbTables.ninja_contact_groups)
            Dim dbTable_contacts As String = AutoprovDB.GetTableName(dbTables.ninja_contacts)

            If schemeGUID = "" Then
                Return Nothing
            End If

            ' schemeGUID is placed directly between single quotes in both conditions.
            Dim conditions_Groups As String = String.Format("SchemeGUID='{0}'", schemeGUID)
            Dim conditions_Contacts As String = String.Format("SchemeGUID='{0}'", schemeGUID)

            ' Groups
            Dim DT_groups As DataTable = SQL2.SELECT_FROM_TABLE(dbTable_groups, conditions_Groups, "")

            ' Contacts
            Dim DT_contacts As DataTable = SQL2.SELECT_FROM_TABLE(dbTable_contacts, conditions_Contacts, "")

            Dim DS_result As New DataSet()
            ' The order of these Add calls fixes the indices that the two renames below rely on.
            DS_result.Tables.Add(DT_contacts)
            DS_result.Tables.Add(DT_groups)
            DS_result.Tables(0).TableName = dmContacts
            DS_result.Tables(1).TableName = dmGroups

            Return DS_result
        End Function

    End Class
End Class
