' Builds softphone license files (APR byte buffers) and the JSON responses that carry them.
' DoAction.GenerateKeyAPR checks a license key against the scheme or brand in the current HTTP
' request and asks whether the phone may register. It then logs the registration and calls the
' private GenarateAPR, which fills a parameter list and renders it through a template file.
' GenarateDemoAPR does the same for unlicensed installs, trying a chain of templates in turn. The
' Response overloads wrap the result (a base64 APR or cloud license XML) with an encrypted
' SoftphoneApi command from BuildXmlSoftphoneApi and write it out as JSON, while PageTools turns a
' ResponseStatus into display text.
Imports AutoprovConsts
Imports HelpersAutoprov.Enums
Imports Newtonsoft.Json


Public Class HelpersLicensing_2015

   ''' <summary>
   ''' Template settings are read from the incoming scheme parameters first, because the next lines
   ''' rebind schemeParams to a fresh list. That list holds only license values, so no CompilerValue
   ''' entry reaches the serialized template content. The byte result and any error text go back
   ''' through the ByRef APR and [error] arguments.
   ''' </summary>
   Private Shared Sub GenarateAPR(schemeParams As List(Of HelpersAutoprov.PhoneParams.AprParam), activationKey As AutoprovLibs.v1.KeysLicense.Autoprovisioning.JugglerKey, licenseDate As Date, enableP2PEncryption As Boolean, ByRef APR As Byte(), ByRef [error] As String)
      Dim pTemplatePathTransparent As String = HelpersAutoprov.PhoneParams.GetAprParamValue(schemeParams, "\CompilerValue\License\Wizard\XKYFile")
      Dim pTemplatePathDemo As String = HelpersAutoprov.PhoneParams.GetAprParamValue(schemeParams, "\CompilerValue\License\Wizard\TrialPeriodXKYFile")
      Dim pUseAlternativeXKY As Boolean = HelpersAutoprov.PhoneParams.GetAprParamValue(schemeParams, "\CompilerValue\License\Wizard\AlternativeXKY_1Enabled") = "1"
      Dim pAlternativeXKY As String = HelpersAutoprov.PhoneParams.GetAprParamValue(schemeParams, "\CompilerValue\License\Wizard\AlternativeXKY_1File")
      ' The GUID lists are semicolon separated, so "a;b" gives two entries; Array.IndexOf later
      ' needs an exact, case-sensitive string match against ShopArticleGUID.
      Dim pAlternativeXKYGUIDs() As String = Split(HelpersAutoprov.PhoneParams.GetAprParamValue(schemeParams, "\CompilerValue\License\Wizard\AlternativeXKY_1GUIDS"), ";")
      Dim pUseAlternativeXKY_2 As Boolean = HelpersAutoprov.PhoneParams.GetAprParamValue(schemeParams, "\CompilerValue\License\Wizard\AlternativeXKY_2Enabled") = "1"
      Dim pAlternativeXKY_2 As String = HelpersAutoprov.PhoneParams.GetAprParamValue(schemeParams, "\CompilerValue\License\Wizard\AlternativeXKY_2File")
      Dim pAlternativeXKY_2_GUIDs() As String = Split(HelpersAutoprov.PhoneParams.GetAprParamValue(schemeParams, "\CompilerValue\License\Wizard\AlternativeXKY_2GUIDS"), ";")
      ' Rebinding only changes the local reference, because the list is passed ByVal; the caller's
      ' list object is not modified by the Adds below.
      schemeParams = New List(Of HelpersAutoprov.PhoneParams.AprParam)
      schemeParams.Add(New HelpersAutoprov.PhoneParams.AprParam("\System\IsDemoVersion", "0"))
      schemeParams.Add(New HelpersAutoprov.PhoneParams.AprParam("\License\ActivationID", activationKey.LicenseKey))
      ' The custom format uses hyphens in the time part, so a time of 14:05:09 is written as
      ' "14-05-09" after a literal T.
      schemeParams.Add(New HelpersAutoprov.PhoneParams.AprParam("\License\CreatedAt", Format(licenseDate, "yyyy-MM-ddTHH-mm-ss")))
      schemeParams.Add(New HelpersAutoprov.PhoneParams.AprParam("\License\TimeBomb", Format(activationKey.ValidUntil, "yyyy-MM-ddTHH-mm-ss")))
      ' ValidDays is written as "365" for every key, whatever ValidUntil says.
      schemeParams.Add(New HelpersAutoprov.PhoneParams.AprParam("\License\ValidDays", CStr(365)))
      schemeParams.Add(New HelpersAutoprov.PhoneParams.AprParam("\License\FirstName", activationKey.Firstname))
      schemeParams.Add(New HelpersAutoprov.PhoneParams.AprParam("\License\LastName", activationKey.Lastname))
      schemeParams.Add(New HelpersAutoprov.PhoneParams.AprParam("\License\CompanyName", activationKey.Company))
      schemeParams.Add(New HelpersAutoprov.PhoneParams.AprParam("\License\CustomerNumber", activationKey.CustomerNumber))

      If enableP2PEncryption Then
         schemeParams.Add(New HelpersAutoprov.PhoneParams.AprParam("\P2PEncryption\Enabled", "1"))
      End If

      ' Key-specific parameters are appended after the fixed license entries, so a key parameter
      ' with the same path as one above appears twice in the serialized content.
      For Each tmpParam As AutoprovLibs.v2.libParams.AprParam In activationKey.Params
         schemeParams.Add(New HelpersAutoprov.PhoneParams.AprParam(tmpParam.Name, tmpParam.Value))
      Next
      Dim tplContent As String = HelpersAutoprov.PhoneParams.SerializeAprParams(schemeParams)
      ' Template choice: a test key uses the trial template when one is configured and keeps the
      ' default otherwise. A paid key uses alternative 1 if it is enabled and lists the key's shop
      ' article GUID, then alternative 2 on the same terms, and otherwise keeps the default.
      ' Alternative 1 wins when a GUID appears in both lists.
      If activationKey.IsTestKey Then
         If pTemplatePathDemo > "" Then
            pTemplatePathTransparent = pTemplatePathDemo
         End If
      Else
         If pUseAlternativeXKY AndAlso Array.IndexOf(pAlternativeXKYGUIDs, activationKey.ShopArticleGUID) > -1 Then
            pTemplatePathTransparent = pAlternativeXKY
         ElseIf pUseAlternativeXKY_2 AndAlso Array.IndexOf(pAlternativeXKY_2_GUIDs, activationKey.ShopArticleGUID) > -1 Then
            pTemplatePathTransparent = pAlternativeXKY_2
         End If
      End If
      ' An enabled alternative with an empty file setting still replaces the default path, so it
      ' also ends up here with the empty-path error.
      If pTemplatePathTransparent = "" Then
         [error] = "APR template path is empty"
         HelpersAutoprov.Log.WriteLog("License.aspx().GenarateAPR()", "APR template path is empty")
         Return
      End If
      If Not HelpersObnorelPublic.InOut.FileIsAccessible(pTemplatePathTransparent) Then
         [error] = "APR template is not accessible"
         HelpersAutoprov.Log.WriteLog("License.aspx().GenarateAPR()", "APR template is not accessible, path: " & pTemplatePathTransparent)
         Return
      End If
      Dim dataProtection As String = ""
      ' GenerateKeyBuffer gets [error] as its first argument and its result replaces APR. The
      ' caller reads both, so a non-empty error or an empty buffer is treated as not delivered.
      APR = HelpersAutoprov.HelpersNinjaTools.GenerateKeyBuffer([error], 0, pTemplatePathTransparent, tplContent, dataProtection)
   End Sub

   ''' <summary>
   ''' Up to three templates are tried in order, each only while APR is still Nothing or empty: the
   ''' configured demo template, then the transparent template marked as demo, then
   ''' App_Data\xwcg_demo.apr with the brand ID. All of them share schemeParamsLocal, so entries
   ''' added by an earlier step stay in the list for the later ones.
   ''' </summary>
   Public Shared Sub GenarateDemoAPR(physicalApplicationPath As String, customerNumber As String, licenseKey As String, brandID As Integer, schemeGUID As String, autoprovURL As String, schemeParams As List(Of HelpersAutoprov.PhoneParams.AprParam), ByRef APR As Byte(), ByRef [error] As String)
      Dim pTemplatePathTransparent As String = HelpersAutoprov.PhoneParams.GetAprParamValue(schemeParams, "\CompilerValue\License\Wizard\XKYFile")
      Dim pTemplatePathDemo As String = HelpersAutoprov.PhoneParams.GetAprParamValue(schemeParams, "\CompilerValue\License\Wizard\DemoXKYFile")
      ' physicalApplicationPath is joined without a separator, so it must already end with one for
      ' the path to point inside App_Data.
      Dim pTemplatePathDemoTmp As String = String.Format("{0}App_Data\xwcg_demo.apr", physicalApplicationPath)
      Dim schemeParamsLocal As New List(Of HelpersAutoprov.PhoneParams.AprParam)
      ' The Wizard2 entries are written only when this scheme flag is exactly "1"; any other value
      ' leaves them out of every template step.
      Dim pWriteLicenseURLswithLicDeregister As Boolean = HelpersAutoprov.PhoneParams.GetAprParamValue(schemeParams, "\CompilerValue\WriteLicenseURLswithLicDeregister") = "1"
      If pWriteLicenseURLswithLicDeregister Then
         ' License Wizard 2.0 parameters
         Dim WizardEnabled As Boolean = HelpersAutoprov.PhoneParams.GetAprParamValue(schemeParams, "\CompilerValue\License\Wizard\Enabled") = "1"
         Dim UseOnlyHttpRequests As Boolean = HelpersAutoprov.PhoneParams.GetAprParamValue(schemeParams, "\CompilerValue\License\Wizard\UseOnlyHttpRequests") = "1"
         Dim ForceLicenseURLs As Boolean = HelpersAutoprov.PhoneParams.GetAprParamValue(schemeParams, "\CompilerValue\License\Wizard\ForceLicenseURLs") = "1"
         Dim ForceLicenseURLsList As String = HelpersAutoprov.PhoneParams.GetAprParamValue(schemeParams, "\CompilerValue\License\Wizard\ForceLicenseURLsList")
         Dim WizardEnabled2 As Boolean = False
         Dim WizardConfig2 As String = ""
         Dim EnableWizard As Boolean = True
         ' The Wizard2 values written below are whatever WizardEnabled2 and WizardConfig2 hold
         ' after this call; they start as False and an empty string.
         HelpersAutoprov.Software.SetLicenseWizardValues(WizardEnabled2, WizardConfig2, EnableWizard, autoprovURL, schemeGUID, WizardEnabled, UseOnlyHttpRequests, ForceLicenseURLs, ForceLicenseURLsList)
         ' ***********************************
         schemeParamsLocal.Add(New HelpersAutoprov.PhoneParams.AprParam("\License\Wizard2\Enabled", CStr(IIf(WizardEnabled2, 1, 0))))
         schemeParamsLocal.Add(New HelpersAutoprov.PhoneParams.AprParam("\License\Wizard2\Config", WizardConfig2))
      End If
      ' Customer number and activation ID are added only when non-empty, so a call without them
      ' yields a template with no license identity.
      If customerNumber > "" Then
         schemeParamsLocal.Add(New HelpersAutoprov.PhoneParams.AprParam("\License\CustomerNumber", customerNumber))
      End If
      If licenseKey > "" Then
         schemeParamsLocal.Add(New HelpersAutoprov.PhoneParams.AprParam("\License\ActivationID", licenseKey))
      End If


      ' *** Demo APR ***
      If (pTemplatePathDemo > "") AndAlso HelpersObnorelPublic.InOut.FileIsAccessible(pTemplatePathDemo) Then
         Dim tplContent As String = HelpersAutoprov.PhoneParams.SerializeAprParams(schemeParamsLocal)
         APR = HelpersAutoprov.HelpersNinjaTools.GenerateKeyBuffer([error], 0, pTemplatePathDemo, tplContent, "")
      End If
      ' Reached when the demo template is missing or unreadable, or when it produced no bytes.
      If APR Is Nothing OrElse APR.Length = 0 Then
         ' *** Transparent APR ***
         If (pTemplatePathTransparent > "") AndAlso HelpersObnorelPublic.InOut.FileIsAccessible(pTemplatePathTransparent) Then
            ' The transparent template gets IsDemoVersion "1" plus fixed CreatedAt and TimeBomb
            ' literals, so no real dates are embedded.
            schemeParamsLocal.Add(New HelpersAutoprov.PhoneParams.AprParam("\System\IsDemoVersion", "1"))
            schemeParamsLocal.Add(New HelpersAutoprov.PhoneParams.AprParam("\License\CreatedAt", "1899-12-31T00-00-00"))
            schemeParamsLocal.Add(New HelpersAutoprov.PhoneParams.AprParam("\License\TimeBomb", "1899-12-31T00-00-00"))
            schemeParamsLocal.Add(New HelpersAutoprov.PhoneParams.AprParam("\License\ValidDays", CStr(365)))
            Dim tplContent As String = HelpersAutoprov.PhoneParams.SerializeAprParams(schemeParamsLocal)
            APR = HelpersAutoprov.HelpersNinjaTools.GenerateKeyBuffer([error], 0, pTemplatePathTransparent, tplContent, "")
         End If
      End If
      ' If the transparent step ran and produced nothing, its four entries are serialized again
      ' here along with the brand ID.
      If APR Is Nothing OrElse APR.Length = 0 Then
         ' *** brand-based APR ***
         If (pTemplatePathDemoTmp > "") AndAlso HelpersObnorelPublic.InOut.FileIsAccessible(pTemplatePathDemoTmp) Then
            schemeParamsLocal.Add(New HelpersAutoprov.PhoneParams.AprParam("\System\IsDemoVersion", "1"))
            schemeParamsLocal.Add(New HelpersAutoprov.PhoneParams.AprParam("\Brand\BrandID", CStr(brandID)))
            Dim tplContent As String = HelpersAutoprov.PhoneParams.SerializeAprParams(schemeParamsLocal)
            APR = HelpersAutoprov.HelpersNinjaTools.GenerateKeyBuffer([error], 0, pTemplatePathDemoTmp, tplContent, "")
         End If
      End If
   End Sub
   ''' <summary>
   ''' Returns the SoftphoneApi XML as a string, encrypted with sessionID as the key when encrypt is
   ''' True. Callers in this class always pass True and ImportLicense.
   ''' </summary>
   Public Shared Function BuildXmlSoftphoneApi(sessionID As String, responseType As HelpersLicenseForm.SoftphoneApiResponses, encrypt As Boolean, skipResetSettings As Boolean) As String
      Dim docXml As Xml.XmlDocument = HelpersObnorelPublic.Xml.XmlBuilder.XmlInitXmlDoc("SoftphoneApi")
      ' *** append TimeStamp node ***
      HelpersObnorelPublic.Xml.XmlBuilder.XmlAppendNode(docXml, docXml.ChildNodes(1), "TimeStamp", New HelpersObnorelPublic.Xml.XmlBuilder.XmlNodeAttribute("Value", HelpersAutoprov.Formatting.AprDate(Date.UtcNow)))
      ' *** append Command node ***
      Dim attr As New List(Of HelpersObnorelPublic.Xml.XmlBuilder.XmlNodeAttribute)
      ' The Command value is the enum member's name, not its number, so renaming a
      ' SoftphoneApiResponses member changes the XML sent.
      attr.Add(New HelpersObnorelPublic.Xml.XmlBuilder.XmlNodeAttribute("Value", [Enum].GetName(GetType(HelpersLicenseForm.SoftphoneApiResponses), responseType)))
      If skipResetSettings Then
         attr.Add(New HelpersObnorelPublic.Xml.XmlBuilder.XmlNodeAttribute("SkipResetSettings", "1"))
      End If
      HelpersObnorelPublic.Xml.XmlBuilder.XmlAppendNode(docXml, docXml.ChildNodes(1), "Command", attr)
      Dim result As String = docXml.OuterXml
      If encrypt Then
         result = HelpersAutoprov.HelpersNinjaTools.EncryptString(result, sessionID)
      End If
      Return result
   End Function
   ''' <summary>
   ''' Plain data holders with no logic. ResponseSoftphoneAPI is what the Response overloads fill
   ''' and serialize to JSON.
   ''' </summary>
   Public Class structures
      Public Class HandlerRequest
         Public Class RegisterPhone
            Public Property CustomerNumber As String
            Public Property LicenseKey As String
            Public Property RegUnregReason As HelpersAutoprov.Enums.RegUnregReason
         End Class
      End Class
      Public Class HandlerResponse

         Public Class ResponseSoftphoneAPI
            Public Property [Error] As String
            Public Property ResponseStatus As HelpersAutoprov.Enums.ResponseStatus
            Public Property ResponseStatusString As String
            Public Property LicenseKey As String
            Public Property SoftphoneAPI As String
         End Class
      End Class
   End Class

   Public Class DoAction
      ''' <summary>
      ''' Fields are initialized in declaration order when the object is created. pXLicense and the
      ''' three table names must come before pHelpersKeysLicense, which uses them. Creating a
      ''' DoAction also needs a live HttpContext, because the license object is read from
      ''' Application state.
      ''' </summary>
      Private pXLicense As HelpersAutoprov.XLicense.Lic = System.Web.HttpContext.Current.Application("AppVarName_License")
      Private dbTable_LicenseCodes As String = HelpersAutoprov.DB.GetTableName([dbTables].ninja_keys_license_codes)
      Private dbTable_LicenseCodesPhoneIds As String = HelpersAutoprov.DB.GetTableName([dbTables].ninja_keys_license_codes_phoneids)
      Private dbTable_licenseCodesParams As String = HelpersAutoprov.DB.GetTableName([dbTables].ninja_keys_license_codes_params)
      Private pHelpersKeysLicense As New AutoprovLibs.v1.KeysLicense(pXLicense.Licensing.TrialDays, "LICENSE_KEY_SEED", dbTable_LicenseCodes, dbTable_LicenseCodesPhoneIds, dbTable_licenseCodesParams)
      Private pHelpersKeysLicenseAutoprovisioning As New AutoprovLibs.v1.KeysLicense.Autoprovisioning

      ''' <summary>
      ''' Every method of DoAction except GenerateKeyAPR hands its arguments straight to the
      ''' KeysLicense, Autoprovisioning or query helpers and returns their result unchanged.
      ''' </summary>
      Public Function GenerateLicenseKey(isJuggler As Boolean, keyDate As Date, isTrialKey As Boolean) As String
         Dim result As String = pHelpersKeysLicense.GenerateLicenseKey(isJuggler, keyDate, isTrialKey)
         Return result
      End Function

      Public Function RegisterPhone(activationKey As AutoprovLibs.v1.KeysLicense.Autoprovisioning.JugglerKey, licID As String) As Boolean
         Dim result As Boolean = pHelpersKeysLicenseAutoprovisioning.RegPhone(activationKey, licID)
         Return result
      End Function
      Public Function RegisterPhone(phoneIdGUID As String, licenseKey As String, licID As String, setInitiated As Boolean) As Boolean
         Dim result As Boolean = pHelpersKeysLicenseAutoprovisioning.RegPhone(phoneIdGUID, licenseKey, licID, setInitiated)
         Return result
      End Function
      Public Function UnregisterPhone(activationKey As AutoprovLibs.v1.KeysLicense.Autoprovisioning.JugglerKey, licID As String) As ResponseStatus
         Dim result As ResponseStatus = pHelpersKeysLicenseAutoprovisioning.UnregisterPhone(activationKey, licID)
         Return result
      End Function

      Public Function UnregisterPhone(licenseKey As String, licID As String, licID_Left As String, previousLicID As String) As ResponseStatus
         Dim result As ResponseStatus = pHelpersKeysLicenseAutoprovisioning.UnregisterPhone(licenseKey, licID, licID_Left, previousLicID)
         Return result
      End Function

      Public Function HasBrandLicense(schemeGUID As String, licID As String, licID_Left As String, previousLicID As String) As Boolean
         Dim result As Boolean = HelpersAutoprov.Queries.Licensing.HasBrandLicense(schemeGUID, licID, licID_Left, previousLicID)
         Return result
      End Function
      Public Function GetExistingLicenseKey(schemeGUID As String, licID As String, licID_Left As String, previousLidID As String) As String
         Dim result As String = HelpersAutoprov.Queries.Licensing.GetExistingLicenseKey(schemeGUID, licID, licID_Left, previousLidID)
         Return result
      End Function
      Public Function GetActivationKey(licenseKey As String, schemeGUID As String, licId As String, licId_Left As String, previousLicId As String) As AutoprovLibs.v1.KeysLicense.Autoprovisioning.JugglerKey
         Dim result As AutoprovLibs.v1.KeysLicense.Autoprovisioning.JugglerKey = pHelpersKeysLicenseAutoprovisioning.GetJugglerKey(licenseKey, schemeGUID, "", licId, licId_Left, previousLicId)
         Return result
      End Function
      ''' <summary>
      ''' The outcome comes back through the ByRef arguments, and APR is filled only when the
      ''' registration check returns one of three ok statuses. The key is loaded with the licId
      ''' arguments, while the registration check and the log use the IDs parsed from the current
      ''' request.
      ''' </summary>
      Public Sub GenerateKeyAPR(licenseKey As String, licenseDate As Date, regUnregReason As RegUnregReason, enableP2PEncryption As Boolean, licId As String, licId_Left As String, previousLicId As String, ByRef responseStatus As ResponseStatus, ByRef APR() As Byte, ByRef [error] As String)
         Dim pRequest As New HelpersLicenseForm.RequestUrlParams(System.Web.HttpContext.Current.Request, Consts.Licensing.DefaultLCID)
         Dim schemeParams As List(Of HelpersAutoprov.PhoneParams.AprParam) = pRequest.schemeParams
         Dim activationKey As AutoprovLibs.v1.KeysLicense.Autoprovisioning.JugglerKey = pHelpersKeysLicenseAutoprovisioning.GetJugglerKey(licenseKey, licId, licId_Left, previousLicId)
         ' Test keys and non-brand schemes must match the request's scheme GUID exactly. Only paid
         ' keys on a brand scheme go through the brand ID checks instead.
         If activationKey.IsTestKey Or (Not pRequest.scheme.isBrand) Then
            If activationKey.SchemeGUID <> pRequest.scheme.GUID Then
               responseStatus = HelpersAutoprov.Enums.ResponseStatus.err_LicSchemeDoesntMatch
               Return
            End If
         Else
            ' *** BRANDS ONLY ***
            Dim tmpParam As String = HelpersAutoprov.PhoneParams.GetAprParamValue(pRequest.schemeParams, "\Brand\BrandID")
            Dim pBrandID As Integer = -1
            ' IsNumeric accepts values such as "12.5", which CInt rounds to 12, and "-3", which
            ' passes here but is rejected by the next check.
            If IsNumeric(tmpParam) Then
               pBrandID = CInt(tmpParam)
            Else
               responseStatus = HelpersAutoprov.Enums.ResponseStatus.err_LicBrandIsNotNumeric
               Return
            End If
            If pBrandID < 0 Then
               responseStatus = HelpersAutoprov.Enums.ResponseStatus.err_LicBrandIDSmallerThanZero
               Return
            End If
            ' *** Brand validtion ***
            Dim pLicenseKeyAlternativeBrandsIDs() As String = Split(HelpersAutoprov.PhoneParams.GetAprParamValue(schemeParams, "\CompilerValue\License\Wizard\AlternativeBrandIDs"), ";")
            Dim pregisteredLicenseBrandIDs As New ArrayList
            pregisteredLicenseBrandIDs.Add(pBrandID)
            ' *** fix for a bug with incorrect brand ID
            For Each s As String In pLicenseKeyAlternativeBrandsIDs
               If IsNumeric(s) Then
                  pregisteredLicenseBrandIDs.Add(CInt(s))
               End If
            Next
            ' ***
            If Not pregisteredLicenseBrandIDs.Contains(activationKey.BrandID) Then
               responseStatus = HelpersAutoprov.Enums.ResponseStatus.err_LicBrandDoesntMatch
               Return
            End If
         End If
         ' This check runs after the scheme and brand checks, so a key that does not exist may
         ' first be reported as a scheme or brand mismatch.
         If activationKey.LicenseKey = "" Then
            responseStatus = HelpersAutoprov.Enums.ResponseStatus.err_LicKeyDoesntExist
            Return
         End If
         Dim dontCheckLicenseCount As Boolean = HelpersAutoprov.PhoneParams.GetAprParamValue(schemeParams, "\CompilerValue\DontCheckLicenseCount") = "1"
         responseStatus = pHelpersKeysLicenseAutoprovisioning.CheckRegisterPhone(activationKey.CustomerNumber, activationKey.LicenseKey, pRequest.LicID, pRequest.LicID_Left, pRequest.PreviousLicID, dontCheckLicenseCount)
         If responseStatus = HelpersAutoprov.Enums.ResponseStatus.ok_LicKeyIsValid Or responseStatus = HelpersAutoprov.Enums.ResponseStatus.ok_LicKeyCanBeRegistered Or responseStatus = HelpersAutoprov.Enums.ResponseStatus.ok_LicKeyCanBeRegisteredBrand Then
            ' The log entry is written before the APR is generated, so it is recorded even if
            ' generation then fails.
            Queries2.NinjaLicensing.AddLicenseLog(activationKey.LicenseKey, pRequest.LicID, pRequest.SoftwareVersion, PhoneStatus.Active, regUnregReason)
            GenarateAPR(pRequest.schemeParams, activationKey, licenseDate, enableP2PEncryption, APR, [error])
            ' Any error text or a missing or empty buffer overrides the ok status, so the caller
            ' never gets an ok status without APR bytes.
            If [error] > "" Or APR Is Nothing OrElse APR.Length = 0 Then
               responseStatus = HelpersAutoprov.Enums.ResponseStatus.err_LicKeyNotDelivered
            End If
         End If
      End Sub
   End Class
   Public Class PageTools
      ''' <summary>
      ''' responseStatus must be a defined enum member; for an undefined value, ToString gives a
      ''' number, GetField returns Nothing, and reading its attributes fails.
      ''' </summary>
      Public Shared Function GetEnumDescription(rm As System.Resources.ResourceManager, responseStatus As ResponseStatus) As String
         Dim result As String = responseStatus.ToString()
         Dim fieldinfo As Reflection.FieldInfo = responseStatus.[GetType]().GetField(responseStatus.ToString())
         Dim attributes As ComponentModel.DescriptionAttribute() = DirectCast(fieldinfo.GetCustomAttributes(GetType(ComponentModel.DescriptionAttribute), False), ComponentModel.DescriptionAttribute())
         If attributes.Length > 0 Then
            ' we're only getting the first description we find
            ' others will be ignored
            result = HelpersAutoprov.Helpers.Resources.GetString(rm, False, attributes(0).Description)
            If result = "" OrElse result.StartsWith("(NOT FOUND!)") Then
               result = responseStatus.ToString()
            End If
         End If
         ' Single and double quotes are backslash-escaped before the markup is added, so the
         ' quotes in the span's style attribute stay unescaped.
         result = Replace(result, "'", "\'")
         result = Replace(result, """", "\""")
         ' Prefixes the numeric status code in small italics; a status with value 5 and text "Key
         ' ok" becomes the span holding 5, a space, then "Key ok".
         result = String.Format("<span style=""font-style:italic; font-size:80%;"">{0}</span> {1}", CInt(responseStatus), result)
         Return result
      End Function
   End Class

   Public Class Response
      ''' <summary>
      ''' Error-only response: the status text comes from resources for the given lcid, and the call
      ''' passes no APR, so LicenseKey and SoftphoneAPI stay empty.
      ''' </summary>
      Public Shared Sub DoResponse(responseStatus As HelpersAutoprov.Enums.ResponseStatus, lcid As Integer)
         Dim rm As Resources.ResourceManager = HelpersAutoprov.Helpers.Resources.GetResourceManager(Consts.Licensing.DefaultLCID, lcid)
         Dim [error] As String = HelpersObnorelPublic.Resources.GetString(rm, "license_ENUMSTR", "", responseStatus)
         ' The sessionID argument 0 is converted implicitly to the string "0"; it is never used,
         ' because APR is Nothing.
         DoResponse(responseStatus, Nothing, 0, False, [error])
      End Sub

      Public Shared Sub DoResponse(responseStatus As HelpersAutoprov.Enums.ResponseStatus, APR As Byte(), sessionID As String, skipResetSettings As Boolean, [error] As String)
         Dim responseData As New HelpersLicensing_2015.structures.HandlerResponse.ResponseSoftphoneAPI
         responseData.Error = [error]
         responseData.ResponseStatus = responseStatus
         responseData.ResponseStatusString = [Enum].GetName(GetType(HelpersAutoprov.Enums.ResponseStatus), responseStatus)
         ' LicenseKey and the ImportLicense command are set only together, when there are APR
         ' bytes; otherwise the JSON carries just the status and error.
         If APR IsNot Nothing AndAlso APR.Length > 0 Then
            responseData.LicenseKey = Convert.ToBase64String(APR, Base64FormattingOptions.None)
            responseData.SoftphoneAPI = HelpersLicensing_2015.BuildXmlSoftphoneApi(sessionID, HelpersLicenseForm.SoftphoneApiResponses.ImportLicense, True, skipResetSettings)
            HelpersAutoprov.Log.Licensing("APR length: " & HelpersObnorelPublic.Common.GetFileSize(APR.Length))
         End If
         HelpersObnorelPublic.json.ResponseJSonObject(responseData)
      End Sub

      ''' <summary>
      ''' Cloud-style response. LicenseKey carries cloud license XML built from the request and the
      ''' key rather than a base64 APR, and license details are copied only when registered is True.
      ''' </summary>
      Public Shared Sub DoResponse(responseStatus As HelpersAutoprov.Enums.ResponseStatus, pRequest As HelpersLicenseForm.RequestUrlParams, softphoneLicense As AutoprovLibs.v1.KeysLicense.Autoprovisioning.JugglerKey, actionType As AutoprovLibs.v2017.Cloud.Response_Licensing.License.ActionType, registered As Boolean, [error] As String)

         Dim cloudRequest As New AutoprovLibs.v2017.Cloud.IncomingParams.Licenscing
         cloudRequest.BrandID = softphoneLicense.BrandID
         cloudRequest.CustomerNumber = softphoneLicense.CustomerNumber
         cloudRequest.LCID = 1031
         cloudRequest.LicenseKey = softphoneLicense.LicenseKey
         cloudRequest.MachineID = pRequest.LicID
         cloudRequest.PrevMachineID = pRequest.PreviousLicID
         cloudRequest.ParentWindow = CInt(pRequest.Window)
         cloudRequest.SchemeGUID = softphoneLicense.SchemeGUID
         cloudRequest.SessionID = pRequest.SessionID
         Dim response_license As AutoprovLibs.v2017.Cloud.Response_Licensing.License = AutoprovLibs.v2017.Cloud.Tools.InitResponseLicense(cloudRequest)
         With response_license
            If registered Then
               .CustomerNumber = softphoneLicense.CustomerNumber
               .LicenseKey = softphoneLicense.LicenseKey
               .IsTrial = softphoneLicense.IsTestKey
               .IsActive = softphoneLicense.IsActive
               .ValidUntil = softphoneLicense.ValidUntil
               .InvoiceNumber = softphoneLicense.InvoiceNumber
               ' A LicenseDate equal to Nothing, the Date default, is replaced by a fixed literal
               ' date. TrialRequestedOn takes the license date only for test keys.
               .LicenseDate = IIf(softphoneLicense.LicenseDate = Nothing, New Date(1899, 12, 31), softphoneLicense.LicenseDate)
               .LicenseKey = softphoneLicense.LicenseKey
               .TrialRequestedOn = IIf(softphoneLicense.IsTestKey, softphoneLicense.LicenseDate, New Date(1899, 12, 31))
            End If
            ' Only one success flag is set, matching actionType. Any other action type sets none.
            Select Case actionType
               Case AutoprovLibs.v2017.Cloud.Response_Licensing.License.ActionType.Registration
                  .ActionRegistrationSuccess = True
               Case AutoprovLibs.v2017.Cloud.Response_Licensing.License.ActionType.Unregistration
                  .ActionUnregistrationSuccess = True
               Case AutoprovLibs.v2017.Cloud.Response_Licensing.License.ActionType.LicenseCount
                  .ActionLicenseCheckSuccess = True
            End Select
         End With
         ' Called after ValidUntil and the other license fields have been assigned in the With
         ' block above.
         AutoprovLibs.v2017.Cloud.Tools.SetExpiryDays(response_license)
         ' Only phone IDs with status Initiated are counted as registered phones, while
         ' NumberOfLicenses comes from LicenseCounterOrig.
         Dim regPhoneIds As List(Of AutoprovLibs.v1.KeysLicense.Autoprovisioning.JugglerKey.JugglerKeyPhoneID) = softphoneLicense.PhoneIDs.FindAll(Function(ByVal phoneId As AutoprovLibs.v1.KeysLicense.Autoprovisioning.JugglerKey.JugglerKeyPhoneID) phoneId.PhoneStatus = ninja_keys_license_codes_phoneids_class.PhoneStatus.Initiated)
         response_license.NumberOfLicenses = softphoneLicense.LicenseCounterOrig
         response_license.RegisteredPhones = regPhoneIds.Count
         response_license.Registered = registered
         ' The second argument is Not registered, so an unregistered license requests the SDK
         ' functionality for that case.
         response_license.SDKLicensedFunctionality = AutoprovLibs.v2017.Cloud.Tools.GetSDKFunctionality(pRequest.libParams, Not registered)
         ' This value is passed as the skipResetSettings argument, so the Command gets
         ' SkipResetSettings="1" only when the request came from the TfrmLicenseSplash window.
         Dim resetSettings As Boolean = pRequest.Window = HelpersLicenseForm.ParentWindow.TfrmLicenseSplash
         Dim responseData As HelpersLicensing_2015.structures.HandlerResponse.ResponseSoftphoneAPI = New HelpersLicensing_2015.structures.HandlerResponse.ResponseSoftphoneAPI
         responseData.Error = [error]
         responseData.ResponseStatus = responseStatus
         responseData.ResponseStatusString = [Enum].GetName(GetType(HelpersAutoprov.Enums.ResponseStatus), responseStatus)
         responseData.LicenseKey = AutoprovLibs.v2017.Cloud.Tools.BuildXML(Nothing, AutoprovLibs.v2017.Cloud.Enums.RequestType.licensing, pRequest.cloudRequestData, response_license)
         responseData.SoftphoneAPI = HelpersLicensing_2015.BuildXmlSoftphoneApi(pRequest.SessionID, HelpersLicenseForm.SoftphoneApiResponses.ImportLicense, True, resetSettings)
         HelpersObnorelPublic.json.ResponseJSonObject(responseData)
      End Sub
   End Class
End Class
