''' <summary>
''' Checks the poll pages, which answer an XML Response holding a Command and record the polling
''' phone in ninja_polls and ninja_polls_incoming. Schemes come from NewPollScheme, which writes the
''' active flag, end date, seat limit and phone id that the poll checks read. The tests insert poll
''' actions, accounts, groups and messages straight into the database to steer the command. Failures
''' answer a ConnectionError command with a coded Error element and record nothing.
''' </summary>
Public Class PollTests
    <Fact>
    Public Sub PollRecordsThePhoneAndAnswersTheSchemeCommand()
        Dim sch = NewPollScheme(1), lic = NewId()
        ' Here poll2.aspx is asked, and poll.aspx below; both record the phone.
        Dim r = GetPage("poll2.aspx?lic=" & lic & "&lcid=1031&sch=" & sch & "&acc=&aid=KEY")
        Assert.StartsWith("<?xml", r.Body)
        Dim root = XDocument.Parse(r.Body).Root
        Assert.Equal("Response", root.Name.LocalName)
        Assert.Equal("Message", root.<Command>.@Value)
        ' The time stamp separates the time fields with dashes, not colons.
        Assert.Matches("^\d{4}-\d\d-\d\dT\d\d-\d\d-\d\d$", root.<TimeStamp>.@Value)
        Assert.Equal("message.aspx?type=8&lcid=1031", root.<Message>.@Value)
        Assert.Empty(root.<Errors>)
        ' The requested LCID, 1031, is stored on the poll row.
        Assert.Equal(1031, CInt(Rows("SELECT LCID FROM ninja_polls WHERE LICID=? AND SchemeGUID=?", lic, sch).Rows(0)(0)))
        Assert.Equal(1, Rows("SELECT * FROM ninja_polls_incoming WHERE LICID=? AND SchemeGUID=?", lic, sch).Rows.Count)

        ' A LICID with an apostrophe and spaces is URL-escaped and must be recorded exactly as
        ' given.
        Dim named = "Anna's phone " & NewId()
        GetPage("poll.aspx?lic=" & Uri.EscapeDataString(named) & "&lcid=1033&sch=" & sch)
        Assert.Equal(1, Rows("SELECT * FROM ninja_polls WHERE LICID=? AND SchemeGUID=?", named, sch).Rows.Count)
    End Sub

    <Fact>
    Public Sub PollErrorsAnswerTheirCodeAndRecordNothing()
        ' Each case pairs (scheme, LICID) with the expected "code description". An end date of
        ' 2020-01-01 counts as expired, while the default 1899-12-31 passes in the other tests.
        Dim cases = {
            ({"", NewId()}, "4 EmptySchemeGUID"),
            ({NewPollScheme(1), ""}, "3 EmptyLICID"),
            ({NewId(), NewId()}, "9 NoActiveScheme"),
            ({NewPollScheme(1, active:=0), NewId()}, "9 NoActiveScheme"),
            ({NewPollScheme(1, validUntil:="2020-01-01"), NewId()}, "9 NoActiveScheme")}
        For Each c In cases
            Dim root = XDocument.Parse(GetPage("poll.aspx?lcid=1033&sch=" & c.Item1(0) & "&lic=" & c.Item1(1)).Body).Root
            Assert.Equal("ConnectionError", root.<Command>.@Value)
            Assert.Equal(c.Item2, root.<Errors>.<Error>.@Code & " " & root.<Errors>.<Error>.@Description)
            Assert.Equal(0, Rows("SELECT * FROM ninja_polls WHERE SchemeGUID=?", c.Item1(0)).Rows.Count)
        Next
    End Sub

    <Fact>
    Public Sub SchemeSeatsAreTakenByOtherPhonesWithinThePollTimer()
        Dim sch = NewPollScheme(1, maxLicences:=1), lic = NewId(), other = NewId()
        ' Another phone that polled just now holds the single seat (maxLicences 1).
        Exec("INSERT INTO ninja_polls (LICID, LCID, SchemeGUID, PollDate) VALUES (?, 1033, ?, NOW())", other, sch)
        Dim url = "poll.aspx?lcid=1033&sch=" & sch & "&lic=" & lic
        ' Code 10 refuses the new phone, and the phone is not recorded.
        Assert.Equal("10", XDocument.Parse(GetPage(url).Body).Root.<Errors>.<Error>.@Code)
        Assert.Equal(0, Rows("SELECT * FROM ninja_polls WHERE LICID=?", lic).Rows.Count)

        ' Moving the other poll eleven minutes back puts it outside the window of pollTimer 600,
        ' which frees the seat.
        Exec("UPDATE ninja_polls SET PollDate=NOW() - INTERVAL 11 MINUTE WHERE LICID=?", other)
        Assert.Empty(XDocument.Parse(GetPage(url).Body).Root.<Errors>)
        Assert.Equal(1, Rows("SELECT * FROM ninja_polls WHERE LICID=?", lic).Rows.Count)
    End Sub

    <Fact>
    Public Sub PollActionGivesReloadAndPollMessageItsContent()
        Dim sch = NewPollScheme(1), grp = NewId(), acc = NewId(), editor = NewId()
        Exec("INSERT INTO ninja_groups (GUID, SchemeGUID) VALUES (?, ?)", grp, sch)
        Exec("INSERT INTO ninja_accounts (GUID, SchemeGUID, GroupGUID) VALUES (?, ?, ?)", acc, sch, grp)
        ' This group action expired a minute ago and is ignored, so the plain Message command
        ' comes back.
        Exec("INSERT INTO ninja_poll_action (GUID, SchemeGUID, GroupGUID, PollActionID, PollDateLimit) VALUES (?, ?, ?, 'OLD', NOW() - INTERVAL 1 MINUTE)", NewId(), sch, grp)
        Dim url = "poll.aspx?lcid=1033&lic=" & NewId() & "&sch=" & sch & "&acc=" & acc
        Assert.Equal("Message", XDocument.Parse(GetPage(url).Body).Root.<Command>.@Value)

        ' A current action for the account's group and a current message for the account turn the
        ' command into Reload, carrying both ids.
        Exec("INSERT INTO ninja_poll_action (GUID, SchemeGUID, GroupGUID, PollActionID, PollDateLimit) VALUES (?, ?, ?, 'A7', NOW() + INTERVAL 1 HOUR)", NewId(), sch, grp)
        Exec("INSERT INTO ninja_messages_editor (GUID, Message, Width, Position) VALUES (?, 'Grüße', 300, 2)", editor)
        Exec("INSERT INTO ninja_poll_message (GUID, MessageEditorGUID, SchemeGUID, AccountGUID, PollMessageID, MessageDateLimit) VALUES (?, ?, ?, ?, 'M9', NOW() + INTERVAL 1 HOUR)", NewId(), editor, sch, acc)
        Dim cmd = XDocument.Parse(GetPage(url).Body).Root.<Command>.Single()
        Assert.Equal({"Reload", "A7", "M9"}, {cmd.@Value, cmd.@ActionID, cmd.@MessageID})
        ' Position 2 comes back as TopRight. The message content comes back as the fixed encoded
        ' value shown, not as the stored text.
        Assert.Equal({"300", "TopRight", "R3LDvMOfZQ=="}, {cmd.<Message>.@Width, cmd.<Message>.@Position, cmd.<Message>.Value})
    End Sub

    <Fact>
    Public Sub SchemePolledByItsPhoneIdAnswersAndRecordsUnderItsGUID()
        ' The scheme's phoneId differs from its GUID, and the request names the phoneId.
        Dim phoneId = NewId(), sch = NewPollScheme(1, phoneId:=phoneId), lic = NewId()
        ' An action without a group is answered even though acc is empty.
        Exec("INSERT INTO ninja_poll_action (GUID, SchemeGUID, PollActionID, PollDateLimit) VALUES (?, ?, 'RELOAD-P', NOW() + INTERVAL 1 DAY)", NewId(), sch)
        Dim cmd = XDocument.Parse(GetPage($"poll.aspx?lic={lic}&lcid=1033&sch={phoneId}&acc=&aid=---ActivationID---").Body).Root.<Command>.Single()
        Assert.Equal({"Reload", "RELOAD-P"}, {cmd.@Value, cmd.@ActionID})
        ' The poll is recorded under the scheme's GUID, not under the phoneId used in the request.
        Assert.Equal(1, Rows("SELECT * FROM ninja_polls WHERE LICID=? AND SchemeGUID=?", lic, sch).Rows.Count)
    End Sub
End Class

Public Module PollSite
    Public Function NewPollScheme(pollIndex As Integer, Optional maxLicences As Integer = 0, Optional active As Integer = 1, Optional validUntil As String = "1899-12-31", Optional phoneId As String = Nothing) As String
        Dim id = NewId()
        ' phoneId defaults to the GUID, and pollTimer is fixed at 600.
        Exec("INSERT INTO ninja_schemes (GUID, phoneId, pollIndex, maxLicences, pollTimer, active, ValidUntil) VALUES (?, ?, ?, ?, 600, ?, ?)", id, If(phoneId, id), pollIndex, maxLicences, active, validUntil)
        Return id
    End Function
End Module
