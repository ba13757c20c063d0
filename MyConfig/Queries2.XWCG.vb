Imports Microsoft.VisualBasic
Imports System.Collections.Generic
Imports System.Data
Imports System.Text
Imports System.Web.HttpContext
Imports AutoprovConsts
Imports HelpersAutoprov
Imports HelpersObnorelPublic
Imports AutoprovDB = HelpersAutoprov.DB

Partial Public Class Queries2
    Partial Public Class XWCG

        ''' <summary>
        ''' The messages table name is resolved once, when the class is first used, and both
        ''' getMessage overloads share it.
        ''' </summary>
        Private Shared dbTable_messages As String = AutoprovDB.GetTableName(dbTables.ninja_messages)

        ''' <summary>
        ''' Copies three settings from the active, non-deleted configuration row into the ByRef
        ''' arguments. The function returns True whenever such a row exists, even if it has none of
        ''' the three columns. When a column is absent, the matching argument keeps whatever the
        ''' caller passed in, so callers should preload defaults.
        ''' </summary>
        Public Shared Function getConfiguration(ByRef aprTemplatePath As String, ByRef downloadFileName As String, ByRef useCryptedParams As Boolean) As Boolean
            Dim result As Boolean = False

            Dim dbTable_configuration As String = AutoprovDB.GetTableName(dbTables.ninja_configuration)
            Dim condition As String = "active=1 AND Deleted=0"
            Dim R As DataRow = SQL2.SELECT_ROW_FROM_TABLE(dbTable_configuration, condition, True)

            If R IsNot Nothing Then
                result = True
                ' Each column is checked by name before it is read, so a configuration table
                ' without one of these columns does not throw on lookup.
                Dim columns As DataColumnCollection = R.Table.Columns
                If columns.Contains("AprTemplatePath") Then
                    aprTemplatePath = R("AprTemplatePath")
                End If
                If columns.Contains("DownloadFileName") Then
                    downloadFileName = R("DownloadFileName")
                End If
                If columns.Contains("UseCryptedParams") Then
                    useCryptedParams = R("UseCryptedParams")
                End If
            End If

            Return result
        End Function

        Public Shared Function _getSchemeList() As DataTable
            ' Brand schemes are left out, so the list holds only non-brand schemes that are active
            ' and not deleted, sorted ascending by Description.
            Dim condition As String = "Deleted=0 AND Active=1 AND IsBrand=0"
            Return SQL2.SELECT_FROM_TABLE(AutoprovDB.GetTableName(dbTables.ninja_schemes), "GUID, Description", "Description", SQL2.OrderBY.ASC, condition, 0)
        End Function

        Public Shared Function getScheme(phoneId As String) As DataRow
            Dim tableName As String = AutoprovDB.GetTableName(dbTables.ninja_schemes)
            ' The single parameter @p0 is compared with both GUID and phoneId, so a caller can
            ' pass either identifier. If several rows match, SQL2.SELECT_ROW_FROM_TABLE decides
            ' which one comes back.
            Dim condition As String = "active=1 AND Deleted=0 AND (GUID=@p0 OR phoneId=@p0)"

            Return SQL2.SELECT_ROW_FROM_TABLE(tableName, condition, True, phoneId)
        End Function

        ''' <summary>
        ''' Counts the active, non-deleted accounts of a scheme whose group is also active, not
        ''' deleted and in the same scheme. The join on grou.GUID=acc.groupGUID drops accounts whose
        ''' group is missing or inactive.
        ''' </summary>
        Public Shared Function getSchemeAccountsCounter(schemeGUID As String) As Integer
            Dim accountsTable As String = AutoprovDB.GetTableName(dbTables.ninja_accounts)
            Dim groupsTable As String = AutoprovDB.GetTableName(dbTables.ninja_groups)

            Dim sql As New StringBuilder()
            sql.AppendFormat("SELECT COUNT(*) FROM {0} AS acc, {1} AS grou", accountsTable, groupsTable)
            sql.Append(" WHERE grou.GUID=acc.groupGUID")
            sql.AppendFormat(" AND grou.schemeGUID='{0}'", schemeGUID)
            sql.AppendFormat(" AND acc.schemeGUID='{0}'", schemeGUID)
            sql.Append(" AND grou.Deleted=0")
            sql.Append(" AND grou.active=1")
            sql.Append(" AND acc.Deleted=0")
            sql.Append(" AND acc.active=1")

            ' The scalar from the query goes through NotNullValue with Integer as the target type
            ' before it is returned.
            Return HelpersObnorelPublic.Common.NotNullValue(SQL2.GetScalar(sql), GetType(Integer))
        End Function

        ''' <summary>
        ''' Looks up an account by its account-level internal username and password, across all
        ''' schemes. Both values are escaped through SqlText. Both must also be non-empty in the
        ''' row, so blank stored credentials can never match.
        ''' </summary>
        Public Shared Function getAccount(intUsername As String, intPassword As String) As DataRow
            Dim result As DataRow = Nothing
            Dim accountsTable As String = AutoprovDB.GetTableName(dbTables.ninja_accounts)

            Dim sql As New StringBuilder()
            sql.Append(" active=1")
            sql.Append(" AND Deleted=0")
            sql.AppendFormat(" AND IntUsername='{0}'", SqlText(intUsername))
            sql.AppendFormat(" AND Intpassword='{0}'", SqlText(intPassword))
            sql.Append(" AND intUsername>''")
            sql.Append(" AND intPassword>''")

            Dim DT_accounts As DataTable = SQL2.SELECT_FROM_TABLE(accountsTable, sql.ToString(), "")
            ' Accounts that belong to a group are tried first. The first one whose group passes
            ' groupIsActive wins, and each row costs one extra query until a match is found.
            For Each R As DataRow In DT_accounts.Select("GroupGUID>''")
                If groupIsActive(R("GroupGUID")) Then
                    result = R
                    Exit For
                End If
            Next

            ' messaggio inviato al gruppo root (accesso senza gruppo)
            If result Is Nothing And DT_accounts.Select("GroupGUID=''").Length > 0 Then
                result = DT_accounts.Select("GroupGUID=''")(0)
            End If

            Return result
        End Function

        ''' <summary>
        ''' Finds an account in a scheme by matching the chosen subset of credential fields. Each
        ''' force flag is an Integer read as a Boolean, so any nonzero value adds that field's test.
        ''' Example: forceUsername=1 with the other flags 0 and username "bob" keeps only credential
        ''' rows whose Username is exactly bob. With every flag at 0, each active account of the
        ''' scheme matches, once per joined credential row.
        ''' </summary>
        Public Shared Function getAccount(schemeGUID As String, _
                                          forceDisplayName As Integer, forceUsername As Integer, forceAuthUsername As Integer, forcePassword As Integer, _
                                          displayName As String, username As String, authUsername As String, password As String) As DataRow
            Dim result As DataRow = Nothing

            Dim sql As New StringBuilder()
            Dim accountsTable As String = AutoprovDB.GetTableName(dbTables.ninja_accounts)
            Dim credentialsTable As String = AutoprovDB.GetTableName(dbTables.ninja_accountcredentials)

            Dim fields As String = "ACC.GUID, ACC.GroupGUID"

            sql.AppendFormat("SELECT {0} FROM `{1}` AS ACC LEFT JOIN `{2}` AS CRE", fields, accountsTable, credentialsTable)
            sql.Append(" ON ACC.GUID=CRE.AccountGUID")
            sql.Append(" WHERE ACC.active=1")
            sql.Append(" AND ACC.Deleted=0")
            sql.AppendFormat(" AND ACC.SchemeGUID='{0}'", SqlText(schemeGUID))
            ' Every enabled test also requires the stored field to be non-empty, so an empty
            ' stored value never matches, even against an empty argument.
            If forceDisplayName Then
                sql.AppendFormat(" AND CRE.DisplayName>'' AND CRE.DisplayName='{0}'", SqlText(displayName))
            End If
            If forceUsername Then
                sql.AppendFormat(" AND CRE.Username>'' AND CRE.Username='{0}'", SqlText(username))
            End If
            If forceAuthUsername Then
                sql.AppendFormat(" AND CRE.AuthUsername>'' AND CRE.AuthUsername='{0}'", SqlText(authUsername))
            End If
            If forcePassword Then
                sql.AppendFormat(" AND CRE.Password>'' AND CRE.Password='{0}'", SqlText(password))
            End If

            ' Sorting by CredentialsIndex lets lower-index credential sets reach the group check
            ' first, so the first qualifying row comes from the lowest matching index.
            sql.Append(" ORDER BY CRE.CredentialsIndex ASC")

            Dim DT_accounts As DataTable = SQL2.GetDataTable(sql)
            For Each R As DataRow In DT_accounts.Select("GroupGUID>''")
                If groupIsActive(R("GroupGUID")) Then
                    result = R
                    Exit For
                End If
            Next

            ' senza gruppo può accedere
            If result Is Nothing And DT_accounts.Select("GroupGUID=''").Length > 0 Then
                result = DT_accounts.Select("GroupGUID=''")(0)
            End If

            Return result
        End Function

        ''' <summary>
        ''' Finds an account in a scheme whose stored PC rule matches the caller's machine details.
        ''' pcInfo is split on "||" and only the first entry is used, read as "type|value", where
        ''' type is a PcInfoTypes number. Example: pcInfo "3|OFFICE||x" gives type 3 and value
        ''' "OFFICE", which is compared case-insensitively with the argument that type selects.
        ''' pcInfoFound is overwritten for every row, so after the loop it describes the last row
        ''' examined.
        ''' </summary>
        Public Shared Function getAccount(ByRef pcInfoFound As Boolean, schemeGUID As String, windowsUser As String, workgroup As String, domain As String, computerName As String, pcIP As String) As DataRow
            Dim result As DataRow = Nothing

            Dim sql As New StringBuilder()
            Dim accountsTable As String = AutoprovDB.GetTableName(dbTables.ninja_accounts)
            Dim credentialsTable As String = AutoprovDB.GetTableName(dbTables.ninja_accountcredentials)

            Dim fields As String = "ACC.GUID, ACC.GroupGUID, ACC.PcInfo, CRE.DisplayName, CRE.Username, CRE.AuthUsername, CRE.Password"

            sql.AppendFormat("SELECT {0} FROM `{1}` AS ACC LEFT JOIN `{2}` AS CRE", fields, accountsTable, credentialsTable)
            sql.Append(" ON ACC.GUID=CRE.AccountGUID")
            sql.Append(" WHERE ACC.active=1")
            sql.Append(" AND ACC.Deleted=0")
            ' Joining only CredentialsIndex 0 gives each account at most one row, carrying its
            ' primary credentials. Because this test sits in WHERE, accounts with no index-0
            ' credentials row are dropped despite the LEFT JOIN.
            sql.Append(" AND CRE.CredentialsIndex=0")
            sql.AppendFormat(" AND ACC.schemeGUID='{0}'", SqlText(schemeGUID))
            sql.AppendFormat(" AND ACC.pcInfo>''")
            sql.AppendFormat(" ORDER BY CredentialsIndex ASC")

            Dim DT_accounts As DataTable = SQL2.GetDataTable(sql)
            For Each R As DataRow In DT_accounts.Rows
                Dim pcInfoList() As String = Split(R("pcInfo"), "||")

                ' The type stays Unknown when the first entry is empty or its type part is not
                ' numeric, which makes pcInfoFound False for that row.
                Dim pcInfoTypeIndex As Integer = PcInfoTypes.Unknown
                Dim pcInfoTypeValue As String = ""
                If pcInfoList.Length > 0 Then
                    Dim pcInfoData() As String = Split(pcInfoList(0), "|")
                    If pcInfoData.Length > 0 Then
                        If IsNumeric(pcInfoData(0)) Then
                            pcInfoTypeIndex = CInt(pcInfoData(0))
                        End If
                    End If
                    If pcInfoData.Length > 1 Then
                        pcInfoTypeValue = pcInfoData(1)
                    End If
                End If

                Dim realTypeValue As String = ""
                ' A row counts as having PC information as soon as its type is recognised, before
                ' any value is compared.
                pcInfoFound = (pcInfoTypeIndex <> PcInfoTypes.Unknown)

                ' A type outside these five cases leaves realTypeValue empty, so that row can
                ' never match.
                Select Case pcInfoTypeIndex
                    Case PcInfoTypes.WindowsUser
                        realTypeValue = windowsUser
                    Case PcInfoTypes.Workgroup
                        realTypeValue = workgroup
                    Case PcInfoTypes.Domain
                        realTypeValue = domain
                    Case PcInfoTypes.ComputerName
                        realTypeValue = computerName
                    Case PcInfoTypes.PcIP
                        realTypeValue = pcIP
                End Select

                ' Both sides must be non-empty, so an empty stored value never matches an empty
                ' machine detail.
                If pcInfoTypeValue > "" And realTypeValue > "" Then
                    If pcInfoTypeValue.ToLower() = realTypeValue.ToLower() Then
                        If groupIsActive(R("GroupGUID")) Then
                            result = R
                            Exit For
                        Else
                            ' The PC details matched but the group is inactive, so pcInfoFound is
                            ' reset and the search moves on to the next account.
                            pcInfoFound = False
                        End If
                    End If
                End If
            Next

            ' use NotNullValue
            If result IsNot Nothing Then
                result("DisplayName") = HelpersObnorelPublic.Common.NotNullValue(result("DisplayName"), GetType(String))
                result("Username") = HelpersObnorelPublic.Common.NotNullValue(result("Username"), GetType(String))
                result("AuthUsername") = HelpersObnorelPublic.Common.NotNullValue(result("AuthUsername"), GetType(String))
                result("Password") = HelpersObnorelPublic.Common.NotNullValue(result("Password"), GetType(String))
            End If

            Return result
        End Function

        ''' <summary>
        ''' Scheme-scoped lookup by the account's internal username and password. The inner join to
        ''' index-0 credentials returns the primary credential fields together with the account.
        ''' Unlike the two-argument overload, this query adds no non-empty test on the credentials.
        ''' </summary>
        Public Shared Function getAccount(schemeGUID As String, intUsername As String, intPassword As String) As DataRow
            Dim result As DataRow = Nothing

            Dim sql As New StringBuilder()
            Dim accountsTable As String = AutoprovDB.GetTableName(dbTables.ninja_accounts)
            Dim credentialsTable As String = AutoprovDB.GetTableName(dbTables.ninja_accountcredentials)

            Dim fields As String = "ACC.GUID, ACC.GroupGUID, CRE.DisplayName, CRE.Username, CRE.AuthUsername, CRE.Password"

            sql.AppendFormat("SELECT {0} FROM `{1}` AS ACC, `{2}` AS CRE", fields, accountsTable, credentialsTable)
            sql.Append(" WHERE ACC.GUID=CRE.AccountGUID")
            sql.Append(" AND ACC.active=1")
            sql.Append(" AND ACC.Deleted=0")
            sql.Append(" AND CRE.CredentialsIndex=0")
            sql.AppendFormat(" AND ACC.schemeGUID='{0}'", SqlText(schemeGUID))
            sql.AppendFormat(" AND ACC.intUsername='{0}'", SqlText(intUsername))
            sql.AppendFormat(" AND ACC.intpassword='{0}'", SqlText(intPassword))

            Dim DT_accounts As DataTable = SQL2.GetDataTable(sql)
            ' Same selection order as the other overloads: first an account with an active group,
            ' then an ungrouped one.
            For Each R As DataRow In DT_accounts.Select("GroupGUID>''")
                If groupIsActive(R("GroupGUID")) Then
                    result = R
                    Exit For
                End If
            Next

            ' senza gruppo può accedere
            If result Is Nothing And DT_accounts.Select("GroupGUID=''").Length > 0 Then
                result = DT_accounts.Select("GroupGUID=''")(0)
            End If

            Return result
        End Function

        ''' <summary>
        ''' Prepares a value for embedding inside single-quoted SQL literals. Nothing becomes an
        ''' empty string. Single quotes are doubled for every database type. Backslashes are doubled
        ''' only on MySql, where they act as escapes inside string literals. Example on MySql:
        ''' O'Brien\x becomes O''Brien\\x.
        ''' </summary>
        Private Shared Function SqlText(value As String) As String
            If value Is Nothing Then
                Return ""
            End If
            If SQL2.GetDbType() = SQL2.dbTypes.MySql Then
                value = value.Replace("\", "\\")
            End If
            Return value.Replace("'", "''")
        End Function

        ''' <summary>
        ''' Returns an account's additional credential sets, those with CredentialsIndex above 0, in
        ''' ascending index order. The index-0 set is left out here; the account lookups join it
        ''' directly.
        ''' </summary>
        Public Shared Function getAccountCredentials(accountGUID As String) As DataTable
            Dim tableName As String = AutoprovDB.GetTableName(dbTables.ninja_accountcredentials)
            Dim condition As String = String.Format("accountGUID='{0}' AND CredentialsIndex>0", accountGUID)

            Return SQL2.SELECT_FROM_TABLE(tableName, "*", "CredentialsIndex", SQL2.OrderBY.ASC, condition, 0)
        End Function

        ''' <summary>
        ''' True when at least one active, non-deleted group has this GUID. Every getAccount
        ''' overload uses it to filter candidate rows.
        ''' </summary>
        Public Shared Function groupIsActive(groupGUID As String) As Boolean
            Dim groupsTable As String = AutoprovDB.GetTableName(dbTables.ninja_groups)
            Dim condition As String = String.Format("active=1 AND Deleted=0 AND GUID='{0}'", groupGUID)

            Return (SQL2.SELECT_COUNT_FROM_TABLE(groupsTable, condition) > 0)
        End Function

        ''' <summary>
        ''' Uses the same filter as groupIsActive, but returns the group row itself.
        ''' </summary>
        Public Shared Function groupParams(groupGUID As String) As DataRow
            Dim groupsTable As String = AutoprovDB.GetTableName(dbTables.ninja_groups)
            Dim condition As String = String.Format("active=1 AND Deleted=0 AND GUID='{0}'", groupGUID)

            Return SQL2.SELECT_ROW_FROM_TABLE(groupsTable, condition, True)
        End Function

        ''' <summary>
        ''' Fetches a params row. System-message params are picked by messageType alone, ignoring
        ''' schemeGUID. Every other type is picked by schemeGUID. lcid is never part of the
        ''' condition.
        ''' </summary>
        Public Shared Function getParams(schemeGUID As String, lcid As String, paramsType As AutoprovConsts.ParamsTypes, messageType As AutoprovConsts.MessageTypes) As DataRow
            Dim tableName As String = AutoprovDB.GetTableName(dbTables.ninja_params)
            Dim condition As New StringBuilder()

            condition.Append(" Deleted=0")
            condition.Append(" AND active=1")
            condition.AppendFormat(" AND paramsType={0}", CInt(paramsType))
            If (paramsType = ParamsTypes.ParamsSystemMessages) Then
                condition.AppendFormat(" AND messageType={0}", CInt(messageType))
            Else
                condition.AppendFormat(" AND SchemeGUID='{0}'", schemeGUID)
            End If

            Dim result As DataRow = SQL2.SELECT_ROW_FROM_TABLE(tableName, condition.ToString(), True)
            ' When no system-message row exists for the requested type, the lookup falls back once
            ' to the invalidLicense1 params. The messageType test stops the recursion if that row
            ' is missing too, and the empty lookup result is returned.
            If (paramsType = ParamsTypes.ParamsSystemMessages) AndAlso result Is Nothing AndAlso (Not messageType = MessageTypes.invalidLicense1) Then
                result = getParams("", "0", ParamsTypes.ParamsSystemMessages, MessageTypes.invalidLicense1)
            End If
            Return result
        End Function

        Public Shared Function addLog(schemeGUID As String, accountGUID As String, _
                                      reqLIC As String, reqLCID As String, LicenseKey As String, VersionID As String, _
                                      WindowsUser As String, LocalIP As String, _
                                      reqDisplayName As String, reqUsername As String, reqAuthUsername As String, reqPassword As String, _
                                      reqIntUsername As String, reqIntPassword As String, _
                                      errorIndex As AutoprovConsts.ErrorTypes, responseParams As String) As Boolean
            ' Each log row gets a fresh 32-character GUID. The same GUID is also passed to SaveRow
            ' as the key value.
            Dim GUID As String = HelpersObnorelPublic.Common.NewGUID(32)
            Dim paramValues As New ArrayList()

            paramValues.Add(New SQL2.FieldValue("GUID", GUID))
            paramValues.Add(New SQL2.FieldValue("schemeGUID", schemeGUID))
            paramValues.Add(New SQL2.FieldValue("accountGUID", accountGUID))
            paramValues.Add(New SQL2.FieldValue("reqLCID", reqLCID))
            paramValues.Add(New SQL2.FieldValue("reqLIC", reqLIC))
            paramValues.Add(New SQL2.FieldValue("LicenseKey", LicenseKey))
            paramValues.Add(New SQL2.FieldValue("VersionID", VersionID))
            paramValues.Add(New SQL2.FieldValue("WindowsUser", WindowsUser))
            paramValues.Add(New SQL2.FieldValue("LocalIP", LocalIP))
            paramValues.Add(New SQL2.FieldValue("reqDisplayName", reqDisplayName))
            paramValues.Add(New SQL2.FieldValue("reqUsername", reqUsername))
            paramValues.Add(New SQL2.FieldValue("reqAuthUsername", reqAuthUsername))
            paramValues.Add(New SQL2.FieldValue("reqPassword", reqPassword))
            paramValues.Add(New SQL2.FieldValue("reqIntUsername", reqIntUsername))
            paramValues.Add(New SQL2.FieldValue("reqIntPassword", reqIntPassword))
            paramValues.Add(New SQL2.FieldValue("errorIndex", CInt(errorIndex)))
            ' non memorizzo i responseParams, potrebbe dare errori con i comandi EncodeBASE64
            ' e si sa che questo sistema funziona, non è necessario tenerne traccia
            ' eventualmente cancellare i campi dal DB
            paramValues.Add(New SQL2.FieldValue("responseParams", ""))

            Dim result As Boolean = False
            ' Any exception from resolving the table or saving the row is swallowed. The caller
            ' only sees False, so a logging failure cannot interrupt the request.
            Try
                Dim dbTableLogs As String = AutoprovDB.GetTableName(dbTables.ninja_logs)

                result = SQL2.SaveRow(dbTableLogs, paramValues, "GUID", GUID, True)
            Catch ex As Exception
            End Try

            Return result
        End Function

        ''' <summary>
        ''' Deletes a scheme's polls older than pollTimer plus 9 seconds. Example: pollTimer 60
        ''' gives a cutoff of Now minus 69 seconds, so a poll 65 seconds old survives. Each database
        ''' type formats the date literal its own way: quoted for MySql, wrapped in # for OleDb,
        ''' bare for SQLite.
        ''' </summary>
        Public Shared Function removeOldPolls(schemeGUID As String, pollTimer As Integer) As Boolean
            pollTimer = pollTimer + 9
            Dim dbTable_polls As String = AutoprovDB.GetTableName(dbTables.ninja_polls)
            Dim sql As New StringBuilder()

            sql.AppendFormat("DELETE FROM {0}", dbTable_polls)
            Select Case SQL2.GetDbType()
                Case SQL2.dbTypes.MySql
                    sql.AppendFormat(" WHERE PollDate<'{0}'", HelpersObnorelPublic.Common.MySqlDate(Now().AddSeconds(0 - pollTimer), True))
                Case SQL2.dbTypes.OleDb
                    sql.AppendFormat(" WHERE PollDate<#{0}#", HelpersObnorelPublic.Common.OleDbDate(Now().AddSeconds(0 - pollTimer), True))
                Case SQL2.dbTypes.sqLite
                    sql.AppendFormat(" WHERE PollDate<{0}", HelpersObnorelPublic.Common.SQLiteDate(Now().AddSeconds(0 - pollTimer)))
            End Select
            ' The scheme GUID is bound as @p0, the only parameter passed to ExecuteCommand.
            sql.Append(" AND SchemeGUID=@p0")

            Return SQL2.ExecuteCommand(sql, schemeGUID)
        End Function

        ''' <summary>
        ''' A scheme is active when it is enabled, not deleted, and either carries the 1899
        ''' no-expiry value or has ValidUntil after yesterday. The cutoff is Today minus one day, so
        ''' a scheme valid until today still passes. MySql accepts any ValidUntil in year 1899,
        ''' while OleDb and SQLite accept only exactly 31 December 1899.
        ''' </summary>
        Public Shared Function schemeIsActive(schemGUID As String) As Boolean
            Dim sql As New StringBuilder()

            sql.Append(" GUID=@p0")
            sql.Append(" AND active=1")
            sql.Append(" AND Deleted=0")
            Select Case SQL2.GetDbType()
                Case SQL2.dbTypes.MySql
                    sql.AppendFormat(" AND (YEAR(ValidUntil)=1899 OR ValidUntil>'{0}')", HelpersObnorelPublic.Common.MySqlDate(Today.AddDays(-1), False))
                Case SQL2.dbTypes.OleDb
                    sql.AppendFormat(" AND (ValidUntil=#{0}# OR ValidUntil>#{1}#)", HelpersObnorelPublic.Common.OleDbDate(New Date(1899, 12, 31), False), HelpersObnorelPublic.Common.OleDbDate(Today.AddDays(-1), False))
                Case SQL2.dbTypes.sqLite
                    sql.AppendFormat(" AND (ValidUntil={0} OR ValidUntil>{1})", _
                                     HelpersObnorelPublic.Common.SQLiteDate(New Date(1899, 12, 31)), _
                                     HelpersObnorelPublic.Common.SQLiteDate(Today.AddDays(-1)))
            End Select

            Dim schemeTable As String = AutoprovDB.GetTableName(dbTables.ninja_schemes)

            Return SQL2.SELECT_COUNT_FROM_TABLE(schemeTable, sql.ToString(), schemGUID) > 0
        End Function

        ''' <summary>
        ''' Reads maxLicences from the active, non-deleted scheme, converted to Integer by
        ''' SELECT_SCALAR_FROM_TABLE.
        ''' </summary>
        Public Shared Function schemeMaxLicences(schemGUID As String) As Integer
            Dim schemeTable As String = AutoprovDB.GetTableName(dbTables.ninja_schemes)
            Dim req As String = String.Format("active=1 AND Deleted=0 AND GUID='{0}'", schemGUID)
            Return SQL2.SELECT_SCALAR_FROM_TABLE(schemeTable, "maxLicences", req, GetType(Integer))
        End Function

        <Obsolete>
        Private Shared Function AddPollIncoming(schemeGUID As String, licid As String) As Boolean
            Dim dbTableIncoming As String = AutoprovDB.GetTableName(dbTables.ninja_polls_incoming)
            Dim sql As New StringBuilder()

            Dim Q_start_date As New Date(Today.Year, Today.Month, 1)
            ' The window runs from midnight on the first of the current month to one second before
            ' the first of the next month, so month length and leap years need no special
            ' handling.
            Dim Q_end_date As Date = Q_start_date.AddMonths(1).AddSeconds(-1)
            sql.AppendFormat("SchemeGUID='{0}'", schemeGUID)
            sql.AppendFormat(" AND LICID='{0}'", licid)
            sql.AppendFormat(" AND CreatedDate BETWEEN '{0}' AND '{1}'", HelpersObnorelPublic.Common.MySqlDate(Q_start_date, True), HelpersObnorelPublic.Common.MySqlDate(Q_end_date, True))

            If SQL2.SELECT_COUNT_FROM_TABLE(dbTableIncoming, sql.ToString()) = 0 Then
                Dim paramValues As New ArrayList()
                paramValues.Add(New SQL2.FieldValue("SchemeGUID", schemeGUID))
                paramValues.Add(New SQL2.FieldValue("LICID", licid))
                paramValues.Add(New SQL2.FieldValue("CreatedDate", Now()))

                Return SQL2.SaveRow(dbTableIncoming, paramValues, "GUID", "", True)
            Else
                Return False
            End If
        End Function

        Public Shared Function addPollRequest(LICID As String, LCID As Integer, SchemeGUID As String, AccountGUID As String, EnableLogPolls As Boolean) As Boolean
            Dim result As Boolean = False

            Dim tablePolls As String = AutoprovDB.GetTableName(dbTables.ninja_polls)
            Dim tableIncoming As String = AutoprovDB.GetTableName(dbTables.ninja_polls_incoming)

            Dim sql As New StringBuilder()

            sql.AppendFormat("INSERT INTO {0}", tablePolls)
            sql.Append(" (LICID, LCID, SchemeGUID, AccountGUID, PollDate)")
            sql.Append(" VALUES")
            sql.Append(" (@p0, @p1, @p2, @p3, NOW())")
            sql.Append(" ON DUPLICATE KEY UPDATE")
            sql.Append(" LCID=@p1,")
            sql.Append(" AccountGUID=@p3,")
            sql.Append(" PollDate=NOW();")
            ' The line break separates the two statements. ExecuteCommand runs them together, so a
            ' single Boolean reports the batch.
            sql.AppendLine()

            sql.AppendFormat("INSERT INTO {0} (GUID, SchemeGUID, LICID, CreatedDate) VALUES ('{1}', @p2, @p0, NOW());", tableIncoming, HelpersObnorelPublic.Common.NewGUID(32))

            result = SQL2.ExecuteCommand(sql, LICID, LCID, SchemeGUID, AccountGUID)

            Return result
        End Function

        Public Shared Function getMessage(messageGUID As String) As String
            ' Only an active, non-deleted message can be returned for the given GUID, which is
            ' bound as @p0.
            Dim req As String = "active=1 AND Deleted=0 AND GUID=@p0"
            Return SQL2.SELECT_SCALAR_FROM_TABLE(dbTable_messages, "messageXML", req, GetType(String), messageGUID)
        End Function

        Public Shared Function getMessage(messageType As MessageTypes, lcid As String) As String
            ' Formatting with -1 adds a messageType>-1 test beside the equality. Example:
            ' messageType 2 and lcid "1040" give "active=1 AND Deleted=0 AND messageType>-1 AND
            ' messageType=2 AND LCID=@p0".
            Dim query As String = "active=1 AND Deleted=0 AND messageType>{0} AND messageType={1} AND LCID=@p0"
            Dim condition As String = String.Format(query, -1, CInt(messageType))
            Dim DR_messageXML As DataRow = SQL2.SELECT_ROW_FROM_TABLE(dbTable_messages, condition, True, lcid)

            ' When no row exists for the requested lcid, the lookup is retried with lcid "1033"
            ' through the same condition. If "1033" itself was requested and missing, reading the
            ' column fails and the Catch returns an empty string.
            If DR_messageXML Is Nothing And Not lcid = "1033" Then
                Return SQL2.SELECT_SCALAR_FROM_TABLE(dbTable_messages, "messageXML", condition, GetType(String), "1033")
            Else
                Try
                    Return DR_messageXML("messageXML")
                Catch ex As Exception
                    Return ""
                End Try
            End If
        End Function

        Public Shared Function GetFiles(schemeGUID As String) As DataTable
            Dim tableName As String = AutoprovDB.GetTableName(dbTables.ninja_files)
            ' Returns every file row of the scheme with no active or deleted filter and no
            ' ordering.
            Dim condition As String = "SchemeGUID=@p0"

            Return SQL2.SELECT_FROM_TABLE(tableName, "*", "", SQL2.OrderBY.None, condition, 0, schemeGUID)
        End Function

        Public Shared Function AddRequestedModules____OBSOLETE(licid As String, listParams As Generic.List(Of AutoprovConsts.XWCG.xwcgModule)) As Boolean
            Return False
        End Function

        ''' <summary>
        ''' Looks up credentials keyed by strTicket in ak_credentials. That name is used as written
        ''' rather than resolved through AutoprovDB.GetTableName. The ByRef outputs are assigned
        ''' only when a row is found. Any exception, including a failed conversion of one of these
        ''' columns, is swallowed and yields False, possibly after some outputs were already set.
        ''' </summary>
        Public Shared Function GetSipCredentialsFrom_ak_credentials(strTicket As String, _
                                                                    ByRef strSIPUser As String, ByRef strSIPPassword As String, ByRef strSIPDisplayName As String) As Boolean
            Dim result As Boolean = False
            Dim tableName As String = "ak_credentials"
            Try
                Dim DR As DataRow = SQL2.SELECT_ROW_FROM_TABLE(tableName, strTicket, "strTicket", "")

                If DR IsNot Nothing Then
                    result = True

                    strSIPUser = DR("strSIPUser")
                    strSIPPassword = DR("strSIPPassword")
                    strSIPDisplayName = DR("strSIPDisplayName")
                End If
            Catch ex As Exception
                ' errore di sistema
            End Try

            Return result
        End Function

    End Class
End Class
