' Resets a softphone to a demo license and answers with a JSON object. A single call to
' GenarateDemoAPR is fed from the request parameters, the application's physical path and the
' stored autoprov URL. It returns the key bytes and any error text through ByRef arguments. The
' status is set only when bytes come back without error.
Imports System.Web
Imports System.Web.Services


Imports HelpersAutoprov
Imports HelpersAutoprov.XLicense
Imports HelpersAutoprov.Enums

Imports HelpersObnorelPublic
Imports HelpersObnorelPublic.Common
Imports HelpersObnorelPublic.Enums
Imports HelpersObnorelPublic.json
Imports HelpersObnorelPublic.Ninja
Imports HelpersObnorelPublic.xml

Imports System.Web.Script.Serialization

Imports HelpersLicensing_2015.structures.HandlerResponse

Imports HelpersLicenseForm
Imports HelpersLicensing_2015


Public Class license_reset_lite
    Implements System.Web.IHttpHandler

    Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest

        Dim Response As New ResponseSoftphoneAPI

        Dim License As Lic = HttpContext.Current.Application("AppVarName_License")
        Dim req As New RequestUrlParams(HttpContext.Current.Request, Consts.Licensing.DefaultLCID)

        ' Keeps the enum's default value unless the demo key is built.
        Dim ResponseStatus As ResponseStatus = Nothing

        Dim bytesAPR() As Byte = Nothing
        Dim errApr As String = ""

        GenarateDemoAPR(context.Request.PhysicalApplicationPath, "", "", req.BrandID, req.scheme.GUID, License.autoprovURL, req.schemeParams, bytesAPR, errApr)

        ' Reporting the reset needs both an empty error string and a non-empty key.
        If errApr = "" And Not bytesAPR Is Nothing Then
            If bytesAPR.Length > 0 Then
                ResponseStatus = ResponseStatus.ResponseStatusLicenseResetted
            End If
        End If

        Response.Error = errApr
        Response.ResponseStatus = ResponseStatus
        Response.ResponseStatusString = [Enum].GetName(GetType(ResponseStatus), ResponseStatus)

        If Not bytesAPR Is Nothing Then
            If bytesAPR.Length > 0 Then
                ' The key is attached whenever bytes were returned, independently of the status
                ' check above.
                Response.LicenseKey = Convert.ToBase64String(bytesAPR, Base64FormattingOptions.None)
                Response.SoftphoneAPI = HelpersLicensing_2015.BuildXmlSoftphoneApi(req.SessionID, SoftphoneApiResponses.ResponseStatusCodeChanged, True, True)
            End If
        End If

        ResponseJSonObject(Response)

    End Sub

    ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
        Get
            ' False makes ASP.NET create a new handler instance for each request.
            Return False
        End Get
    End Property

End Class
