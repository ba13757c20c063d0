Imports System.Web
Imports System.Web.Services
Imports System.Web.Script.Serialization
Imports HelpersAutoprov
Imports HelpersObnorelPublic
Imports AutoprovConsts
Imports HelpersLicensing_2015
Imports v2017 = AutoprovLibs.v2017.Cloud.Response_Licensing.License
Imports _responses = MyConfig.HelpersLicensing_2015.structures.HandlerResponse
Imports _requests = MyConfig.HelpersLicensing_2015.structures.HandlerRequest

Imports System

Public Class license_dalmetro_get_status
    Implements System.Web.IHttpHandler



    ''' <summary>
    ''' Reports whether the phone named by the URL's license IDs is registered under the given key,
    ''' as one of four statuses in a JSON reply; no license bytes are produced.
    ''' </summary>
    Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest

        Dim response As New _responses.ResponseSoftphoneAPI()

        Dim responseStatus As Enums.ResponseStatus = Enums.ResponseStatus.NotSet

        Dim _license As XLicense.Lic = HttpContext.Current.Application("AppVarName_License")
        Dim urlParams As New HelpersLicenseForm.RequestUrlParams(HttpContext.Current.Request, Consts.Licensing.DefaultLCID)
        Dim action As New DoAction()

        ' The key is looked up together with the scheme GUID and the current, left and previous
        ' license IDs; an empty LicenseKey on the result means no match.
        Dim licCode = action.GetActivationKey(urlParams.LicenseKey, urlParams.scheme.GUID, urlParams.LicID, urlParams.LicID_Left, urlParams.PreviousLicID)

        ' The checks run in order (missing key, then inactive key, then phone status), so an
        ' inactive key never reaches the phone lookup.
        If licCode.LicenseKey = "" Then
            responseStatus = Enums.ResponseStatus.err_LicKeyDoesntExist
        ElseIf Not (licCode.IsActive) Then
            responseStatus = Enums.ResponseStatus.Failure_License_is_not_active
        Else
            ' Only PhoneStatus.Active counts as registered; every other status value maps to
            ' DalmetroPhoneNotRegistered.
            Dim msgPhoneStatus As Enums.PhoneStatus = LICID.GetPhoneStatus(licCode, urlParams.LicID, urlParams.LicID_Left, urlParams.PreviousLicID, False)
            If msgPhoneStatus = Enums.PhoneStatus.Active Then

                responseStatus = Enums.ResponseStatus.DalmetroPhoneRegistered
            Else
                responseStatus = Enums.ResponseStatus.DalmetroPhoneNotRegistered
            End If
        End If


        response.ResponseStatus = responseStatus
        ' The enum name is sent next to the numeric status, so a client gets, for example,
        ' "DalmetroPhoneRegistered" without needing the enum table.
        response.ResponseStatusString = System.Enum.GetName(GetType(Enums.ResponseStatus), responseStatus)

        json.ResponseJSonObject(response)
    End Sub

    ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property

End Class
