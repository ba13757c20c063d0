' Validates the licence page's incoming request, formats licence keys for display and shows
' localized status messages. A RequestUrlParams object is built first from the HttpRequest, from
' either an encrypted payload or plain query keys. CheckQueryString and ShowMessage then read its
' fields. On failure, both methods turn a ResponseStatus into an "ERROR [code] text" string, put
' it into the page and write it to the licence error log through
' Queries2.NinjaLicensing.AddLicenseErrorLog. The URL constants here are page-relative, unlike the
' "~" paths in Consts.URLs.
Imports System.Text

Public Class HelpersLicenseForm

    Public Enum ParentWindow
        ''' <summary>
        ''' NotSet is the zero value: it is what a failed Enum.TryParse leaves in
        ''' RequestUrlParams.Window, and CheckQueryString rejects it.
        ''' </summary>
        NotSet
        TfrmSettingsEditor
        TfrmLicenseSplash
        Dalmetro
    End Enum

    Public Enum LicenseImportResult
        NotSet
        BadBrand
        LicenseTooOld
        ImportError
    End Enum

    Public Enum SoftphoneApiResponses
        NotSet
        LockPhone
        RestartPhone
        CloseWindow
        TerminatePhone
        ImportLicense
        ExtendedWithoutCreateTrial
        ResponseStatusCodeChanged
    End Enum

    Public Enum AlertTypes
        Info
        [Error]
    End Enum

    Public Class URLs

        Public Class Javascripts
            Public Const jQuery = "js/jquery.min.js"
            Public Const jQueryCenter = "js/jquery.center.js"
            Public Const jQueryAK As String = "js/jquery.ak.js"
        End Class

        Public Class Css
            Public Const License As String = "css/license.css"
            Public Const LicenseDalmetro As String = "css/license_dalmetro.css"
            Public Const LicensePrototype As String = "css/license_prototype.css"
            Public Const LicenseVintage As String = "css/license_vintage.css"
            ''' <summary>
            ''' {0} takes a style name; for example "dalmetro" gives "css/license_dalmetro.css", the
            ''' same path as LicenseDalmetro.
            ''' </summary>
            Public Const LicenseFormat As String = "css/license_{0}.css"
        End Class

        Public Class Images
            Public Const Alert As String = "images/ico32_alert.png"
            Public Const Info As String = "images/ico32_info.png"
            Public Const Ok As String = "images/ico24_ok.png"
            Public Const Warning As String = "images/ico24_warning.png"
        End Class

    End Class

#Region "Method"

    ''' <summary>
    ''' Tests the conditions in order and keeps only the first failure, so a disabled licence hides
    ''' every missing parameter. On failure it replaces the whole form with a centred alert and logs
    ''' the status; it returns True only when no condition failed.
    ''' </summary>
    Public Shared Function CheckQueryString(ByVal lic As HelpersAutoprov.XLicense.Lic, ByVal request As RequestUrlParams, ByVal div_footer As System.Web.UI.HtmlControls.HtmlGenericControl) As Boolean

        ' Nothing for an enum is 0, which this method treats as "no failure"; the final return
        ' compares against that 0.
        Dim responseStatus As HelpersAutoprov.Enums.ResponseStatus = Nothing

        If Not lic.Licensing.Enabled Then
            responseStatus = HelpersAutoprov.Enums.ResponseStatus.Failure_License_Check_has_been_disabled
        ElseIf request.SessionID = "" Then
            responseStatus = HelpersAutoprov.Enums.ResponseStatus.Failure_Required_parameter_sessionId_is_missing_in_url
        ElseIf request.LicID = "" Then
            responseStatus = HelpersAutoprov.Enums.ResponseStatus.Failure_Required_parameter_licId_is_missing_in_url
        ElseIf request.scheme.GUID = "" Then
            responseStatus = HelpersAutoprov.Enums.ResponseStatus.Failure_Required_parameter_id_is_missing_in_url
        ElseIf request.BrandID = 0 Then
            responseStatus = HelpersAutoprov.Enums.ResponseStatus.Failure_Required_parameter_bid_is_missing_in_url
        ElseIf request.scheme.validUntil.Year > 1899 And CDate(request.scheme.validUntil) < Today Then
            responseStatus = HelpersAutoprov.Enums.ResponseStatus.Failure_Scheme_Expired
        ElseIf request.Window = ParentWindow.NotSet Then
            responseStatus = HelpersAutoprov.Enums.ResponseStatus.Failure_Required_parameter_Parent_Window_is_missing_in_url
        End If

        ' Hides the footer whether or not validation passed.
        If request.Window = ParentWindow.TfrmSettingsEditor Then
            div_footer.Visible = False
        End If

        ' The enum converts to Boolean as "not zero", so any failure code set above enters this
        ' block.
        If responseStatus Then
            ' For Failure_Scheme_Expired the text becomes "ERROR [<its numeric value>] Failure
            ' Scheme Expired".
            Dim errorMessage As String = String.Format("ERROR [{0}] {1}", CInt(responseStatus), Replace([Enum].GetName(GetType(HelpersAutoprov.Enums.ResponseStatus), responseStatus), "_", " "))
            ' Assumes the current handler is a Page; clearing the form's controls leaves the alert
            ' as the only visible content.
            Dim cPage As System.Web.UI.Page = CType(Web.HttpContext.Current.Handler, System.Web.UI.Page)
            cPage.Form.Controls.Clear()
            cPage.Form.InnerHtml = String.Format("<div style='position:absolute;top:40%;left:40%;text-align:center;'><img src='{0}' /><br>{1}</div>", URLs.Images.Alert, errorMessage)
            Queries2.NinjaLicensing.AddLicenseErrorLog(responseStatus, request.scheme.GUID, request.CuNr, request.LicenseKey, request.LicID, request.BrandID)
        End If

        Return (responseStatus = 0)

    End Function

    ''' <summary>
    ''' Removes every space first and then every "7107-" anywhere in the string, not only at the
    ''' start; for example "7107 - 1234" becomes "7107-1234" and then "1234".
    ''' </summary>
    Public Shared Function CustomerNumberWithoutPrefix(ByVal inCustomerNumber As String) As String

        inCustomerNumber = Replace(inCustomerNumber, " ", "")
        inCustomerNumber = Replace(inCustomerNumber, "7107-", "")

        Return inCustomerNumber

    End Function

    ''' <summary>
    ''' Collects the licence request from either the encrypted cloud payload or plain query keys,
    ''' then normalizes the customer number and loads the scheme profile. The object fields start as
    ''' new instances, so they stay usable when no profile is found.
    ''' </summary>
    Class RequestUrlParams

        Public scheme As New AutoprovLibs.v2.Structures.DB.Scheme
        Public schemeParams As New List(Of HelpersAutoprov.PhoneParams.AprParam)
        Public libParams As New AutoprovLibs.v2.libParams
        Public isDemo As Boolean
        Public PhoneState As Integer
        Public SchemeGUID As String
        Public LicID As String
        Public LicID_Left As String
        Public OldLicID As String
        Public OldLicID_Left As String
        Public PreviousLicID As String
        Public LangCode As Integer
        Public PartnerID As Integer
        Public BrandID As Integer
        Public CuNr As String
        Public Window As ParentWindow
        Public SessionID As String
        Public LicenseKey As String
        Public SDKIsInDemoMode As Boolean
        Public LocalPCUsername As String
        Public SoftwareVersion As String
        Public cloudRequestData As AutoprovLibs.v2017.Cloud.IncomingParams.Licenscing

        Public Sub New(ByVal requ As System.Web.HttpRequest, ByVal defaultLCID As Integer)

            ' Parses the raw URL query into a Request object, splitting on '&'.
            Dim request As AutoprovLibs.v2017.Cloud.Request = HelpersObnorelPublic.Data.QueryStringToObject(Of AutoprovLibs.v2017.Cloud.Request)(requ.Url.Query, "&")
            Dim requestType As AutoprovLibs.v2017.Cloud.Enums.RequestType
            ' A failed parse leaves requestType at 0. A numeric string parses to any integer, so
            ' an undefined value is also reset to 0; the encrypted branch therefore runs only for
            ' the exact ClientSecureLicensePage value.
            If [Enum].TryParse(request.requ, requestType) Then 'avoid error when Microsoft team corrupt the query string
                If Not [Enum].IsDefined(GetType(AutoprovLibs.v2017.Cloud.Enums.RequestType), requestType) Then
                    requestType = 0
                End If
            End If

            If requestType = AutoprovLibs.v2017.Cloud.Enums.RequestType.ClientSecureLicensePage Then

                Dim dataString = request.Data
                ' Turns spaces back into '+' before decryption, because a '+' in a query string
                ' can arrive as a space.
                dataString = Replace(dataString, " ", "+")
                dataString = AutoprovLibs.v2017.Cloud.AESCrypto.Decryption.String2String(dataString)
                ' The decrypted payload separates pairs with ';'; converting them to '&' lets the
                ' same query-string parser read it.
                dataString = Replace(dataString, ";", "&")

                cloudRequestData = HelpersObnorelPublic.Data.QueryStringToObject(Of AutoprovLibs.v2017.Cloud.IncomingParams.Licenscing)(dataString, "&")
                AutoprovLibs.v2017.Cloud.Tools.ParseRequestData(cloudRequestData)

                SessionID = cloudRequestData.SessionID
                BrandID = cloudRequestData.BrandID
                PartnerID = cloudRequestData.PartnerID

                LangCode = cloudRequestData.LCID

                SchemeGUID = cloudRequestData.SchemeGUID
                LicenseKey = cloudRequestData.LicenseKey
                CuNr = cloudRequestData.CustomerNumber
                PhoneState = cloudRequestData.PhoneState
                LicID = cloudRequestData.MachineID
                PreviousLicID = cloudRequestData.PrevMachineID
                SDKIsInDemoMode = cloudRequestData.SDKIsInDemoMode
                SoftwareVersion = cloudRequestData.SoftwareVersion
                LocalPCUsername = cloudRequestData.LocalPCUsername

                ' On failure Enum.TryParse sets Window to NotSet. This branch never assigns isDemo
                ' or OldLicID, so they keep their defaults.
                [Enum].TryParse(cloudRequestData.ParentWindow, Window)

            Else
                SchemeGUID = requ.QueryString("id")
                SessionID = requ.QueryString("sessionId")

                ' True when either isDemo or state is exactly "1"; the IsNumeric guards reject
                ' non-numeric text, and Or evaluates both sides.
                isDemo = ((IsNumeric(requ.QueryString("isDemo")) AndAlso requ.QueryString("isDemo") = "1")) Or (IsNumeric(requ.QueryString("state")) AndAlso requ.QueryString("state") = "1")

                LicID = requ.QueryString("licid")
                OldLicID = requ.QueryString("oid")
                PreviousLicID = requ.QueryString("prevlicid")
                CuNr = requ.QueryString("cunr")
                LicenseKey = requ.QueryString("aid")

                ' Integer.TryParse leaves 0 on bad or missing input, so a missing bid makes
                ' CheckQueryString report it.
                Integer.TryParse(requ.QueryString("pid"), PartnerID)
                Integer.TryParse(requ.QueryString("bid"), BrandID)

                Integer.TryParse(requ.QueryString("lcid"), LangCode)

                [Enum].TryParse(requ.QueryString("parentWindow"), Window)

                ' SessionID must already be read above, because it is the key for decrypting both
                ' the licence key and the old id.
                LicenseKey = Replace(LicenseKey, " ", "+")
                LicenseKey = HelpersAutoprov.HelpersNinjaTools.DecryptString(LicenseKey, SessionID)
                LicenseKey = AutoprovLibs.v1.JugglerLicenser.GetClearCode(LicenseKey)

                SoftwareVersion = ""

                OldLicID = Replace(OldLicID, " ", "+")
                OldLicID = HelpersAutoprov.HelpersNinjaTools.DecryptString(OldLicID, SessionID)

                HelpersAutoprov.LICID.ParseLICID(LicID, LicID_Left)
                HelpersAutoprov.LICID.ParseLICID(OldLicID, OldLicID_Left)

                ' Compared only after both ids have passed through ParseLICID; an old id equal to
                ' the current one is dropped.
                If OldLicID = LicID Then OldLicID = ""

            End If

            ' For an Integer, Nothing means 0, so a missing or unparsable lcid falls back to
            ' defaultLCID.
            If LangCode = Nothing Then LangCode = defaultLCID

            ' A Nothing CuNr compares as empty here, so it skips this block.
            If CuNr > "" Then
                ' Any customer number containing "template", in any letter case, is cleared
                ' entirely.
                If CuNr.ToLower.IndexOf("template") > -1 Then
                    CuNr = ""
                Else
                    ' Drops empty segments and those starting with "["; for example, from
                    ' "A-[B]--C" only A and C are kept for ArrayToString to join with "-".
                    Dim cuArray() As String = Split(CuNr, "-")
                    Dim uArray As New ArrayList
                    For I As Integer = 0 To cuArray.Length - 1
                        If cuArray(I) > "" AndAlso Not (cuArray(I).StartsWith("[")) Then uArray.Add(cuArray(I))
                    Next
                    CuNr = HelpersObnorelPublic.Common.ArrayToString(uArray, "-")
                End If
            End If

            If Not String.IsNullOrEmpty(SchemeGUID) Then
                Dim profile = HelpersAutoprov.Profiles.GetProfile(SchemeGUID)
                ' Without a profile, the freshly constructed scheme, parameter list and libParams
                ' stay in place.
                If Not profile Is Nothing Then
                    scheme = profile.Scheme
                    schemeParams = profile.AprParams
                    libParams = profile.LibParams
                    ' Profiles that use the XML licence response method also get their base
                    ' parameters reloaded.
                    If libParams.ParamValueIsTrue("\CompilerValue\License\ResponseMethod\XMLLicense") Then
                        libParams.BaseParams = AutoprovLibs.v2.libParams.ReadBaseParams(1)
                    End If
                End If
            End If

        End Sub
    End Class

    Public Class Formatting

        ''' <summary>
        ''' Groups the key into up to five hyphen-separated blocks of four characters, for example
        ''' "ABCDEFGHIJ" becomes "ABCD-EFGH". A trailing partial block, a key shorter than four
        ''' characters and anything past the 20th character are all dropped.
        ''' </summary>
        Public Shared Function FormatCode(ByVal licenseKey As String) As String

            Dim sb As New StringBuilder

            If licenseKey > "" Then
                If licenseKey.Length > 3 Then sb.Append(licenseKey.Substring(0, 4))
                If licenseKey.Length > 7 Then sb.AppendFormat("-{0}", licenseKey.Substring(4, 4))
                If licenseKey.Length > 11 Then sb.AppendFormat("-{0}", licenseKey.Substring(8, 4))
                If licenseKey.Length > 15 Then sb.AppendFormat("-{0}", licenseKey.Substring(12, 4))
                If licenseKey.Length > 19 Then sb.AppendFormat("-{0}", licenseKey.Substring(16, 4))
            End If

            Return sb.ToString

        End Function

        ''' <summary>
        ''' Shows the first two blocks in clear, masks blocks three and four, and keeps the last two
        ''' characters of block five, for example "ABCDEFGHIJKLMNOPQRST" becomes
        ''' "ABCD-EFGH-XXXX-XXXX-XXST". The same partial-block rules as FormatCode apply.
        ''' </summary>
        Public Shared Function FormatCodeHidden(ByVal licenseKey As String) As String

            Dim sb As New StringBuilder

            If licenseKey > "" Then
                If licenseKey.Length > 3 Then sb.Append(licenseKey.Substring(0, 4))
                If licenseKey.Length > 7 Then sb.AppendFormat("-{0}", licenseKey.Substring(4, 4))
                If licenseKey.Length > 11 Then sb.Append("-XXXX")
                If licenseKey.Length > 15 Then sb.Append("-XXXX")
                If licenseKey.Length > 19 Then sb.AppendFormat("-XX{0}", licenseKey.Substring(18, 2))
            End If

            Return sb.ToString

        End Function

    End Class

    Public Class Messages

        ''' <summary>
        ''' Puts an icon and a localized status text into the given table cells, then registers a
        ''' startup script that places the alert box directly under the anchor cell. The script uses
        ''' the client IDs passed in, so they must match the rendered elements.
        ''' </summary>
        Public Shared Sub ShowMessage(ByVal responseStatus As HelpersAutoprov.Enums.ResponseStatus, ByVal request As RequestUrlParams, ByVal td_alert_image As System.Web.UI.HtmlControls.HtmlTableCell, ByVal td_alert_message As System.Web.UI.HtmlControls.HtmlTableCell, ByVal div_alert_clientID As String, ByVal td_alertAnchor_clientID As String)

            ' Looks up strings from the "messages" resources for the request's language, with the
            ' licensing default LCID given as well.
            Dim resource = HelpersAutoprov.Helpers.Resources.GetResourceManager(Consts.Licensing.DefaultLCID, request.LangCode, "messages")

            Dim errorMessage As String = ""
            ' Statuses without a case, and lookups that return an empty string, fall back to the
            ' enum name below.
            Select Case responseStatus
                Case HelpersAutoprov.Enums.ResponseStatus.Failure_Empty_phone_id
                    errorMessage = HelpersAutoprov.Helpers.Resources.GetString(resource, False, "pa_Empty_phone_id")
                Case HelpersAutoprov.Enums.ResponseStatus.Failure_Customer_number_does_not_match
                    errorMessage = HelpersAutoprov.Helpers.Resources.GetString(resource, False, "pa_Customer_does_not_match")
                Case HelpersAutoprov.Enums.ResponseStatus.Failure_Phone_ID_and_license_combination_not_found
                    errorMessage = HelpersAutoprov.Helpers.Resources.GetString(resource, False, "pa_Phone_license_combination_not_found")
                Case HelpersAutoprov.Enums.ResponseStatus.Failure_Scheme_does_not_match
                    errorMessage = HelpersAutoprov.Helpers.Resources.GetString(resource, False, "pa_Scheme_does_not_match")
                Case HelpersAutoprov.Enums.ResponseStatus.Failure_Scheme_brand_id_has_a_wrong_format
                    errorMessage = HelpersAutoprov.Helpers.Resources.GetString(resource, False, "pa_Scheme_brand_id_has_a_wrong_format")
                Case HelpersAutoprov.Enums.ResponseStatus.Failure_Scheme_brand_id_has_a_negative_value
                    errorMessage = HelpersAutoprov.Helpers.Resources.GetString(resource, False, "pa_Scheme_brand_id_has_a_negative_value")
                Case HelpersAutoprov.Enums.ResponseStatus.Failure_Brand_id_is_not_authorized
                    errorMessage = HelpersAutoprov.Helpers.Resources.GetString(resource, False, "pa_Brand_id_is_not_authorized")
                Case HelpersAutoprov.Enums.ResponseStatus.Failure_No_corresponding_license_found_into_db
                    errorMessage = HelpersAutoprov.Helpers.Resources.GetString(resource, False, "pa_No_corresponding_license_found_into_db")
                Case HelpersAutoprov.Enums.ResponseStatus.Failure_Could_not_load_APR_template
                    errorMessage = HelpersAutoprov.Helpers.Resources.GetString(resource, False, "pa_Could_not_load_APR_template")
                Case HelpersAutoprov.Enums.ResponseStatus.Failure_Error_while_generating_license
                    errorMessage = HelpersAutoprov.Helpers.Resources.GetString(resource, False, "pa_Error_while_generating_license")
                Case HelpersAutoprov.Enums.ResponseStatus.Failure_License_is_not_active
                    errorMessage = HelpersAutoprov.Helpers.Resources.GetString(resource, False, "pa_License_is_not_active")
                Case HelpersAutoprov.Enums.ResponseStatus.Failure_License_counter_0_cause_of_update
                    errorMessage = HelpersAutoprov.Helpers.Resources.GetString(resource, False, "pa_License_counter_0_cause_of_update")
                Case HelpersAutoprov.Enums.ResponseStatus.Failure_License_is_expired
                    errorMessage = HelpersAutoprov.Helpers.Resources.GetString(resource, False, "pa_License_is_expired")
                Case HelpersAutoprov.Enums.ResponseStatus.Failure_Max_number_of_licenses_reached
                    errorMessage = HelpersAutoprov.Helpers.Resources.GetString(resource, False, "pa_Max_number_of_licenses_reached")
                Case HelpersAutoprov.Enums.ResponseStatus.Failure_Phone_banned
                    errorMessage = HelpersAutoprov.Helpers.Resources.GetString(resource, False, "pa_Phone_banned")
                Case HelpersAutoprov.Enums.ResponseStatus.Registration_Succeeded, HelpersAutoprov.Enums.ResponseStatus.Registration_Succeeded_No_need_to_send_other_requests, HelpersAutoprov.Enums.ResponseStatus.Registration_Succeeded_You_can_download_the_license_file, HelpersAutoprov.Enums.ResponseStatus.Registration_Succeeded_You_can_send_further_requests
                    errorMessage = HelpersAutoprov.Helpers.Resources.GetString(resource, False, "pa_Phone_registeration_succeeded")
                Case HelpersAutoprov.Enums.ResponseStatus.Deregistration_Succeeded, HelpersAutoprov.Enums.ResponseStatus.Deregistration_Succeeded_Sending_further_requests_is_not_allowed
                    errorMessage = HelpersAutoprov.Helpers.Resources.GetString(resource, False, "pa_Phone_deregisteration_succeeded")
            End Select

            If errorMessage = "" Then errorMessage = Replace([Enum].GetName(GetType(HelpersAutoprov.Enums.ResponseStatus), responseStatus), "_", " ")
            ' Every status gets the "ERROR [code]" prefix, including the registration and
            ' deregistration success statuses.
            errorMessage = String.Format("ERROR [{0}] {1}", CInt(responseStatus), errorMessage)

            Dim img_url = URLs.Images.Info
            ' Codes below 9001 get the alert icon and are logged; codes of 9001 and above get the
            ' info icon and are not logged.
            If CInt(responseStatus) < 9001 Then
                img_url = URLs.Images.Alert
                Queries2.NinjaLicensing.AddLicenseErrorLog(responseStatus, request.scheme.GUID, request.CuNr, request.LicenseKey, request.LicID, request.BrandID)
            End If

            Dim img As New System.Web.UI.WebControls.Image
            td_alert_image.Controls.Add(img)
            img.ImageUrl = img_url

            td_alert_message.InnerHtml = errorMessage

            Dim sb As New System.Text.StringBuilder
            Dim nl As String = System.Environment.NewLine

            sb.Append(nl + "$(function(){")
            ' The doubled braces in AppendFormat produce literal braces for the jQuery css object.
            sb.AppendFormat(nl + "  $('#{0}').css({{", div_alert_clientID)
            sb.Append(nl + "            'position':'absolute',")
            ' Sets top to the anchor's top plus its height, which places the alert just below the
            ' anchor; left matches the anchor's left edge.
            sb.AppendFormat(nl + "      'top':$('#{0}').position().top + $('#{0}').height(),", td_alertAnchor_clientID)
            sb.AppendFormat(nl + "      'left':$('#{0}').position().left", td_alertAnchor_clientID)
            sb.Append(nl + "        });")
            sb.Append(nl + "});")
            HelpersObnorelPublic.Scripts.RegStartupScript(sb.ToString, "key_js_license_ShowMessage")

        End Sub

    End Class

#End Region

End Class
