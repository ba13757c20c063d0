Imports Log = HelpersAutoprov.Log
Imports System.Text
Imports HelpersAutoprov
Imports AutoprovConsts
Imports HelpersObnorelPublic
Imports AutoprovDB = HelpersAutoprov.DB
Imports System.Collections.Generic
Imports System.Data
Imports AutoprovLibs.v2.Structures.DB
Imports System.Web
Imports AutoprovLibs.v2.Structures

Partial Public Class Queries2
    Partial Public Class Poll

        ''' <summary>
        ''' Builds a dataset snapshot of everything that polling depends on, with each query
        ''' narrowing the next. Active, undeleted schemes give the scheme list; their active groups
        ''' give the group list; those groups' active accounts follow. Actions and messages are
        ''' taken per scheme and only while their date limit lies in the future, and the
        ''' message-editor rows are the ones the selected messages reference.
        ''' </summary>
        Public Shared Function GetPollData() As DataSet
            Dim DS_result As New DataSet("PollData")

            Dim dbTable_schemes As String = AutoprovDB.GetTableName(dbTables.ninja_schemes)
            Dim dbTable_groups As String = AutoprovDB.GetTableName(dbTables.ninja_groups)
            Dim dbTable_accounts As String = AutoprovDB.GetTableName(dbTables.ninja_accounts)
            Dim dbTable_pollAction As String = AutoprovDB.GetTableName(dbTables.ninja_poll_action)
            Dim dbTable_pollMessage As String = AutoprovDB.GetTableName(dbTables.ninja_poll_message)
            Dim dbTable_messages As String = AutoprovDB.GetTableName(dbTables.ninja_messages_editor)
            Dim DT_pollSchemes As DataTable
            Dim DT_pollGroups As DataTable
            Dim DT_pollAccounts As DataTable
            Dim DT_PollAction As DataTable
            Dim DT_PollMessage As DataTable
            Dim DT_PollMessageEditor As DataTable

            Dim fields As String
            Dim condition As String

            ' Each scheme row carries its poll settings along with maxLicences and ValidUntil.
            fields = "GUID, pollIndex, priorPoll, pollTimer, maxLicences, ValidUntil"
            condition = "active=1 AND Deleted=0"
            DT_pollSchemes = SQL2.SELECT_FROM_TABLE(dbTable_schemes, fields, "", SQL2.OrderBY.None, condition, 0)

            Dim ALstr_schemeGUIDs As New ArrayList() ' contiene la lista degli schemeGUID inseriti in DT_pollSchemes

            For Each R As DataRow In DT_pollSchemes.Rows
                ALstr_schemeGUIDs.Add(R("GUID"))
            Next
            ' When no scheme qualifies, one empty entry is added so that ArrayToString still
            ' yields a non-empty quoted list and the IN (...) clauses below stay syntactically
            ' valid. The same guard is repeated for groups and message GUIDs.
            If ALstr_schemeGUIDs.Count = 0 Then
                ALstr_schemeGUIDs.Add("")
            End If
            Dim schemeGUIDs As String = HelpersObnorelPublic.Common.ArrayToString(ALstr_schemeGUIDs, ",", "'", "'")

            fields = "GUID, SchemeGUID, pollIndex, priorPoll"
            condition = String.Format("active=1 AND Deleted=0 AND SchemeGUID IN ({0})", schemeGUIDs)
            DT_pollGroups = SQL2.SELECT_FROM_TABLE(dbTable_groups, fields, "", SQL2.OrderBY.None, condition, 0)

            Dim ALstr_groupGUIDs As New ArrayList() ' contiene la lista degli groupGUID attivi (in DT_pollGroups)

            For Each R As DataRow In DT_pollGroups.Rows
                ALstr_groupGUIDs.Add(R("GUID"))
            Next
            If ALstr_groupGUIDs.Count = 0 Then
                ALstr_groupGUIDs.Add("")
            End If
            Dim groupGUIDs As String = HelpersObnorelPublic.Common.ArrayToString(ALstr_groupGUIDs, ",", "'", "'")

            fields = "GUID, SchemeGUID, GroupGUID, pollIndex"
            ' Accounts are filtered only through their group. Because the groups were already
            ' limited to active schemes, accounts under inactive schemes are excluded as well.
            condition = String.Format("active=1 AND Deleted=0 AND GroupGUID IN ({0})", groupGUIDs)
            DT_pollAccounts = SQL2.SELECT_FROM_TABLE(dbTable_accounts, fields, "", SQL2.OrderBY.None, condition, 0)

            fields = "GUID, SchemeGUID, AccountGUID, PollActionID, PollDateLimit"
            condition = String.Format("SchemeGUID IN ({0}) AND PollActionID>'' AND {1}", schemeGUIDs, FieldDateLimit("PollDateLimit"))
            DT_PollAction = SQL2.SELECT_FROM_TABLE(dbTable_pollAction, fields, "", SQL2.OrderBY.None, condition, 0)

            fields = "GUID, MessageEditorGUID, SchemeGUID, GroupGUID, AccountGUID, PollMessageID, MessageDateLimit, CreatedDate"
            condition = String.Format("SchemeGUID IN ({0}) AND PollMessageID>'' AND {1}", schemeGUIDs, FieldDateLimit("MessageDateLimit"))
            DT_PollMessage = SQL2.SELECT_FROM_TABLE(dbTable_pollMessage, fields, "", SQL2.OrderBY.None, condition, 0)

            Dim ALstr_MessageGUID As New ArrayList() ' tabella dei Message GUID
            For Each R As DataRow In DT_PollMessage.Rows
                ALstr_MessageGUID.Add(R("MessageEditorGUID"))
            Next
            If ALstr_MessageGUID.Count = 0 Then
                ALstr_MessageGUID.Add("")
            End If

            ' Unlike the other queries, this one takes every column, so the full message
            ' definitions referenced by the selected messages come along.
            fields = "*"
            condition = String.Format("GUID IN ({0})", HelpersObnorelPublic.Common.ArrayToString(ALstr_MessageGUID, ",", "'", "'"))
            DT_PollMessageEditor = SQL2.SELECT_FROM_TABLE(dbTable_messages, fields, "", SQL2.OrderBY.None, condition, 0)

            ' Each table is added and then renamed through the last index, so every add must stay
            ' directly before its rename. Note that the action table is exposed under the name
            ' "PollReloads".
            DS_result.Tables.Add(DT_pollSchemes)
            DS_result.Tables(DS_result.Tables.Count - 1).TableName = "PollSchemes"
            DS_result.Tables.Add(DT_pollGroups)
            DS_result.Tables(DS_result.Tables.Count - 1).TableName = "PollGroups"
            DS_result.Tables.Add(DT_pollAccounts)
            DS_result.Tables(DS_result.Tables.Count - 1).TableName = "PollAccounts"
            DS_result.Tables.Add(DT_PollAction)
            DS_result.Tables(DS_result.Tables.Count - 1).TableName = "PollReloads"
            DS_result.Tables.Add(DT_PollMessage)
            DS_result.Tables(DS_result.Tables.Count - 1).TableName = "PollMessages"
            DS_result.Tables.Add(DT_PollMessageEditor)
            DS_result.Tables(DS_result.Tables.Count - 1).TableName = "PollMessageEditor"

            Return DS_result
        End Function

        ''' <summary>
        ''' Entry point that works out what a polling client should do. pollIndex starts at
        ''' ConnectionError, which is what comes back when nothing matches; the other ByRef outputs
        ''' are assigned only on specific hits, so callers should initialise them first. An account
        ''' GUID decides the path even when a scheme GUID is also given, and with neither the
        ''' default is returned straight away.
        ''' </summary>
        Public Shared Sub GetPoll(schemeGUID As String, accountGUID As String, _
                                  ByRef pollIndex As Polls, ByRef pollActionId As String, ByRef pollMessage As String, ByRef pollMessageId As String)
            pollIndex = Polls.ConnectionError ' default value
            If accountGUID = "" Then
                If schemeGUID > "" Then
                    GetSchemePoll(schemeGUID, accountGUID, pollIndex, pollActionId, pollMessage, pollMessageId)
                End If
            Else
                GetAccountPoll(schemeGUID, accountGUID, pollIndex, pollActionId, pollMessage, pollMessageId)
            End If
        End Sub

        ''' <summary>
        ''' Handles a scheme-level poll. It reads the scheme's pollIndex, switches it to
        ''' Action_pollData when an unexpired action exists, and consumes at most one pending
        ''' message per call. Actions and messages are only looked at when the scheme qualified.
        ''' </summary>
        Private Shared Sub GetSchemePoll(schemeGUID As String, accountGUID As String, _
                                         ByRef pollIndex As Polls, ByRef pollActionId As String, ByRef pollMessage As String, ByRef pollMessageId As String)
            Dim haveMessages As Boolean = False

            Dim dbTableSchemes As String = AutoprovDB.GetTableName(dbTables.ninja_schemes)
            Dim sql As New StringBuilder()

            sql.Append(" GUID=@p0")
            sql.AppendFormat(" AND pollIndex>{0}", CInt(Polls.ConnectionError))
            sql.Append(" AND active=1")
            sql.Append(" AND Deleted=0")

            ' The scheme GUID is bound as parameter @p0. Only an active, undeleted scheme whose
            ' pollIndex is above ConnectionError qualifies here.
            pollIndex = SQL2.SELECT_SCALAR_FROM_TABLE(dbTableSchemes, "pollIndex", sql.ToString(), GetType(Integer), schemeGUID)

            If pollIndex > Polls.ConnectionError Then
                sql = New StringBuilder()

                sql.Append(" SchemeGUID=@p0")
                sql.Append(" AND PollActionID>''")
                sql.AppendFormat(" AND {0}", FieldDateLimit("PollDateLimit"))
                Dim dbTable_PollAction As String = AutoprovDB.GetTableName(dbTables.ninja_poll_action)
                ' The stored PollActionID is returned as it is. Unlike the account path, the
                ' action row is not deleted, so it is reported on every poll until its
                ' PollDateLimit passes.
                Dim pollActionIdValue As String = SQL2.SELECT_SCALAR_FROM_TABLE(dbTable_PollAction, "PollActionID", sql.ToString(), GetType(String), schemeGUID)
                If pollActionIdValue > "" Then
                    pollIndex = Polls.Action_pollData
                    pollActionId = pollActionIdValue
                End If

                Dim dbTable_PollMessage As String = AutoprovDB.GetTableName(dbTables.ninja_poll_message)
                Dim sqlMessage As New StringBuilder()

                sqlMessage.AppendFormat("SELECT * FROM {0}", dbTable_PollMessage)
                sqlMessage.Append(" WHERE PollMessageID>''")
                sqlMessage.Append(" AND SchemeGUID=@p0")
                sqlMessage.AppendFormat(" AND {0}", FieldDateLimit("MessageDateLimit"))
                ' Ordering by CreatedDate and keeping one row picks the oldest unexpired message.
                ' Queued messages are therefore delivered one per poll, oldest first.
                sqlMessage.Append(" ORDER BY CreatedDate ASC")
                sqlMessage.Append(" LIMIT 1")

                Dim DR_pollMessage As DataRow = SQL2.GetDataRow(sqlMessage.ToString(), schemeGUID)
                If DR_pollMessage IsNot Nothing Then
                    ' The message row is deleted as soon as it has been read, before its editor
                    ' text is loaded. If the editor row is missing, pollMessageId is set but
                    ' pollMessage stays unassigned, and the message is already gone.
                    SQL2.DELETE_FROM_TABLE(dbTable_PollMessage, DR_pollMessage("GUID"))
                    pollMessageId = DR_pollMessage("PollMessageID")

                    Dim dbTable_messages As String = AutoprovDB.GetTableName(dbTables.ninja_messages_editor)
                    Dim DR_message As DataRow = SQL2.SELECT_ROW_FROM_TABLE(dbTable_messages, DR_pollMessage("MessageEditorGUID"), "GUID", "")
                    If DR_message IsNot Nothing Then
                        Dim content As String = DR_message("Message")
                        ' The text is Base64 encoded with Unicode coding, so whatever characters
                        ' or markup it holds sit inside the element as plain Base64.
                        content = HelpersObnorelPublic.Common.Base64Encode(content, HelpersObnorelPublic.Common.Base64Coding.Unicode)

                        ' Position is stored as a number and written out as the name of the
                        ' matching MessagePosition member.
                        Dim pos As String = System.Enum.GetName(GetType(AutoprovConsts.Intern.MessagePosition), DR_message("Position"))

                        Dim xmlResult As New StringBuilder()
                        xmlResult.Append("<Message")
                        xmlResult.AppendFormat(" Width=""{0}""", DR_message("Width"))
                        xmlResult.AppendFormat(" Height=""{0}""", DR_message("Height"))
                        xmlResult.AppendFormat(" Modal=""{0}""", DR_message("Modal"))
                        xmlResult.AppendFormat(" FadeInMS=""{0}""", DR_message("FadeInMs"))
                        xmlResult.AppendFormat(" FormBorder=""{0}""", DR_message("FormBorder"))
                        xmlResult.AppendFormat(" Position=""{0}""", pos)
                        xmlResult.AppendFormat(" TopMost=""{0}""", DR_message("TopMost"))
                        xmlResult.AppendFormat(">{0}</Message>", content)

                        pollMessage = xmlResult.ToString()
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Counts poll rows seen within the last pollTimer+1 seconds. It can optionally exclude one
        ''' LICID and limit the count to one scheme; the "1=1" seed lets every optional filter start
        ''' with AND. With pollTimer 60, the cutoff is now minus 61 seconds, formatted for the
        ''' current database type.
        ''' </summary>
        Public Shared Function __OLD__getActivePolls(pollTimer As Integer, schemeGUID As String, licID As String) As Integer
            Dim condition As New StringBuilder()

            condition.Append(" 1=1")
            If licID > "" Then
                condition.AppendFormat(" AND LICID<>'{0}'", licID)
            End If
            If schemeGUID > "" Then
                condition.AppendFormat(" AND SchemeGUID='{0}'", schemeGUID)
            End If
            Select Case SQL2.GetDbType()
                Case SQL2.dbTypes.MySql
                    condition.AppendFormat(" AND PollDate>'{0}'", HelpersObnorelPublic.Common.MySqlDate(Now().AddSeconds(0 - pollTimer - 1), True))
                Case SQL2.dbTypes.OleDb
                    condition.AppendFormat(" AND PollDate>#{0}#", HelpersObnorelPublic.Common.OleDbDate(Now().AddSeconds(0 - pollTimer - 1), True))
                Case SQL2.dbTypes.sqLite
                    condition.AppendFormat(" AND PollDate>{0}", HelpersObnorelPublic.Common.SQLiteDate(Now().AddSeconds(0 - pollTimer - 1)))
            End Select

            Dim dbTable_polls As String = AutoprovDB.GetTableName(dbTables.ninja_polls)

            Return SQL2.SELECT_COUNT_FROM_TABLE(dbTable_polls, condition.ToString())
        End Function

        ''' <summary>
        ''' Counts recent poll rows across all active, undeleted schemes. The window uses DATE_ADD
        ''' and NOW inside the SQL, so it is measured on the database clock and spans exactly
        ''' pollTimer seconds, without the extra second that the other counters add.
        ''' </summary>
        Public Shared Function GetActivePollsAllSchemes(pollTimer As Integer) As Integer
            Dim dbTable_polls As String = AutoprovDB.GetTableName(dbTables.ninja_polls)

            Dim conditions As New ArrayList()

            conditions.Add("SchemeGUID IN (SELECT GUID FROM ninja_schemes WHERE Deleted=0 AND active=1)")
            conditions.Add(String.Format("PollDate>DATE_ADD(NOW(), INTERVAL -{0} SECOND)", pollTimer))

            Dim sqlCondition As String = HelpersObnorelPublic.Common.ArrayToString(conditions, " AND ")

            Return SQL2.SELECT_COUNT_FROM_TABLE(dbTable_polls, sqlCondition)
        End Function

        Public Shared Function GetActivePollsScheme(pollTimer As Integer, schemeGUID As String) As Integer
            Dim dbTable_polls As String = AutoprovDB.GetTableName(dbTables.ninja_polls)

            Dim conditions As New ArrayList()

            conditions.Add("SchemeGUID=@p0")
            conditions.Add(String.Format("PollDate>DATE_ADD(NOW(), INTERVAL -{0} SECOND)", pollTimer))

            Dim sqlCondition As String = HelpersObnorelPublic.Common.ArrayToString(conditions, " AND ")

            Return SQL2.SELECT_COUNT_FROM_TABLE(dbTable_polls, sqlCondition, schemeGUID)
        End Function

        ''' <summary>
        ''' Gets per-scheme poll counts in a single grouped query, with the cutoff taken from the
        ''' application clock minus pollTimer+1 seconds. DataTableToList converts the rows into
        ''' poll_requests_counter items; a scheme with no recent polls has no row and therefore no
        ''' item.
        ''' </summary>
        Private Shared Function GetActivePolls(pollTimer As Integer, schemeGUIDs As ArrayList) As List(Of AutoprovLibs.v2.Structures.DB.poll_requests_counter)
            Dim dbTable_polls As String = AutoprovDB.GetTableName(dbTables.ninja_polls)

            Dim sql As New StringBuilder()

            Dim Q_limit As DateTime = Now().AddSeconds(0 - pollTimer - 1)

            sql.Append("SELECT SchemeGUID, COUNT(*) AS PollCount")
            sql.AppendFormat(" FROM {0}", dbTable_polls)
            sql.AppendFormat(" WHERE PollDate>'{0}'", HelpersObnorelPublic.Common.MySqlDate(Q_limit, True))
            sql.AppendFormat(" AND SchemeGUID IN ({0})", HelpersObnorelPublic.Common.ArrayToString(schemeGUIDs, ",", "'", "'"))
            sql.Append(" GROUP BY SchemeGUID")

            Dim DT_polls As DataTable = SQL2.GetDataTable(sql)
            Return HelpersObnorelPublic.Data.DataTableToList(Of AutoprovLibs.v2.Structures.DB.poll_requests_counter)(DT_polls)
        End Function

        ''' <summary>
        ''' Returns a predicate that keeps rows whose date column still lies in the future. The
        ''' current time is written as a literal for the active database: quoted for MySql,
        ''' #-delimited for OleDb, and bare for SQLite.
        ''' </summary>
        Private Shared Function FieldDateLimit(fieldName As String) As String
            Dim result As String = ""

            Select Case SQL2.GetDbType()
                Case SQL2.dbTypes.MySql
                    result = String.Format("{0}>'{1}'", fieldName, HelpersObnorelPublic.Common.MySqlDate(Now(), True))
                Case SQL2.dbTypes.OleDb
                    result = String.Format("{0}>#{1}#", fieldName, HelpersObnorelPublic.Common.OleDbDate(Now(), True))
                Case SQL2.dbTypes.sqLite
                    result = String.Format("{0}>{1}", fieldName, HelpersObnorelPublic.Common.SQLiteDate(Now()))
            End Select

            Return result
        End Function

        ''' <summary>
        ''' Handles an account-level poll. It resolves the effective pollIndex through scheme, group
        ''' and account, then checks for pending actions. Only when an action was found does it also
        ''' deliver one message. It returns whether an action was found.
        ''' </summary>
        Private Shared Function GetAccountPoll(schemeGUID As String, accountGUID As String, _
                                               ByRef pollIndex As Polls, ByRef pollActionId As String, ByRef pollMessage As String, ByRef pollMessageId As String) As Boolean
            Dim dbTableSchemes As String = AutoprovDB.GetTableName(dbTables.ninja_schemes)
            Dim dbTableGroups As String = AutoprovDB.GetTableName(dbTables.ninja_groups)
            Dim dbTableAccounts As String = AutoprovDB.GetTableName(dbTables.ninja_accounts)
            Dim dbTable_PollAction As String = AutoprovDB.GetTableName(dbTables.ninja_poll_action)
            Dim dbTable_PollMessage As String = AutoprovDB.GetTableName(dbTables.ninja_poll_message)
            Dim dbTable_messages As String = AutoprovDB.GetTableName(dbTables.ninja_messages_editor)

            Dim result As Boolean = False
            Dim pollExists As Boolean = False

            Dim sql As New StringBuilder()
            Dim DR_accountPolls As DataRow

            sql.Append("SELECT")
            sql.Append(" sch.priorPoll AS priorPollScheme, sch.pollIndex AS pollIndexScheme,")
            sql.Append(" gro.priorPoll AS priorPollGroup, gro.pollIndex AS pollIndexGroup,")
            sql.Append(" acc.pollIndex AS pollIndexAccount")
            sql.AppendFormat(" FROM {0} AS sch, {1} AS gro, {2} AS acc", dbTableSchemes, dbTableGroups, dbTableAccounts)
            sql.Append(" WHERE acc.GUID=@p0")
            sql.Append(" AND acc.GroupGUID=gro.GUID")
            sql.Append(" AND gro.SchemeGUID=sch.GUID")
            sql.Append(" AND sch.Deleted=0")
            sql.Append(" AND sch.active=1")
            sql.Append(" AND gro.Deleted=0")
            sql.Append(" AND gro.active=1")
            sql.Append(" AND acc.Deleted=0")
            sql.Append(" AND acc.active=1")

            DR_accountPolls = SQL2.GetDataRow(sql.ToString(), accountGUID)
            ' If the account, its group or its scheme is inactive or deleted, no row comes back
            ' and pollIndex keeps the value it came in with.
            If DR_accountPolls IsNot Nothing Then
                Dim priorPollScheme As Boolean = DR_accountPolls("priorPollScheme")
                Dim pollIndexScheme As Integer = DR_accountPolls("pollIndexScheme")
                Dim priorPollGroup As Boolean = DR_accountPolls("priorPollGroup")
                Dim pollIndexGroup As Integer = DR_accountPolls("pollIndexGroup")
                Dim pollIndexAccount As Integer = DR_accountPolls("pollIndexAccount")

                ' Works out precedence between the three levels. The account value is used unless
                ' it is ConnectionError or the group has priorPoll; the result is then replaced by
                ' the scheme value if it is still ConnectionError or the scheme has priorPoll.
                ' Example: account ConnectionError, group 5 and scheme 7, neither with priority,
                ' gives 5; if the scheme has priorPoll set, the result is 7 whatever the others
                ' hold.
                pollIndex = pollIndexAccount
                If pollIndex = Polls.ConnectionError Or priorPollGroup Then
                    pollIndex = pollIndexGroup
                End If
                If pollIndex = Polls.ConnectionError Or priorPollScheme Then
                    pollIndex = pollIndexScheme
                End If
            End If

            ' Builds the same future-date predicate that FieldDateLimit produces, here written
            ' inline.
            sql = New StringBuilder()
            sql.Append("AccountGUID=@p0")
            Select Case SQL2.GetDbType()
                Case SQL2.dbTypes.MySql
                    sql.AppendFormat(" AND PollDateLimit>'{0}'", HelpersObnorelPublic.Common.MySqlDate(Now(), True))
                Case SQL2.dbTypes.OleDb
                    sql.AppendFormat(" AND PollDateLimit>#{0}#", HelpersObnorelPublic.Common.OleDbDate(Now(), True))
                Case SQL2.dbTypes.sqLite
                    sql.AppendFormat(" AND PollDateLimit>{0}", HelpersObnorelPublic.Common.SQLiteDate(Now()))
            End Select

            ' Any unexpired action for the account switches the result to Action_pollData. The id
            ' handed back is a fresh random six-character numeric string, not the stored
            ' PollActionID. All action rows of the account are then deleted, expired ones
            ' included, so the action is reported only once.
            If SQL2.SELECT_COUNT_FROM_TABLE(dbTable_PollAction, sql.ToString(), accountGUID) > 0 Then
                pollExists = True
                pollIndex = Polls.Action_pollData
                pollActionId = HelpersObnorelPublic.Common.GetRandomString(6, HelpersObnorelPublic.Enums.RamdomType.NUMERIC)
                SQL2.DELETE_FROM_TABLE(dbTable_PollAction, accountGUID, "AccountGUID")
            End If

            ' Messages are delivered only on a poll that also consumed an action; otherwise
            ' pending messages stay queued.
            If pollExists Then
                Dim sqlMessage As New StringBuilder()

                sqlMessage.AppendFormat("SELECT * FROM {0}", dbTable_PollMessage)
                sqlMessage.Append(" WHERE AccountGUID=@p0")
                Select Case SQL2.GetDbType()
                    Case SQL2.dbTypes.MySql
                        sqlMessage.AppendFormat(" AND MessageDateLimit>'{0}'", HelpersObnorelPublic.Common.MySqlDate(Now(), True))
                    Case SQL2.dbTypes.OleDb
                        sqlMessage.AppendFormat(" AND MessageDateLimit>#{0}#", HelpersObnorelPublic.Common.OleDbDate(Now(), True))
                    Case SQL2.dbTypes.sqLite
                        sqlMessage.AppendFormat(" AND MessageDateLimit>{0}", HelpersObnorelPublic.Common.SQLiteDate(Now()))
                End Select
                sqlMessage.Append(" ORDER BY CreatedDate ASC")
                sqlMessage.Append(" LIMIT 1")

                ' Takes the oldest unexpired message for the account and deletes it once read. The
                ' id returned to the client is again random rather than the stored PollMessageID.
                Dim DR_pollMessage As DataRow = SQL2.GetDataRow(sqlMessage.ToString(), accountGUID)
                If DR_pollMessage IsNot Nothing Then
                    SQL2.DELETE_FROM_TABLE(dbTable_PollMessage, DR_pollMessage("GUID"))
                    pollMessageId = HelpersObnorelPublic.Common.GetRandomString(6, HelpersObnorelPublic.Enums.RamdomType.NUMERIC)

                    Dim DR_message As DataRow = SQL2.SELECT_ROW_FROM_TABLE(dbTable_messages, DR_pollMessage("MessageEditorGUID"), "GUID", "")
                    If DR_message IsNot Nothing Then
                        Dim content As String = DR_message("Message")
                        content = HelpersObnorelPublic.Common.Base64Encode(content, HelpersObnorelPublic.Common.Base64Coding.Unicode)

                        Dim pos As String = System.Enum.GetName(GetType(AutoprovConsts.Intern.MessagePosition), DR_message("Position"))

                        Dim xmlResult As New StringBuilder()
                        xmlResult.Append("<Message")
                        xmlResult.AppendFormat(" Width=""{0}""", DR_message("Width"))
                        xmlResult.AppendFormat(" Height=""{0}""", DR_message("Height"))
                        xmlResult.AppendFormat(" Modal=""{0}""", DR_message("Modal"))
                        xmlResult.AppendFormat(" FadeInMS=""{0}""", DR_message("FadeInMs"))
                        xmlResult.AppendFormat(" FormBorder=""{0}""", DR_message("FormBorder"))
                        xmlResult.AppendFormat(" Position=""{0}""", pos)
                        xmlResult.AppendFormat(" TopMost=""{0}""", DR_message("TopMost"))
                        xmlResult.AppendFormat(">{0}</Message>", content)

                        pollMessage = xmlResult.ToString()
                    End If
                End If
            End If

            Return pollExists
        End Function

        Public Shared Function GetACSServer(schemeGUID As String) As String
            Dim dbTable_schemes As String = AutoprovDB.GetTableName(dbTables.ninja_schemes)

            Dim condition As String = "GUID=@p0 AND ACSActive=1"

            Return SQL2.SELECT_SCALAR_FROM_TABLE(dbTable_schemes, "ACSServer", condition, GetType(String), schemeGUID)
        End Function

    End Class
End Class
