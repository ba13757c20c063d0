''' <summary>
''' Tests the webphoneapi.aspx endpoints by seeding web_phone_api_users rows with Exec, requesting a
''' page with GetPage, and checking either the response or the settings XML read back with Rows.
''' Each test uses fresh GUIDs from NewId.
''' </summary>
Public Class WebPhoneTests
    <Fact>
    Public Sub GetSettingsAnswersTheUserByCredentials()
        Dim id = NewId()
        Exec("INSERT INTO web_phone_api_users (GUID, isActive, username, password, settings) VALUES (?, 1, ?, 'pw', '<root><a>1</a></root>')", id, "u" & id)
        Dim r = GetPage("webphoneapi.aspx?type=get_settings&u=u" & id & "&p=pw")
        ' The row's isActive value of 1 must come back as JSON true, and the settings XML must
        ' come back unchanged as a string.
        Assert.Equal("{""GUID"":""" & id & """,""isActive"":true,""settings"":""<root><a>1</a></root>""}", r.Body)
    End Sub

    <Fact>
    Public Sub SaveSettingsAudioMergesTheAudioNodes()
        Dim id = NewId()
        Exec("INSERT INTO web_phone_api_users (GUID, isActive, settings) VALUES (?, 1, ?)", id,
             "<root><sip><System><InputAudioDeviceName>Old</InputAudioDeviceName><Other>keep</Other></System></sip></root>")
        Dim newXml = "<root><sip><System><InputAudioDeviceName>Mic</InputAudioDeviceName><OutputAudioDeviceName>Spk</OutputAudioDeviceName><Other>drop</Other></System></sip></root>"
        ' The XML is escaped so that its angle brackets and slashes survive the query string.
        Dim url = "webphoneapi.aspx?type=save_settings_audio&guid=" & id & "&settings=" & Uri.EscapeDataString(newXml)
        Dim r = GetPage(url & "&retObj=cfg")
        ' With retObj=cfg, the JSON is wrapped in a JavaScript variable assignment.
        Assert.Equal("var cfg = {""saved"":true};", r.Body)
        Assert.StartsWith("text/javascript", r.Headers("Content-Type"))
        Dim sys = XDocument.Parse(Rows("SELECT settings FROM web_phone_api_users WHERE GUID=?", id).Rows(0)(0)).Root.<sip>.<System>.Single()
        ' Worked case: the stored Old becomes Mic, Other keeps "keep" rather than the posted
        ' "drop", and Spk is appended. Only the audio device nodes are merged.
        Assert.Equal({"Mic", "keep", "Spk"}, sys.Elements().Select(Function(e) e.Value).ToArray())
        ' A hyphen cannot appear in a JavaScript variable name, so this request must answer 400.
        Assert.Equal(400, GetPage(url & "&retObj=a-b").Status)
    End Sub

    <Fact>
    Public Sub SaveSettingsAudioStoresThemWhereNoneOrNoSystemNodeIsStored()
        Dim empty = NewId(), noSystem = NewId()
        Exec("INSERT INTO web_phone_api_users (GUID, isActive, settings) VALUES (?, 1, ''), (?, 1, '<root><sip><Other>keep</Other></sip></root>')", empty, noSystem)
        Dim newXml = Uri.EscapeDataString("<root><sip><System><InputAudioDeviceName>Mic</InputAudioDeviceName></System></sip></root>")
        For Each id In {empty, noSystem}
            Assert.Equal("var cfg = {""saved"":true};", GetPage("webphoneapi.aspx?type=save_settings_audio&guid=" & id & "&settings=" & newXml & "&retObj=cfg").Body)
        Next
        Dim stored = Function(id As String) XDocument.Parse(Rows("SELECT settings FROM web_phone_api_users WHERE GUID=?", id).Rows(0)(0)).Root.<sip>.Single()
        Assert.Equal("Mic", stored(empty).<System>.<InputAudioDeviceName>.Value)
        ' Leaf values come in document order: the existing Other stays first and the new System
        ' node is added after it.
        Assert.Equal({"keep", "Mic"}, stored(noSystem).Descendants().Where(Function(e) Not e.HasElements).Select(Function(e) e.Value).ToArray())
    End Sub
End Class
