Imports System.Configuration
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Web
Imports AutoprovConsts
Imports AutoprovLibs.v2.Structures
Imports DBRows = AutoprovLibs.v2.Structures.DB
Imports HelpersObnorelPublic
Imports Newtonsoft.Json

Namespace HelpersAutoprov

    Namespace Enums

        ''' <summary>
        ''' The answers of the licensing calls. The code is what the phone sees; the license_ENUMSTR_NNN
        ''' resources hold the texts. Codes under 9001 are errors.
        ''' </summary>
        Public Enum ResponseStatus
            ''' <summary>
            ''' NotSet (0) is the default of an unassigned ResponseStatus. The other members are
            ''' numbers the phone receives, so a member's number must not change once it is in use.
            ''' </summary>
            NotSet = 0
            Failure_License_Check_has_been_disabled = 1001
            Failure_Empty_phone_id = 1009
            Failure_Required_parameter_sessionId_is_missing_in_url = 1011
            Failure_Required_parameter_licId_is_missing_in_url = 1013
            Failure_Required_parameter_id_is_missing_in_url = 1015
            Failure_Required_parameter_bid_is_missing_in_url = 1017
            Failure_Scheme_Expired = 1021
            Failure_Required_parameter_Parent_Window_is_missing_in_url = 1023
            Failure_Customer_number_does_not_match = 1025
            Failure_Phone_ID_and_license_combination_not_found = 1031
            Failure_Scheme_does_not_match = 1033
            Failure_Scheme_brand_id_has_a_wrong_format = 1035
            Failure_Scheme_brand_id_has_a_negative_value = 1037
            Failure_Brand_id_is_not_authorized = 1039
            Failure_No_corresponding_license_found_into_db = 1041
            Failure_Could_not_load_APR_template = 1043
            Failure_Error_while_generating_license = 1045
            WrongCustomerNumber = 2021
            WrongScheme = 2023
            BrandMismatch = 2025
            err_LicSchemeDoesntMatch = 2151
            err_LicBrandIsNotNumeric = 2153
            err_LicBrandIDSmallerThanZero = 2155
            err_LicBrandDoesntMatch = 2157
            SchemHasWrongBrandID = 2171
            SchemeNoBrandID = 2173
            InvalidLicenseCode = 2277
            err_LicKeyDoesntExist = 2279
            err_LicKeyNotDelivered = 2281
            err_LicKeyNotSaved = 2307
            ResponseStatusLicenseGeneratedPrevoiuslyWithDifferentBrand = 2309
            ResponseStatusSoftphoneLicensedWithDifferentBrand = 2313
            Failure_License_is_not_active = 3031
            Failure_License_is_expired = 3041
            Failure_Max_number_of_licenses_reached = 3051
            Failure_Phone_banned = 3061
            Failure_License_counter_0_cause_of_update = 4011
            DalmetroPhoneNotRegistered = 5001
            ''' <summary>
            ''' Every member from here to the end is 9001 or above, which puts it on the success
            ''' side of the split. A new success code must keep to that range.
            ''' </summary>
            ok_LicKeyIsValid = 9001
            ok_LicKeyCanBeRegistered = 9003
            ok_LicKeyCanBeRegisteredBrand = 9005
            Registration_Succeeded = 9101
            Registration_Succeeded_No_need_to_send_other_requests = 9103
            Registration_Succeeded_You_can_download_the_license_file = 9105
            Registration_Succeeded_You_can_send_further_requests = 9107
            Deregistration_Succeeded = 9111
            Deregistration_Succeeded_Sending_further_requests_is_not_allowed = 9113
            SuccessfullyGenerateKeyForDemo = 9201
            ResponseStatusLicenseResetted = 9203
            DalmetroPhoneRegistered = 9501
        End Enum

        ''' <summary>ninja_keys_license_codes_phoneids.PhoneStatus.</summary>
        Public Enum PhoneStatus
            ''' <summary>
            ''' Active (0) is the value HasBrandLicense filters on. Unregistered (1) is what
            ''' GetPhoneStatusOnPoll reports through IFNULL when the key has no row for the phone.
            ''' GetPhoneStatus casts stored numbers straight into this enum.
            ''' </summary>
            Active = 0
            Unregistered = 1
            Banned = 2
        End Enum

        ''' <summary>ninja_keys_license_codes_logs.Reason.</summary>
        Public Enum RegUnregReason
            ''' <summary>
            ''' These numbers are stored in the log table and have gaps between them. Keep each
            ''' number fixed and give any new reason a number of its own.
            ''' </summary>
            ChangedLicid = 0
            ReplaceOldLicid = 3
            UnpairedLicid = 4
            Registration = 11
            NewLicid = 12
            TrialGeneration = 13
            DalmetroRegistration = 15
        End Enum

        ''' <summary>ninja_keys_license_request_license_h.RequestType.</summary>
        Public Enum ServiceRequestType
            NEW_LICENSE = 1
            EDIT_QUANTITY = 2
            REMOVE_LICENSE = 3
        End Enum

        Namespace Sync
            ''' <summary>
            ''' Sent as the RequestType of a SyncRequest by PhoneLicensing.SyncLicenses.
            ''' </summary>
            Public Enum RequestType
                UpdatePhoneStatusByServer = 1
            End Enum
        End Namespace

    End Namespace

    Public Class DB
        Public Shared Function GetTableName(table As dbTables) As String
            ' The table name is the dbTables member name exactly as written, so renaming a member
            ' changes the table that gets queried. A value that no member carries gives Nothing.
            Return [Enum].GetName(GetType(dbTables), table)
        End Function
    End Class

    ''' <summary>Appends to App_Data\logs\&lt;name&gt;.log under the application folder; a log that can't be written is skipped.</summary>
    Public Class Log

        ''' <summary>
        ''' Every log goes through here as one line per call, prefixed with the local time. The
        ''' folder is created on demand; CreateDirectory does nothing when it already exists.
        ''' Because the Catch swallows any I/O failure, none of the public log methods ever throws
        ''' to its caller.
        ''' </summary>
        Private Shared Sub Append(name As String, text As String)
            Try
                Dim folder As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "App_Data", "logs")
                Directory.CreateDirectory(folder)
                File.AppendAllText(Path.Combine(folder, name & ".log"), String.Format("{0:yyyy-MM-dd HH:mm:ss} {1}{2}", Now(), text, Environment.NewLine))
            Catch ex As Exception
            End Try
        End Sub

        Public Shared Sub WriteLog(source As String, message As String)
            ' Both WriteLog overloads write to errors.log. This one puts the source and a colon in
            ' front of the message.
            Append("errors", source & ": " & message)
        End Sub

        Public Shared Sub WriteLog(ex As Exception)
            ' ToString includes the type, message and stack trace, so one entry may span several
            ' lines of the file.
            Append("errors", ex.ToString())
        End Sub

        Public Shared Sub Licensing(message As String, Optional source As String = "")
            ' The source comes first. With the default "" the line starts with a space.
            Append("licensing", source & " " & message)
        End Sub

        Public Shared Sub WritePollLog(message As String, url As String, source As String)
            ' The message, url and source go into polls.log, separated by spaces.
            Append("polls", message & " " & url & " " & source)
        End Sub

        Public Shared Sub LicenseCheckPoll(message As String)
            Append("licensecheckpoll", message)
        End Sub

    End Class

    Public Class Formatting
        Public Shared Function AprDate(value As Date) As String
            ' The time part uses hyphens, so the text holds no colon. InvariantCulture keeps the
            ' Gregorian calendar whatever the thread culture is.
            Return value.ToString("yyyy-MM-ddTHH-mm-ss", System.Globalization.CultureInfo.InvariantCulture)
        End Function
    End Class

    ''' <summary>
    ''' Phone parameters as text: entries "\Path\Name=Value" joined by a delimiter (by "|" in a
    ''' parameter string, by "::" in the \SkipList value).
    ''' </summary>
    Public Class Params

        Public Enum paramsListDelimiter
            ''' <summary>
            ''' Pipe (0) is the default delimiter of GetParamValue. DoubleColon selects "::", the
            ''' separator inside the \SkipList value.
            ''' </summary>
            Pipe = 0
            DoubleColon = 1
        End Enum

        ''' <summary>Settings that the server licence switches on or off.</summary>
        Public Enum Parameter
            ''' <summary>
            ''' The member names are the lookup keys: XLicense.GetParamValue matches a LicParam by
            ''' parameter.ToString(), ignoring case. Renaming a member therefore changes which
            ''' licence setting is found. GetParamString maps each member to its phone parameter.
            ''' </summary>
            listofautomaticcalls
            uselocalip
            isrealtimect
            ishiddenwindowssmart
            isnetworkpagesmart
            isservicemenu
            isusbdevice
            isbluetooth
        End Enum

        ''' <summary>
        ''' A structure, so each For Each variable is an independent copy. SetParamValue edits its
        ''' loop copy and writes that copy's text out; the ArrayList element itself is never
        ''' changed.
        ''' </summary>
        Public Structure STRUCT_PARAM
            Public paramName As String
            Public paramValue As String
        End Structure

        Private Shared Function DelimiterText(delimiter As paramsListDelimiter) As String
            ' Any value other than DoubleColon, including Pipe, gives "|".
            Return If(delimiter = paramsListDelimiter.DoubleColon, "::", "|")
        End Function

        Public Shared Function GetParamsArray(params As String, delimiter As String) As ArrayList
            Dim result As New ArrayList()
            ' The text is split at the delimiter, then each entry at its first "=", so a value may
            ' itself contain "=". Entries that are empty or start with "=" are dropped. Example:
            ' "\A=1|=x|\B=a=b" with "|" gives \A with 1 and \B with a=b. Nothing yields an empty
            ' list.
            For Each entry As String In Split(If(params, ""), delimiter)
                Dim pos As Integer = entry.IndexOf("="c)
                If entry > "" And pos > 0 Then
                    result.Add(New STRUCT_PARAM With {.paramName = entry.Substring(0, pos), .paramValue = entry.Substring(pos + 1)})
                End If
            Next
            Return result
        End Function

        ''' <summary>The value of the first entry named name (case aside), or "".</summary>
        Public Shared Function GetParamValue(params As String, name As String, Optional delimiter As paramsListDelimiter = paramsListDelimiter.Pipe) As String
            ' Example: for "\A=1|\b=2|\B=3", the name "\B" gives "2", the first match. A missing
            ' name and an empty value both give "".
            For Each p As STRUCT_PARAM In GetParamsArray(params, DelimiterText(delimiter))
                If String.Equals(p.paramName, name, StringComparison.OrdinalIgnoreCase) Then Return p.paramValue
            Next
            Return ""
        End Function

        ''' <summary>Sets the value of every entry named name; adds the entry when there is none and addIfMissing.</summary>
        Public Shared Sub SetParamValue(params As StringBuilder, name As String, value As String, addIfMissing As Boolean, delimiter As paramsListDelimiter)
            ' The whole text is rebuilt from its parsed entries. Entries that GetParamsArray drops
            ' therefore vanish from params even when name isn't found. Example: "\A=1|\B=2" with
            ' name "\a" and value "9" becomes "\A=9|\B=2", keeping the entry's own spelling.
            Dim entries As New List(Of String)
            Dim found As Boolean = False
            For Each p As STRUCT_PARAM In GetParamsArray(params.ToString(), DelimiterText(delimiter))
                If String.Equals(p.paramName, name, StringComparison.OrdinalIgnoreCase) Then
                    p.paramValue = value
                    found = True
                End If
                entries.Add(p.paramName & "=" & p.paramValue)
            Next
            ' A new entry goes last and is spelled as name was passed. Example: "\A=1" with "\C",
            ' "9" and addIfMissing gives "\A=1|\C=9".
            If Not found And addIfMissing Then entries.Add(name & "=" & value)
            ' Clear returns the same builder, so the caller's StringBuilder ends up holding the
            ' new text.
            params.Clear().Append(String.Join(DelimiterText(delimiter), entries))
        End Sub

        ''' <summary>The phone parameter that a licence setting stands for; fullPath adds its section.</summary>
        Public Shared Function GetParamString(parameter As Parameter, fullPath As Boolean) As String
            Dim name As String
            Select Case parameter
                ' Only this setting lives under \System\, and it returns at once. The others fall
                ' through to the \Settings\Panels\ prefix below.
                Case Parameter.listofautomaticcalls : Return If(fullPath, "\System\", "") & "ListOfAutomaticCalls"
                Case Parameter.uselocalip : name = "UseLocalIP"
                Case Parameter.isrealtimect : name = "RealtimeCT"
                Case Parameter.ishiddenwindowssmart : name = "HiddenWindows"
                Case Parameter.isnetworkpagesmart : name = "NetworkPage"
                Case Parameter.isservicemenu : name = "ServiceMenu"
                Case Parameter.isusbdevice : name = "USBDevice"
                ' Case Else catches isbluetooth and any value outside the enum. A member added
                ' without its own Case therefore maps to Bluetooth.
                Case Else : name = "Bluetooth"
            End Select
            Return If(fullPath, "\Settings\Panels\", "") & name
        End Function

        ''' <summary>The entries of a stored parameter text, one per line or "|", trimmed, joined by "|"; keepEmpty keeps entries without a value.</summary>
        Public Shared Function GetCleanParams(params As String, keepEmpty As Boolean) As String
            Dim entries As New List(Of String)
            ' CR, LF and "|" all split, so both line-based and pipe-based text work.
            ' RemoveEmptyEntries drops the blank pieces between CR and LF. Example: "\A=1" CRLF "
            ' \B= " CRLF "=x" gives "\A=1", or "\A=1|\B=" with keepEmpty. "\B=" is trimmed before
            ' the EndsWith test, and "=x" never counts because its "=" is at position 0.
            For Each entry As String In If(params, "").Split({vbCr, vbLf, "|"}, StringSplitOptions.RemoveEmptyEntries)
                entry = entry.Trim()
                If entry.IndexOf("="c) > 0 AndAlso (keepEmpty OrElse Not entry.EndsWith("=")) Then entries.Add(entry)
            Next
            Return String.Join("|", entries)
        End Function

        ''' <summary>Puts one \SkipList entry first, holding the values of all \SkipList entries joined by "::".</summary>
        Public Shared Function ReorderAndConcatSkipList(params As String) As String
            ' Example: "\X=1|\SkipList=a|\Y=2|\SkipList=b" gives "\SkipList=a::b|\X=1|\Y=2". Other
            ' entries keep their order and empty \SkipList values are left out. With no \SkipList
            ' at all, the result still starts with "\SkipList=".
            Dim skipList As New List(Of String)
            Dim others As New List(Of String)
            For Each p As STRUCT_PARAM In GetParamsArray(params, "|")
                If String.Equals(p.paramName, "\SkipList", StringComparison.OrdinalIgnoreCase) Then
                    If p.paramValue > "" Then skipList.Add(p.paramValue)
                Else
                    others.Add(p.paramName & "=" & p.paramValue)
                End If
            Next
            ' The entry is written as "\SkipList" whatever casing the input used.
            others.Insert(0, "\SkipList=" & String.Join("::", skipList))
            Return String.Join("|", others)
        End Function

    End Class

    Public Class PhoneParams

        ''' <summary>
        ''' A class, not a structure: lists hold references to these objects, so MergeAprParams
        ''' changes a found entry in place.
        ''' </summary>
        Public Class AprParam
            Public Property Name As String
            Public Property Value As String

            Public Sub New(name As String, value As String)
                Me.Name = name
                Me.Value = value
            End Sub
        End Class

        Public Shared Function ParseAprParams(text As String) As List(Of AprParam)
            Dim result As New List(Of AprParam)
            ' GetCleanParams runs first with keepEmpty True, so line-separated text is accepted.
            ' An entry "Name=" survives with an empty value, which lets a merge blank out a value
            ' set at a lower level.
            For Each p As Params.STRUCT_PARAM In Params.GetParamsArray(Params.GetCleanParams(text, True), "|")
                result.Add(New AprParam(p.paramName, p.paramValue))
            Next
            Return result
        End Function

        Public Shared Function GetAprParamValue(params As List(Of AprParam), name As String) As String
            ' Takes the first match by name, ignoring case. A missing name gives "", the same as
            ' an empty value.
            Dim p As AprParam = params.Find(Function(x) String.Equals(x.Name, name, StringComparison.OrdinalIgnoreCase))
            Return If(p Is Nothing, "", p.Value)
        End Function

        Public Shared Function SerializeAprParams(params As List(Of AprParam)) As String
            ' Entries are joined as Name=Value without escaping. A value holding "|" therefore
            ' reads back as two entries through ParseAprParams.
            Return String.Join("|", params.Select(Function(p) p.Name & "=" & p.Value))
        End Function

        ''' <summary>Sets each parameter over the list: replaces the value of an entry of that name, or appends it.</summary>
        Public Shared Sub MergeAprParams(target As List(Of AprParam), params As IEnumerable(Of AprParam))
            ' Example: target \A=1, \B=2 merged with \b=5, \C=3 ends as \A=1, \B=5, \C=3. A found
            ' entry keeps its spelling and position, and new ones are copied to the end. When
            ' params names the same entry twice, the later value wins.
            For Each p As AprParam In params
                Dim existing As AprParam = target.Find(Function(x) String.Equals(x.Name, p.Name, StringComparison.OrdinalIgnoreCase))
                If existing Is Nothing Then target.Add(New AprParam(p.Name, p.Value)) Else existing.Value = p.Value
            Next
        End Sub

        ''' <summary>The "params" texts of the rows merged: the scheme's, the group's over them, the phone's over both.</summary>
        Public Shared Function GetDbAprParams(userRow As DataRow, schemeRow As DataRow, groupRow As DataRow) As List(Of AprParam)
            Dim result As New List(Of AprParam)
            ' The order of this array sets precedence: each later row's params overwrite the ones
            ' merged before it. A row that is Nothing or lacks a params column is skipped, so a
            ' phone without a group row gets only scheme and phone values.
            For Each R As DataRow In {schemeRow, groupRow, userRow}
                If R IsNot Nothing AndAlso R.Table.Columns.Contains("params") Then
                    MergeAprParams(result, ParseAprParams(Common.NotNullValue(R("params"), GetType(String))))
                End If
            Next
            Return result
        End Function

    End Class

    Public Class HelpersNinjaTools

        Private Shared Function CreateAes(key As String) As Aes
            Dim aes As Aes = Aes.Create()
            Using sha = SHA256.Create()
                ' SHA-256 of the UTF-8 key text is exactly 32 bytes, so AES runs with a 256-bit
                ' key. Nothing is hashed as "". The same text always yields the same key, which
                ' DecryptBytes relies on.
                aes.Key = sha.ComputeHash(Encoding.UTF8.GetBytes(If(key, "")))
            End Using
            aes.Mode = CipherMode.CBC
            aes.Padding = PaddingMode.PKCS7
            Return aes
        End Function

        ''' <summary>AES-256-CBC with the SHA-256 of the key text; a random 16-byte IV before the cipher bytes.</summary>
        Public Shared Function EncryptBytes(data As Byte(), key As String) As Byte()
            Using aes = CreateAes(key)
                ' A fresh IV on each call means encrypting the same data twice gives different
                ' bytes. The IV travels as the first 16 bytes of the result.
                aes.GenerateIV()
                Using enc = aes.CreateEncryptor()
                    ' Example: 5 data bytes pad to one 16-byte block under PKCS7. That gives 16 IV
                    ' bytes plus 16 cipher bytes, 32 in all.
                    Return aes.IV.Concat(enc.TransformFinalBlock(data, 0, data.Length)).ToArray()
                End Using
            End Using
        End Function

        Public Shared Function DecryptBytes(data As Byte(), key As String) As Byte()
            Using aes = CreateAes(key)
                ' data must be the 16 IV bytes followed by whole cipher blocks. Any other length,
                ' a wrong key or bad padding throws here, and DecryptString turns that into "".
                aes.IV = data.Take(16).ToArray()
                Using dec = aes.CreateDecryptor()
                    Return dec.TransformFinalBlock(data, 16, data.Length - 16)
                End Using
            End Using
        End Function

        Public Shared Function EncryptString(text As String, key As String) As String
            ' Example: a 5-character ASCII text encrypts to 32 bytes, as above, and so to 44
            ' Base64 characters.
            Return Convert.ToBase64String(EncryptBytes(Encoding.UTF8.GetBytes(If(text, "")), key))
        End Function

        ''' <summary>The clear text, or "" when the text is no such cipher text.</summary>
        Public Shared Function DecryptString(text As String, key As String) As String
            ' This catches both text that isn't Base64 and a failed decryption. Callers cannot
            ' tell a wrong key from a corrupt text, since both yield "".
            Try
                Return Encoding.UTF8.GetString(DecryptBytes(Convert.FromBase64String(text), key))
            Catch ex As Exception
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' The key file: the template's parameters (APR text) with the given ones set over them, the
        ''' given ones first and one \SkipList holding both lists, as UTF-8. When the template can't be read, message carries the error and
        ''' the answer is Nothing.
        ''' </summary>
        Public Shared Function GenerateKeyBuffer(ByRef message As String, iv As Integer, templatePath As String, params As String, dataProtection As String) As Byte()
            Dim template As String
            Try
                ' The template is read whole, and any read error ends the call with message set.
                ' On success, message is left as the caller passed it.
                template = File.ReadAllText(templatePath)
            Catch ex As Exception
                message = "APR template could not be read: " & templatePath
                Return Nothing
            End Try
            ' The given parameters start the list, so their values win over the template's.
            Dim result As List(Of PhoneParams.AprParam) = PhoneParams.ParseAprParams(params)
            For Each p As PhoneParams.AprParam In PhoneParams.ParseAprParams(template)
                ' A template entry is appended only when the given list lacks its name, except
                ' that every template \SkipList is appended. ReorderAndConcatSkipList then merges
                ' all \SkipList values into one first entry. Example: given "\A=1|\SkipList=x" and
                ' template "\A=0|\B=2|\SkipList=y", the result is "\SkipList=x::y|\A=1|\B=2".
                If p.Name.Equals("\SkipList", StringComparison.OrdinalIgnoreCase) OrElse
                   result.Find(Function(x) String.Equals(x.Name, p.Name, StringComparison.OrdinalIgnoreCase)) Is Nothing Then result.Add(p)
            Next
            ' Inside this method the parameter params hides the Params class (VB names ignore
            ' case), hence the full qualification. Encoding.UTF8.GetBytes writes no byte-order
            ' mark.
            Return Encoding.UTF8.GetBytes(HelpersAutoprov.Params.ReorderAndConcatSkipList(PhoneParams.SerializeAprParams(result)))
        End Function

    End Class

    ''' <summary>A phone ID (LICID) may carry its older left part after a "|": "&lt;id&gt;|&lt;left&gt;".</summary>
    Public Class LICID

        Public Shared Sub ParseLICID(ByRef licid As String, ByRef licidLeft As String)
            ' The ID is trimmed and split at "|": " abc|def " gives licid "abc" and licidLeft
            ' "def". Plain "abc" gives licidLeft "", and any third part is dropped. Both arguments
            ' are ByRef, so the caller's licid is overwritten with the bare ID; Nothing counts as
            ' "".
            Dim parts() As String = Split(If(licid, "").Trim(), "|")
            licid = parts(0)
            licidLeft = If(parts.Length > 1, parts(1), "")
        End Sub

        ''' <summary>The IDs a phone may stand under in the licence tables.</summary>
        Friend Shared Function PhoneIDs(licid As String, licidLeft As String, previousLicid As String) As String()
            ' Empty and Nothing IDs are dropped, and DefaultIfEmpty leaves {""} when none remains,
            ' so First() never throws for callers. Example: ("a", "", "c") gives {"a", "c"}. The
            ' SQL callers then pass ElementAtOrDefault(2) as Nothing, and no IN comparison matches
            ' that.
            Return {licid, licidLeft, previousLicid}.Where(Function(x) x > "").DefaultIfEmpty("").ToArray()
        End Function

        ''' <summary>The status of the phone on the key; Unregistered when the key doesn't hold it. checkPrevious also looks for the previous ID.</summary>
        Public Shared Function GetPhoneStatus(key As AutoprovLibs.v1.KeysLicense.Autoprovisioning.JugglerKey, licid As String, licidLeft As String, previousLicid As String, checkPrevious As Boolean) As Enums.PhoneStatus
            ' With checkPrevious off, the previous ID is passed as "", so PhoneIDs filters it out.
            Dim ids() As String = PhoneIDs(licid, licidLeft, If(checkPrevious, previousLicid, ""))
            ' Finds the first phone on the key whose PhoneId equals one of the IDs. Contains
            ' compares case-sensitively.
            Dim phone = key.PhoneIDs.Find(Function(x) ids.Contains(x.PhoneId))
            ' The stored number is cast straight to the enum, so it must agree with Active,
            ' Unregistered and Banned.
            Return If(phone Is Nothing, Enums.PhoneStatus.Unregistered, CType(phone.PhoneStatus, Enums.PhoneStatus))
        End Function

    End Class

    Public Class Profiles

        Public Shared Function GetAllProfiles() As List(Of AutoprovProfile)
            ' Only rows with Deleted=0 are read from both tables; the overload below pairs them
            ' up.
            Return GetAllProfiles(SQL2.SELECT_FROM_TABLE(DB.GetTableName(dbTables.ninja_schemes), "Deleted=0", ""), SQL2.SELECT_FROM_TABLE(DB.GetTableName(dbTables.ninja_params), "Deleted=0", ""))
        End Function

        ''' <summary>A profile per scheme: the scheme and its active scheme parameters.</summary>
        Public Shared Function GetAllProfiles(DT_Schemes As DataTable, DT_Params As DataTable) As List(Of AutoprovProfile)
            Dim result As New List(Of AutoprovProfile)
            For Each R As DataRow In DT_Schemes.Rows
                Dim scheme As New DBRows.Scheme(R)
                Dim aprParams As New List(Of PhoneParams.AprParam)
                ' The scheme GUID is quoted into the filter text. Only active scheme-level rows
                ' count, merged in table order, so a later row overwrites an earlier one's value
                ' of the same name.
                For Each P As DataRow In DT_Params.Select(String.Format("SchemeGUID='{0}' AND paramsType={1} AND active=1", scheme.GUID, CInt(ParamsTypes.ParamsScheme)))
                    PhoneParams.MergeAprParams(aprParams, PhoneParams.ParseAprParams(Common.NotNullValue(P("params"), GetType(String))))
                Next
                ' LibParams is built from the same merged list as AprParams.
                result.Add(New AutoprovProfile With {.Scheme = scheme, .AprParams = aprParams, .LibParams = New AutoprovLibs.v2.libParams(aprParams)})
            Next
            Return result
        End Function

        ''' <summary>The profile of the scheme from the application's cache (byPhoneId: the scheme with that GUID, or the active one with that phoneId, as Queries2.XWCG.getScheme finds it), loaded anew once when the scheme isn't in it; Nothing when there is none.</summary>
        Public Shared Function GetProfile(schemeGUID As String, Optional byPhoneId As Boolean = False) As AutoprovProfile
            Dim result As AutoprovProfile = Nothing
            ' The first pass (False) loads the profiles only when the application state has none.
            ' If the scheme isn't found, the second pass (True) reloads from the database and
            ' searches again. A new scheme is picked up this way, but an unknown GUID costs one
            ' reload per call.
            For Each reload As Boolean In {False, True}
                Application.SetApplicationGlobalVariable("AppVarName_Profiles", reload)
                Dim profiles As List(Of AutoprovProfile) = HttpContext.Current.Application("AppVarName_Profiles")
                ' A GUID match counts for any scheme. A phoneId match also needs byPhoneId and an
                ' active scheme. Find returns the first profile that meets either test.
                result = profiles.Find(Function(x) String.Equals(x.Scheme.GUID, schemeGUID, StringComparison.OrdinalIgnoreCase) OrElse
                                                 (byPhoneId AndAlso x.Scheme.active AndAlso String.Equals(x.Scheme.phoneId, schemeGUID, StringComparison.OrdinalIgnoreCase)))
                If result IsNot Nothing Then Exit For
            Next
            Return result
        End Function

    End Class

    Public Class Application
        ''' <summary>Loads the licence or the profiles into the application state: when missing, or always with reload.</summary>
        Public Shared Sub SetApplicationGlobalVariable(name As String, reload As Boolean)
            Dim app As HttpApplicationState = HttpContext.Current.Application
            ' Without reload an existing value is kept, so the licence server or database is
            ' queried only on first use. A name other than the two cases below changes nothing.
            If Not reload AndAlso app(name) IsNot Nothing Then Return
            Select Case name
                Case "AppVarName_License" : app(name) = XLicense.GetLicense()
                Case "AppVarName_Profiles" : app(name) = Profiles.GetAllProfiles()
            End Select
        End Sub
    End Class

    ''' <summary>
    ''' The server's own licence. The vendor's licence server (appSetting LICENSE_SERVER_URL)
    ''' confirms it and answers its settings; without that answer the licence is in error and every
    ''' setting keeps its default.
    ''' </summary>
    Public Class XLicense

        Public Class Enums
            Public Enum Modules
                ACS
            End Enum
        End Class

        Public Class LicParam
            Public Property Name As String
            Public Property Value As String
        End Class

        Public Class LicensingSettings
            Public Enabled As Boolean
            Public TrialDays As Integer
            Public UseInternRequest As Boolean
        End Class

        Public Class Lic
            ''' <summary>
            ''' Err starts True and only GetLicense clears it, after a usable answer. A Lic made
            ''' with New therefore counts as in error.
            ''' </summary>
            Public Err As Boolean = True
            Public customerGUID As String = ""
            Public saltKey As String = ""
            Public autoprovURL As String = ""
            Public seats As Integer
            Public pollTimer As Integer
            Public SimultaneousPolls As Integer
            Public AllowDisablePoll As Boolean
            Public ActivatePollTimer As Boolean
            Public ValidUntil As Date
            Public EnableBranding As Boolean
            Public EnableACS As Boolean
            Public EnableFallback As Boolean
            Public FallbackURL As String = ""
            Public ServerGUID As String = ""
            Public AppendIsDemoToPollFetchURL As Boolean
            ''' <summary>
            ''' Modules and Params start empty, so on a default licence ModuleIsenabled and
            ''' GetParamValue find nothing.
            ''' </summary>
            Public Modules As New List(Of Enums.Modules)
            Public Params As New List(Of LicParam)
            Public Licensing As New LicensingSettings
        End Class

        ''' <summary>Sends the licence file (LICENCE_DATA_PATH, may be absent) to the licence server; its answer is the licence.</summary>
        Public Shared Function GetLicense() As Lic
            Dim server As String = ConfigurationManager.AppSettings("LICENSE_SERVER_URL")
            ' When LICENCE_DATA_PATH is missing, the path is the base directory itself.
            ' File.Exists reports false for a directory, so an empty body is sent.
            Dim filePath As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, If(ConfigurationManager.AppSettings("LICENCE_DATA_PATH"), ""))
            Dim licenceFile As Byte() = If(File.Exists(filePath), File.ReadAllBytes(filePath), New Byte() {})
            Dim answer As Byte() = Nothing
            Dim status As Net.HttpStatusCode
            Dim ex As Exception = Nothing
            ' AndAlso stops at the first failing test. No URL, a failed request or any status
            ' other than 200 all fall through to the logged default licence.
            If server > "" AndAlso HTTP.RequestPostFromURL(server, licenceFile, 10, answer, status, ex) AndAlso status = Net.HttpStatusCode.OK Then
                Dim lic As Lic = Data.DeserializeObject(Of Lic)(answer, False, "")
                ' If deserialization yields Nothing, the default licence is returned as well.
                If lic IsNot Nothing Then
                    lic.Err = False
                    Return lic
                End If
            End If
            ' With no server configured, ex stays Nothing and status keeps its default 0, so the
            ' log reads "0".
            Log.Licensing("Server licence not confirmed: " & If(ex Is Nothing, status.ToString(), ex.Message))
            Return New Lic()
        End Function

        Public Shared Function GetParamValue(params As List(Of LicParam), parameter As Params.Parameter) As String
            ' Example: Params.Parameter.uselocalip looks up the LicParam named "uselocalip",
            ' ignoring case. A missing one gives "".
            Dim p As LicParam = params.Find(Function(x) String.Equals(x.Name, parameter.ToString(), StringComparison.OrdinalIgnoreCase))
            Return If(p Is Nothing, "", p.Value)
        End Function

        Public Shared Function ModuleIsenabled(lic As Lic, [module] As Enums.Modules) As Boolean
            ' A licence in error enables no module, whatever its Modules list holds.
            Return Not lic.Err AndAlso lic.Modules.Contains([module])
        End Function

    End Class

    Public Class Software
        ''' <summary>The licence wizard is on when the server licenses phones and the scheme enables it; config holds its URLs as JSON.</summary>
        Public Shared Sub SetLicenseWizardValues(ByRef enabled As Boolean, ByRef config As String, licensingEnabled As Boolean, autoprovURL As String, schemeGUID As String,
                                                 wizardEnabled As Boolean, useOnlyHttpRequests As Boolean, forceLicenseURLs As Boolean, forceLicenseURLsList As String)
            ' And evaluates both sides. config stays "" whenever the wizard is off.
            enabled = licensingEnabled And wizardEnabled
            config = ""
            If Not enabled Then Return
            Dim urls As String()
            ' The forced list is used only when forcing is on and the list is not empty. It is
            ' split at ";" with empty pieces dropped, so "a;;b;" gives two URLs.
            If forceLicenseURLs And forceLicenseURLsList > "" Then
                urls = forceLicenseURLsList.Split({";"c}, StringSplitOptions.RemoveEmptyEntries)
            Else
                ' autoprovURL is used as it stands and must end with "/". The result is that base
                ' followed by "license_register_phone.ashx?id=" and the scheme GUID, not
                ' URL-encoded.
                urls = {String.Format("{0}license_register_phone.ashx?id={1}", autoprovURL, schemeGUID)}
            End If
            If useOnlyHttpRequests Then urls = urls.Select(Function(u) u.Replace("https://", "http://")).ToArray()
            ' The anonymous type's property names become the JSON keys SchemeGUID,
            ' UseOnlyHttpRequests and LicenseURLs; the last is always an array.
            config = JsonConvert.SerializeObject(New With {.SchemeGUID = schemeGUID, .UseOnlyHttpRequests = useOnlyHttpRequests, .LicenseURLs = urls})
        End Sub
    End Class

    Namespace Helpers
        Public Class Resources

            ''' <summary>
            ''' The resources of the language (1031, 1033 or 1036), else of defaultLCID. Every resource
            ''' set of the program (resourceSet: "messages" …) lives in the same res_&lt;lcid&gt; files.
            ''' </summary>
            Public Shared Function GetResourceManager(defaultLCID As Integer, lcid As Integer, Optional resourceSet As String = "") As System.Resources.ResourceManager
                ' A language outside the three falls back to defaultLCID. A defaultLCID other than
                ' 1031 or 1036 ends at 1033 through Case Else. Example: lcid 1040 with default
                ' 1031 gives res_1031.
                Select Case If({1031, 1033, 1036}.Contains(lcid), lcid, defaultLCID)
                    Case 1031 : Return Global.Resources.res_1031.ResourceManager
                    Case 1036 : Return Global.Resources.res_1036.ResourceManager
                    Case Else : Return Global.Resources.res_1033.ResourceManager
                End Select
            End Function

            ''' <summary>The text of key; when missing "" or, with markMissing, "(NOT FOUND!) key".</summary>
            Public Shared Function GetString(rm As System.Resources.ResourceManager, markMissing As Boolean, key As String) As String
                ' ResourceManager.GetString answers Nothing for a key it doesn't hold; that is the
                ' case replaced below.
                Dim text As String = rm.GetString(key)
                If text Is Nothing Then text = If(markMissing, "(NOT FOUND!) " & key, "")
                Return text
            End Function

        End Class
    End Namespace

    Namespace Queries

        Public Class Accounts
            ''' <summary>The poll settings of the scheme, the account's group and the account; a poll index of 0 follows the level above.</summary>
            Public Shared Function GetAccountExtended(schemeGUID As String, accountGUID As String) As DBRows.AccountExtended
                ' Any field not found in the database keeps the value a new AccountExtended starts
                ' with.
                Dim result As New DBRows.AccountExtended()
                Dim S As DataTable = SQL2.Query("SELECT pollIndex, priorPoll FROM ninja_schemes WHERE GUID=@p0", schemeGUID)
                If S.Rows.Count > 0 Then
                    result.SchemePollIndex = S.Rows(0)("pollIndex")
                    result.BoolSchemePriorPoll = S.Rows(0)("priorPoll")
                End If
                ' The LEFT JOIN keeps the account when its group row is absent. The group columns
                ' then arrive as DBNull, which is why they pass through Common.NotNullValue while
                ' the account's own columns are assigned directly.
                Dim A As DataTable = SQL2.Query("SELECT acc.GroupGUID, acc.pollIndex, gro.pollIndex AS groupPollIndex, gro.priorPoll AS groupPriorPoll FROM ninja_accounts AS acc LEFT JOIN ninja_groups AS gro ON gro.GUID=acc.GroupGUID WHERE acc.GUID=@p0", accountGUID)
                If A.Rows.Count > 0 Then
                    result.GroupGUID = A.Rows(0)("GroupGUID")
                    result.GroupPollIndex = Common.NotNullValue(A.Rows(0)("groupPollIndex"), GetType(Integer))
                    result.BoolGroupPriorPoll = Common.NotNullValue(A.Rows(0)("groupPriorPoll"), GetType(Boolean))
                    result.AccountPollIndex = A.Rows(0)("pollIndex")
                End If
                ' The fallback runs scheme to group to account, in that order, so a 0 at both
                ' lower levels inherits the scheme's index. Example: scheme 3, group 0, account 0
                ' gives group 3 and account 3. Scheme 3, group 5, account 0 gives account 5.
                If result.GroupPollIndex = 0 Then result.GroupPollIndex = result.SchemePollIndex
                If result.AccountPollIndex = 0 Then result.AccountPollIndex = result.GroupPollIndex
                Return result
            End Function
        End Class

        ''' <summary>The scheme's action or message rows that are due, narrowed to the group or account where they name one.</summary>
        Friend Class PollTargets
            ''' <summary>
            ''' The condition starts with a space because it follows "AND". SQL binds AND before OR,
            ''' so a row naming an account matches only that account. A row with no account but a
            ''' group matches that group, and a row with neither applies to the whole scheme.
            ''' Parameters must be scheme, group, account in that order.
            ''' </summary>
            Friend Const Condition As String = " T.SchemeGUID=@p0 AND (T.AccountGUID=@p2 OR T.AccountGUID='' AND (T.GroupGUID=@p1 OR T.GroupGUID=''))"
        End Class

        Public Class PollReload
            Public Shared Function GetPollReload(schemeGUID As String, groupGUID As String, accountGUID As String) As DBRows.poll_reload
                ' Of the rows aimed at this phone and still within PollDateLimit, the newest by
                ' CreatedDate is chosen. A Nothing group or account is sent as "", which matches
                ' only rows that leave that column empty.
                Return Data.DataRowToGeneric(Of DBRows.poll_reload)(SQL2.QueryRow("SELECT T.* FROM ninja_poll_action AS T WHERE T.PollActionID>'' AND T.PollDateLimit>NOW() AND" & PollTargets.Condition & " ORDER BY T.CreatedDate DESC LIMIT 1", schemeGUID, If(groupGUID, ""), If(accountGUID, "")))
            End Function
        End Class

        Public Class PollMessage
            Public Shared Function GetPollMessage(schemeGUID As String, groupGUID As String, accountGUID As String) As DBRows.poll_message_extended
                ' Unlike the reload, messages are taken oldest first (ASC). Each is joined to its
                ' editor row, and T.PollMessageID is added to the editor columns.
                Return Data.DataRowToGeneric(Of DBRows.poll_message_extended)(SQL2.QueryRow("SELECT ME.*, T.PollMessageID FROM ninja_poll_message AS T JOIN ninja_messages_editor AS ME ON ME.GUID=T.MessageEditorGUID WHERE T.PollMessageID>'' AND T.MessageDateLimit>NOW() AND" & PollTargets.Condition & " ORDER BY T.CreatedDate ASC LIMIT 1", schemeGUID, If(groupGUID, ""), If(accountGUID, "")))
            End Function
        End Class

        Public Class Licensing

            Public Shared Function GetPhoneStatusOnPoll(schemeGUID As String, parentTagStr As String, licenseKey As String, licid As String) As DBRows.LicenseKeyStatusFromPoll
                ' The LEFT JOIN keeps the key row when the phone isn't on it. IFNULL then reports
                ' status 1, Unregistered in Enums.PhoneStatus.
                Return Data.DataRowToGeneric(Of DBRows.LicenseKeyStatusFromPoll)(SQL2.QueryRow("SELECT C.LicenseKey, C.IsActive, C.ValidUntil, C.LicenseDate, IFNULL(P.PhoneStatus, 1) AS PhoneStatus FROM ninja_keys_license_codes AS C LEFT JOIN ninja_keys_license_codes_phoneids AS P ON P.LicenseKey=C.LicenseKey AND P.PhoneId=@p1 WHERE C.LicenseKey=@p0 LIMIT 1", licenseKey, licid))
            End Function

            Public Shared Function Save_logs_poll_force_demo(licenseKey As String, licid As String, schemeGUID As String, parentTagStr As String, reason As AutoprovLibs.v2.Enums.ForceDemoReason, syncSuccessful As Boolean, request As String) As Boolean
                ' reason is stored as its number. The result is True when the insert reports at
                ' least one row.
                Return SQL2.Execute("INSERT INTO ninja_logs_poll_force_demo (GUID, LicenseKey, LICID, SchemeGUID, ParentTagStr, Reason, SyncSuccessful, Request) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7)",
                                    Common.NewGUID(32), licenseKey, licid, schemeGUID, parentTagStr, CInt(reason), syncSuccessful, request) > 0
            End Function

            ''' <summary>Whether the phone is registered on a paid key of a brand (brand IDs 100 to 599).</summary>
            Public Shared Function HasBrandLicense(schemeGUID As String, licid As String, licidLeft As String, previousLicid As String) As Boolean
                Dim ids() As String = HelpersAutoprov.LICID.PhoneIDs(licid, licidLeft, previousLicid)
                ' PhoneStatus=0 means Active. Test keys are excluded, and BrandID must lie from
                ' 100 up to 599. Any of up to three IDs may match; positions with no ID are sent
                ' as Nothing.
                Return SQL2.Query("SELECT C.LicenseKey FROM ninja_keys_license_codes AS C JOIN ninja_keys_license_codes_phoneids AS P ON P.LicenseKey=C.LicenseKey WHERE P.PhoneStatus=0 AND C.IsTestKey=0 AND C.BrandID>=100 AND C.BrandID<600 AND P.PhoneId IN (@p0, @p1, @p2)",
                                  ids.First(), ids.ElementAtOrDefault(1), ids.ElementAtOrDefault(2)).Rows.Count > 0
            End Function

            ''' <summary>The newest key of the scheme that holds the phone, or "".</summary>
            Public Shared Function GetExistingLicenseKey(schemeGUID As String, licid As String, licidLeft As String, previousLicid As String) As String
                Dim ids() As String = HelpersAutoprov.LICID.PhoneIDs(licid, licidLeft, previousLicid)
                ' The search is limited to the scheme. Among its keys holding any of the IDs, the
                ' phone row created last decides which key is returned.
                Dim DT As DataTable = SQL2.Query("SELECT C.LicenseKey FROM ninja_keys_license_codes AS C JOIN ninja_keys_license_codes_phoneids AS P ON P.LicenseKey=C.LicenseKey WHERE C.SchemeGUID=@p0 AND P.PhoneId IN (@p1, @p2, @p3) ORDER BY P.CreatedDate DESC LIMIT 1",
                                                 schemeGUID, ids.First(), ids.ElementAtOrDefault(1), ids.ElementAtOrDefault(2))
                ' DT.Rows(0)(0) is an Object; the return converts it to String.
                Return If(DT.Rows.Count > 0, DT.Rows(0)(0), "")
            End Function

            ''' <summary>Moves the phone row to its current ID, keeping the left one as the previous ID.</summary>
            Public Shared Function UpdatePhoneID(phoneIdGUID As String, licenseKey As String, licidLeft As String, licid As String) As Boolean
                ' The parameters run @p0 row GUID, @p1 key, @p2 new ID, @p3 left ID, an order that
                ' differs from the signature. The guard @p2>'' leaves the row untouched when the
                ' new ID is empty. PreviousPhoneId is overwritten only when a left ID is given.
                Return SQL2.Execute("UPDATE ninja_keys_license_codes_phoneids SET PhoneId=@p2, PreviousPhoneId=IF(@p3>'', @p3, PreviousPhoneId) WHERE GUID=@p0 AND LicenseKey=@p1 AND @p2>''",
                                    If(phoneIdGUID, ""), licenseKey, licid, If(licidLeft, "")) > 0
            End Function

        End Class

    End Namespace

    ''' <summary>Client of the ACS server: asks it for a phone's parameters.</summary>
    Public Class ACS

        Public Enum EventCodes
            RecognizeLicenceId = 1
            GetProfile = 2
        End Enum

        Public Class ACSParam
            Public Name As String
            Public Value As String
        End Class

        ''' <summary>
        ''' The server answers &lt;Params&gt;&lt;Param Name="…" Value="…"/&gt;…&lt;/Params&gt;. A failed request
        ''' answers one "Error" parameter. writeLog keeps request and answer in logFolder.
        ''' </summary>
        Public Shared Function RequestParams(server As String, schemeGUID As String, licid As String, lcid As Integer, username As String, password As String,
                                             eventCode As EventCodes, writeLog As Boolean, useHttpScript As Boolean, logFolder As String) As ArrayList
            Dim result As New ArrayList()
            ' With useHttpScript the server URL gets "acs.aspx" appended; otherwise server must
            ' already name the script. Scheme, LICID, user and password are URL-encoded. The event
            ' goes out as its number (1 or 2) and lcid as is.
            Dim url As String = String.Format("{0}{1}?event={2}&sch={3}&lic={4}&lcid={5}&user={6}&password={7}", server, If(useHttpScript, "acs.aspx", ""), CInt(eventCode),
                                              HttpUtility.UrlEncode(schemeGUID), HttpUtility.UrlEncode(licid), lcid, HttpUtility.UrlEncode(username), HttpUtility.UrlEncode(password))
            Dim answer As String = ""
            Try
                Using client As New Net.WebClient()
                    ' An HTTP error status makes DownloadString throw, which lands in the Catch
                    ' below. The WebClient is disposed either way.
                    answer = client.DownloadString(url)
                End Using
                Dim doc As New System.Xml.XmlDocument()
                doc.LoadXml(answer)
                ' Only Param elements directly under a Params root count. GetAttribute gives ""
                ' for a missing attribute.
                For Each node As System.Xml.XmlElement In doc.SelectNodes("/Params/Param")
                    result.Add(New ACSParam With {.Name = node.GetAttribute("Name"), .Value = node.GetAttribute("Value")})
                Next
            Catch ex As Exception
                ' A failed download or unparsable XML adds an Error parameter with the exception
                ' message. After a failed download it is the only entry, so callers can test for a
                ' parameter named "Error".
                result.Add(New ACSParam With {.Name = "Error", .Value = ex.Message})
            End Try
            ' Logging runs whether the request succeeded or failed; answer is still "" when the
            ' download itself failed. Each day gets its own acs_yyyyMMdd.log, and write errors are
            ' ignored, so logging never changes the result.
            If writeLog AndAlso logFolder > "" Then
                Try
                    Directory.CreateDirectory(logFolder)
                    File.AppendAllText(Path.Combine(logFolder, String.Format("acs_{0:yyyyMMdd}.log", Today)), String.Format("{0:HH:mm:ss} {1}{2}{3}{2}", Now, url, Environment.NewLine, answer))
                Catch ex As Exception
                End Try
            End If
            Return result
        End Function

    End Class

    Namespace dbSync
        Public Class PhoneLicensing

            Public Class SyncRequest
                Public Property RequestType As Enums.Sync.RequestType
                Public Property CustomerGUID As String
                Public Property LicenseKey As String
                Public Property Version As Integer
            End Class

            ''' <summary>
            ''' Asks the licence-sync service of the system config for the key's phones and stores their
            ''' status. No service gives no result; a failed request gives one result with its error.
            ''' </summary>
            Public Shared Function SyncLicenses(lic As XLicense.Lic, config As Config, version As Integer, requestType As Enums.Sync.RequestType, licenseKey As String) As List(Of Sync.SyncResult)
                Dim result As New List(Of Sync.SyncResult)
                ' Takes the first enabled service of type LicenseSync; And evaluates both
                ' conditions.
                Dim service = config.Services.Find(Function(x) x.Enabled And x.Type = Config.Service.ServiceType.LicenseSync)
                If service Is Nothing Then Return result
                ' CustomerGUID comes from the server licence. The request is serialized with the
                ' flag True and lic.saltKey, the same pair used to read the answer.
                Dim request As New SyncRequest With {.RequestType = requestType, .CustomerGUID = lic.customerGUID, .LicenseKey = licenseKey, .Version = version}
                Dim answer As Byte() = Nothing
                Dim status As Net.HttpStatusCode
                Dim ex As Exception = Nothing
                Dim answers As List(Of Sync.SyncResult) = Nothing
                ' A failed request and an answer that deserializes to Nothing both leave answers
                ' as Nothing.
                If HTTP.RequestPostFromURL(service.URI, Data.SerializeObject(request, True, lic.saltKey), 10, answer, status, ex) Then
                    answers = Data.DeserializeObject(Of List(Of Sync.SyncResult))(answer, True, lic.saltKey)
                End If
                If answers Is Nothing Then
                    ' The error text is the exception message when the request threw, otherwise
                    ' the HTTP status. Example: a reply that isn't a valid answer gives "No valid
                    ' answer: OK".
                    result.Add(New Sync.SyncResult With {.Errors = New List(Of String) From {If(ex Is Nothing, "No valid answer: " & status.ToString(), ex.Message)}})
                    Return result
                End If
                ' Only results without errors update the database, but every result, including
                ' those with errors, is returned to the caller.
                For Each r In answers.Where(Function(x) x.Errors.Count = 0)
                    For Each phone In r.PhoneIDs
                        ' Each phone's status is written to the row matching its key and phone ID;
                        ' a phone with no such row changes nothing.
                        SQL2.Execute("UPDATE ninja_keys_license_codes_phoneids SET PhoneStatus=@p2 WHERE LicenseKey=@p0 AND PhoneId=@p1", phone.LicenseKey, phone.PhoneId, phone.PhoneStatus)
                    Next
                Next
                Return answers
            End Function

        End Class
    End Namespace

End Namespace
