Imports System.Collections.Specialized
Imports System.Configuration
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Xml.Serialization
Imports AutoprovConsts
Imports HelpersAutoprov.Enums
Imports HelpersObnorelPublic

Namespace AutoprovLibs.v1

    Public Class JugglerLicenser
        ''' <summary>The key as stored: without dashes and spaces.</summary>
        Public Shared Function GetClearCode(licenseKey As String) As String
            ' Nothing becomes an empty string. For example, "AB-CD EF" gives "ABCDEF". Only dashes
            ' and spaces are removed, and letter case is kept.
            Return If(licenseKey, "").Replace("-", "").Replace(" ", "")
        End Function
    End Class

    ''' <summary>Licence keys and the phones registered on them (ninja_keys_license_codes, _phoneids, _params).</summary>
    Public Class KeysLicense

        ''' <summary>
        ''' The seed is hashed together with each key body. The same body with a different seed
        ''' therefore gets different check characters.
        ''' </summary>
        Private ReadOnly pSeed As String

        Public Sub New(trialDays As Integer, seed As String, tableCodes As String, tablePhoneIds As String, tableLogs As String)
            pSeed = seed
        End Sub

        ''' <summary>
        ''' 20 characters: T (trial), B (brand) or L, the key date as yyMMdd, nine random characters
        ''' and four check characters from the SHA-256 of the seed and the rest.
        ''' </summary>
        Public Function GenerateLicenseKey(isBrand As Boolean, keyDate As Date, isTrialKey As Boolean) As String
            ' A trial key takes T even when isBrand is set. The body is always 16 characters: one
            ' letter, six date digits and nine random characters.
            Dim body As String = If(isTrialKey, "T", If(isBrand, "B", "L")) & keyDate.ToString("yyMMdd") & Common.GetRandomString(9, Enums.RamdomType.AZ_09)
            Using sha = SHA256.Create()
                ' The hash covers the seed followed by the body. BitConverter gives uppercase hex
                ' pairs joined by dashes, and the dashes are removed. The four check characters
                ' are therefore the first two bytes of the hash, written as hex.
                Dim check As String = BitConverter.ToString(sha.ComputeHash(Encoding.UTF8.GetBytes(pSeed & body))).Replace("-", "")
                Return body & check.Substring(0, 4)
            End Using
        End Function

        Public Class Autoprovisioning

            ''' <summary>
            ''' GetJugglerKey fills this by name from a ninja_keys_license_codes row. The string
            ''' fields start empty, so a key that was not found has LicenseKey "".
            ''' </summary>
            Public Class JugglerKey
                Public LicenseKey As String = ""
                Public CustomerNumber As String = ""
                Public InvoiceNumber As String = ""
                Public SchemeGUID As String = ""
                Public ShopCustomerGUID As String = ""
                Public ShopInvoiceGUID As String = ""
                Public ShopArticleGUID As String = ""
                Public BrandID As Integer
                Public IsActive As Boolean
                Public IsTestKey As Boolean
                Public LicenseDate As Date
                Public ValidUntil As Date
                Public LicenseCounter As Integer
                ''' <summary>
                ''' GetJugglerKey sets this to the loaded LicenseCounter right after the row is
                ''' mapped. It keeps the counter's value as it was read.
                ''' </summary>
                Public LicenseCounterOrig As Integer
                Public Firstname As String = ""
                Public Lastname As String = ""
                Public Company As String = ""
                Public Params As New List(Of v2.libParams.AprParam)
                Public PhoneIDs As New List(Of JugglerKeyPhoneID)

                Public Class JugglerKeyPhoneID
                    Public Property GUID As String
                    Public Property LicenseKey As String
                    Public Property PhoneId As String
                    Public Property PhoneStatus As Integer
                End Class
            End Class

            Public Function GetJugglerKey(licenseKey As String, licid As String, licidLeft As String, previousLicid As String) As JugglerKey
                ' Passing empty scheme and customer arguments turns both SQL filters off. The
                ' lookup then depends on the key alone.
                Return GetJugglerKey(licenseKey, "", "", licid, licidLeft, previousLicid)
            End Function

            ''' <summary>The key with its phones and parameters; an empty key when there is none (of that scheme and customer, when given).</summary>
            Public Function GetJugglerKey(licenseKey As String, schemeGUID As String, customerNumber As String, licid As String, licidLeft As String, previousLicid As String) As JugglerKey
                ' The test @p1='' OR ... makes each filter optional. LicenseKey>'' keeps an empty
                ' argument from matching rows whose key is empty. If several rows match, LIMIT 1
                ' takes one of them.
                Dim R As DataRow = SQL2.QueryRow("SELECT * FROM ninja_keys_license_codes WHERE LicenseKey=@p0 AND LicenseKey>'' AND (@p1='' OR SchemeGUID=@p1) AND (@p2='' OR CustomerNumber=@p2) LIMIT 1",
                                                 If(licenseKey, ""), If(schemeGUID, ""), If(customerNumber, ""))
                ' A new JugglerKey has LicenseKey "". CheckRegisterPhone tests for exactly this
                ' value.
                If R Is Nothing Then Return New JugglerKey()
                Dim key As JugglerKey = Data.DataRowToGeneric(Of JugglerKey)(R)
                key.LicenseCounterOrig = key.LicenseCounter
                ' Phone rows are loaded whatever their status. Counting the active seats is left
                ' to the caller, as CheckRegisterPhone does.
                key.PhoneIDs = Data.DataTableToList(Of JugglerKey.JugglerKeyPhoneID)(SQL2.Query("SELECT * FROM ninja_keys_license_codes_phoneids WHERE LicenseKey=@p0", key.LicenseKey))
                ' Only Name and Value are selected, which are the two properties of AprParam.
                key.Params = Data.DataTableToList(Of v2.libParams.AprParam)(SQL2.Query("SELECT Name, Value FROM ninja_keys_license_codes_params WHERE LicenseKey=@p0", key.LicenseKey))
                Return key
            End Function

            ''' <summary>The customer numbers are the same, spaces and the "7107-" prefix aside.</summary>
            Public Function CustomerNumberMatches(customerNumber As String, keyCustomerNumber As String) As Boolean
                ' Both ' 7107-12345' and '12345' clean to '12345'. Replace removes '7107-'
                ' wherever it appears, not only at the start. Nothing counts as empty, so two
                ' missing numbers match. The comparison ignores case.
                Dim clean = Function(s As String) If(s, "").Replace(" ", "").Replace("7107-", "")
                Return String.Equals(clean(customerNumber), clean(keyCustomerNumber), StringComparison.OrdinalIgnoreCase)
            End Function

            ''' <summary>Whether the phone may register on the key: already registered, a free seat, or why not.</summary>
            Public Function CheckRegisterPhone(customerNumber As String, licenseKey As String, licid As String, licidLeft As String, previousLicid As String, dontCheckLicenseCount As Boolean) As ResponseStatus
                ' The checks run in a fixed order, and the first failure decides the result:
                ' existence, customer number, activity, expiry, phone status, then free seats.
                Dim key As JugglerKey = GetJugglerKey(licenseKey, licid, licidLeft, previousLicid)
                If key.LicenseKey = "" Then Return ResponseStatus.err_LicKeyDoesntExist
                If Not CustomerNumberMatches(customerNumber, key.CustomerNumber) Then Return ResponseStatus.WrongCustomerNumber
                If Not key.IsActive Then Return ResponseStatus.Failure_License_is_not_active
                ' A ValidUntil in year 1899 or earlier means there is no end date; this includes
                ' the unset Date value, whose year is 1. Any other date before today is expired,
                ' and today itself still passes.
                If key.ValidUntil.Year > 1899 AndAlso key.ValidUntil < Today Then Return ResponseStatus.Failure_License_is_expired
                ' A phone that is banned, or already active on this key, is decided here without
                ' counting seats. Every other status falls through to the seat check.
                Select Case HelpersAutoprov.LICID.GetPhoneStatus(key, licid, licidLeft, previousLicid, True)
                    Case PhoneStatus.Banned : Return ResponseStatus.Failure_Phone_banned
                    Case PhoneStatus.Active : Return ResponseStatus.ok_LicKeyIsValid
                End Select
                ' Seats are counted as the active phone rows. With LicenseCounter 3, two active
                ' rows let a third phone register, and three active rows give the maximum-reached
                ' status. dontCheckLicenseCount skips the count entirely.
                If dontCheckLicenseCount OrElse key.PhoneIDs.FindAll(Function(x) x.PhoneStatus = PhoneStatus.Active).Count < key.LicenseCounter Then
                    ' A BrandID from 100 to 599 gives the brand variant of the success status. For
                    ' example, 250 is a brand key and 600 is not.
                    Return If(key.BrandID >= 100 And key.BrandID < 600, ResponseStatus.ok_LicKeyCanBeRegisteredBrand, ResponseStatus.ok_LicKeyCanBeRegistered)
                End If
                Return ResponseStatus.Failure_Max_number_of_licenses_reached
            End Function

            ''' <summary>Registers the phone on the key; the key's phone list follows (the XML answer counts it).</summary>
            Public Function RegPhone(key As JugglerKey, licid As String) As Boolean
                ' Assigning to the function name sets the return value while the next line still
                ' runs. The reload then brings the new or updated row into the key's list.
                RegPhone = RegPhone("", key.LicenseKey, licid, False)
                ' In this overload, licid only selects the key lookup. It does not filter the
                ' reloaded phone rows.
                key.PhoneIDs = GetJugglerKey(key.LicenseKey, licid, "", "").PhoneIDs
            End Function

            ''' <summary>Registers the phone (status 0) on its row (phoneIdGUID, else the key's row of that phone), or on a new row; setInitiated restarts its creation date.</summary>
            Public Function RegPhone(phoneIdGUID As String, licenseKey As String, licid As String, setInitiated As Boolean) As Boolean
                ' If either value is empty, the method returns False without touching the table.
                If licenseKey = "" Or licid = "" Then Return False
                ' SQL precedence reads the WHERE clause as GUID=@p0 OR (@p0='' AND PhoneId=@p2).
                ' With a GUID, that row is found and its PhoneId overwritten. Without one, the
                ' key's rows for this phone are set back to status 0. setInitiated chooses NOW()
                ' over the stored CreatedDate.
                If SQL2.Execute("UPDATE ninja_keys_license_codes_phoneids SET PhoneId=@p2, PhoneStatus=0, CreatedDate=IF(@p3, NOW(), CreatedDate) WHERE LicenseKey=@p1 AND (GUID=@p0 OR @p0='' AND PhoneId=@p2)",
                                If(phoneIdGUID, ""), licenseKey, licid, setInitiated) > 0 Then Return True
                ' When no row matched, a new row is added with a fresh 32-character GUID and
                ' status 0. The result is True when the insert wrote a row.
                Return SQL2.Execute("INSERT INTO ninja_keys_license_codes_phoneids (GUID, LicenseKey, PhoneId, PhoneStatus, CreatedDate) VALUES (@p0, @p1, @p2, 0, NOW())",
                                    Common.NewGUID(32), licenseKey, licid) > 0
            End Function

            Public Function UnregisterPhone(key As JugglerKey, licid As String) As ResponseStatus
                ' This returns the status from the four-argument overload, then reloads the phone
                ' list so the key reflects the change.
                UnregisterPhone = UnregisterPhone(key.LicenseKey, licid, "", "")
                key.PhoneIDs = GetJugglerKey(key.LicenseKey, licid, "", "").PhoneIDs
            End Function

            ''' <summary>Sets the phone's registered row on the key to unregistered (status 1).</summary>
            Public Function UnregisterPhone(licenseKey As String, licid As String, licidLeft As String, previousLicid As String) As ResponseStatus
                ' The result holds the current, left and previous IDs. ElementAtOrDefault gives
                ' Nothing for a position that is absent.
                Dim ids() As String = HelpersAutoprov.LICID.PhoneIDs(licid, licidLeft, previousLicid)
                ' Only rows with status 0 change, so a phone that is already unregistered or
                ' banned stays as it is. Every active row on this key with any of the IDs is set
                ' to 1.
                If SQL2.Execute("UPDATE ninja_keys_license_codes_phoneids SET PhoneStatus=1 WHERE LicenseKey=@p0 AND PhoneStatus=0 AND PhoneId IN (@p1, @p2, @p3)",
                                If(licenseKey, ""), ids.First(), ids.ElementAtOrDefault(1), ids.ElementAtOrDefault(2)) > 0 Then
                    Return ResponseStatus.Deregistration_Succeeded
                End If
                ' This status is also returned when the phone is on the key but not currently
                ' registered.
                Return ResponseStatus.Failure_Phone_ID_and_license_combination_not_found
            End Function

        End Class

    End Class

End Namespace

Namespace AutoprovLibs.v2

    Namespace Enums
        Public Enum LicenseStatus
            Not_found_in_database
            Licence_deactivated
            Phone_registered
            Registration_failed
            Licence_counter_exaust
            Phone_disassociated
        End Enum

        ''' <summary>
        ''' NotLookedUp is 0, the value an unset field has. The remaining members follow from 1, in
        ''' order.
        ''' </summary>
        Public Enum ForceDemoReason
            NotLookedUp = 0
            LicenseDeactivated
            LicenseExpired
            PhoneUnregistered
            PhoneBanned
            LicenseNotFoundInDB
        End Enum
    End Namespace

    ''' <summary>A scheme's parameters, as the licensing code reads them.</summary>
    Public Class libParams

        Public Class AprParam
            Public Property Name As String
            Public Property Value As String
        End Class

        Public Params As New List(Of AprParam)
        ''' <summary>
        ''' BaseParams starts empty, and neither constructor here fills it.
        ''' </summary>
        Public BaseParams As New List(Of AprParam)

        Public Sub New()
        End Sub

        Public Sub New(params As IEnumerable(Of HelpersAutoprov.PhoneParams.AprParam))
            ' Each name and value is copied into a new libParams.AprParam. The resulting list
            ' holds its own objects, not the PhoneParams ones.
            Me.Params = params.Select(Function(p) New AprParam With {.Name = p.Name, .Value = p.Value}).ToList()
        End Sub

        Public Function ParamValueIsTrue(name As String) As Boolean
            ' The name match ignores case, and the first matching entry wins.
            Dim p As AprParam = Params.Find(Function(x) String.Equals(x.Name, name, StringComparison.OrdinalIgnoreCase))
            ' Only "1", or "true" in any case, counts as true. "yes", "True " with a trailing
            ' space and a missing parameter all give False.
            Return p IsNot Nothing AndAlso (p.Value = "1" OrElse String.Equals(p.Value, "true", StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>The base parameters of that version: App_Data\base_params_&lt;version&gt;.apr, when there is one.</summary>
        Public Shared Function ReadBaseParams(version As Integer) As List(Of AprParam)
            ' BaseDirectory is the application folder. Version 3, for example, reads
            ' App_Data\base_params_3.apr.
            Dim file As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "App_Data", String.Format("base_params_{0}.apr", version))
            ' A missing file gives an empty list instead of an error.
            If Not IO.File.Exists(file) Then Return New List(Of AprParam)
            ' The text is parsed by PhoneParams and then copied into libParams.AprParam by the
            ' constructor.
            Return New libParams(HelpersAutoprov.PhoneParams.ParseAprParams(IO.File.ReadAllText(file))).Params
        End Function

    End Class

    ''' <summary>The system config: the XML file that the appSetting CONFIG_DATA_PATH names (relative to the application folder).</summary>
    Public Class Config
        Public Shared Function GetConfig(reload As Boolean, version As Integer) As Structures.Config
            ' An unset setting becomes "", which leaves only the application folder; OpenRead
            ' cannot open that as a file. An absolute path in the setting replaces the base
            ' folder, as Path.Combine does.
            Dim file As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, If(ConfigurationManager.AppSettings("CONFIG_DATA_PATH"), ""))
            ' Every call reads and deserializes the file again. Using closes the reader even
            ' though the method returns from inside the block.
            Using reader = IO.File.OpenRead(file)
                Return CType(New XmlSerializer(GetType(Structures.Config)).Deserialize(reader), Structures.Config)
            End Using
        End Function
    End Class

    Namespace IncomingParams
        ''' <summary>The query of a phone's keep-alive poll; sc=1: lic is encrypted with the server licence's salt key.</summary>
        Public Class Poll
            Public LICID As String
            ''' <summary>
            ''' 1033 is kept when lcid is missing or not numeric.
            ''' </summary>
            Public LCID As Integer = 1033
            Public SchemeGUID As String
            Public AccountGUID As String
            Public LicenseKey As String
            Public IsDemo As Boolean
            Public SecureCrypt As Boolean
            Public SaltKey As String
            Public ACSUsername As String
            Public ACSPassword As String
            Public Profile As Structures.AutoprovProfile

            Public Sub New(query As NameValueCollection, saltKey As String)
                Me.SaltKey = saltKey
                ' Only the exact value "1" sets this flag. It has to be set before lic is read,
                ' because it decides whether lic gets decrypted.
                SecureCrypt = query("sc") = "1"
                LICID = If(query("lic"), "")
                ' Encrypted text can contain "+", which URL decoding turns into a space, so spaces
                ' are turned back into "+" first. The salt key comes from the caller.
                If SecureCrypt Then LICID = HelpersAutoprov.HelpersNinjaTools.DecryptString(LICID.Replace(" ", "+"), saltKey)
                ' IsNumeric accepts forms such as " 12 " that CInt then converts. A number outside
                ' the Integer range makes CInt throw.
                If IsNumeric(query("lcid")) Then LCID = CInt(query("lcid"))
                SchemeGUID = If(query("sch"), "")
                AccountGUID = If(query("acc"), "")
                LicenseKey = If(query("aid"), "")
                IsDemo = query("isdemo") = "1"
                ACSUsername = If(query("acs_username"), "")
                ACSPassword = If(query("acs_password"), "")
                ' A profile is looked up only when a scheme was given. Its GUID then replaces the
                ' query's text. For an unknown scheme, SchemeGUID keeps the query's text and
                ' Profile stays Nothing.
                If SchemeGUID > "" Then Profile = HelpersAutoprov.Profiles.GetProfile(SchemeGUID, True)
                If Profile IsNot Nothing Then SchemeGUID = Profile.Scheme.GUID
            End Sub
        End Class
    End Namespace

    Namespace Structures

        Public Class AutoprovProfile
            Public Scheme As DB.Scheme
            Public AprParams As List(Of HelpersAutoprov.PhoneParams.AprParam)
            Public LibParams As libParams
        End Class

        Public Class BrandParamSalt
            Public SchemeGUID As String
            Public ParamSalt As String

            Public Sub New(schemeGUID As String, paramSalt As String)
                Me.SchemeGUID = schemeGUID
                Me.ParamSalt = paramSalt
            End Sub
        End Class

        Public Class Config
            ''' <summary>
            ''' Services starts as an empty list, so a config without service entries still yields a
            ''' list to loop over.
            ''' </summary>
            Public Services As New List(Of Service)

            Public Class Service
                Public Enum ServiceType
                    ObnorelAdmin
                    LicenseSync
                End Enum

                Public Enabled As Boolean
                Public Type As ServiceType
                ''' <summary>A format: {0} the session ID, {1} the request type.</summary>
                Public URI As String
            End Class
        End Class

        Namespace Sync
            Public Class SyncResult
                Public Errors As New List(Of String)
                Public PhoneIDs As New List(Of AutoprovSharedLibs.Structures.LicenseCodesPhoneID)
            End Class
        End Namespace

        Namespace API_Licensing.ResponseObjects
            Public Class ActivatePreparingLicense
                Public LicenseKey As String
                Public LicenseDate As Date
                Public CustomerNumber As String
                Public SchemeGUID As String
                Public LICID As String
                Public LicenseStatus As Enums.LicenseStatus
                Public LicenseCount As Integer
                Public Registered As Boolean
                Public RegisteredItems As Integer
            End Class
        End Namespace

        Namespace DB

            ''' <summary>A row of ninja_schemes; an empty scheme for Nothing.</summary>
            Public Class Scheme
                Public GUID As String = ""
                Public Description As String = ""
                Public phoneId As String = ""
                Public active As Boolean
                Public isBrand As Boolean
                Public validUntil As Date
                Public pollIndex As Integer
                Public priorPoll As Boolean
                Public pollTimer As Integer
                Public maxLicences As Integer
                Public disablePoll As Boolean
                Public ACSActive As Boolean
                Public ACSServer As String = ""
                Public forceDisplayName As Boolean
                Public forceUsername As Boolean
                Public forceAuthUsername As Boolean
                Public forcePassword As Boolean

                Public Sub New()
                End Sub

                Public Sub New(R As DataRow)
                    ' Nothing leaves every member at its default: empty strings, False, zero and
                    ' the unset Date.
                    If R Is Nothing Then Return
                    For Each C As DataColumn In R.Table.Columns
                        ' Each column is passed by name to Data.SetMember, so the column names
                        ' must match these member names.
                        Data.SetMember(Me, C.ColumnName, R(C))
                    Next
                End Sub
            End Class

            Public Class AccountExtended
                Public GroupGUID As String = ""
                Public SchemePollIndex As Integer
                Public BoolSchemePriorPoll As Boolean
                Public GroupPollIndex As Integer
                Public BoolGroupPriorPoll As Boolean
                Public AccountPollIndex As Integer
            End Class

            Public Class poll_reload
                Public Property PollActionID As String = ""
            End Class

            Public Class poll_message_extended
                Public Property PollMessageID As String = ""
                Public Property Message As String = ""
                Public Property Width As Integer
                Public Property Height As Integer
                Public Property Modal As Boolean
                Public Property FadeInMS As Integer
                Public Property FormBorder As Boolean
                Public Property Position As Integer
                Public Property TopMost As Boolean
            End Class

            Public Class LicenseKeyStatusFromPoll
                Public Property LicenseKey As String = ""
                Public Property IsActive As Boolean
                Public Property ValidUntil As Date
                Public Property LicenseDate As Date
                ''' <summary>
                ''' The default is Unregistered, so a status that is never filled in reads as
                ''' unregistered.
                ''' </summary>
                Public Property PhoneStatus As HelpersAutoprov.Enums.PhoneStatus = HelpersAutoprov.Enums.PhoneStatus.Unregistered
            End Class

            Public Class poll_requests_counter
                Public Property SchemeGUID As String
                Public Property PollCount As Integer
            End Class

        End Namespace

    End Namespace

End Namespace

Namespace AutoprovLibs.v2017.Structures
    Public Class LicenseCheckYoda
        Public SchemeGUID As String
        Public LicenseKey As String
        Public LICID As String
        Public PreviousLICID As String
        Public ValidationDone As Boolean
        Public PhoneStatus As Integer
        Public ValidateStatus As Integer
        Public UnregReason As Integer
        Public StrDecrypted As Boolean
        Public VersionID As String
        Public LocalIP As String
        Public WinUser As String
        Public User As String
    End Class
End Namespace

Namespace AutoprovLibs.v2017.Cloud

    Namespace Enums
        Public Enum RequestType
            ''' <summary>
            ''' NotSet is 0, the value of a field that was never assigned.
            ''' </summary>
            NotSet = 0
            licensing = 1
            ClientSecureLicensePage = 2
        End Enum
    End Namespace

    ''' <summary>The cloud query: requ the request type, data its AES text.</summary>
    Public Class Request
        Public requ As String
        Public Data As String
    End Class

    ''' <summary>The text cipher of HelpersNinjaTools with the cloud's key.</summary>
    Public Class AESCrypto
        ''' <summary>
        ''' Every cloud message shares this one key. The shop keys in AutoprovSharedLibs are instead
        ''' derived per session ID.
        ''' </summary>
        Public Const Key As String = "CLOUD_AES_KEY_PLACEHOLDER"

        Public Class Decryption
            Public Shared Function String2String(text As String) As String
                Return HelpersAutoprov.HelpersNinjaTools.DecryptString(text, Key)
            End Function
        End Class
    End Class

    Namespace IncomingParams
        ''' <summary>The decrypted cloud licensing query ("name=value" pairs).</summary>
        Public Class Licenscing
            ''' <summary>
            ''' The string fields start as "", so ParseRequestData can trim fields that the query
            ''' did not set.
            ''' </summary>
            Public SessionID As String = ""
            Public BrandID As Integer
            Public PartnerID As Integer
            Public LCID As Integer
            Public SchemeGUID As String = ""
            Public LicenseKey As String = ""
            Public CustomerNumber As String = ""
            Public PhoneState As Integer
            Public MachineID As String = ""
            Public PrevMachineID As String = ""
            Public SDKIsInDemoMode As Boolean
            Public SoftwareVersion As String = ""
            Public LocalPCUsername As String = ""
            Public ParentWindow As String = ""
        End Class
    End Namespace

    Namespace Response_Licensing
        ''' <summary>The licence state that the XML licence answer carries.</summary>
        Public Class License
            Public Enum ActionType
                Registration
                Unregistration
                LicenseCount
            End Enum

            Public SessionID As String
            Public MachineID As String
            Public SchemeGUID As String
            Public BrandID As Integer
            Public CustomerNumber As String
            Public LicenseKey As String
            Public InvoiceNumber As String
            Public IsTrial As Boolean
            Public IsActive As Boolean
            Public LicenseDate As Date
            Public ValidUntil As Date
            Public TrialRequestedOn As Date
            ''' <summary>
            ''' SetExpiryDays fills this with the days left, or -1 when there is no end date.
            ''' </summary>
            Public ExpiryDays As Integer
            Public ActionRegistrationSuccess As Boolean
            Public ActionUnregistrationSuccess As Boolean
            Public ActionLicenseCheckSuccess As Boolean
            Public NumberOfLicenses As Integer
            Public RegisteredPhones As Integer
            Public Registered As Boolean
            Public SDKLicensedFunctionality As String
        End Class
    End Namespace

    Public Class Tools

        ''' <summary>Brings a decrypted request to the stored forms: the key as its clear code, IDs trimmed.</summary>
        Public Shared Sub ParseRequestData(data As IncomingParams.Licenscing)
            ' For example, "LAB1-23 CD" becomes "LAB123CD", which is the form that GetJugglerKey
            ' looks up.
            data.LicenseKey = v1.JugglerLicenser.GetClearCode(data.LicenseKey)
            ' Trim relies on these fields not being Nothing; Licenscing starts them as "".
            data.MachineID = data.MachineID.Trim()
            data.PrevMachineID = data.PrevMachineID.Trim()
            data.CustomerNumber = data.CustomerNumber.Trim()
        End Sub

        Public Shared Function InitResponseLicense(request As IncomingParams.Licenscing) As Response_Licensing.License
            ' Only the request's identifying fields are copied. Counts, dates, flags and
            ' ExpiryDays stay at their defaults for later steps to fill.
            Return New Response_Licensing.License With {.SessionID = request.SessionID, .MachineID = request.MachineID, .SchemeGUID = request.SchemeGUID, .BrandID = request.BrandID}
        End Function

        ''' <summary>Days until ValidUntil; -1 for a licence without end (year 1899 or unset).</summary>
        Public Shared Sub SetExpiryDays(license As Response_Licensing.License)
            ' Whole calendar days are counted, because ValidUntil's time is dropped. A licence
            ' ending today gives 0, and one that ended yesterday gives -1.
            license.ExpiryDays = If(license.ValidUntil.Year > 1899, (license.ValidUntil.Date - Today).Days, -1)
        End Sub

        ''' <summary>The SDK functions the scheme grants: its licensed set, or its demo set for a phone without licence.</summary>
        Public Shared Function GetSDKFunctionality(params As v2.libParams, demo As Boolean) As String
            ' The demo flag chooses which of the two full parameter paths is read.
            Dim name As String = If(demo, "\CompilerValue\SDK\DemoFunctionality", "\CompilerValue\SDK\LicensedFunctionality")
            Dim p = params.Params.Find(Function(x) String.Equals(x.Name, name, StringComparison.OrdinalIgnoreCase))
            ' An absent parameter gives an empty string, not Nothing.
            Return If(p Is Nothing, "", p.Value)
        End Function

        Public Class LicensingXml
            ''' <summary>
            ''' This field is written as an attribute of the root element, not as a child element.
            ''' </summary>
            <XmlAttribute> Public RequestType As Enums.RequestType
            Public Request As IncomingParams.Licenscing
            Public License As Response_Licensing.License
            Public Params As List(Of v2.libParams.AprParam)
        End Class

        ''' <summary>The XML licence: the request, the licence state and the base parameters.</summary>
        Public Shared Function BuildXML(baseParams As List(Of v2.libParams.AprParam), requestType As Enums.RequestType, request As IncomingParams.Licenscing, license As Response_Licensing.License) As String
            ' Nothing for the base parameters becomes an empty list, so an empty Params element is
            ' written.
            Dim doc As New LicensingXml With {.RequestType = requestType, .Request = request, .License = license, .Params = If(baseParams, New List(Of v2.libParams.AprParam))}
            Using sw As New StringWriter()
                Dim ns As New XmlSerializerNamespaces()
                ' Mapping the empty prefix to the empty namespace stops the serializer from adding
                ' xsi and xsd declarations to the root.
                ns.Add("", "")
                Call New XmlSerializer(GetType(LicensingXml)).Serialize(sw, doc, ns)
                ' StringWriter reports UTF-16, so the XML declaration in the result names utf-16.
                Return sw.ToString()
            End Using
        End Function

    End Class

End Namespace
