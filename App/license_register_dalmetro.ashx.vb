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

Public Class license_register_dalmetro
    Implements System.Web.IHttpHandler


    ''' <summary>
    ''' Registers a phone for Dalmetro. With no key supplied or found, it creates, stores and issues
    ''' a new key. With an existing key, it validates that key and issues an APR for it. The phone
    ''' is recorded only after an APR is produced.
    ''' </summary>
    Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest

        Dim response As New _responses.ResponseSoftphoneAPI()

        Dim responseStatus As Enums.ResponseStatus = Enums.ResponseStatus.NotSet
        Dim bytesAPR() As Byte = Nothing
        Dim errApr As String = ""

        Dim _license As XLicense.Lic = HttpContext.Current.Application("AppVarName_License")
        Dim urlParams As New HelpersLicenseForm.RequestUrlParams(HttpContext.Current.Request, Consts.Licensing.DefaultLCID)

        Dim action As New DoAction

        ' With no key in the URL, the handler first looks for a key already tied to this scheme
        ' and these license IDs, so a repeated call reuses that key instead of creating another.
        If (urlParams.LicenseKey = "") Then
            urlParams.LicenseKey = action.GetExistingLicenseKey(urlParams.scheme.GUID, urlParams.LicID, urlParams.LicID_Left, urlParams.PreviousLicID)
        End If

        ' Every APR issued by this handler carries this same fixed expiry, whichever branch
        ' produces it.
        Dim licExpirationDate As Date = New Date(2099, 12, 31, 23, 59, 59)

        If (urlParams.LicenseKey = "") Then

            ' Brand IDs from 100 through 599 count as custom brands when the key is generated: 100
            ' and 599 are custom, 600 is not.
            Dim isCustomBrand As Boolean = urlParams.BrandID >= 100 And urlParams.BrandID < 600

            ' The yyMMddHHmm format gives a ten-digit timestamp at minute precision, so IDs made
            ' within the same minute differ only in their random suffixes.
            Dim crGUIDDate As String = Format(Now, "yyMMddHHmm")
            Dim tmpLicR As String
            Dim tmpLicL As String
            Dim tmpCuNr As String
            Dim tmpLicID As String
            Dim licPrevID As String = ""

            Dim idTemplate As String = "4160261_{0}{1}"

            ' The right and left IDs combine the template prefix, the timestamp and four random
            ' characters; the customer number and license ID leave the timestamp slot empty and
            ' use ten random characters.
            tmpLicR = String.Format(idTemplate, crGUIDDate, HelpersObnorelPublic.Common.NewGUID(4).ToUpper)
            tmpLicL = String.Format(idTemplate, crGUIDDate, HelpersObnorelPublic.Common.NewGUID(4).ToUpper)
            tmpCuNr = String.Format(idTemplate, "", HelpersObnorelPublic.Common.NewGUID(10).ToUpper)
            tmpLicID = String.Format(idTemplate, "", HelpersObnorelPublic.Common.NewGUID(10).ToUpper)

            Dim licClearCode = action.GenerateLicenseKey(isCustomBrand, Now, False)

            Dim nullDate As New Date(1899, 12, 31)
            ' Only a successful save leads to an APR attempt; if the save fails, the status
            ' becomes err_LicKeyNotSaved and no bytes are returned.
            Dim licCodeAdded As Boolean = Queries2.NinjaLicensing.SaveLicense(_license.Licensing.UseInternRequest, _license.customerGUID, "", "", "", tmpLicR, tmpLicL, urlParams.scheme.GUID, urlParams.BrandID, Now, licClearCode, 1, 1, False, Now, nullDate, tmpCuNr, tmpLicID, licPrevID)
            If licCodeAdded Then
                ' GenerateKeyAPR sets responseStatus, bytesAPR and errApr through its trailing
                ' arguments.
                action.GenerateKeyAPR(licClearCode, licExpirationDate, Enums.RegUnregReason.DalmetroRegistration, False, urlParams.LicID, urlParams.LicID_Left, urlParams.PreviousLicID, responseStatus, bytesAPR, errApr)


                ' The phone is registered against the new key only when a non-empty APR came back
                ' without error; otherwise the newly saved key is deleted, so the existing-key
                ' lookup above will not find it on a later call.
                If errApr = "" And (Not IsNothing(bytesAPR)) AndAlso bytesAPR.Length > 0 Then
                    action.RegisterPhone("", licClearCode, urlParams.LicID, True)
                Else
                    'remove key from database
                    Queries2.NinjaLicensing.RemoveLicense(licClearCode)
                End If
            Else
                responseStatus = Enums.ResponseStatus.err_LicKeyNotSaved
            End If

        Else
            ' An existing key goes through the same missing and inactive checks as the status
            ' handler before any APR is built.
            Dim key = action.GetActivationKey(urlParams.LicenseKey, urlParams.scheme.GUID, urlParams.LicID, urlParams.LicID_Left, urlParams.PreviousLicID)
            If key.LicenseKey = "" Then
                responseStatus = Enums.ResponseStatus.err_LicKeyDoesntExist
            ElseIf Not (key.IsActive) Then
                responseStatus = Enums.ResponseStatus.Failure_License_is_not_active
            Else
                action.GenerateKeyAPR(key.LicenseKey, licExpirationDate, Enums.RegUnregReason.DalmetroRegistration, False, urlParams.LicID, urlParams.LicID_Left, urlParams.PreviousLicID, responseStatus, bytesAPR, errApr)
                If errApr = "" And (Not IsNothing(bytesAPR)) AndAlso bytesAPR.Length > 0 Then
                    ' This branch passes the looked-up key object to RegisterPhone, whereas the
                    ' new-key branch passes the clear code string.
                    action.RegisterPhone(key, urlParams.LicID)
                End If
            End If
        End If


        response.Error = errApr
        response.ResponseStatus = responseStatus
        response.ResponseStatusString = System.Enum.GetName(GetType(Enums.ResponseStatus), responseStatus)

        ' Bytes and softphone XML are attached from either branch whenever generation produced
        ' data.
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
