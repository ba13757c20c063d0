' A phone fetches its provisioning key from AutoprovKeyPage.aspx.
Public Class KeyPageTests

    ''' <summary>
    ''' Template entries are separated by "|" and end up in the key file; its SkipList entry comes
    ''' out as the first entry of the response.
    ''' </summary>
    Private ReadOnly template As String = NewTemplate("\T\X=1|\A\B=tpl|\SkipList=\T\X=NEVER")

    ''' <summary>
    ''' Each test starts from exactly one active configuration row pointing at the template, with
    ''' download name key.apr and UseCryptedParams 0, so the key body is plain text that Entries can
    ''' split.
    ''' </summary>
    Public Sub New()
        Exec("DELETE FROM ninja_configuration")
        Exec("INSERT INTO ninja_configuration (GUID, active, Deleted, AprTemplatePath, DownloadFileName, UseCryptedParams) VALUES (?, 1, 0, ?, 'key.apr', 0)", NewId(), template)
    End Sub

    Private Shared Function Entries(r As Reply) As String()
        Return r.Body.Split("|"c)
    End Function

    <Fact>
    Public Sub KeyFileHoldsTemplateSchemeAndRequestParameters()
        Dim scheme = NewScheme("\A\B=scheme")
        Dim lic = NewId()
        Dim r = GetPage($"AutoprovKeyPage.aspx?id={scheme}&lic={lic}&lcid=1031&user=u1&display=Anna&password=pw")

        ' The key is sent as an attachment named after DownloadFileName.
        Assert.Contains("attachment; filename=key.apr", r.Headers("Content-Disposition"))
        Dim e = Entries(r)
        Assert.Equal("\SkipList=\T\X=NEVER", e(0))
        For Each expected In {"\A\B=scheme", "\T\X=1", "\Accounts\Account_0\DisplayName=Anna", "\Accounts\Account_0\Username=u1",
                              "\Accounts\Account_0\Password=pw", "\System\IsDemoVersion=1", "\License\Wizard2\Enabled=0"}
            Assert.Contains(expected, e)
        Next
        ' Substring(41) drops the 41-character "\AutoProvisioning\KeepAlivePollFetchURLs=" prefix;
        ' the URLs are separated by "::".
        Dim urls = e.First(Function(x) x.StartsWith("\AutoProvisioning\KeepAlivePollFetchURLs=")).Substring(41).Split({"::"}, StringSplitOptions.None)
        Dim query = $"?lic={lic}&lcid=1031&sch={scheme}&acc=&aid=---ActivationID---"
        ' Six poll.aspx URLs followed by six poll2.aspx URLs, each carrying the licence, lcid,
        ' scheme, an empty acc and the literal text ---ActivationID---.
        Assert.Equal(Enumerable.Repeat("poll.aspx" & query, 6).Concat(Enumerable.Repeat("poll2.aspx" & query, 6)), urls)
        ' Each key request writes one log row holding the scheme, the licence and the display
        ' name.
        Assert.Equal(1, Rows("SELECT * FROM ninja_logs WHERE schemeGUID=? AND reqLIC=? AND reqDisplayName='Anna'", scheme, lic).Rows.Count)
    End Sub

    <Fact>
    Public Sub SchemeIsFoundByAPhoneIdWithAnApostrophe()
        Dim scheme = NewScheme("\A\B=named")
        Dim phoneId = "Anna's-phone-" & scheme
        Exec("UPDATE ninja_schemes SET phoneId=? WHERE GUID=?", phoneId, scheme)
        ' The id is URL-encoded and matched against phoneId, so an id containing an apostrophe
        ' still finds its scheme.
        Assert.Contains("\A\B=named", Entries(GetPage($"AutoprovKeyPage.aspx?id={Uri.EscapeDataString(phoneId)}&lic={NewId()}&lcid=1033")))
    End Sub

    <Fact>
    Public Sub EchoShowsTheParameterListing()
        Dim scheme = NewScheme("\A\B=scheme")
        ' echo=1 returns an HTML listing with <br> separators instead of a download.
        Dim r = GetPage($"AutoprovKeyPage.aspx?id={scheme}&lic={NewId()}&lcid=1033&echo=1")

        Assert.StartsWith("------------- Phone Parameter -------------<br><br>", r.Body)
        Assert.Contains("<br>\A\B=scheme<br>", r.Body)
        Assert.False(r.Headers.ContainsKey("Content-Disposition"))
    End Sub

    <Fact>
    Public Sub ErrorsAnswerTheSystemMessageOfTheirType()
        ' messageType: 0 invalidLicense1, 1 invalidNumber, 2 invalidKey, 4 schemeExpired
        Exec("DELETE FROM ninja_params WHERE paramsType=2")
        Exec("INSERT INTO ninja_params (GUID, paramsType, messageType, params, active, Deleted) VALUES (?, 2, 0, ?, 1, 0)", NewId(), "\Msg\Text=licence")
        ' With only the type-0 message present, a request with no lic gets the licence message.
        Assert.Contains("\Msg\Text=licence", Entries(GetPage("AutoprovKeyPage.aspx?id=x&lcid=1033")))

        For Each type In {1, 2, 4}
            Exec("INSERT INTO ninja_params (GUID, paramsType, messageType, params, active, Deleted) VALUES (?, 2, ?, ?, 1, 0)", NewId(), type, "\Msg\Text=type" & type)
        Next
        ' Scheme created with a past date, which the page treats as expired.
        Dim expired = NewScheme("\A\B=scheme", "2001-01-01")
        ' Once every type exists, the same request gets type 1 instead. A lic with no id, or with
        ' an unknown id, gets type 2, and the expired scheme gets type 4.
        Assert.Contains("\Msg\Text=type1", Entries(GetPage("AutoprovKeyPage.aspx?id=x&lcid=1033")))
        Assert.Contains("\Msg\Text=type2", Entries(GetPage("AutoprovKeyPage.aspx?lic=p1&lcid=1033")))
        Assert.Contains("\Msg\Text=type2", Entries(GetPage($"AutoprovKeyPage.aspx?id={NewId()}&lic=p1&lcid=1033")))
        Assert.Contains("\Msg\Text=type4", Entries(GetPage($"AutoprovKeyPage.aspx?id={expired}&lic=p1&lcid=1033")))
        ' Removes the message rows so other tests start without them.
        Exec("DELETE FROM ninja_params WHERE paramsType=2")
    End Sub

    <Fact>
    Public Sub StoredCredentialsOfTheAccountReplaceTheRequests()
        ' The scheme holds empty Account_1 entries, which are filled from the stored credentials.
        Dim scheme = NewScheme("\A\B=scheme|\Accounts\Account_1\DisplayName=|\Accounts\Account_1\Username=")
        Dim account = NewId()
        Exec("INSERT INTO ninja_accounts (GUID, SchemeGUID, GroupGUID, IntUsername, IntPassword, active, Deleted) VALUES (?, ?, '', 'iu', 'ip', 1, 0)", account, scheme)
        Exec("INSERT INTO ninja_accountcredentials (AccountGUID, CredentialsIndex, DisplayName, Username, AuthUsername, Password) VALUES (?, 0, 'Stored', 'su', 'sa', 'sp'), (?, 1, 'Second', 's2', '', '')", account, account)

        ' intusername and intpassword match the account's IntUsername and IntPassword. That
        ' selects the account, and its stored credentials replace the display name and user given
        ' in the request.
        Dim e = Entries(GetPage($"AutoprovKeyPage.aspx?id={scheme}&lic={NewId()}&lcid=1033&display=Anna&user=u1&intusername=iu&intpassword=ip"))

        For Each expected In {"\Accounts\Account_0\DisplayName=Stored", "\Accounts\Account_0\Username=su", "\Accounts\Account_0\AuthUsername=sa",
                              "\Accounts\Account_0\Password=sp", "\Accounts\Account_1\DisplayName=Second", "\Accounts\Account_1\Username=s2"}
            Assert.Contains(expected, e)
        Next
        ' The matched account's GUID appears as the acc value in the poll URLs.
        Assert.Contains($"&acc={account}&", e.First(Function(x) x.StartsWith("\AutoProvisioning\KeepAlivePollFetchURLs=")))
    End Sub

End Class
