' The licence page's handlers (license_*.ashx), through their URLs.
Public Class LicenseHandlerTests
    ''' <summary>
    ''' Parameter path whose value names the paid licence template file. Schemes below append a file
    ''' made by NewTemplate and join further parameters with "|".
    ''' </summary>
    Const Xky = "\CompilerValue\License\Wizard\XKYFile="

    <Fact>
    Public Sub RegisterPhoneAnswersTheLicenceFileAndRegistersThePhone()
        Dim sch = NewScheme(Xky & NewTemplate("\Tpl\Value=1"))
        Dim key = NewKey(sch, 1, "555", 1)
        Dim phone = NewId()
        ' The form sends the key with a dash after four characters and the customer number with a
        ' prefix before a dash. The handler must still register, and the file must carry the plain
        ' 555.
        Dim r = Ask("license_register_phone", sch, phone, Form("7107-555", key.Insert(4, "-")))
        Assert.Equal(9003, r.Value(Of Integer)("ResponseStatus"))
        Assert.Equal("ok_LicKeyCanBeRegistered", r.Value(Of String)("ResponseStatusString"))
        Dim file = LicenceFile(r)
        ' Registration answers the paid file: demo flag off, the key as activation id, the default
        ' 1899-12-31 time bomb, and the template's own parameter copied through.
        For Each p In {"\System\IsDemoVersion=0", "\License\ActivationID=" & key, "\License\CustomerNumber=555", "\License\TimeBomb=1899-12-31T00-00-00", "\Tpl\Value=1"}
            Assert.Contains(p, file)
        Next
        ' SoftphoneAPI is encrypted with the request's sessionId, sess, so the test decrypts it
        ' with that same value.
        Assert.Contains("ImportLicense", HelpersAutoprov.HelpersNinjaTools.DecryptString(r.Value(Of String)("SoftphoneAPI"), "sess"))
        ' Status 0 marks a registered phone and 1 an unregistered one, as the register and
        ' unregister tests show.
        Assert.Equal(0, PhoneStatus(key, phone))
        ' Registration also writes a log row for this key and phone with Reason 11.
        Assert.Equal(11, CInt(Rows("SELECT Reason FROM ninja_keys_license_codes_logs WHERE LicenseKey=? AND PhoneId=?", key, phone).Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub UnregisterPhoneAnswersTheDemoFileAndUnregistersThePhone()
        Dim sch = NewScheme(Xky & NewTemplate("\Tpl\Value=1"))
        Dim key = NewKey(sch, 1, "555", 1)
        ' The phone starts registered (status 0), so the unregister call has something to undo.
        Dim phone = NewPhone(key, 0)
        Dim r = Ask("license_unregister_phone", sch, phone, Form("555", key))
        Assert.Equal(9111, r.Value(Of Integer)("ResponseStatus"))
        Dim file = LicenceFile(r)
        ' The answer is still built from the template, but with the demo flag set.
        For Each p In {"\System\IsDemoVersion=1", "\License\ActivationID=" & key, "\License\TimeBomb=1899-12-31T00-00-00", "\Tpl\Value=1"}
            Assert.Contains(p, file)
        Next
        ' Unregistering keeps the phone row and sets its status to 1; PhoneStatus would give -1 if
        ' the row had been deleted.
        Assert.Equal(1, PhoneStatus(key, phone))
    End Sub

    <Fact>
    Public Sub ActivateNewTrialSavesATrialKeyAndRegistersThePhone()
        ' Two templates are named, TrialPeriodXKYFile for the trial and XKYFile for the paid file;
        ' the answer must carry the trial one.
        Dim sch = NewScheme("\CompilerValue\License\Wizard\TrialPeriodXKYFile=" & NewTemplate("\Tpl\Trial=1") & "|" & Xky & NewTemplate("\Tpl\Paid=1"))
        Dim phone = NewId()
        ' No form is sent, so the handler must create its own key for the scheme.
        Dim r = Ask("license_activate_new_trial", sch, phone)
        Assert.Equal(9003, r.Value(Of Integer)("ResponseStatus"))
        ' The new key is found by scheme, since the scheme had no key before the call.
        Dim row = Rows("SELECT * FROM ninja_keys_license_codes WHERE SchemeGUID=?", sch).Rows(0)
        Dim key = CStr(row("LicenseKey"))
        Assert.True(CBool(row("IsTestKey")))
        ' The unlicensed server has TrialDays 0: the trial lasts the seven days' minimum.
        Assert.InRange(CDate(row("ValidUntil")), Now.AddDays(7).AddHours(-1), Now.AddDays(7).AddHours(1))
        Dim file = LicenceFile(r)
        Assert.Contains("\License\ActivationID=" & key, file)
        Assert.Contains("\Tpl\Trial=1", file)
        Assert.Equal(0, PhoneStatus(key, phone))
    End Sub

    <Fact>
    Public Sub GenerateDemoAnswersTheDemoTemplateAndUnregistersThePhone()
        ' Only DemoXKYFile is set, so the demo answer can only come from that template.
        Dim sch = NewScheme("\CompilerValue\License\Wizard\DemoXKYFile=" & NewTemplate("\Tpl\Demo=1"))
        Dim key = NewKey(sch, 1, "555", 1)
        Dim phone = NewPhone(key, 0)
        Dim r = Ask("license_generate_demo", sch, phone, Form("555", key))
        Assert.Equal("SuccessfullyGenerateKeyForDemo", r.Value(Of String)("ResponseStatusString"))
        Dim file = LicenceFile(r)
        Assert.Contains("\Tpl\Demo=1", file)
        Assert.Contains("\License\CustomerNumber=555", file)
        ' Generating a demo keeps the phone row and sets it to unregistered.
        Assert.Equal(1, PhoneStatus(key, phone))
    End Sub

    <Fact>
    Public Sub ResetLiteAnswersTheSitesDemoFileForASchemeWithoutTemplates()
        ' The scheme has no template parameters. The requested brand 33, passed as bid, comes back
        ' as BrandID in the demo file.
        Dim r = Ask("license_reset_lite", NewScheme("\A\B=1"), NewId(), "", 33)
        Assert.Equal(9203, r.Value(Of Integer)("ResponseStatus"))
        Assert.Contains("\System\IsDemoVersion=1", LicenceFile(r))
        Assert.Contains("\Brand\BrandID=33", LicenceFile(r))
    End Sub

    <Fact>
    Public Sub RegisterDalmetroMakesAKeyOnceAndRegistersThePhone()
        Dim sch = NewScheme(Xky & NewTemplate("\Tpl\Value=1"))
        Dim phone = NewId()
        ' No key exists beforehand; the handler creates one for the scheme and registers the phone
        ' on it.
        Dim r = Ask("license_register_dalmetro", sch, phone)
        Assert.Equal(9003, r.Value(Of Integer)("ResponseStatus"))
        Dim row = Rows("SELECT * FROM ninja_keys_license_codes WHERE SchemeGUID=?", sch).Rows(0)
        Dim key = CStr(row("LicenseKey"))
        ' The generated customer number starts with the fixed prefix the test checks, followed by
        ' an underscore.
        Assert.StartsWith("4160261_", CStr(row("CustomerNumber")))
        Assert.Contains("\License\ActivationID=" & key, LicenceFile(r))
        Assert.Equal(0, PhoneStatus(key, phone))
        ' Asked again, the phone gets its existing key.
        Assert.Equal(9001, Ask("license_register_dalmetro", sch, phone).Value(Of Integer)("ResponseStatus"))
        ' The repeat call creates no second key: the scheme still has exactly one row.
        Assert.Equal(1, Rows("SELECT * FROM ninja_keys_license_codes WHERE SchemeGUID=?", sch).Rows.Count)
    End Sub

    <Fact>
    Public Sub DalmetroGetStatusTellsWhetherThePhoneIsRegistered()
        Dim sch = NewScheme("\A\B=1")
        Dim key = NewKey(sch, 1, "555", 2)
        Dim phone = NewPhone(key, 0)
        ' aid carries the key encrypted with the session value sess and then URL-escaped.
        Dim aid = "&aid=" & Uri.EscapeDataString(HelpersAutoprov.HelpersNinjaTools.EncryptString(key, "sess"))
        Assert.Equal("DalmetroPhoneRegistered", Ask("license_dalmetro_get_status", sch, phone, aid).Value(Of String)("ResponseStatusString"))
        ' A phone that has no row on the key gets 5001 instead of the registered status.
        Assert.Equal(5001, Ask("license_dalmetro_get_status", sch, NewId(), aid).Value(Of Integer)("ResponseStatus"))
    End Sub

    <Fact>
    Public Sub RegisterPhoneKeepsToTheKeysSeats()
        Dim sch = NewScheme(Xky & NewTemplate("\Tpl\Value=1"))
        Dim key = NewKey(sch, 1, "555", 1)
        NewPhone(key, 1) ' an unregistered phone takes no seat
        Dim a = NewId(), b = NewId()
        ' The first call takes the key's single seat (9003). The repeat for the same phone answers
        ' 9001 and takes no new seat. A second phone is refused with 3051 and gets no row.
        Assert.Equal(9003, Ask("license_register_phone", sch, a, Form("555", key)).Value(Of Integer)("ResponseStatus"))
        Assert.Equal(9001, Ask("license_register_phone", sch, a, Form("555", key)).Value(Of Integer)("ResponseStatus"))
        Assert.Equal(3051, Ask("license_register_phone", sch, b, Form("555", key)).Value(Of Integer)("ResponseStatus"))
        Assert.Equal(-1, PhoneStatus(key, b))
        ' A scheme with DontCheckLicenseCount registers past the count.
        Dim sch2 = NewScheme(Xky & NewTemplate("\Tpl\Value=1") & "|\CompilerValue\DontCheckLicenseCount=1")
        ' The key row is re-pointed at sch2, so the key's scheme and the requested scheme stay the
        ' same, as in the earlier calls.
        Exec("UPDATE ninja_keys_license_codes SET SchemeGUID=? WHERE LicenseKey=?", sch2, key)
        Assert.Equal(9003, Ask("license_register_phone", sch2, b, Form("555", key)).Value(Of Integer)("ResponseStatus"))
        Assert.Equal(0, PhoneStatus(key, b))
    End Sub

    <Fact>
    Public Sub RegisterPhoneRefusesWrongCustomerNumbersAndBrands()
        ' A brand scheme for brand 150 that also lists 160 and 170 as alternative brands. IsBrand
        ' is set afterwards because NewScheme does not write it.
        Dim sch = NewScheme(Xky & NewTemplate("\Tpl\Value=1") & "|\Brand\BrandID=150|\CompilerValue\License\Wizard\AlternativeBrandIDs=160;170")
        Exec("UPDATE ninja_schemes SET IsBrand=1 WHERE GUID=?", sch)
        ' Both keys sit on random schemes: one of brand 180, which is outside the list, and one of
        ' the alternative brand 170.
        Dim other = NewKey(NewId(), 180, "555", 1)
        Dim alt = NewKey(NewId(), 170, "555", 1)
        ' Customer number 556 against a 555 key is refused. The text is English because lcid
        ' defaults to 1033.
        Dim r = Ask("license_register_phone", sch, NewId(), Form("556", alt))
        Assert.Equal("WrongCustomerNumber", r.Value(Of String)("ResponseStatusString"))
        Assert.Equal("The customer number does not match the license key.", r.Value(Of String)("Error"))
        ' Brand 180 is refused with 2025, while the alternative brand 170 gets 9005 instead of the
        ' plain success code.
        Assert.Equal(2025, Ask("license_register_phone", sch, NewId(), Form("555", other)).Value(Of Integer)("ResponseStatus"))
        Assert.Equal(9005, Ask("license_register_phone", sch, NewId(), Form("555", alt)).Value(Of Integer)("ResponseStatus"))
        ' The texts follow the request's language.
        r = Ask("license_register_phone", sch, NewId(), Form("555", "NOSUCHKEY"), 1, 1031)
        Assert.Equal(2277, r.Value(Of Integer)("ResponseStatus"))
        Assert.Equal("Der Lizenzschlüssel ist ungültig.", r.Value(Of String)("Error"))
    End Sub

    <Fact>
    Public Sub ActivateNewTrialRefusesBrandPhonesAndRemovesAKeyWithoutFile()
        Dim brandKey = NewKey(NewId(), 150, "555", 1)
        Dim phone = NewPhone(brandKey, 0)
        Dim sch = NewScheme("\A\B=1")
        ' A phone already registered on a brand-150 key is refused a trial with 2313.
        Assert.Equal(2313, Ask("license_activate_new_trial", sch, phone).Value(Of Integer)("ResponseStatus"))
        ' No template: the trial key is saved, then removed again.
        Dim r = Ask("license_activate_new_trial", sch, NewId())
        ' 2281 comes with the text for an empty template path, and the scheme ends up with no key
        ' rows.
        Assert.Equal(2281, r.Value(Of Integer)("ResponseStatus"))
        Assert.Equal("APR template path is empty", r.Value(Of String)("Error"))
        Assert.Equal(0, Rows("SELECT * FROM ninja_keys_license_codes WHERE SchemeGUID=?", sch).Rows.Count)
    End Sub

    <Fact>
    Public Sub RegisterPhoneReadsTheCloudForm()
        Dim sch = NewScheme(Xky & NewTemplate("\Tpl\Value=1"))
        Dim key = NewKey(sch, 1, "555", 1)
        Dim phone = NewId()
        ' The cloud form packs session, brand, language, scheme, key, customer number and phone
        ' into one semicolon-separated string. It is encrypted with the cloud AES key and sent as
        ' data with requ=ClientSecureLicensePage, in place of the usual id, licid and form_data
        ' parameters.
        Dim data = String.Format("SessionID=sess;BrandID=1;LCID=1033;SchemeGUID={0};LicenseKey={1};CustomerNumber=555;MachineID={2};ParentWindow=1", sch, key, phone)
        Dim r = Parse(GetPage("license_register_phone.ashx?requ=ClientSecureLicensePage&data=" & Uri.EscapeDataString(HelpersAutoprov.HelpersNinjaTools.EncryptString(data, AutoprovLibs.v2017.Cloud.AESCrypto.Key))))
        Assert.Equal(9003, r.Value(Of Integer)("ResponseStatus"))
        Assert.Equal(0, PhoneStatus(key, phone))
    End Sub

    <Fact>
    Public Sub RegisterAndUnregisterAnswerTheXmlLicenceWhenTheSchemeAsksForIt()
        ' XMLLicense=1 makes the LicenseKey field carry XML text instead of a Base64 file. The key
        ' has two seats.
        Dim sch = NewScheme("\CompilerValue\License\ResponseMethod\XMLLicense=1")
        Dim key = NewKey(sch, 1, "555", 2)
        Dim phone = NewId()
        ' The XML reports the key, the registration and the number of registered phones, 1 here.
        Dim xml = Ask("license_register_phone", sch, phone, Form("555", key)).Value(Of String)("LicenseKey")
        For Each p In {"<LicenseKey>" & key & "</LicenseKey>", "<Registered>true</Registered>", "<RegisteredPhones>1</RegisteredPhones>"}
            Assert.Contains(p, xml)
        Next
        Assert.Equal(0, PhoneStatus(key, phone))
        Dim r = Ask("license_unregister_phone", sch, phone, Form("555", key))
        Assert.Equal(9111, r.Value(Of Integer)("ResponseStatus"))
        Assert.Contains("<ActionUnregistrationSuccess>true</ActionUnregistrationSuccess>", r.Value(Of String)("LicenseKey"))
        ' After unregistering, the count drops to 0.
        Assert.Contains("<RegisteredPhones>0</RegisteredPhones>", r.Value(Of String)("LicenseKey"))
        Assert.Equal(1, PhoneStatus(key, phone))
    End Sub

    ' A licence key row (active, no end date) of the scheme.
    Private Function NewKey(sch As String, brand As Integer, cunr As String, seats As Integer) As String
        ' A key is the first 20 hex characters of a new GUID in upper case.
        Dim key = NewId().Substring(0, 20).ToUpper()
        ' LicenseCounter holds the seat count that registration checks against.
        Exec("INSERT INTO ninja_keys_license_codes (GUID, CustomerNumber, SchemeGUID, BrandID, LicenseKey, LicenseCounter, IsActive) VALUES (?, ?, ?, ?, ?, ?, 1)", NewId(), cunr, sch, brand, key, seats)
        Return key
    End Function

    Private Function NewPhone(key As String, status As Integer) As String
        Dim phone = NewId()
        ' Adds a phone row with the given status, so a test can start from a registered or an
        ' unregistered phone.
        Exec("INSERT INTO ninja_keys_license_codes_phoneids (GUID, LicenseKey, PhoneId, PhoneStatus) VALUES (?, ?, ?, ?)", NewId(), key, phone, status)
        Return phone
    End Function

    ' The phone's status on the key; -1 without a row.
    Private Function PhoneStatus(key As String, phone As String) As Integer
        Dim DT = Rows("SELECT PhoneStatus FROM ninja_keys_license_codes_phoneids WHERE LicenseKey=? AND PhoneId=?", key, phone)
        Return If(DT.Rows.Count = 0, -1, DT.Rows(0)(0))
    End Function

    Private Function Form(cunr As String, key As String) As String
        ' The braces are doubled to escape them in String.Format. The JSON is URL-escaped because
        ' it travels in the query string as form_data.
        Return "&form_data=" & Uri.EscapeDataString(String.Format("{{""CustomerNumber"":""{0}"",""LicenseKey"":""{1}""}}", cunr, key))
    End Function

    Private Function Ask(handler As String, sch As String, phone As String, Optional extra As String = "", Optional bid As Integer = 1, Optional lcid As Integer = 1033) As Newtonsoft.Json.Linq.JObject
        ' id is the scheme and licid the phone. sessionId is always sess, the value the tests use
        ' to encrypt aid and decrypt SoftphoneAPI. extra is appended as is, so it must start with
        ' &.
        Return Parse(GetPage(String.Format("{0}.ashx?id={1}&licid={2}&sessionId=sess&bid={3}&lcid={4}&parentWindow=1{5}", handler, sch, phone, bid, lcid, extra)))
    End Function

    Private Function Parse(r As Reply) As Newtonsoft.Json.Linq.JObject
        ' Checking for 200 first makes a server error fail here rather than inside the JSON
        ' parser.
        Assert.Equal(200, r.Status)
        Return Newtonsoft.Json.Linq.JObject.Parse(r.Body)
    End Function

    ' The licence file that LicenseKey carries as Base64.
    Private Function LicenceFile(r As Newtonsoft.Json.Linq.JObject) As String
        ' Only for answers whose LicenseKey is Base64; XML licences are read as plain strings
        ' instead.
        Return Text.Encoding.UTF8.GetString(Convert.FromBase64String(r.Value(Of String)("LicenseKey")))
    End Function
End Class
