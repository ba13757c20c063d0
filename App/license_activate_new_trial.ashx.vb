' Issues a trial license to a softphone over HTTP and answers with a JSON object. The request
' parameters and the application-wide license settings drive a DoAction instance. It first turns
' away callers that already hold a brand license. Otherwise it generates a key, saves the license
' record, builds the key bytes and registers the phone. A saved record is removed again when the
' key bytes cannot be built, and every path ends by sending the error text, status and status
' name.
Imports System.Web
Imports System.Web.Services


Imports HelpersAutoprov
Imports HelpersAutoprov.XLicense
Imports HelpersAutoprov.Enums
Imports System.Web.Script.Serialization

Imports HelpersObnorelPublic
Imports HelpersObnorelPublic.Common
Imports HelpersObnorelPublic.Enums
Imports HelpersObnorelPublic.json
Imports HelpersObnorelPublic.Ninja

Imports HelpersLicensing_2015.structures.HandlerResponse
Imports HelpersLicenseForm
Imports HelpersLicensing_2015

Public Class license_activate_new_trial
    Implements System.Web.IHttpHandler

    Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest

        Dim Response As New ResponseSoftphoneAPI
        Dim JSS As New JavaScriptSerializer

        Dim ResponseStatus As ResponseStatus = Nothing

        Dim LicenseKey() As Byte = Nothing
        Dim Error1 As String = ""
        ' Application-wide license settings, read here for the trial length, the customer GUID and
        ' whether saving goes through an internal request.
        Dim License As Lic = HttpContext.Current.Application("AppVarName_License")

        Dim req As New RequestUrlParams(HttpContext.Current.Request, 1033)

        'CHECK LLK
        Dim dw As New DoAction

        'GENERO LA NUOVA LICENZA
        'BrandID = 100-599
        If dw.HasBrandLicense(req.scheme.GUID, req.LicID, req.LicID_Left, req.PreviousLicID) Then
            ' No license is generated on this path, so LicenseKey stays Nothing and the response
            ' carries only this status.
            ResponseStatus = ResponseStatus.ResponseStatusSoftphoneLicensedWithDifferentBrand
        Else

            ' The identifier is the current time to the minute followed by four random characters.
            ' It is reused below as licensee, reference, MAC address and k-number.
            Dim trialID As String = String.Format("TRIAL_{0:yyMMddHHmm}{1}", Now, Common.GetRandomString(4, RamdomType.AZ_09))
            Dim LicKeyDemo As String
            Dim Licensee As String
            Dim OtherField As String
            Dim Reference As String
            Dim MACAddress As String
            Dim kNumber As String

            kNumber = trialID
            MACAddress = trialID
            Licensee = trialID
            Reference = trialID
            OtherField = ""
            ' Brand IDs 100 through 599 count as custom brands: 599 gives True and 600 gives
            ' False.
            Dim isCustomBrand As Boolean = (req.BrandID >= 100 And req.BrandID < 600)

            LicKeyDemo = dw.GenerateLicenseKey(isCustomBrand, Date.Now, True)
            ' A trial lasts at least seven days: a TrialDays of 3 gives 7 days, while 30 gives 30.
            Dim expire As Date = Date.Now.AddDays(Math.Max(License.Licensing.TrialDays, 7))

            ' A False result from saving is reported as a license generated earlier under a
            ' different brand.
            If Queries2.NinjaLicensing.SaveLicense(License.Licensing.UseInternRequest,
                                                 License.customerGUID,
                                                 "", "", "",       'reseller - email - site
                                                 Licensee,
                                                 Reference,
                                                 req.scheme.GUID,
                                                 req.BrandID,
                                                 Date.Now,
                                                 LicKeyDemo,
                                                 1,
                                                 1,
                                                 True,
                                                 Date.Now,
                                                 expire,
                                                 MACAddress,
                                                 kNumber,
                                                 OtherField
                                                ) Then

                ' ResponseStatus, LicenseKey and Error1 are filled through ByRef arguments, and
                ' the response below is built from them.
                dw.GenerateKeyAPR(LicKeyDemo, Date.Now, RegUnregReason.TrialGeneration, False, req.LicID, req.LicID_Left, req.PreviousLicID, ResponseStatus, LicenseKey, Error1)

                ' And binds tighter than AndAlso, so Length is only read once the key is known not
                ' to be Nothing.
                If Error1 = "" And Not LicenseKey Is Nothing AndAlso LicenseKey.Length > 0 Then

                    'MEMORIZZO PRIMA DI TUTTO LA DATA DI INSTALLAZIONE
                    dw.RegisterPhone("", LicKeyDemo, req.LicID, True)
                Else

                    ' Undoes the save above, so a failed key build leaves no stored license
                    ' behind.
                    Queries2.NinjaLicensing.RemoveLicense(LicKeyDemo)
                End If
            Else
                ResponseStatus = ResponseStatus.ResponseStatusLicenseGeneratedPrevoiuslyWithDifferentBrand
            End If
        End If

        Response.Error = Error1
        Response.ResponseStatus = ResponseStatus
        ' Adds the status as its enum name, alongside the numeric value.
        Response.ResponseStatusString = [Enum].GetName(GetType(ResponseStatus), ResponseStatus)

        ' The key and the softphone XML are attached only when bytes were produced; otherwise
        ' those fields stay unset.
        If Not LicenseKey Is Nothing Then
            If LicenseKey.Length > 0 Then
                Response.LicenseKey = Convert.ToBase64String(LicenseKey, Base64FormattingOptions.None)
                Response.SoftphoneAPI = HelpersLicensing_2015.BuildXmlSoftphoneApi(req.SessionID, SoftphoneApiResponses.ResponseStatusCodeChanged, True, False)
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
