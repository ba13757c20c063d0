Imports System.Web
Imports System.Web.Script.Serialization
Imports HelpersAutoprov
Imports HelpersObnorelPublic
Imports HelpersLicensing_2015
Imports v2017 = AutoprovLibs.v2017.Cloud.Response_Licensing.License
Imports _responses = MyConfig.HelpersLicensing_2015.structures.HandlerResponse
Imports _requests = MyConfig.HelpersLicensing_2015.structures.HandlerRequest


Imports System

Public Class license_generate_demo
    Implements System.Web.IHttpHandler


    ''' <summary>
    ''' Builds a demo APR license file for the phone and, only if that succeeds, unregisters the
    ''' phone from the key it sent; the file is returned base64-encoded inside the JSON reply.
    ''' </summary>
    Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest

        Dim response As New _responses.ResponseSoftphoneAPI()

        Dim jsSerial As New JavaScriptSerializer
        Dim paramstr As String = context.Request.QueryString("form_data")
        ' form_data is a JSON-encoded RegisterPhone query parameter, and the key is passed through
        ' GetClearCode so it has the same form as the stored keys.
        Dim dataIn = jsSerial.Deserialize(Of _requests.RegisterPhone)(paramstr)
        dataIn.LicenseKey = AutoprovLibs.v1.JugglerLicenser.GetClearCode(dataIn.LicenseKey)

        Dim _license As XLicense.Lic = HttpContext.Current.Application("AppVarName_License")
        Dim urlParams As New HelpersLicenseForm.RequestUrlParams(HttpContext.Current.Request, Consts.Licensing.DefaultLCID)
        Dim action As New DoAction

        Dim responseStatus As Enums.ResponseStatus = Enums.ResponseStatus.NotSet
        Dim bytesAPR() As Byte = Nothing
        Dim errApr As String = ""


        ' For brand IDs 12 and 652 only, a request that sends neither a customer number nor a key
        ' gets fixed zero-filled values; if either field is filled, both are kept as sent.
        If (urlParams.BrandID = 12 Or urlParams.BrandID = 652) Then
            If (dataIn.CustomerNumber = "") And (dataIn.LicenseKey = "") Then
                dataIn.CustomerNumber = "00000000"
                dataIn.LicenseKey = "00000000000000000000"
            End If
        End If

        ' GenarateDemoAPR returns its results through bytesAPR and errApr, which are passed by
        ' reference.
        HelpersLicensing_2015.GenarateDemoAPR(context.Request.PhysicalApplicationPath, dataIn.CustomerNumber, dataIn.LicenseKey, urlParams.BrandID, urlParams.scheme.GUID, _license.autoprovURL, urlParams.schemeParams, bytesAPR, errApr)


        If (errApr = "") And (Not IsNothing(bytesAPR)) AndAlso bytesAPR.Length > 0 Then
            ' The key copied here is the value after cleanup and after any brand substitution
            ' above, so for those brands an empty request unregisters with the zero-filled key.
            Dim tmpUnMasterKey As String = dataIn.LicenseKey

            action.UnregisterPhone(tmpUnMasterKey, urlParams.LicID, urlParams.LicID_Left, urlParams.PreviousLicID)

            ' When generation fails, the status stays NotSet and errApr carries the reason.
            responseStatus = Enums.ResponseStatus.SuccessfullyGenerateKeyForDemo
        End If

        response.Error = errApr
        response.ResponseStatus = responseStatus
        response.ResponseStatusString = System.Enum.GetName(GetType(Enums.ResponseStatus), responseStatus)

        ' The license bytes and the softphone API XML are attached whenever bytes exist, whether
        ' or not errApr is set.
        If (Not IsNothing(bytesAPR)) AndAlso bytesAPR.Length > 0 Then
            response.LicenseKey = Convert.ToBase64String(bytesAPR)
            response.SoftphoneAPI = HelpersLicensing_2015.BuildXmlSoftphoneApi(urlParams.SessionID, HelpersLicenseForm.SoftphoneApiResponses.ExtendedWithoutCreateTrial, True, True)
        End If

        json.ResponseJSonObject(response)
    End Sub

    ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property

End Class
