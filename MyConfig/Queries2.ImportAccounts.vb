Imports System.Data.OleDb
Imports HelpersAutoprov
Imports AutoprovDB = HelpersAutoprov.DB
Imports AutoprovConsts
Imports HelpersObnorelPublic
Imports System.Collections.Generic

Partial Public Class Queries2
    Partial Public Class ImportAccounts
        ''' <summary>
        ''' The physical table names are resolved once, when the class is first used.
        ''' </summary>
        Private Shared table_groups As String = AutoprovDB.GetTableName(dbTables.ninja_groups)
        Private Shared table_accounts As String = AutoprovDB.GetTableName(dbTables.ninja_accounts)
        Private Shared table_accountCredentials As String = AutoprovDB.GetTableName(dbTables.ninja_accountcredentials)


        Public Shared Function GroupExists(SchemeGUID As String, GroupGUID As String) As Boolean
            Dim condition As String = "GUID=@p0 AND SchemeGUID=@p1"

            Return SQL2.SELECT_COUNT_FROM_TABLE(table_groups, condition, GroupGUID, SchemeGUID) > 0
        End Function

        ''' <summary>
        ''' Account GUIDs are collected before any delete, because credentials are matched by
        ''' AccountGUID and the accounts would be gone afterwards. The return value reflects only
        ''' the account delete.
        ''' </summary>
        Public Shared Function RemoveExstingAccounts(GroupGUID As String) As Boolean
            Dim sql As String

            sql = String.Format("SELECT GUID FROM {0} WHERE GroupGUID=@p0", table_accounts)
            Dim AL_accounts As ArrayList = SQL2.GetArrayList(sql, GroupGUID)

            If AL_accounts.Count > 0 Then
                ' The IN list quotes each GUID, for example IN ('a1','b2').
                sql = String.Format("DELETE FROM {0} WHERE AccountGUID IN ({1})", table_accountCredentials, HelpersObnorelPublic.Common.ArrayToString(AL_accounts, ",", "'", "'"))
                SQL2.ExecuteCommand(sql)
            End If

            Return SQL2.DELETE_FROM_TABLE(table_accounts, GroupGUID, "GroupGUID")
        End Function

        ' formato Def_CSV ----
        ' "Active","Description","IntUsername","IntPassword","CostUnit","PcInfo","CredentialsIndex","DisplayName","Username","AuthUsername","Password"
        ' "True","Europa","intUsername_1","IntPassword_1","AccountGUID1",1,"DisplayName_1","Username_1","AuthUsername_1","Password_1"
        ' "True","Europa","intUsername_2","IntPassword_2","AccountGUID2",1,"DisplayName_2","Username_2","AuthUsername_2","Password_2"
        ' "True","Europa","intUsername_3","IntPassword_3","AccountGUID3",1,"DisplayName_3","Username_3","AuthUsername_3","Password_3"
        Public Shared Function ImportAccounts(ByRef cntInserts As Integer, SchemeGUID As String, GroupGUID As String, dtAccounts As DataTable, dtPcInfo As DataTable, dtCredentials As DataTable) As Boolean
            Dim listParamValues_Account As New List(Of List(Of SQL2.FieldValue))
            Dim listParamValues_Credentials As New List(Of List(Of SQL2.FieldValue))
            Dim DR_pcInfo As DataRow
            Dim DRR_pcInfo() As DataRow
            Dim DR_account As DataRow
            Dim DRR_accountsCredentials() As DataRow
            Dim DR_credentials As DataRow
            Dim accountGUID As String

            ' DataRelationCollection returns Nothing for an unknown name, and the checks below
            ' then skip PcInfo or credentials for every account.
            Dim DRL_account_pcinfo As DataRelation = dtAccounts.ChildRelations("Account_PcInfo")
            Dim DRL_account_credentials As DataRelation = dtAccounts.ChildRelations("Account_Credentials")

            For Each DR_account In dtAccounts.Rows
                Dim paramValues As New List(Of SQL2.FieldValue)

                ' The account GUID is generated here rather than read from the input, so each
                ' credential row must take it from this variable.
                accountGUID = HelpersObnorelPublic.Common.NewGUID(32)
                paramValues.Add(New SQL2.FieldValue("GUID", accountGUID))
                paramValues.Add(New SQL2.FieldValue("SchemeGUID", SchemeGUID))
                paramValues.Add(New SQL2.FieldValue("GroupGUID", GroupGUID))
                paramValues.Add(New SQL2.FieldValue("Active", DR_account("Active")))
                paramValues.Add(New SQL2.FieldValue("Description", TrimStrings(DR_account("Description"), 255)))
                paramValues.Add(New SQL2.FieldValue("IntUsername", TrimStrings(DR_account("IntUsername"), 255)))
                paramValues.Add(New SQL2.FieldValue("IntPassword", TrimStrings(DR_account("IntPassword"), 255)))
                paramValues.Add(New SQL2.FieldValue("CostUnit", DR_account("CostUnit")))

                ''* legge la linea dalla tabella accounts
                ''* inserisce l'account nel db
                ''* save Account GUID
                ''* legge la prima lina corrispondete nella tabella PcInfo (con "GUID"=GUID)

                If Not DRL_account_pcinfo Is Nothing Then
                    DRR_pcInfo = DR_account.GetChildRows(DRL_account_pcinfo)
                    If DRR_pcInfo.Length > 0 Then
                        DR_pcInfo = DRR_pcInfo(0)
                        ' Combines the child's Type and Value, for example Type "MAC" and Value
                        ' "0011" give "MAC:0011".
                        Dim pcInfoValue As String = String.Format("{0}:{1}", DR_pcInfo("Type"), DR_pcInfo("Value"))
                        paramValues.Add(New SQL2.FieldValue("PcInfo", pcInfoValue))
                    End If
                End If

                listParamValues_Account.Add(paramValues)

                If Not DRL_account_credentials Is Nothing Then
                    DRR_accountsCredentials = DR_account.GetChildRows(DRL_account_credentials)
                    For Each DR_credentials In DRR_accountsCredentials
                        Dim paramValues_Credentials As New List(Of SQL2.FieldValue)
                        ' A non-numeric CredentialsIndex becomes 0, so "2" gives 2 and "x" gives
                        ' 0.
                        Dim idx As Integer = CInt(IIf(IsNumeric(DR_credentials("CredentialsIndex")), DR_credentials("CredentialsIndex"), 0))


                        paramValues_Credentials.Add(New SQL2.FieldValue("AccountGUID", accountGUID))
                        paramValues_Credentials.Add(New SQL2.FieldValue("CredentialsIndex", idx))
                        paramValues_Credentials.Add(New SQL2.FieldValue("DisplayName", TrimStrings(DR_credentials("DisplayName"), 255)))
                        paramValues_Credentials.Add(New SQL2.FieldValue("Username", TrimStrings(DR_credentials("Username"), 255)))
                        paramValues_Credentials.Add(New SQL2.FieldValue("AuthUsername", TrimStrings(DR_credentials("AuthUsername"), 255)))
                        paramValues_Credentials.Add(New SQL2.FieldValue("Password", TrimStrings(DR_credentials("Password"), 255)))

                        listParamValues_Credentials.Add(paramValues_Credentials)
                    Next
                End If
            Next

            If listParamValues_Account.Count > 0 Then
                ' cntInserts is passed ByRef, so the caller receives the count reported for the
                ' account batch.
                SQL2.SaveMultiRows(table_accounts, listParamValues_Account, "GUID", GetType(String), cntInserts)
            End If

            If listParamValues_Credentials.Count > 0 Then
                ' The literal 0 takes the count argument, so the number of credential rows written
                ' is discarded.
                SQL2.SaveMultiRows(table_accountCredentials, listParamValues_Credentials, "GUID", GetType(String), 0)
            End If

            Return True
        End Function

        ''' <summary>
        ''' Cuts a string longer than maxLength to its first maxLength characters. For example, 300
        ''' characters become 255. Empty or Nothing input is returned as is.
        ''' </summary>
        Private Shared Function TrimStrings(inStr As String, maxLength As Integer) As String
            If inStr > "" AndAlso inStr.Length > maxLength Then
                inStr = inStr.Substring(0, maxLength)
            End If

            Return inStr
        End Function

    End Class
End Class
