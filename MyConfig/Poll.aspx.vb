Imports AutoprovConsts
Imports AutoprovLibs.v2
Imports HelpersAutoprov
Imports HelpersAutoprov.XLicense.Enums
Imports HelpersObnorelPublic
Imports HelpersObnorelPublic.Common
Imports HelpersObnorelPublic.Enums
Imports HelpersObnorelPublic.HTTP
Imports HelpersObnorelPublic.SQL2
Imports HelpersObnorelPublic.XML
Imports HelpersObnorelPublic.XML.XmlBuilder
Imports Microsoft.VisualBasic
Imports Queries2.Poll
Imports Queries2.XWCG
Imports System.Collections.Generic
Imports System.Linq
Imports System.Text
Imports System.Web
Imports System.Xml

Partial Public Class Global_pages

    ''' <summary>
    ''' Answers phone poll requests. It checks the parameters, license and scheme profile and
    ''' enforces seat limits, then logs the poll. The reply is an XML Command naming the poll
    ''' action, optionally extended with license status, a force-demo instruction and an error code,
    ''' and encrypted when the request asks for it.
    ''' </summary>
    Public Class Poll

#Region "Fields"

        ''' <summary>
        ''' Shared across all requests. ResponsePage reloads it from application state on each call,
        ''' and GetPollXml and the error paths read its salt key, licensing switch, poll timer and
        ''' URL.
        ''' </summary>
        Private Shared pXlic As XLicense.Lic

        ''' <summary>
        ''' A member's name is written as the error Description and into the poll log, and its
        ''' position as the numeric Code. NotSet is zero and means no error, so reordering members
        ''' changes the codes phones receive.
        ''' </summary>
        Private Enum Errors
            NotSet
            DBIsNotAccessible
            CannotLoadAutoprovisionigLicense
            EmptyLICID
            EmptySchemeGUID
            WrongLICID
            LicenseSeatsNegative
            TooMuchPolls
            NotEnoughSeatsForLicense
            NoActiveScheme
            NotEnoughSeatsForScheme
            NoPollFoundForScheme
            SomethingElseIsFuckedOff
            TryCatch
        End Enum

#End Region ' Fields

#Region "Methods"

        ''' <summary>
        ''' Checks run in a fixed order, and each failure answers with its own error and stops:
        ''' license in application state, scheme and phone ids, active profile, license seats,
        ''' scheme seats. Only after all pass is the poll logged, the ACS path tried, and the
        ''' message and reload settings looked up for the response.
        ''' </summary>
        Public Shared Sub ResponsePage()
            Dim objApp As HttpApplicationState = HttpContext.Current.Application
            ' Lets the profile check below trigger at most one refresh per request.
            Dim hitRefresh As Boolean = False

            Dim objRequest As HttpRequest = HttpContext.Current.Request
            Dim objResponse As HttpResponse = HttpContext.Current.Response
            Dim pollParams As IncomingParams.Poll

            Try
                ' vars
                Dim pollErr As Errors = Errors.NotSet ' Errors.NotSet: no error - only for logging
                Dim pollActionID As String
                Dim pollMessageXml As StringBuilder
                Dim pollIndex As Polls

                Dim hasMessage As Boolean

                Dim pollTimer As Integer
                Dim maxLicences As Integer
                Dim pollActivePhones As Integer
                Dim profileActive As Boolean

                Dim account As Structures.DB.AccountExtended
                Dim PollMessageObject As Structures.DB.poll_message_extended
                Dim pollReloadObject As Structures.DB.poll_reload

                ' reset all
                objResponse.Cache.SetCacheability(HttpCacheability.NoCache)

                ' load app cache
                Try
                    pXlic = objApp("AppVarName_License")
                Catch ex As Exception
                    ' No license is available here to supply a salt key, so the error reply is
                    ' built with an empty one.
                    pollParams = New IncomingParams.Poll(objRequest.QueryString, "")
                    ResponsePoll(pollParams, Errors.CannotLoadAutoprovisionigLicense, False, Nothing)
                    Exit Sub
                End Try

                ' Runs at most twice. An inactive profile on the first pass flags the profile data
                ' in application state and repeats the parsing; the second pass leaves the loop
                ' whatever the outcome.
                Do

                    ' get incoming params
                    pollParams = New IncomingParams.Poll(objRequest.QueryString, pXlic.saltKey)

                    ' check incoming params
                    If pollParams.SchemeGUID = "" Then ResponsePoll(pollParams, Errors.EmptySchemeGUID, False, Nothing) : Exit Sub
                    ' The scheme id is checked before the phone id, so a request missing both
                    ' reports EmptySchemeGUID.
                    If pollParams.LICID = "" Then ResponsePoll(pollParams, Errors.EmptyLICID, False, Nothing) : Exit Sub

                    ' answer xymon test
                    Dim arXymonTest As String() = {"21ca3cdf8f0544b0a05f43f794535f3e", "766f0476a927435abe8a401af386363b"}
                    ' Requests for these fixed scheme ids get a plain Message poll without license
                    ' or seat checks, unless flagged as demo, in which case they go through the
                    ' normal checks.
                    If arXymonTest.Contains(pollParams.SchemeGUID) AndAlso Not pollParams.IsDemo Then
                        Try
                            addPollRequest(pollParams.LICID, pollParams.LCID, pollParams.SchemeGUID, pollParams.AccountGUID, Consts.g_WC_LOG_POLLS)
                            ResponsePoll(pollParams, False, Polls.Message, String.Empty, String.Empty, String.Empty, False, False)
                        Catch
                            ' The same reply is sent when logging fails, so the answer does not
                            ' depend on the database write.
                            ResponsePoll(pollParams, False, Polls.Message, String.Empty, String.Empty, String.Empty, False, False)
                        End Try
                        Exit Sub
                    End If

                    ' get license seat
                    maxLicences = pXlic.seats
                    ' A license error counts as zero seats, which skips the license-wide seat
                    ' check below.
                    If pXlic.Err Then maxLicences = 0

                    ' check profile
                    Dim dsProfiles As DataSet = objApp("AppVarName_PollData")
                    profileActive = False

                    If Not pollParams.Profile Is Nothing Then
                        ' A validUntil in year 1899 is treated as no end date. Otherwise the
                        ' scheme stays valid through its last day, since a validUntil of today is
                        ' later than yesterday. And/Or here evaluate every operand.
                        profileActive = _
                            pollParams.Profile.Scheme.GUID > "" _
                            And pollParams.Profile.Scheme.active _
                            And _
                            ( _
                                pollParams.Profile.Scheme.validUntil.Year = 1899 _
                                Or _
                                pollParams.Profile.Scheme.validUntil > Today.AddDays(-1) _
                            )
                    End If

                    ' Only the first inactive result checks the database and refreshes; an active
                    ' profile or a second pass exits the loop.
                    If Not profileActive And Not hitRefresh Then
                        ' check DB is accessible
                        If Not DbIsAccessible() Then
                            ResponsePoll(pollParams, Errors.DBIsNotAccessible, False, Nothing)
                            Exit Sub
                        End If

                        Application.SetApplicationGlobalVariable("AppVarName_Profiles", True)
                        hitRefresh = True
                    Else
                        Exit Do
                    End If

                Loop While True

                ' The profile is still inactive after the single refresh allowed above.
                If Not profileActive Then
                    ResponsePoll(pollParams, Errors.NoActiveScheme, False, Nothing)
                    Exit Sub
                End If

                ' seats and profile accessible for enabled wizard
                Dim WizardEnabled As Boolean = "1" = PhoneParams.GetAprParamValue(pollParams.Profile.AprParams, "\CompilerValue\License\Wizard\Enabled")

                ' license check
                If maxLicences < 0 Then
                    ResponsePoll(pollParams, Errors.LicenseSeatsNegative, WizardEnabled, Nothing)
                    Exit Sub
                End If

                ' check seats
                If maxLicences > 0 And Not pollParams.IsDemo Then
                    ' Demo requests bypass the license-wide limit. With 10 seats and 10 phones
                    ' counted the poll is refused, because the check uses <=.
                    pollActivePhones = GetActivePollsAllSchemes(pXlic.pollTimer)
                    If maxLicences <= pollActivePhones Then
                        ResponsePoll(pollParams, Errors.NotEnoughSeatsForLicense, WizardEnabled, Nothing)
                        Exit Sub
                    End If
                End If

                ' check scheme
                If Not pollParams.IsDemo Then
                    ' The variable is reused for the scheme's own limit; zero means no scheme
                    ' limit and skips the count.
                    maxLicences = pollParams.Profile.Scheme.maxLicences
                    If maxLicences > 0 Then
                        ' dummy settings for setting a scheme into demo mode: 1 licence & scheme timer at master level 1 minute
                        pollTimer = pollParams.Profile.Scheme.pollTimer
                        ' A scheme timer of zero falls back to the license timer when counting the
                        ' scheme's active phones.
                        If pollTimer = 0 Then pollTimer = pXlic.pollTimer
                        pollActivePhones = GetActivePollsScheme(pollTimer, pollParams.SchemeGUID)
                        If maxLicences <= pollActivePhones Then
                            ResponsePoll(pollParams, Errors.NotEnoughSeatsForScheme, WizardEnabled, Nothing)
                            Exit Sub
                        End If
                    End If
                End If

                ' all passed
                If Not pollParams.IsDemo Then
                    Try
                        ' Logging failures are swallowed so the phone still receives its poll.
                        addPollRequest(pollParams.LICID, pollParams.LCID, pollParams.SchemeGUID, pollParams.AccountGUID, Consts.g_WC_LOG_POLLS)
                    Catch ex As Exception
                    End Try
                End If

                Try
                    ' ACSPoll returns True only after it has written a response. On False or on an
                    ' exception, the normal message and reload lookup continues.
                    If ACSPoll(pollParams, WizardEnabled, pollParams.SchemeGUID, pollParams.LICID, pollParams.LCID, pollParams.ACSUsername, pollParams.ACSPassword, pXlic) Then Exit Sub
                Catch ex As Exception
                End Try

                If pollParams.SchemeGUID > "" Or pollParams.AccountGUID > "" Then
                    ' Message and reload settings are looked up by scheme, the account's group and
                    ' the account, so the account must be loaded first.
                    account = Queries.Accounts.GetAccountExtended(pollParams.SchemeGUID, pollParams.AccountGUID)
                    PollMessageObject = Queries.PollMessage.GetPollMessage(pollParams.SchemeGUID, account.GroupGUID, pollParams.AccountGUID)
                    pollReloadObject = Queries.PollReload.GetPollReload(pollParams.SchemeGUID, account.GroupGUID, pollParams.AccountGUID)
                    pollIndex = Polls.Message
                    pollActionID = ""
                    hasMessage = False

                    ' get message
                    pollMessageXml = New Text.StringBuilder()
                    ' The Message element is built only when a message id exists. Boolean flags
                    ' become 1/0, Position is the enum member name, and the text is Base64 of its
                    ' UTF-8 bytes.
                    If PollMessageObject.PollMessageID > "" Then
                        ' message
                        pollMessageXml.Append("<Message")
                        pollMessageXml.AppendFormat(" Width=""{0}""", PollMessageObject.Width)
                        pollMessageXml.AppendFormat(" Height=""{0}""", PollMessageObject.Height)
                        pollMessageXml.AppendFormat(" Modal=""{0}""", IIf(PollMessageObject.Modal, 1, 0))
                        pollMessageXml.AppendFormat(" FadeInMS=""{0}""", PollMessageObject.FadeInMS)
                        pollMessageXml.AppendFormat(" FormBorder=""{0}""", IIf(PollMessageObject.FormBorder, 1, 0))
                        pollMessageXml.AppendFormat(" Position=""{0}""", [Enum].GetName(GetType(Intern.MessagePosition), PollMessageObject.Position))
                        pollMessageXml.AppendFormat(" TopMost=""{0}""", IIf(PollMessageObject.TopMost, 1, 0))
                        pollMessageXml.AppendFormat(">{0}</Message>", Common.Base64Encode(PollMessageObject.Message, Common.Base64Coding.UTF8))
                    End If

                    ' setting for high priour: check account poll first, then account's group, then first scheme with a poll setting
                    pollIndex = account.AccountPollIndex
                    If account.BoolGroupPriorPoll Then pollIndex = account.GroupPollIndex
                    ' Each later assignment overwrites the earlier one, so when both flags are set
                    ' the scheme index wins over the group index.
                    If account.BoolSchemePriorPoll Then pollIndex = account.SchemePollIndex

                    ' get poll by index
                    If pollIndex > Polls.ConnectionError And pollReloadObject.PollActionID > "" Then
                        ' A pending reload action replaces any poll index above ConnectionError,
                        ' and its id goes out as ActionID.
                        pollIndex = Polls.Reload
                        pollActionID = pollReloadObject.PollActionID
                    End If

                    ' response
                    ResponsePoll(pollParams, WizardEnabled, pollIndex, pollActionID, PollMessageObject.PollMessageID, pollMessageXml.ToString(), PollMessageObject.Message > "", True)
                    Exit Sub
                End If

            Catch ex As Exception
                ' The params are rebuilt with the license salt key when a license was loaded, so
                ' the error reply can still be built with it.
                Dim licSaltKey As String = ""
                If Not pXlic Is Nothing Then licSaltKey = pXlic.saltKey
                pollParams = New IncomingParams.Poll(HttpContext.Current.Request.QueryString, licSaltKey)
                ResponsePoll(pollParams, Errors.TryCatch, False, ex)
                Exit Sub
            End Try

        End Sub

        ''' <summary>
        ''' Error reply. The poll index is ConnectionError, except for TryCatch, which sends
        ''' Message. When poll logging is on, the phone id, scheme, account, error name and
        ''' exception chain are logged.
        ''' </summary>
        Private Shared Sub ResponsePoll(URLParams As IncomingParams.Poll, err As Errors, profileLicensingEnabled As Boolean, ex As System.Exception)
            Dim pollIndex As Polls = Polls.ConnectionError
            If err = Errors.TryCatch Then pollIndex = Polls.Message
            Dim strXml As String = GetPollXml(URLParams, err, profileLicensingEnabled, pollIndex, "", "", "", False, False)

            If Consts.g_WC_LOG_POLLS Then
                Dim sbEx As New Text.StringBuilder
                ' Walks the InnerException chain, one message per line, outermost first; with no
                ' exception the text stays empty.
                While Not ex Is Nothing
                    sbEx.AppendLine() : sbEx.Append(ex.Message)
                    ex = ex.InnerException
                End While

                Dim sb As New Text.StringBuilder
                sb.AppendFormat("Poll1: {0}", "Offline")
                sb.AppendFormat(" - Error: {0}", [Enum].GetName(GetType(Errors), err))
                sb.AppendFormat(" - PhoneID: {0}", URLParams.LICID)
                sb.AppendFormat(" - SchemeGUID: {0}", URLParams.SchemeGUID)
                sb.AppendFormat(" - AccountGUID: {0}", URLParams.AccountGUID)
                sb.AppendFormat(" - Exception: {0}", sbEx)
                Log.WritePollLog(sb.ToString(), HttpContext.Current.Request.Url.ToString, "")
            End If

            ResponseString(strXml)

        End Sub

        ''' <summary>
        ''' Success reply: passing NotSet keeps the Errors element out of the XML.
        ''' </summary>
        Private Shared Sub ResponsePoll(URLParams As IncomingParams.Poll, profileLicensingEnabled As Boolean, pollIndex As Polls, pollActionId As String, pollMessageId As String, pollMessage As String, hasMessageBody As Boolean, checkLicense As Boolean)
            Dim strXml As String = GetPollXml(URLParams, Errors.NotSet, profileLicensingEnabled, pollIndex, pollActionId, pollMessageId, pollMessage, hasMessageBody, checkLicense)
            ResponseString(strXml)
        End Sub

        ''' <summary>
        ''' Builds the Response document in a fixed order: Command first. For licensed phones the
        ''' license status follows, with an optional LicenseUnregister and LICCAt. Then come
        ''' TimeStamp, the login Message URL and, for a real error, Errors. The whole text is
        ''' encrypted with the request's salt key when SecureCrypt is set.
        ''' </summary>
        Private Shared Function GetPollXml(URLParams As IncomingParams.Poll, err As Errors, profileLicensingEnabled As Boolean, pollIndex As Polls, pollActionId As String, pollMessageId As String, pollMessage As String, hasMessageBody As Boolean, checkLicense As Boolean) As String

            ' check invalid pollIndex
            If pollIndex = -1 Then pollIndex = Polls.Message

            ' init response
            Dim xml As XmlDocument = XmlInitXmlDoc("Response")

            ' add poll command
            Dim args As New List(Of XmlBuilder.XmlNodeAttribute)
            ' A pollIndex of -1 has already been mapped to Message, so the Value carries a Polls
            ' member name.
            args.Add(New XmlBuilder.XmlNodeAttribute("Value", [Enum].GetName(GetType(Polls), pollIndex)))
            If pollActionId > "" Then args.Add(New XmlBuilder.XmlNodeAttribute("ActionID", pollActionId))
            If pollMessageId > "" Then args.Add(New XmlBuilder.XmlNodeAttribute("MessageID", pollMessageId))

            ' ActionURL is always present with an empty value.
            args.Add(New XmlBuilder.XmlNodeAttribute("ActionURL", Web.HttpUtility.UrlEncode("")))
            ' The Command text carries pollMessage only when hasMessageBody is set; ResponsePage
            ' sets it when the message text is non-empty.
            XmlAppendNode(xml, xml.ChildNodes(1), "Command", args, IIf(hasMessageBody, pollMessage, ""))

            If String.Equals(URLParams.LicenseKey, "00000000000000000000") Then
                ' Skips the whole license-status block; the timestamp, message URL and error parts
                ' still follow.
                GoTo returnResponse
            End If

            ' license status
            If pXlic.Licensing.Enabled And profileLicensingEnabled And URLParams.LICID > "" And URLParams.LicenseKey > "" Then
                Dim forceDemo As Boolean = False
                Dim foreignServerLicenseInfoCollected As Boolean = False
                Dim foreignServerSyncSuccessfull As Boolean = False
                Dim ParentTagStr = PhoneParams.GetAprParamValue(URLParams.Profile.AprParams, "\CompilerValue\License\Wizard\ParentTagStr")

                Dim DBEntry As Structures.DB.LicenseKeyStatusFromPoll

                ' Reads the phone's license state at most twice. A bad first result triggers one
                ' sync from the license server and a second read. A bad second result, a sync with
                ' errors or an empty sync result ends the loop with the last entry read.
                Do
                    DBEntry = Queries.Licensing.GetPhoneStatusOnPoll(URLParams.SchemeGUID, ParentTagStr, URLParams.LicenseKey, URLParams.LICID)
                    ' And binds tighter than Or, so "bad" means inactive, or dated and past its
                    ' date, or a status other than Active. An active entry with ValidUntil year
                    ' 1899 and status Active is good.
                    If DBEntry.IsActive = False Or DBEntry.ValidUntil.Year > 1899 And DBEntry.ValidUntil < Today Or DBEntry.PhoneStatus <> HelpersAutoprov.Enums.PhoneStatus.Active Then
                        If foreignServerLicenseInfoCollected Then
                            ' we already tried that. looks like we can not fetch updated information from the foreign server
                            Exit Do
                        End If
                        foreignServerLicenseInfoCollected = True

                        'get updated phone data from license server
                        Dim sysCfg As Structures.Config = AutoprovLibs.v2.Config.GetConfig(False, 0)
                        Dim sysVersion As Integer = 5
                        Dim error_response As List(Of Structures.Sync.SyncResult) = dbSync.PhoneLicensing.SyncLicenses(pXlic, sysCfg, sysVersion, HelpersAutoprov.Enums.Sync.RequestType.UpdatePhoneStatusByServer, URLParams.LicenseKey)

                        ' Success requires a non-empty result whose first entry reports no errors;
                        ' later entries are not inspected.
                        If error_response.Count > 0 Then
                            If error_response(0).Errors.Count = 0 Then
                                foreignServerSyncSuccessfull = True
                            Else
                                Exit Do
                            End If
                        Else
                            Exit Do
                        End If
                    Else
                        Exit Do
                    End If
                Loop While True

                Dim LicenseConfig As MyConfig.Config_Poll = MyConfig.CloudProvisioningConfig.GetPoll()
                Dim forceDemoEnabled As Boolean = False
                Dim forceDemoReason As AutoprovLibs.v2.Enums.ForceDemoReason = AutoprovLibs.v2.Enums.ForceDemoReason.NotLookedUp

                ' Reasons are tested in priority order: deactivated, expired, unregistered,
                ' banned. A stored key that differs from the requested one yields
                ' LicenseNotFoundInDB with demo off.
                If DBEntry.LicenseKey = URLParams.LicenseKey Then
                    If DBEntry.IsActive = False Then
                        forceDemoEnabled = LicenseConfig.ForceDemo_LicenseDeactivated.Enabled
                        forceDemoReason = AutoprovLibs.v2.Enums.ForceDemoReason.LicenseDeactivated
                    ElseIf DBEntry.ValidUntil.Year > 1899 And DBEntry.ValidUntil < Today Then
                        forceDemoEnabled = LicenseConfig.ForceDemo_LicenseExpired.Enabled
                        forceDemoReason = AutoprovLibs.v2.Enums.ForceDemoReason.LicenseExpired
                    ElseIf DBEntry.PhoneStatus = HelpersAutoprov.Enums.PhoneStatus.Unregistered Then
                        forceDemoEnabled = LicenseConfig.ForceDemo_PhoneUnregistered.Enabled
                        forceDemoReason = AutoprovLibs.v2.Enums.ForceDemoReason.PhoneUnregistered
                    ElseIf DBEntry.PhoneStatus = HelpersAutoprov.Enums.PhoneStatus.Banned Then
                        forceDemoEnabled = LicenseConfig.ForceDemo_PhoneBanned.Enabled
                        forceDemoReason = AutoprovLibs.v2.Enums.ForceDemoReason.PhoneBanned
                    End If
                Else
                    forceDemoEnabled = False
                    forceDemoReason = AutoprovLibs.v2.Enums.ForceDemoReason.LicenseNotFoundInDB
                End If

                ' Demo is forced only when the reason's own switch, the global switch, a sync
                ' attempt and a successful sync all hold. A phone that was good on the first read
                ' is never forced.
                forceDemo = forceDemoEnabled And LicenseConfig.EnableForceDemo.Enabled And foreignServerLicenseInfoCollected And foreignServerSyncSuccessfull

                ' Logging and the database record happen for any reason value above zero, whether
                ' or not demo is forced.
                If forceDemoReason > 0 Then
                    Dim req As String = HttpContext.Current.Request.Url.ToString
                    Dim sb As New Text.StringBuilder
                    sb.AppendLine("")
                    sb.AppendLine("Global_pages.vb > GetPollXml() >>> FORCE-DEMO = " & forceDemo.ToString)
                    sb.AppendLine(req)
                    sb.AppendLine(vbTab & "Reason:" & vbTab & vbTab & [Enum].GetName(GetType(AutoprovLibs.v2.Enums.ForceDemoReason), forceDemoReason))
                    sb.AppendLine(vbTab & "Params-Key:" & vbTab & URLParams.LicenseKey)
                    sb.AppendLine(vbTab & "Params-LICID:" & vbTab & URLParams.LICID)
                    sb.AppendLine(vbTab & "Params-Scheme:" & vbTab & URLParams.SchemeGUID & vbTab & URLParams.Profile.Scheme.Description)
                    sb.AppendLine(vbTab & "ParentTagStr:" & vbTab & ParentTagStr)
                    If forceDemoReason = AutoprovLibs.v2.Enums.ForceDemoReason.LicenseNotFoundInDB Then
                        sb.AppendLine(vbTab & "DB-Key:" & vbTab & DBEntry.LicenseKey)
                    ElseIf forceDemoReason = AutoprovLibs.v2.Enums.ForceDemoReason.LicenseExpired Then
                        sb.AppendLine(vbTab & "License valid until:" & vbTab & DBEntry.ValidUntil)
                    End If
                    sb.AppendLine(vbTab & "foreignServerLicenseInfoCollected:" & vbTab & foreignServerLicenseInfoCollected.ToString)
                    sb.AppendLine(vbTab & "foreignServerSyncSuccessfull:" & vbTab & foreignServerSyncSuccessfull.ToString)
                    If forceDemo Then sb.AppendLine(";" & URLParams.LicenseKey & ";" & URLParams.LICID)
                    Log.LicenseCheckPoll(sb.ToString)
                    ' The force-demo decision is stored with its reason, the sync outcome and the
                    ' request URL.
                    Queries.Licensing.Save_logs_poll_force_demo(URLParams.LicenseKey, URLParams.LICID, URLParams.SchemeGUID, ParentTagStr, forceDemoReason, foreignServerSyncSuccessfull, req)
                    If forceDemo Then
                        Dim args2 As New List(Of XmlBuilder.XmlNodeAttribute)
                        args2.Add(New XmlBuilder.XmlNodeAttribute("Value", "1"))
                        args2.Add(New XmlBuilder.XmlNodeAttribute("Force", "1"))
                        XmlAppendNode(xml, xml.ChildNodes(1), "LicenseUnregister", args2, "")
                    End If
                End If

                ' license status
                XmlAppendNode(xml, xml.ChildNodes(1), "LICCAt", New XmlBuilder.XmlNodeAttribute("Value", HelpersAutoprov.Formatting.AprDate(DBEntry.LicenseDate)), "")

            End If

' Every response, including the one that skips the license block, passes through here.
returnResponse:

            ' timestamp
            XmlAppendNode(xml, xml.ChildNodes(1), "TimeStamp", New XmlBuilder.XmlNodeAttribute("Value", HelpersAutoprov.Formatting.AprDate(Date.UtcNow)), "")

            ' dynamic login message
            XmlAppendNode(xml, xml.ChildNodes(1), "Message", New XmlBuilder.XmlNodeAttribute("Value", String.Format("{0}message.aspx?type=8&lcid={1}", pXlic.autoprovURL, URLParams.LCID)), "")

            ' errors
            If err > Errors.NotSet Then
                ' Emitted only for err above NotSet, so success replies carry no Errors element.
                Dim nodeErrors As XmlNode
                nodeErrors = XmlAppendNode(xml, xml.ChildNodes(1), "Errors", "")

                Dim args3 As New List(Of XmlBuilder.XmlNodeAttribute)
                args3.Add(New XmlBuilder.XmlNodeAttribute("Code", CInt(err)))
                args3.Add(New XmlBuilder.XmlNodeAttribute("Description", [Enum].GetName(GetType(Errors), err)))
                XmlAppendNode(xml, nodeErrors, "Error", args3, "")
            End If

            Dim out As String = xml.OuterXml
            ' Encryption covers the whole serialized document, using the salt key carried by the
            ' request parameters.
            If URLParams.SecureCrypt Then out = HelpersNinjaTools.EncryptString(out, URLParams.SaltKey)
            GetPollXml = out

        End Function

        ''' <summary>
        ''' Returns True only after answering the phone with a Reload poll built from a successful
        ''' ACS profile request. Every other outcome returns the default False and leaves the
        ''' response to the caller.
        ''' </summary>
        Private Shared Function ACSPoll(URLParams As IncomingParams.Poll, profileLicensingEnabled As Boolean, schemeGUID As String, licid As String, lcid As Integer, acs_username As String, acs_password As String, lic As XLicense.Lic) As Boolean

            ' Both credentials must be present and the license must enable the ACS module.
            If acs_username > "" And acs_password > "" Then
                ' if data exist: check license key
                If XLicense.ModuleIsenabled(lic, Modules.ACS) = False Then
                    ' license key is bad or there is no synchronisation
                    Exit Function
                End If
            Else
                ' no data: dont use acs
                Exit Function
            End If

            ' get acs server from scheme
            Dim server As String = Queries2.Poll.GetACSServer(schemeGUID)
            ' A scheme without an ACS server falls back to the normal poll path.
            If server = "" Then Exit Function

            ' decrypt
            acs_username = HelpersNinjaTools.DecryptString(acs_username, lic.saltKey)
            ' Credentials arrive encrypted with the license salt key and are decrypted before
            ' being passed to the ACS request.
            acs_password = HelpersNinjaTools.DecryptString(acs_password, lic.saltKey)

            ' get new parameters
            Dim acsParams As ArrayList = ACS.RequestParams( _
                                                     server, _
                                                     schemeGUID, _
                                                     licid, _
                                                     lcid, _
                                                     acs_username, _
                                                     acs_password, _
                                                     ACS.EventCodes.GetProfile, _
                                                     False, _
                                                     False, _
                                                     "" _
                )

            If acsParams.Count > 0 Then
                Dim p As ACS.ACSParam = CType(acsParams(0), ACS.ACSParam)
                ' A first parameter named error or faultcode, in any letter case, is treated as
                ' failure and returns False.
                Select Case p.Name.ToLower
                    Case "error", "faultcode"
                    Case Else
                        ' The random six-digit numeric string is passed in the pollActionId
                        ' position, so it goes out as ActionID with no MessageID.
                        Dim pollMessageId As String = GetRandomString(6, RamdomType.NUMERIC)
                        ResponsePoll( _
                            URLParams, _
                            profileLicensingEnabled, _
                            Polls.Reload, _
                            pollMessageId, _
                            "", _
                            "", _
                            False, _
                            False _
                        )
                        Return True
                End Select
            End If

        End Function

#End Region ' Methods

    End Class

End Class
