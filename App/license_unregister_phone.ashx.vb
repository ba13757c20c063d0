Imports System.Web
Imports System.Web.Services
Imports System.Web.HttpContext
Imports System.Web.Script.Serialization
Imports HelpersAutoprov
Imports HelpersObnorelPublic
Imports AutoprovConsts
Imports AutoprovLibs
Imports HelpersLicensing_2015
Imports v2017 = AutoprovLibs.v2017.Cloud.Response_Licensing.License
Imports _responses = MyConfig.HelpersLicensing_2015.structures.HandlerResponse
Imports _requests = MyConfig.HelpersLicensing_2015.structures.HandlerRequest


Imports System

Public Class license_unregister_phone
    Implements System.Web.IHttpHandler


    ''' <summary>
    ''' Unregisters a phone from a license key. In key-data mode it unregisters directly. Otherwise
    ''' it first generates a demo APR to send back, and unregisters only if generation succeeds.
    ''' </summary>
    Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest

        Dim jsSerial As New JavaScriptSerializer
        Dim paramstr As String = context.Request.QueryString("form_data")

        Dim dataIn = jsSerial.Deserialize(Of _requests.RegisterPhone)(paramstr)
        ' The customer number is trimmed and its first "7107-" prefix removed as in the
        ' registration handler, and the key is normalized with GetClearCode.
        dataIn.CustomerNumber = Trim(dataIn.CustomerNumber)
        If (dataIn.CustomerNumber > "") Then
            If (dataIn.CustomerNumber.StartsWith("7107-")) Then
                dataIn.CustomerNumber = Replace(dataIn.CustomerNumber, "7107-", "", , 1)
            End If
        End If
        dataIn.LicenseKey = AutoprovLibs.v1.JugglerLicenser.GetClearCode(dataIn.LicenseKey)

        Dim _license As XLicense.Lic = HttpContext.Current.Application("AppVarName_License")
        Dim urlParams As New HelpersLicenseForm.RequestUrlParams(HttpContext.Current.Request, Consts.Licensing.DefaultLCID)

        Dim useLicCode As Boolean = urlParams.libParams.ParamValueIsTrue("\CompilerValue\License\ResponseMethod\XMLLicense")

        Dim responseStatus As Enums.ResponseStatus = Enums.ResponseStatus.NotSet
        Dim bytesAPR() As Byte = Nothing
        Dim errApr As String = ""

        ' Both a key and a license ID must be non-empty; otherwise the reply carries the NotSet
        ' status.
        If dataIn.LicenseKey > "" And urlParams.LicID > "" Then
            ' The key is copied before the brand substitution below, so unregistration uses the
            ' key the phone sent even when the demo is built from zero-filled values.
            Dim tmpUnMasterKey As String = dataIn.LicenseKey


            Dim action As New DoAction

            If (useLicCode) Then

                Dim _autoprov As New AutoprovLibs.v1.KeysLicense.Autoprovisioning
                Dim ninja_license_code = _autoprov.GetJugglerKey(dataIn.LicenseKey, urlParams.LicID, urlParams.LicID_Left, urlParams.PreviousLicID)

                ' The stored key is looked up for these license IDs and the phone is unregistered
                ' through it, with the status taken from UnregisterPhone's return value.
                responseStatus = action.UnregisterPhone(ninja_license_code, urlParams.LicID)
                HelpersLicensing_2015.Response.DoResponse(responseStatus, urlParams, ninja_license_code, v2017.ActionType.Unregistration, False, errApr)
            Else
                ' For brands 12 and 652 the demo is always built from fixed zero-filled values,
                ' whatever was sent, unlike the demo handler, which substitutes them only when
                ' both fields are empty.
                If (urlParams.BrandID = 12 Or urlParams.BrandID = 652) Then
                    dataIn.CustomerNumber = "00000000"
                    dataIn.LicenseKey = "00000000000000000000"
                End If

                HelpersLicensing_2015.GenarateDemoAPR(context.Request.PhysicalApplicationPath, dataIn.CustomerNumber, dataIn.LicenseKey, urlParams.BrandID, urlParams.scheme.GUID, _license.autoprovURL, urlParams.schemeParams, bytesAPR, errApr)



                ' If generation fails, the phone stays registered, the status remains NotSet, and
                ' errApr carries the reason.
                If String.IsNullOrEmpty(errApr) And (Not IsNothing(bytesAPR)) AndAlso bytesAPR.Length > 0 Then
                    responseStatus = action.UnregisterPhone(tmpUnMasterKey, urlParams.LicID, urlParams.LicID_Left, urlParams.PreviousLicID)
                End If

                ' The generated bytes, if any, go back with the session ID and errApr in a single
                ' reply.
                HelpersLicensing_2015.Response.DoResponse(responseStatus, bytesAPR, urlParams.SessionID, True, errApr)
            End If
        Else
            HelpersLicensing_2015.Response.DoResponse(responseStatus, urlParams.LangCode)
        End If

    End Sub

    ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property

End Class
