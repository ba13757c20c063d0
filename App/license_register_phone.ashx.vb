Imports System.Web
Imports HelpersAutoprov
Imports HelpersLicensing_2015
Imports AutoprovLibs.v2017.Cloud
Imports _requests = MyConfig.HelpersLicensing_2015.structures.HandlerRequest

Public Class license_register_phone
    Implements System.Web.IHttpHandler

    ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Checks the phone's customer number and key against the stored key, then checks the scheme or
    ''' brand, then asks whether registration is allowed. When it is allowed, the phone is
    ''' registered and the reply carries either key data or a newly generated APR file. Each failed
    ''' check writes its own status response and ends processing.
    ''' </summary>
    Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest

        Dim _license As XLicense.Lic = HttpContext.Current.Application("AppVarName_License")
        Dim urlParams As New HelpersLicenseForm.RequestUrlParams(HttpContext.Current.Request, Consts.Licensing.DefaultLCID)

        Dim JugglerLicensing As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_license_codes)
        Dim JugglerLicensingCounter As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_license_codes_counters)
        Dim JugglerLicensingErr As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_license_codes_errors)

        Dim jLicenser As New AutoprovLibs.v1.KeysLicense(_license.Licensing.TrialDays, "MASTER_KEY_PLACEHOLDER", JugglerLicensing, JugglerLicensingCounter, JugglerLicensingErr)
        Dim _autoprov As New AutoprovLibs.v1.KeysLicense.Autoprovisioning


        Dim paramstr As String = context.Request.QueryString("form_data")
        Dim jsSerial As New Script.Serialization.JavaScriptSerializer
        Dim form_cuNr As String = ""


        Dim form_LicKey As String = ""

        ' useLicCode chooses the reply form further down: True sends key data, False generates and
        ' sends an APR file.
        Dim useLicCode As Boolean = urlParams.libParams.ParamValueIsTrue("\CompilerValue\License\ResponseMethod\XMLLicense")

        Dim ninja_license_code As AutoprovLibs.v1.KeysLicense.Autoprovisioning.JugglerKey

        ' Without form_data, the customer number and key come from the URL; with form_data, they
        ' come from the JSON body, and a body that deserializes to Nothing leaves both empty.
        If paramstr Is Nothing Then

            form_cuNr = urlParams.CuNr
            form_LicKey = urlParams.LicenseKey
        Else
            Dim dataIn = jsSerial.Deserialize(Of _requests.RegisterPhone)(paramstr)
            If Not IsNothing(dataIn) Then
                form_cuNr = Trim(dataIn.CustomerNumber)
                If (form_cuNr > "") Then
                    ' Only the first "7107-" is removed, so "7107-7107-5" becomes "7107-5" and
                    ' "12-7107-5" is unchanged.
                    If (form_cuNr.StartsWith("7107-")) Then
                        form_cuNr = Replace(form_cuNr, "7107-", "", , 1)
                    End If
                End If
                form_LicKey = dataIn.LicenseKey
            End If
        End If

        ' The key is normalized with GetClearCode before lookup, as the other handlers do.
        form_LicKey = AutoprovLibs.v1.JugglerLicenser.GetClearCode(form_LicKey)

        ' The stored key is resolved for these license IDs; an empty LicenseKey on the result
        ' gives InvalidLicenseCode.
        ninja_license_code = _autoprov.GetJugglerKey(form_LicKey, urlParams.LicID, urlParams.LicID_Left, urlParams.PreviousLicID)


        If (ninja_license_code.LicenseKey = "") Then
            HelpersLicensing_2015.Response.DoResponse(Enums.ResponseStatus.InvalidLicenseCode, urlParams.LangCode)
        ElseIf Not (_autoprov.CustomerNumberMatches(form_cuNr, ninja_license_code.CustomerNumber)) Then
            HelpersLicensing_2015.Response.DoResponse(Enums.ResponseStatus.WrongCustomerNumber, urlParams.LangCode)
        Else


            ' Test keys and non-brand schemes must match the request's scheme GUID exactly; brand
            ' schemes skip the GUID check and are checked by brand ID instead.
            If (ninja_license_code.IsTestKey Or Not (urlParams.scheme.isBrand)) Then
                If ninja_license_code.SchemeGUID <> urlParams.scheme.GUID Then
                    HelpersLicensing_2015.Response.DoResponse(Enums.ResponseStatus.WrongScheme, urlParams.LangCode)
                    Exit Sub
                End If
            Else
                Dim brandID As Integer = -1
                Dim brandParams As List(Of PhoneParams.AprParam) = urlParams.schemeParams

                ' A BrandID parameter that is not numeric gives SchemHasWrongBrandID, while a
                ' numeric but negative one gives SchemeNoBrandID.
                Dim _brandID = PhoneParams.GetAprParamValue(urlParams.schemeParams, "\Brand\BrandID")
                If (IsNumeric(_brandID)) Then
                    brandID = CInt(_brandID)
                Else
                    HelpersLicensing_2015.Response.DoResponse(Enums.ResponseStatus.SchemHasWrongBrandID, urlParams.LangCode)
                    Exit Sub
                End If

                If (brandID < 0) Then
                    HelpersLicensing_2015.Response.DoResponse(Enums.ResponseStatus.SchemeNoBrandID, urlParams.LangCode)
                    Exit Sub
                End If


                ' AlternativeBrandIDs is a semicolon-separated list whose non-numeric entries are
                ' skipped, so "20;x;31" with scheme brand 5 allows 5, 20 and 31.
                Dim _AlternativeBrandIDs As String = PhoneParams.GetAprParamValue(brandParams, "\CompilerValue\License\Wizard\AlternativeBrandIDs")
                Dim AlternativeBrandIDs() As String = Split(_AlternativeBrandIDs, ";")

                Dim validBrandIDs As New ArrayList
                validBrandIDs.Add(brandID)

                For Each altBrandID As String In AlternativeBrandIDs
                    If IsNumeric(altBrandID) Then
                        validBrandIDs.Add(CInt(altBrandID))
                    End If
                Next


                ' The stored key's brand must be the scheme's own brand or one of the
                ' alternatives.
                If Not validBrandIDs.Contains(ninja_license_code.BrandID) Then
                    HelpersLicensing_2015.Response.DoResponse(Enums.ResponseStatus.BrandMismatch, urlParams.LangCode)
                    Exit Sub
                End If

            End If


            Dim bytesAPR() As Byte = Nothing
            Dim errApr As String = ""

            ' The license count check is skipped only when the parameter is exactly "1"; values
            ' such as "true" leave the check on.
            Dim dontCheckLicenseCount As Boolean = "1" = PhoneParams.GetAprParamValue(urlParams.schemeParams, "\CompilerValue\DontCheckLicenseCount")
            ' Only the three ok_ results continue to registration; any other result is sent back
            ' to the phone unchanged.
            Dim qResult As Enums.ResponseStatus = _autoprov.CheckRegisterPhone(ninja_license_code.CustomerNumber, ninja_license_code.LicenseKey, urlParams.LicID, urlParams.LicID_Left, urlParams.PreviousLicID, dontCheckLicenseCount)


            If (qResult = Enums.ResponseStatus.ok_LicKeyIsValid Or qResult = Enums.ResponseStatus.ok_LicKeyCanBeRegistered Or qResult = Enums.ResponseStatus.ok_LicKeyCanBeRegisteredBrand) Then
                Dim action As New DoAction

                If (useLicCode) Then
                    ' In the key-data path the phone is registered before the reply is written, no
                    ' APR is generated, and errApr stays empty.
                    action.RegisterPhone(ninja_license_code, urlParams.LicID)
                    HelpersLicensing_2015.Response.DoResponse(qResult, urlParams, ninja_license_code, Response_Licensing.License.ActionType.Registration, True, errApr)
                Else
                    ' For one specific customer GUID the APR date is the current time; every other
                    ' customer uses the key's stored license date.
                    Dim licenceDate As Date = CDate(IIf(_license.customerGUID = "6147583a1be845a5b015058a12f2844c", Now, ninja_license_code.LicenseDate))
                    ' Whether P2P encryption is enabled is decided per purchase (shop customer,
                    ' invoice and article) by a remote call that yields False on any failure.
                    Dim EnableP2PEncryption As Boolean = CheckEnableP2PEncryption(ninja_license_code.ShopCustomerGUID, ninja_license_code.ShopInvoiceGUID, ninja_license_code.ShopArticleGUID)
                    action.GenerateKeyAPR(ninja_license_code.LicenseKey, licenceDate, Enums.RegUnregReason.Registration, EnableP2PEncryption, urlParams.LicID, urlParams.LicID_Left, urlParams.PreviousLicID, qResult, bytesAPR, errApr)
                    ' The phone is registered only when a non-empty APR came back without error,
                    ' but the reply is sent in either case.
                    If (String.IsNullOrEmpty(errApr)) And (Not IsNothing(bytesAPR)) AndAlso bytesAPR.Length > 0 Then
                        action.RegisterPhone(ninja_license_code, urlParams.LicID)
                    End If
                    ' The response type flag is True only when the request came from the Dalmetro
                    ' parent window.
                    Dim replaceLicenseFileResponseType = urlParams.Window = HelpersLicenseForm.ParentWindow.Dalmetro
                    HelpersLicensing_2015.Response.DoResponse(qResult, bytesAPR, urlParams.SessionID, replaceLicenseFileResponseType, "")
                End If
            Else
                HelpersLicensing_2015.Response.DoResponse(qResult, urlParams.LangCode)
            End If

        End If
    End Sub

    ''' <summary>
    ''' Asks the first enabled ObnorelAdmin service whether P2P encryption is on for the given
    ''' purchase. It returns False when there is no such service, when the service has an empty URI,
    ''' or when any step throws.
    ''' </summary>
    Private Function CheckEnableP2PEncryption(customerGUID As String, invoiceGUID As String, articleGUID As String) As Boolean
        Try

            Dim _config = AutoprovLibs.v2.Config.GetConfig(False, 0)
            Dim _service = _config.Services.Find(Function(x) x.Enabled And x.Type = AutoprovLibs.v2.Structures.Config.Service.ServiceType.ObnorelAdmin)
            If (Not IsNothing(_service)) AndAlso _service.URI > "" Then
                Dim sessionID As String = HelpersObnorelPublic.Common.NewGUID(32)
                ' The service URI is a format string filled with a new 32-character session ID and
                ' the request type. The same session ID is used to serialize the request and to
                ' deserialize the reply, so both sides must agree on it.
                Dim url = String.Format(_service.URI, sessionID, 20162031)
                Dim req As New AutoprovSharedLibs.Structures.ObnorelAdmin.Request.RequestEnableP2PEncryption With
                {
                    .TimeStamp = Now,
                    .RequestType = 20162031,
                    .CustomerGUID = customerGUID,
                    .InvoiceGUID = invoiceGUID,
                    .ArticleGUID = articleGUID
                }
                Dim data As Byte() = HelpersObnorelPublic.Data.SerializeObject(Of AutoprovSharedLibs.Structures.ObnorelAdmin.Request.RequestEnableP2PEncryption)(req, True, sessionID)
                Dim resp As Byte() = Nothing
                Dim _httpStatus = System.Net.HttpStatusCode.OK
                Dim _ex As Exception = Nothing

                HelpersObnorelPublic.HTTP.RequestPostFromURL(url, data, 3, resp, _httpStatus, _ex)
                Dim _enableP2PEncryption = HelpersObnorelPublic.Data.DeserializeObject(Of AutoprovSharedLibs.Structures.ObnorelAdmin.Response.ResponseEnableP2PEncryption)(resp, True, sessionID)
                Return _enableP2PEncryption.EnableP2PEncryption
            End If

        Catch ex As Exception

        End Try
        ' Reached when no usable service is configured and after any exception caught above.
        Return False
    End Function

End Class
