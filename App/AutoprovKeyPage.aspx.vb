Imports HelpersAutoprov
Imports HelpersObnorelPublic
Imports System.Diagnostics
Imports System
Imports AutoprovConsts
Imports System.Text
Imports Queries2
Imports System.Collections.Generic
Imports System.Web
Imports System.IO
Imports AutoprovLibs.v2

Partial Class AutoprovKeyPage
    Inherits System.Web.UI.Page


#Region "private attributes"
    ''' <summary>
    ''' Set by getApplicationConfiguration and forced to True when the configuration can't be read;
    ''' it decides whether decryptParams decrypts the request values with the licence salt key.
    ''' </summary>
    Private _useCryptedParams As Boolean
    ''' <summary>
    ''' Template handed to GenerateKeyBuffer; responseKey replaces it when the parameters carry a
    ''' non-empty \CompilerValue\AlternativeAPR value.
    ''' </summary>
    Private _aprTemplatePath As String
    ''' <summary>
    ''' File name of the attachment sent when GenerateKeyBuffer returns a non-empty buffer.
    ''' </summary>
    Private _downloadFileName As String
    'request attributes
    Private _reqID As String
    ''' <summary>
    ''' An empty value stops the request in check_reqLIC. Otherwise it goes into the poll URL,
    ''' unless EncryptPollRequest swaps in a placeholder, and into the poll request and log records.
    ''' </summary>
    Private _reqLIC As String
    Private _reqPreviousLIC As String
    ''' <summary>
    ''' Holds the raw query value until decryptParams replaces any non-numeric value with the
    ''' default, so later CInt calls on it see a number.
    ''' </summary>
    Private _reqLCID As String
    ''' <summary>
    ''' May be replaced in generateKey by the stored account username or by ticket credentials
    ''' before it is written to Account_0 and substituted into recording paths.
    ''' </summary>
    Private _reqUSER As String
    Private _reqAUTH As String
    Private _reqDISPLAY As String
    Private _reqPASSWORD As String
    Private _reqINTUSERNAME As String
    Private _reqINTPASSWORD As String

    'account params
    Private _reqWINUSER As String
    ''' <summary>
    ''' These PC identity values drive the first account lookup in generateKey. Any non-empty one
    ''' triggers it, and they are echoed back in the echo view.
    ''' </summary>
    Private _reqWORKGROUP As String
    Private _reqDOMAIN As String
    Private _reqCOMNAME As String
    Private _reqPCIP As String

    'ACS params
    Private _reqACSUsername As String
    ''' <summary>
    ''' Re-encrypted with the salt key for the poll URL when ACS is active on the scheme. Both ACS
    ''' values must be non-empty before RequestACSParams is called.
    ''' </summary>
    Private _reqACSPassword As String

    ''' <summary>
    ''' When non-empty and credentials are found for it, it overrides username, display name and
    ''' password after every account lookup.
    ''' </summary>
    Private _reqAKTicketID As String

    'licence params
    Private _license As XLicense.Lic
    ''' <summary>
    ''' Loaded from application state by checkApplicationLicence; the fields below are copies of its
    ''' properties, taken once per request.
    ''' </summary>
    Private _licIsValidLicence As Boolean
    Private _licSaltKey As String
    ''' <summary>
    ''' 0 means no global limit and -1 refuses every request. Any other value caps the active polls
    ''' counted over all schemes in check_availableLicenses.
    ''' </summary>
    Private _licSimultaneousPolls As Integer
    Private _licAllowDisablePoll As Boolean
    Private _licActivatePollTimer As Boolean
    Private _licPollTimer As Integer
    Private _licAutoprovURL As String
    ''' <summary>
    ''' Dates with a year of 1899 or earlier are treated as "no expiry" by every check that reads
    ''' this field.
    ''' </summary>
    Private _licValidUntil As Date
    Private _licEnableBranding As Boolean
    Private _licParams As List(Of XLicense.LicParam)
    ''' <summary>
    ''' Set only in check_scheme and read by check_mandatorLicenseWillExpire, so the scheme expiry
    ''' warning depends on check_scheme having run first.
    ''' </summary>
    Private _schemeValidUntil As Date
    Private _licEnableFallback As Boolean
    Private _licFallbackURL As String
    Private _licServerGUID As String
    ''' <summary>
    ''' Kept as a string and turned into a Boolean with CBool in Page_Init; a value CBool can't
    ''' convert throws there and is caught and logged.
    ''' </summary>
    Private _licEnableACS As String
    Private _arrLog As ArrayList

#End Region

#Region "constants"
    ''' <summary>
    ''' Pipe matches the "|" that serializeParams and removeParamBlock split on, so GetParamValue
    ''' and SetParamValue read the same layout.
    ''' </summary>
    Const paramSeparator As HelpersAutoprov.Params.paramsListDelimiter = HelpersAutoprov.Params.paramsListDelimiter.Pipe
#End Region


#Region "page events"
    ''' <summary>
    ''' Handles the whole request during Init. Every check that fails writes its own response and
    ''' returns False, so the steps must keep this order: the licence supplies the salt key and the
    ''' configuration supplies the crypt flag that decryptParams needs.
    ''' </summary>
    Private Sub Page_Init(sender As Object, e As System.EventArgs)
        Try
            ' Every fetch must be built fresh, because the key depends on live poll counts and
            ' expiry dates.
            Response.Cache.SetCacheability(HttpCacheability.NoCache)
            If Not checkApplicationLicence() Then
                Return
            End If

            ' getUrlRequest must run before decryptParams, which overwrites the raw query values
            ' in place.
            getApplicationConfiguration()
            getUrlRequest()
            decryptParams()

            ' On failure these checks answer with an error key built from an empty scheme, not
            ' with the HTML error page.
            If Not check_reqLIC() Then Return
            If Not check_reqID() Then Return
            If Not check_expiredLicense() Then Return

            'instantiate scheme object from DB
            Dim scheme As New Structures.DB.Scheme(Queries2.XWCG.getScheme(_reqID))
            ' Fails when the scheme row is missing (empty GUID) or its validUntil has passed; on
            ' success it stores the scheme expiry for later checks.
            If Not check_scheme(scheme) Then Return

            'licence priority over scheme setting
            scheme.disablePoll = _licAllowDisablePoll And scheme.disablePoll
            ' ACS stays active only when both the licence and the scheme enable it.
            scheme.ACSActive = CBool(_licEnableACS) And scheme.ACSActive
            generateKey(scheme)

        Catch ex As Exception
            ' Exceptions are only logged; this method writes no response for them.
            Log.WriteLog(ex)
        End Try
    End Sub

#End Region

#Region "functions and subs"

    ''' <summary>
    ''' Read the server licence from the application: False (with the error page) only when there is none
    ''' </summary>
    Private Function checkApplicationLicence() As Boolean
        _license = Application("AppVarName_License")
        If _license Is Nothing Then
            responseErrorHTML(errorMessage.invalidLicence)
            Return False
        End If
        ' The Err flag is copied but doesn't fail the check; it reaches the client as demo mode.
        _licIsValidLicence = Not _license.Err
        _licSaltKey = _license.saltKey
        _licSimultaneousPolls = _license.SimultaneousPolls
        _licAllowDisablePoll = _license.AllowDisablePoll
        _licActivatePollTimer = _license.ActivatePollTimer
        _licPollTimer = _license.pollTimer
        _licAutoprovURL = _license.autoprovURL
        _licValidUntil = _license.ValidUntil
        _licEnableBranding = _license.EnableBranding
        _licParams = _license.Params
        _licEnableFallback = _license.EnableFallback
        _licFallbackURL = _license.FallbackURL
        _licServerGUID = _license.ServerGUID
        _licEnableACS = _license.EnableACS
        Return True
    End Function

    ''' <summary>
    ''' Init application configuration params from DB
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub getApplicationConfiguration()
        Const defaultTemplatePath As String = "c:\xwcg\xwcg_template.apr"
        Const defaultDowloadFileName As String = "key.apr"
        ' getConfiguration fills the three fields through its arguments. When it returns False,
        ' all three are reset to the defaults, encrypted parameters included.
        Dim res As Boolean = Queries2.XWCG.getConfiguration(_aprTemplatePath, _downloadFileName, _useCryptedParams)
        If Not res Then
            _aprTemplatePath = defaultTemplatePath
            _downloadFileName = defaultDowloadFileName
            _useCryptedParams = True
        End If

    End Sub

    ''' <summary>
    ''' Check if db is accessible
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub checkDbAccessiblity()
        ' Only writes the error page and doesn't end the request, so a caller would still have to
        ' return on its own.
        If Not SQL2.DbIsAccessible Then
            responseErrorHTML(errorMessage.dbNotAccessible)
        End If
    End Sub

    ''' <summary>
    ''' Get parameters from url
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub getUrlRequest()
        ' In a query string an unencoded "+" arrives as a space, so spaces are turned back into
        ' "+" to keep encrypted values intact. A missing parameter leaves Nothing, which VB
        ' compares equal to "".
        _reqID = Replace(Request.QueryString.Item("id"), " ", "+")
        _reqLIC = Replace(Request.QueryString.Item("lic"), " ", "+")
        _reqPreviousLIC = Replace(Request.QueryString.Item("prevlicid"), " ", "+")
        _reqLCID = Replace(Request.QueryString.Item("lcid"), " ", "+")

        _reqUSER = Replace(Request.QueryString.Item("user"), " ", "+")
        _reqAUTH = Replace(Request.QueryString.Item("auth"), " ", "+")
        _reqDISPLAY = Replace(Request.QueryString.Item("display"), " ", "+")
        _reqPASSWORD = Replace(Request.QueryString.Item("password"), " ", "+")

        _reqINTUSERNAME = Replace(Request.QueryString.Item("intusername"), " ", "+")
        _reqINTPASSWORD = Replace(Request.QueryString.Item("intpassword"), " ", "+")
        _reqWINUSER = Replace(Request.QueryString.Item("winuser"), " ", "+")
        _reqWORKGROUP = Replace(Request.QueryString.Item("workgroup"), " ", "+")
        _reqDOMAIN = Replace(Request.QueryString.Item("domain"), " ", "+")
        _reqCOMNAME = Replace(Request.QueryString.Item("ComName"), " ", "+")
        _reqPCIP = Replace(Request.QueryString.Item("PCIP"), " ", "+")

        _reqACSUsername = Replace(Request.QueryString.Item("acsusername"), " ", "+")
        _reqACSPassword = Replace(Request.QueryString.Item("acspassword"), " ", "+")

        _reqAKTicketID = Replace(Request.QueryString.Item("akticketid"), " ", "+")
    End Sub

    ''' <summary>
    ''' Decrypt parameters from url
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub decryptParams()
        ' Each field is decrypted with the licence salt key, so checkApplicationLicence must have
        ' run first.
        If _useCryptedParams Then
            _reqID = HelpersNinjaTools.DecryptString(_reqID, _licSaltKey)
            _reqLIC = HelpersNinjaTools.DecryptString(_reqLIC, _licSaltKey)
            _reqPreviousLIC = HelpersNinjaTools.DecryptString(_reqPreviousLIC, _licSaltKey)
            _reqLCID = HelpersNinjaTools.DecryptString(_reqLCID, _licSaltKey)
            _reqUSER = HelpersNinjaTools.DecryptString(_reqUSER, _licSaltKey)
            _reqAUTH = HelpersNinjaTools.DecryptString(_reqAUTH, _licSaltKey)
            _reqDISPLAY = HelpersNinjaTools.DecryptString(_reqDISPLAY, _licSaltKey)
            _reqPASSWORD = HelpersNinjaTools.DecryptString(_reqPASSWORD, _licSaltKey)
            _reqINTUSERNAME = HelpersNinjaTools.DecryptString(_reqINTUSERNAME, _licSaltKey)
            _reqINTPASSWORD = HelpersNinjaTools.DecryptString(_reqINTPASSWORD, _licSaltKey)
            _reqWINUSER = HelpersNinjaTools.DecryptString(_reqWINUSER, _licSaltKey)
            _reqWORKGROUP = HelpersNinjaTools.DecryptString(_reqWORKGROUP, _licSaltKey)
            _reqDOMAIN = HelpersNinjaTools.DecryptString(_reqDOMAIN, _licSaltKey)
            _reqCOMNAME = HelpersNinjaTools.DecryptString(_reqCOMNAME, _licSaltKey)
            _reqPCIP = HelpersNinjaTools.DecryptString(_reqPCIP, _licSaltKey)
            _reqACSUsername = HelpersNinjaTools.DecryptString(_reqACSUsername, _licSaltKey)
            _reqACSPassword = HelpersNinjaTools.DecryptString(_reqACSPassword, _licSaltKey)
            _reqAKTicketID = HelpersNinjaTools.DecryptString(_reqAKTicketID, _licSaltKey)
        End If

        'parse LCID
        _reqLCID = IIf(IsNumeric(_reqLCID), _reqLCID, Consts.Licensing.DefaultLCID)
        LICID.ParseLICID(_reqLCID, "")
    End Sub

    ''' <summary>
    ''' An empty licence id gets an error key, not HTML: responseKey with an empty scheme makes
    ''' getParams fall back to the invalidNumber system message in the request LCID.
    ''' </summary>
    Private Function check_reqLIC() As Boolean
        'check query string license parameter
        If _reqLIC = "" Then
            Dim scheme As New Structures.DB.Scheme
            responseKey(False, False, False, False, scheme, False, "", "", MessageTypes.invalidNumber, ErrorTypes.licence)
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Same pattern as check_reqLIC, with the invalidKey message for a missing scheme id.
    ''' </summary>
    Private Function check_reqID() As Boolean
        'check query string scheme parameter
        If _reqID = "" Then
            Dim scheme As New Structures.DB.Scheme
            responseKey(False, False, False, False, scheme, False, "", "", MessageTypes.invalidKey, ErrorTypes.licence)
            Return False
        End If
        Return True
    End Function

    Private Function check_expiredLicense() As Boolean
        ' -1 is the "no message" value used by every check and by responseKey.
        Dim messageType As MessageTypes = -1
        Dim scheme = New Structures.DB.Scheme
        ' A year above 1899 excludes unset dates. For example, a ValidUntil of yesterday gives
        ' licenceExpired, while a default Date is ignored.
        If Year(_licValidUntil) > 1899 _
        And _licValidUntil < Today Then
            messageType = MessageTypes.licenceExpired
        End If
        If messageType <> -1 Then
            responseKey(False, False, False, False, scheme, False, "", "", messageType, ErrorTypes.major_licence)
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' The scheme loaded from the DB is not sent on failure. The empty dummy makes getParams serve
    ''' the matching system message instead of scheme parameters.
    ''' </summary>
    Private Function check_scheme(ByVal scheme As Structures.DB.Scheme) As Boolean
        Dim schema_dummy As New Structures.DB.Scheme
        'check scheme existing
        If scheme.GUID = "" Then
            responseKey(False, False, False, False, schema_dummy, False, "", "", MessageTypes.invalidKey, ErrorTypes.scheme)
            Return False
        Else

            _schemeValidUntil = scheme.validUntil
            ' Uses the same unset-date guard as the licence check; an expired scheme is reported
            ' as major_scheme.
            If Year(_schemeValidUntil) > 1899 _
            And _schemeValidUntil < Today Then
                responseKey(False, False, False, False, schema_dummy, False, "", "", MessageTypes.schemeExpired, ErrorTypes.major_scheme)
                Return False
            End If
        End If

        Return True

    End Function


    ''' <summary>
    ''' Sets messageType and erroType through ByRef only when a limit is hit. responseKey calls it
    ''' only while messageType is still -1, so an earlier message is never overwritten.
    ''' </summary>
    Private Sub check_availableLicenses(ByRef messageType As MessageTypes, ByRef erroType As ErrorTypes, ByVal scheme As Structures.DB.Scheme)
        ' One window is used for pruning and for counting. For example, a licence timer of 60 and
        ' a scheme timer of 120 give 120 for both.
        Dim KeepAlivePollTimer As Integer = Math.Max(_licPollTimer, scheme.pollTimer)

        ' Stale polls for this scheme are removed only when the licence activates polling. Without
        ' polling nothing is pruned, and the counts below are skipped as well.
        If _licActivatePollTimer Then
            '# Always remove old polls
            Queries2.XWCG.removeOldPolls(scheme.GUID, KeepAlivePollTimer)
        End If

        If _licSimultaneousPolls = 0 Then
            'no controll - all activated licences allowed
        ElseIf _licSimultaneousPolls = -1 Then
            messageType = MessageTypes.simultaneousPolls
            erroType = ErrorTypes.type_license_simulpolls_exceed
        Else
            'check the amount
            '1. licence allowd to disable polls
            '2. scheme allowd to disable polls
            '3. disable polls is not activated - on the scheme ans license
            If _licActivatePollTimer AndAlso (Not _licAllowDisablePoll Or Not scheme.disablePoll) Then
                Dim polls As Integer = Queries2.Poll.GetActivePollsAllSchemes(KeepAlivePollTimer)
                If _licSimultaneousPolls <= polls Then
                    messageType = MessageTypes.simultaneousPolls
                    erroType = ErrorTypes.type_license_simulpolls_exceed
                End If
            End If
        End If

        'check maxLicences
        If messageType <> -1 Then Return

        'scheme licence control
        '    1. licence will activate polling
        '       1. licence is allowing to disable polling
        '       2. scheme is allowing to disable polling
        '    2. disable polling is not activated
        If (Not _licAllowDisablePoll Or Not scheme.disablePoll) AndAlso scheme.maxLicences > 0 And _licActivatePollTimer Then
            Dim polls As Integer = Queries2.Poll.GetActivePollsScheme(KeepAlivePollTimer, scheme.GUID)
            If scheme.maxLicences <= polls Then
                messageType = MessageTypes.simultaneousPolls
                erroType = ErrorTypes.type_license_simulpolls_exceed
            End If
        End If

    End Sub

    Private Sub check_licenseWillExpire(ByRef messageType As MessageTypes, ByVal willExpireDays As Integer)
        ' #12:00:00 AM# is the default Date value, so an unset licence date never raises the
        ' warning.
        If CDate(_licValidUntil) <> #12:00:00 AM# Then
            ' check_expiredLicense has already rejected past dates. With willExpireDays 5, a
            ' ValidUntil from today up to four days ahead produces the warning.
            If Year(_licValidUntil) > 1899 _
            And _licValidUntil < Today.AddDays(willExpireDays) Then
                messageType = MessageTypes.licenseWillExpire
            End If
        End If
    End Sub

    ''' <summary>
    ''' Scheme counterpart of check_licenseWillExpire; it reads _schemeValidUntil as set by
    ''' check_scheme.
    ''' </summary>
    Private Sub check_mandatorLicenseWillExpire(ByRef messageType As MessageTypes, ByVal willExpireDays As Integer)
        If Year(_schemeValidUntil) > 1899 _
        And _schemeValidUntil < Today.AddDays(willExpireDays) Then
            messageType = MessageTypes.willExpire
        End If
    End Sub

    ''' <summary>
    ''' Resolves the account in three tries: by PC identity, then by integration credentials, then
    ''' by forced fields. It settles the account credentials and overwrite flags and passes them to
    ''' responseKey.
    ''' </summary>
    Private Sub generateKey(ByVal scheme As Structures.DB.Scheme)
        Dim overwriteDisplayName As Boolean = True
        Dim overwriteUsername As Boolean = True
        Dim overwriteAuthUsername As Boolean = True
        Dim overwritePassword As Boolean = True
        Dim accountGUID As String = ""
        Dim groupGUID As String = ""
        Dim comparisonAccountListed As Boolean = False
        Dim dbAccount As DataRow = Nothing
        Dim accountFound As Boolean = False

        ' A string "> ''" test is True for any non-empty value; Nothing counts as empty.
        If _reqWINUSER > "" Or _reqWORKGROUP > "" Or _reqDOMAIN > "" Or _reqCOMNAME > "" Or _reqPCIP > "" Then
            ' This overload also sets comparisonAccountListed, which later decides whether stored
            ' credentials replace the request values.
            dbAccount = Queries2.XWCG.getAccount(comparisonAccountListed, scheme.GUID, _reqWINUSER, _reqWORKGROUP, _reqDOMAIN, _reqCOMNAME, _reqPCIP)
        End If
        If dbAccount Is Nothing Then
            If _reqINTUSERNAME > "" Or _reqINTPASSWORD > "" Then
                dbAccount = Queries2.XWCG.getAccount(scheme.GUID, _reqINTUSERNAME, _reqINTPASSWORD)
            ElseIf scheme.forceDisplayName And _reqDISPLAY > "" _
            Or scheme.forceUsername And _reqUSER > "" _
            Or scheme.forceAuthUsername And _reqAUTH > "" _
            Or scheme.forcePassword And _reqPASSWORD > "" Then
                ' CInt of a Boolean gives -1 for True and 0 for False, so the force flags reach
                ' the query as -1 or 0.
                dbAccount = Queries2.XWCG.getAccount(scheme.GUID, CInt(scheme.forceDisplayName), CInt(scheme.forceUsername), CInt(scheme.forceAuthUsername), CInt(scheme.forcePassword), _reqDISPLAY, _reqUSER, _reqAUTH, _reqPASSWORD)
            Else
                ' With no lookup, fields the scheme doesn't force are not overwritten.
                ' serializeParams then only fills template values that are empty.
                overwriteDisplayName = scheme.forceDisplayName
                overwriteUsername = scheme.forceUsername
                overwriteAuthUsername = scheme.forceAuthUsername
                overwritePassword = scheme.forcePassword
            End If
        End If
        If dbAccount IsNot Nothing Then
            accountFound = True
            ' accountGUID and groupGUID stay empty when no account matched; getParams then skips
            ' group parameters and the poll URL carries an empty acc value.
            accountGUID = dbAccount.Item("GUID")
            groupGUID = dbAccount("GroupGUID")
        End If

        ' Stored credentials replace the request values only for accounts matched as a listed PC
        ' or by integration credentials. A match on forced fields keeps what the request sent.
        If dbAccount IsNot Nothing _
        And (comparisonAccountListed _
        Or _reqINTUSERNAME > "" Or _reqINTPASSWORD > "") _
        Then            'if we have an identified user then we assume that the name is constant, only the password might change
            _reqUSER = dbAccount("username") 'old name, i think that this is necessary not to make the system crazy since the number/label is also modified => there would be 2 users on the UI
            _reqDISPLAY = dbAccount("displayName")
            _reqAUTH = dbAccount("authUsername")
            _reqPASSWORD = dbAccount("password")
        End If

        ' Runs after the account step, so ticket credentials win over stored ones. The auth
        ' username is not changed here.
        If _reqAKTicketID > "" Then
            Dim sipUser As String = ""
            Dim sipPass As String = ""
            Dim sipDsp As String = ""
            If Queries2.XWCG.GetSipCredentialsFrom_ak_credentials(_reqAKTicketID, sipUser, sipPass, sipDsp) Then
                _reqUSER = sipUser
                _reqDISPLAY = sipDsp
                _reqPASSWORD = sipPass
            End If
        End If

        ' -1 and 0 mean no message and no error yet; responseKey then runs the licence and expiry
        ' checks.
        responseKey(overwriteDisplayName, overwriteUsername, overwriteAuthUsername, overwritePassword, scheme, accountFound, groupGUID, accountGUID, -1, 0)

    End Sub

    ''' <summary>
    ''' Every path, error paths included, ends here. It loads the parameters and applies the limits,
    ''' then the account values, URLs and polling. After that come ACS, branding, the licence
    ''' features and the demo flag, and last it logs and writes the echo view or the key file.
    ''' </summary>
    Private Sub responseKey(ByVal overwriteDisplayName As Boolean, ByVal overwriteUsername As Boolean, ByVal overwriteAuthUsername As Boolean, ByVal overwritePassword As Boolean, ByVal scheme As Structures.DB.Scheme, ByVal accountFound As Boolean, ByVal groupGUID As String, ByVal accountGUID As String, ByVal messageType As MessageTypes, ByVal errorType As ErrorTypes)

        'get params
        Dim paramString As String = getParams(scheme.GUID, groupGUID, messageType, errorType)

        'check licence and scheme limits
        If messageType = -1 Then
            check_availableLicenses(messageType, errorType, scheme)
        End If
        If messageType = -1 Then
            check_licenseWillExpire(messageType, 5)
        End If
        If messageType = -1 Then
            check_mandatorLicenseWillExpire(messageType, 5)
        End If

        ' With no parameters the whole URL and account block is skipped and errorType becomes
        ' phoneparams. The ACS, feature and demo steps below still run.
        If paramString = "" Then
            errorType = ErrorTypes.phoneparams
        Else
            ' No line breaks remain after this, so the line-break-to-pipe step in serializeParams
            ' finds none and only "|" separates parameters.
            paramString = paramString.Replace(Environment.NewLine, "::")

            'set winuser and username settings
            serializeParams(paramString, overwriteDisplayName, True, "\Accounts\Account_" & "0" & "\DisplayName", _reqDISPLAY)
            serializeParams(paramString, overwriteUsername, True, "\Accounts\Account_" & "0" & "\Username", _reqUSER)
            serializeParams(paramString, overwriteAuthUsername, True, "\Accounts\Account_" & "0" & "\AuthUsername", _reqAUTH)
            serializeParams(paramString, overwritePassword, True, "\Accounts\Account_" & "0" & "\Password", _reqPASSWORD)

            If accountFound And accountGUID > "" Then
                Dim skp As New StringBuilder
                ' When Account_0 has OverwriteUser "1", its four credential fields are marked
                ' NEVER in the pending skip-list changes.
                Dim s As String = HelpersAutoprov.Params.GetParamValue(paramString, "\Accounts\Account_" & "0" & "\OverwriteUser", paramSeparator)
                If s = "1" Then
                    skp.AppendFormat("{0}={1}{2}", "\Accounts\Account_" & "0" & "\DisplayName", "NEVER", "::")
                    skp.AppendFormat("{0}={1}{2}", "\Accounts\Account_" & "0" & "\Username", "NEVER", "::")
                    skp.AppendFormat("{0}={1}{2}", "\Accounts\Account_" & "0" & "\AuthUsername", "NEVER", "::")
                    skp.AppendFormat("{0}={1}{2}", "\Accounts\Account_" & "0" & "\Password", "NEVER", "::")
                End If
                ' Each stored credential row targets its own account slot, which may differ from
                ' slot 0.
                For Each row As DataRow In Queries2.XWCG.getAccountCredentials(accountGUID).Rows
                    '#the row credentials index might be different from the one precising by overwrite username - eventually this is a new credential for this user (win/domain/group/compName/Ip)
                    Dim credentialsIndex As Integer = CInt(row("CredentialsIndex"))
                    Dim dspName As String = "\Accounts\Account_" & credentialsIndex & "\DisplayName"
                    Dim AccountName As String = "\Accounts\Account_" & credentialsIndex & "\Username"
                    Dim authAccountName As String = "\Accounts\Account_" & credentialsIndex & "\AuthUsername"
                    Dim password As String = "\Accounts\Account_" & credentialsIndex & "\Password"

                    ' overwrite is False only when all four columns are empty. With forceAdd
                    ' False, such a row then changes only template values that are present and
                    ' empty, and adds no keys.
                    Dim overwrite As Boolean = Not (row("DisplayName") = "" And row("Username") = "" And row("AuthUsername") = "" And row("Password") = "")
                    serializeParams(paramString, overwrite, False, dspName, row("DisplayName"))
                    serializeParams(paramString, overwrite, False, AccountName, row("Username"))
                    serializeParams(paramString, overwrite, False, authAccountName, row("AuthUsername"))
                    serializeParams(paramString, overwrite, False, password, row("Password"))

                    '#if the current audio locked on a windows account then existing accounts must not overwrite their displayName & username
                    If credentialsIndex > 0 And overwrite Then
                        s = HelpersAutoprov.Params.GetParamValue(paramString, "\Accounts\Account_" & credentialsIndex & "\OverwriteUser", paramSeparator)
                        If s = "1" Then
                            skp.AppendFormat("{0}={1}{2}", "\Accounts\Account_" & credentialsIndex & "\DisplayName", "NEVER", "::")
                            skp.AppendFormat("{0}={1}{2}", "\Accounts\Account_" & credentialsIndex & "\Username", "NEVER", "::")
                            skp.AppendFormat("{0}={1}{2}", "\Accounts\Account_" & credentialsIndex & "\AuthUsername", "NEVER", "::")
                            skp.AppendFormat("{0}={1}{2}", "\Accounts\Account_" & credentialsIndex & "\Password", "NEVER", "::")
                        End If
                    End If
                Next

                ' Only entries already present in \SkipList are changed; NEVER entries for names
                ' missing from it are dropped.
                ReplaceSkipListValue(paramString, skp.ToString())
            End If

            'set alternative fallback query parameter before setParams
            Dim fallbackLicenseParameter As String = If(_licEnableFallback And _licServerGUID > "", "&server_guid=" & _licServerGUID, "")
            ' Drops the leading "&" for URLs with no query: "&server_guid=G" becomes
            ' "?server_guid=G".
            Dim fallbackLicenseQuery As String = If(fallbackLicenseParameter > "", "?" & fallbackLicenseParameter.Substring(1), "") ' for a URL with no query of its own

            Dim acsUsername As String = HelpersNinjaTools.EncryptString(_reqACSUsername, _licSaltKey)
            Dim acsPassword As String = HelpersNinjaTools.EncryptString(_reqACSPassword, _licSaltKey)

            '================= POLL URL & FETCH URL CONTROL ======================
            Dim bCallLicense_id_replace As Boolean = ("1" = HelpersAutoprov.Params.GetParamValue(paramString, "\CompilerValue\EncryptPollRequest", paramSeparator))
            Dim bAppendLCIDToPollURL As Boolean = ("1" = HelpersAutoprov.Params.GetParamValue(paramString, "\CompilerValue\AppendLCIDToPollURL", paramSeparator))

            Dim licenceParamInPollURL As String = If(bCallLicense_id_replace, "%%license_id%%", _reqLIC)
            Dim LCIDParamInPollURL = If(bAppendLCIDToPollURL, "%%lcid%%", _reqLCID)
            Dim autoprovKeysParams As New StringBuilder
            ' For example: lic=L&lcid=1031&sch=S&acc=A&aid=---ActivationID---, where acc is empty
            ' when no account was found.
            autoprovKeysParams.AppendFormat("lic={0}&lcid={1}&sch={2}&acc={3}&aid=---ActivationID---", licenceParamInPollURL, LCIDParamInPollURL, _reqID, accountGUID)
            'append sc=1 
            If bCallLicense_id_replace Then
                autoprovKeysParams.Insert(0, "sc=1&")
            End If
            'append isdemo
            If _license.AppendIsDemoToPollFetchURL Then
                autoprovKeysParams.Append("&isdemo=%%IsDemoVersion%%")
            End If
            'append acs params
            If scheme.ACSActive Then
                autoprovKeysParams.AppendFormat("&acs_username={0}&acs_password={1}", acsUsername, acsPassword)
            End If
            'append fallback
            autoprovKeysParams.Append(fallbackLicenseParameter)
            Dim keyParams As String = autoprovKeysParams.ToString()
            'poll url
            Dim pollURL As String = String.Format("{0}{1}?{2}", _licAutoprovURL, "poll.aspx", keyParams)
            '# url base on ip adress
            Dim pollURL2 As String = Replace(pollURL, "poll.aspx", "poll2.aspx", 1, 1, CompareMethod.Text)

            ' One append plus five from the first loop gives six poll.aspx URLs; the second loop
            ' adds six poll2.aspx URLs, twelve in all, joined by "::".
            Dim keepAliveURLs As New StringBuilder
            keepAliveURLs.Append(pollURL)
            For i As Integer = 0 To 4
                keepAliveURLs.Append("::")
                keepAliveURLs.Append(pollURL)
            Next
            For i As Integer = 0 To 5
                keepAliveURLs.Append("::")
                keepAliveURLs.Append(pollURL2)
            Next

            '================= DISABLE OLD POLL FETCH URL ======================
            serializeParams(paramString, True, True, "\AutoProvisioning\KeepAlivePollFetchURL", "")
            serializeParams(paramString, True, True, "\AutoProvisioning\KeepAlivePollFetchURLs", keepAliveURLs.ToString())

            '================= LICENSE WIZARD MODIFICATIONS ======================
            Dim lichandWizEnabled As Boolean = False
            Dim jsonlicWizConfig As String = ""

            Dim lichandWizParamEnabled As Boolean = ("1" = HelpersAutoprov.Params.GetParamValue(paramString, "\CompilerValue\License\Wizard\Enabled", paramSeparator)) 'handWizParamConfig
            Dim lichandWizParamUseHttp As Boolean = ("1" = HelpersAutoprov.Params.GetParamValue(paramString, "\CompilerValue\License\Wizard\UseOnlyHttpRequests", paramSeparator))
            Dim lichandWizParamForceLicUrls As Boolean = ("1" = HelpersAutoprov.Params.GetParamValue(paramString, "\CompilerValue\License\Wizard\ForceLicenseURLs", paramSeparator))
            Dim lichandWizParamForceLicUrlsList As String = HelpersAutoprov.Params.GetParamValue(paramString, "\CompilerValue\License\Wizard\ForceLicenseURLsList", paramSeparator)

            ' The two locals passed first start as False and empty, and whatever they hold after
            ' this call is what gets written to Wizard2.
            Software.SetLicenseWizardValues(lichandWizEnabled, jsonlicWizConfig, _license.Licensing.Enabled, _license.autoprovURL, scheme.GUID, _
                                            lichandWizParamEnabled, lichandWizParamUseHttp, lichandWizParamForceLicUrls, lichandWizParamForceLicUrlsList)
            ' The integer 1 or 0 is converted implicitly to the string parameter.
            serializeParams(paramString, True, True, "\License\Wizard2\Enabled", If(lichandWizEnabled, 1, 0))
            serializeParams(paramString, True, True, "\License\Wizard2\Config", jsonlicWizConfig)

            'Contact URL
            Dim ContactURLs As String = HelpersAutoprov.Params.GetParamValue(paramString, "\System\Contacts\ContactURLs", paramSeparator)
            ' Built only when the template sets no contact URLs. For example, base B and guid G
            ' give "[URLS]::1=Bcontacts.aspx?id=<$tagstr>&server_guid=G".
            If ContactURLs = "" Then
                Dim arrContactURLs As String() = New String() {"::", _licAutoprovURL, "contacts.aspx?id=<$tagstr>", fallbackLicenseParameter}
                ContactURLs = String.Format("[URLS]{0}1={1}{2}{3}", arrContactURLs)
            End If
            serializeParams(paramString, True, True, "\System\Contacts\ContactURLs", ContactURLs)

            '================= MESSAGE URL ======================
            Dim scriptParams_Message As String = ""


            ' No message leaves the query empty; then the "?" form of the fallback is used,
            ' because message.aspx has no query of its own.
            If messageType = -1 Then
            ElseIf messageType = MessageTypes.licenseWillExpire Then
                ' For example, type=N&lcid=1031&expires=dd.MM.yyyy, with the licence end date in
                ' that format.
                scriptParams_Message = String.Format("?type={0}&lcid={1}&expires={2}", CInt(messageType), _reqLCID, Format(_licValidUntil, "dd.MM.yyyy"))
            Else
                scriptParams_Message = String.Format("?type={0}&lcid={1}", CInt(messageType), _reqLCID)
            End If
            Dim arrparams_Message() As String = New String() {_licAutoprovURL, "message.aspx", scriptParams_Message, If(scriptParams_Message > "", fallbackLicenseParameter, fallbackLicenseQuery)}
            Dim afterAutoProvImportedMessageInfoURL As String = String.Format("{0}{1}{2}{3}", arrparams_Message)
            serializeParams(paramString, True, True, "\AutoProvisioning\AfterAutoProvImportedMessageInfoURL", afterAutoProvImportedMessageInfoURL)

            'Bandwidth URL
            Dim BandWidthURL As String = String.Format("{0}{1}{2}", _licAutoprovURL, "bandWidth.aspx", fallbackLicenseQuery)
            serializeParams(paramString, True, True, "\Media\Wizard\BandWidthURL", BandWidthURL)
            '================================

            'deactivate polling
            Dim accountPollActivated As Integer = 1
            If _licActivatePollTimer Then
                If _licAllowDisablePoll And scheme.disablePoll Then
                    accountPollActivated = 0
                End If
            Else
                accountPollActivated = 0
            End If
            serializeParams(paramString, True, True, "\AutoProvisioning\KeepAlivePollActivated", accountPollActivated)

            'set appropriate polling timer
            Dim KeepAlivePollTimer As Integer = Math.Max(_licPollTimer, scheme.pollTimer)
            serializeParams(paramString, True, True, "\AutoProvisioning\KeepAlivePollTimerSeconds", KeepAlivePollTimer)

            'activate one instance mutex for schemes wigth brand file - only one autoprovisioning key importer, child process allowed
            Dim brandFileName As String = HelpersAutoprov.Params.GetParamValue(paramString, "\CompilerValue\BrandFileName", paramSeparator)
            ' Schemes with a brand file use the scheme GUID as both the window message and the
            ' mutex name.
            If brandFileName > "" Then
                serializeParams(paramString, True, True, "\System\ActivateParentInstanceWindowMessage", scheme.GUID)
                serializeParams(paramString, True, True, "\System\OneInstanceMutexName", scheme.GUID)
            End If

            '#### account settings fix
            If accountFound _
            Then
                '#### the user was modified and he is already in the db, so it must be exists
                '#### the XWCF is locking account because there is an username information
                If "1" = HelpersAutoprov.Params.GetParamValue(paramString, "\Accounts\CustomLogin\Enabled", paramSeparator) Then
                    serializeParams(paramString, True, True, "\Accounts\CustomLogin\Enabled", 0)
                End If
            Else
                '#### the user does not exists in the db, so if he is no new user for the scheme he must be disabled
                If Queries2.XWCG.getSchemeAccountsCounter(scheme.GUID) > 0 Then
                    '#### this is only an existing user or account with configured account settings
                    'lock the accounts password field
                    removeParamBlock(paramString, "\Accounts\Account_0\Password=EXISTS::")
                    removeParamBlock(paramString, "\Accounts\Account_0\RememberIntUsername=EXISTS::")

                    '#if account password may not change then it must be hidden
                    serializeParams(paramString, True, False, "\Accounts\Account_0\Password", "")
                    serializeParams(paramString, True, False, "\Accounts\Account_0\IntPassword", "")

                    '#####send only the int_password to the web interface
                    serializeParams(paramString, True, False, "\Accounts\CustomLogin\RememberIntPassword", "0")

                    '#the !! check is disabled - send always the password from web cryptedPassword to native
                    If HelpersAutoprov.Params.GetParamValue(paramString, "\Accounts\CustomLogin\UseAutoProvFetchURL", paramSeparator) <> "0" Then
                        serializeParams(paramString, True, False, "\Accounts\CustomLogin\RememberPassword", "0")
                    End If
                End If

            End If
        End If


        '# ACS PROVISIONING
        If _reqACSUsername > "" And _reqACSPassword > "" _
        AndAlso scheme.ACSActive And scheme.ACSServer > "" Then RequestACSParams(paramString, scheme.GUID, scheme.ACSServer)


        '### remove brand params if the scheme is marked as NON-brandable scheme
        If Not _licEnableBranding Or Not scheme.isBrand Then removeParamsBranding(paramString)

        'ListOfAutomaticCalls
        serializeParams(paramString, True, True, HelpersAutoprov.Params.GetParamString(HelpersAutoprov.Params.Parameter.listofautomaticcalls, True), XLicense.GetParamValue(_licParams, HelpersAutoprov.Params.Parameter.listofautomaticcalls))

        'check uselocalip
        Dim useLocalIP As Boolean = XLicense.GetParamValue(_licParams, HelpersAutoprov.Params.Parameter.uselocalip) = "1"
        'check realtime
        Dim isRealtimeCT As Boolean = XLicense.GetParamValue(_licParams, HelpersAutoprov.Params.Parameter.isrealtimect) = "1"
        'check hiddenwindows
        Dim isHiddenWindowsSmart As Boolean = XLicense.GetParamValue(_licParams, HelpersAutoprov.Params.Parameter.ishiddenwindowssmart) = "1"
        'check networkpage 
        Dim isNetworkPageSmart As Boolean = XLicense.GetParamValue(_licParams, HelpersAutoprov.Params.Parameter.isnetworkpagesmart) = "1"
        'check servicemenu
        Dim isServiceMenuSmart As Boolean = XLicense.GetParamValue(_licParams, HelpersAutoprov.Params.Parameter.isservicemenu) = "1"

        ' Each feature counts as licensed only when its licence parameter is exactly "1".
        Dim isUSBDevice As Boolean = XLicense.GetParamValue(_licParams, HelpersAutoprov.Params.Parameter.isusbdevice) = "1"
        Dim isBluetooth As Boolean = XLicense.GetParamValue(_licParams, HelpersAutoprov.Params.Parameter.isbluetooth) = "1"

        'remove settingsanels
        If Not useLocalIP Then serializeParams(paramString, True, True, HelpersAutoprov.Params.GetParamString(HelpersAutoprov.Params.Parameter.uselocalip, True), "0")
        If Not isRealtimeCT Then serializeParams(paramString, True, True, HelpersAutoprov.Params.GetParamString(HelpersAutoprov.Params.Parameter.isrealtimect, True), "0")
        If Not isHiddenWindowsSmart Then serializeParams(paramString, True, True, HelpersAutoprov.Params.GetParamString(HelpersAutoprov.Params.Parameter.ishiddenwindowssmart, True), "0")
        If Not isNetworkPageSmart Then serializeParams(paramString, True, True, HelpersAutoprov.Params.GetParamString(HelpersAutoprov.Params.Parameter.isnetworkpagesmart, True), "0")
        If Not isServiceMenuSmart Then serializeParams(paramString, True, True, HelpersAutoprov.Params.GetParamString(HelpersAutoprov.Params.Parameter.isservicemenu, True), "0")
        If Not isUSBDevice Then serializeParams(paramString, True, True, HelpersAutoprov.Params.GetParamString(HelpersAutoprov.Params.Parameter.isusbdevice, True), "0")
        If Not isBluetooth Then serializeParams(paramString, True, True, HelpersAutoprov.Params.GetParamString(HelpersAutoprov.Params.Parameter.isbluetooth, True), "0")


        '### update global native app file shared between users (Updates Config Windows NT)
        '      <= schemes contains unique update params
        '      <= cannot create native app file which contains unique params for every user
        '      => native app file update - no params in query string - no username/activation_id specified
        '      => status updates from native app: should send back activation_id - must generate unique permanent query strings for reports and configs
        serializeParams(paramString, True, False, "\Updates2\Config", _licAutoprovURL + "update.aspx?sessionid=<$sessionid>&str=<encrypt(aid=<$activation_id>;licid=<$license_id>;lcid=<$lcid>;tagstr=<$tagstr>;winuser=<$winuser>;localip=<$winlocalip>;vid=<$appversion>;user=<$username>,<$sessionid>)>")


        'set user location path
        Dim UserLocation As String = HelpersAutoprov.Params.GetParamValue(paramString, "\System\Recording\UserLocation", paramSeparator)
        If UserLocation > "" Then
            serializeParams(paramString, True, True, "\System\Recording\UserLocation", Replace(UserLocation, "%%Username%%", _reqUSER))
        End If

        Dim AutoLocation As String = HelpersAutoprov.Params.GetParamValue(paramString, "\System\Recording\AutoLocation", paramSeparator)
        If AutoLocation > "" Then
            serializeParams(paramString, True, True, "\System\Recording\AutoLocation", Replace(AutoLocation, "%%Username%%", _reqUSER))
        End If

        '### Validate username and overwrite display name, username, password parameters for not authenticated users
        Dim bValidateUsername As Boolean = ("1" = HelpersAutoprov.Params.GetParamValue(paramString, "\CompilerValue\FetchOnlyValidUserAccounts", paramSeparator))


        ' Demo mode is set for an invalid licence, for any error, or when valid accounts are
        ' required and none was found. Only the non-demo branch records a poll request, with the
        ' LCID made numeric in decryptParams.
        If Not _licIsValidLicence Then
            serializeParams(paramString, True, True, "\System\IsDemoVersion", "1")
        ElseIf errorType <> 0 Then
            serializeParams(paramString, True, True, "\System\IsDemoVersion", "1")
        ElseIf bValidateUsername And accountFound = False Then
            serializeParams(paramString, True, True, "\System\IsDemoVersion", "1")
        Else
            serializeParams(paramString, True, True, "\System\IsDemoVersion", "0")
            '### save poll request in DB after the licence was verified
            Queries2.XWCG.addPollRequest(_reqLIC, CInt(_reqLCID), scheme.GUID, "", False)
        End If

        'Reordering SkipList params
        paramString = HelpersAutoprov.Params.ReorderAndConcatSkipList(paramString)
        'write XWCG pool fetch request log
        Queries2.XWCG.addLog(scheme.GUID, accountGUID, _reqLIC, _reqLCID, "", "", "", "", _reqDISPLAY, _reqUSER, _reqAUTH, _reqPASSWORD, _reqINTUSERNAME, _reqINTPASSWORD, errorType, paramString)

        ' A case-sensitive substring test on the raw query, so "echo" in any name or value
        ' switches to the HTML view.
        If Request.Url.Query > "" AndAlso Request.Url.Query.IndexOf("echo") > -1 Then

            Dim keyValues() As String = Split(paramString, "|")
            ' Assumes the reordered string starts with the \SkipList parameter; its "::" entries
            ' become the first section of the view.
            Dim requestParams As String = keyValues(0).Substring("\SkipList=".Length)
            Dim splitedParams() As String = Split(requestParams, "::")
            ' Upper bound Length-2 gives Length-1 slots, every element after the skip list. A
            ' string with only the skip list gives an empty array.
            Dim splitedKeyValues(keyValues.Length - 2) As String
            Array.Copy(keyValues, 1, splitedKeyValues, 0, splitedKeyValues.Length)
            keyValues = splitedKeyValues
            Array.Sort(keyValues)
            Array.Sort(splitedParams)

            Dim phoneParamLines As New ArrayList
            For Each line As String In splitedParams
                ' Skip-list lines starting with \Accounts\Account\ are left out and each line is
                ' HTML-encoded.
                If line > "" AndAlso Not line.StartsWith("\Accounts\Account\", StringComparison.InvariantCultureIgnoreCase) Then phoneParamLines.Add(HttpUtility.HtmlEncode(line))
            Next

            Dim queryParamInfo As New StringBuilder
            If (_reqWINUSER + _reqWORKGROUP + _reqDOMAIN + _reqCOMNAME + _reqPCIP) <> "" Then
                Dim getUserProfileInfo As New ArrayList
                getUserProfileInfo.Add("----------------- PC Info -----------------")
                getUserProfileInfo.Add("\\Windows user=" & HttpUtility.HtmlEncode(_reqWINUSER))
                getUserProfileInfo.Add("\\Workgroup=" & HttpUtility.HtmlEncode(_reqWORKGROUP))
                getUserProfileInfo.Add("\\Domain=" & HttpUtility.HtmlEncode(_reqDOMAIN))
                getUserProfileInfo.Add("\\Computer name=" & HttpUtility.HtmlEncode(_reqCOMNAME))
                getUserProfileInfo.Add("\\PC-IP=" & HttpUtility.HtmlEncode(_reqPCIP))
                getUserProfileInfo.Add("")
                getUserProfileInfo.Add("")
                queryParamInfo.Append(Common.ArrayToString(getUserProfileInfo, "<br>"))
            End If

            ' The header is inserted at the front after the PC info was built, so it appears above
            ' it.
            If errorType <> 0 Then
                queryParamInfo.Insert(0, "------------- Error Parameter -------------<br><br>")
            Else
                queryParamInfo.Insert(0, "------------- Phone Parameter -------------<br><br>")
            End If
            ' The "<br>#" separator puts "#" before every line after the first; the "::"
            ' replacement does the same inside parameter values.
            queryParamInfo.Append(Common.ArrayToString(phoneParamLines, "<br>#"))
            queryParamInfo.Append(Replace(String.Join("<br>", Array.ConvertAll(Of String, String)(keyValues, Function(v) HttpUtility.HtmlEncode(v))), "::", "<br>#"))
            HTTP.ResponseString(queryParamInfo.ToString)

        Else 'if Not, then this is a normal autoprov key and we will send a result apr file
            'detect which apr template has to be used
            '.altAPRTemplate
            Dim stringVal As String = HelpersAutoprov.Params.GetParamValue(paramString, "\CompilerValue\AlternativeAPR", paramSeparator)
            ' A scheme can name its own template; otherwise the configured or default path is
            ' used.
            If stringVal > "" Then
                _aprTemplatePath = stringVal
            End If

            'BHS-336
            'Handle decryption parameters
            Dim key As String = ""
            Dim IV As Integer = 0
            Dim retBuf() As Byte = HelpersNinjaTools.GenerateKeyBuffer(key, IV, _aprTemplatePath, paramString, "")
            ' A non-empty buffer is sent as a download; otherwise a non-empty key is sent as text;
            ' with neither, nothing is written here.
            If (Not retBuf Is Nothing AndAlso retBuf.Length > 0) Then
                HTTP.ResponseBYTE(retBuf, _downloadFileName, HTTP.ResponseType.attachment, Nothing)
            ElseIf key > "" Then
                HTTP.ResponseString(key)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Loads scheme, phoneautoprov and group parameters and merges them in GetDbAprParams. When
    ''' nothing is found it falls back to system message parameters. It returns them serialized and
    ''' may set messageType and errorType.
    ''' </summary>
    Private Function getParams(ByVal schemeGUID As String, ByVal groupGUID As String, ByRef messageType As MessageTypes, ByRef errorType As ErrorTypes) As String

        Dim aprParams As New List(Of PhoneParams.AprParam)
        ' An empty scheme GUID skips the DB lookups, including group parameters, so error paths
        ' always reach the fallback.
        If schemeGUID > "" Then
            Dim dt_SchemeParam As DataRow = Queries2.XWCG.getParams(schemeGUID, "", ParamsTypes.ParamsScheme, 0)
            Dim dt_UserParams As DataRow = Queries2.XWCG.getParams(schemeGUID, "", ParamsTypes.params_phoneautoprov, 0)
            Dim dt_GroupParams As DataRow = Nothing
            If groupGUID > "" Then dt_GroupParams = Queries2.XWCG.groupParams(groupGUID)
            aprParams = PhoneParams.GetDbAprParams(dt_UserParams, dt_SchemeParam, dt_GroupParams)
        End If

        If aprParams.Count = 0 Then
            'send a message to the phone
            If errorType = 0 Then errorType = ErrorTypes.invalidConfig
            If messageType = -1 Then messageType = MessageTypes.emptyScheme
            ' The system messages are read in the request LCID and for the chosen message type.
            Dim dt_dftMessageParams As DataRow = Queries2.XWCG.getParams("", _reqLCID, ParamsTypes.ParamsSystemMessages, messageType)
            aprParams = PhoneParams.GetDbAprParams(dt_dftMessageParams, Nothing, Nothing)
        End If

        Return PhoneParams.SerializeAprParams(aprParams)

    End Function

    ''' <summary>
    ''' Writes a one-cell HTML table as the whole response; dbNotAccessible adds no text, so its
    ''' cell is empty.
    ''' </summary>
    Private Sub responseErrorHTML(ByVal err As errorMessage)

        Dim htmlTable As New StringBuilder()
        htmlTable.Append("<table cellpadding=""0"" cellspacing=""0"" style=""width:100%;height:100%;"">")
        htmlTable.Append("<tr>")
        htmlTable.Append("<td align=""center"">")
        Select Case err
            Case errorMessage.invalidLicence
                htmlTable.Append("Licence is not available or not valid or expired!<br>Please start up the Fabrikam Voice Ninja Autoprovisioning Editor first in order to set licence data or load a valid licence!")
            Case errorMessage.dbNotAccessible

            Case Else
                htmlTable.Append("&nbsp;")
        End Select
        htmlTable.Append("</td>")
        htmlTable.Append("</tr>")
        htmlTable.Append("</table>")

        HTTP.ResponseString(htmlTable.ToString)
    End Sub

    ''' <summary>
    ''' Rewrites paramString as "name=value" rows split on "|", matching names case-insensitively.
    ''' Every matching row is replaced when overwriteParam is set or its value is empty.
    ''' forceAddParam appends the row when none matched.
    ''' </summary>
    Private Sub serializeParams(ByRef paramString As String, ByVal overwriteParam As Boolean, ByVal forceAddParam As Boolean, ByVal inParamName As String, ByVal inParamValue As String)
        paramString = Replace(paramString, Environment.NewLine, "|")
        Dim arrParams() As String = Split(paramString, "|")
        Dim serializedString As New StringBuilder
        Dim isParamSet As Boolean = False

        ' Callers may pass "name=value"; only the part before "=" is used as the name.
        If inParamName.IndexOf("=") > -1 Then
            inParamName = Left(inParamName, inParamName.IndexOf("="))
        End If

        For Each row As String In arrParams
            If row > "" Then
                ' Appending "=" to both sides makes "\A\B" match "\A\B=x" but not "\A\BC=x", and a
                ' row without "=" still matches its own name.
                If Not (row.ToLower & "=").StartsWith(inParamName.ToLower & "=") Then
                    serializedString.AppendFormat("{0}{1}", row, "|")
                Else
                    isParamSet = True
                    If overwriteParam _
                    Or row.Length = (inParamName.Length + 1) Then
                        ' Keeps the row's own casing of the name and replaces only the value.
                        serializedString.AppendFormat("{0}={1}{2}", row.Substring(0, inParamName.Length), inParamValue, "|")
                    Else
                        serializedString.AppendFormat("{0}{1}", row, "|")
                    End If
                End If
            End If
        Next

        If forceAddParam And Not isParamSet Then
            serializedString.AppendFormat("{0}={1}{2}", inParamName, inParamValue, "|")
        End If

        ' Empty rows are dropped. When nothing is rebuilt, paramString stays as it was after the
        ' line-break replacement.
        If serializedString.ToString() > "" Then
            paramString = Left(serializedString.ToString, serializedString.ToString.Length - 1)
        End If
    End Sub

    ''' <summary>
    ''' A case-sensitive literal removal; collapsing "||" joins the rows around the removed text.
    ''' </summary>
    Private Sub removeParamBlock(ByRef paramString As String, ByVal subParam As String)
        paramString = Replace(paramString, subParam, "")
        paramString = Replace(paramString, "||", "|")
    End Sub

    ''' <summary>
    ''' Rebuilds the parameters without any name found in BrandParams by exact, case-sensitive
    ''' Array.IndexOf; an all-brand input becomes an empty string.
    ''' </summary>
    Private Sub removeParamsBranding(ByRef paramString As String)

        Dim arrParams As ArrayList = HelpersAutoprov.Params.GetParamsArray(paramString, "|")
        Dim sbParams As New StringBuilder()
        For Each param As HelpersAutoprov.Params.STRUCT_PARAM In arrParams
            If Array.IndexOf(AutoprovConsts.Params.BrandParams, param.paramName) < 0 Then
                sbParams.AppendFormat("{0}={1}{2}", param.paramName, param.paramValue, "|")
            End If
        Next

        If sbParams.Length > 0 Then sbParams.Remove(sbParams.Length - 1, 1)
        paramString = sbParams.ToString()

    End Sub

    Private Sub RequestACSParams(ByRef paramString As String, ByVal schemeGUID As String, ByVal ACSServer As String)
        ' File logging of ACS requests is on only when the bootstrap constant is "1"; logs go to a
        ' folder under the application path.
        Dim bWriteFileOK As Boolean = (Consts.g_WC_ACS_REQUESTS_LOG_BOOTSTRAP = "1")
        Dim bUseHTTPScript As Boolean = False
        Dim ACSLogFolder As String = IO.Path.Combine(Request.PhysicalApplicationPath, Consts.g_WC_ACS_REQUESTS_LOG_FOLDER)
        Dim ACSParams As ArrayList = ACS.RequestParams(ACSServer, schemeGUID, _reqLIC, CInt(_reqLCID), _reqACSUsername, _reqACSPassword, ACS.EventCodes.RecognizeLicenceId, bWriteFileOK, bUseHTTPScript, ACSLogFolder)
        ' A Nothing result leaves the parameters unchanged.
        If ACSParams IsNot Nothing Then
            Dim skipList As New StringBuilder()

            For Each param As ACS.ACSParam In ACSParams
                Dim ACSPhoneParam As String = ""
                Dim ACSParamValue As String = param.Value
                ' The two fault fields are moved under \ProjectSpecial\ACSAuth\ErrorCode, "Error"
                ' is dropped, and every other name is used as a parameter path.
                If param.Name = "FaultCode" Then
                    ACSPhoneParam = "\ProjectSpecial\ACSAuth\ErrorCode\FaultCode"
                ElseIf param.Name = "FaultString" Then
                    ACSPhoneParam = "\ProjectSpecial\ACSAuth\ErrorCode\FaultString"
                ElseIf param.Name <> "Error" Then
                    ACSPhoneParam = param.Name
                End If

                If ACSPhoneParam > "" Then
                    ' Each ACS value is forced into the parameters and paired with a NEVER
                    ' skip-list entry.
                    serializeParams(paramString, True, True, ACSPhoneParam, ACSParamValue)
                    skipList.AppendFormat("{0}={1}{2}", ACSPhoneParam, "NEVER", "::")
                End If
            Next

            ' As with the account entries, only names already in \SkipList get the NEVER value.
            ReplaceSkipListValue(paramString, skipList.ToString())

        End If
    End Sub

    ''' <summary>
    ''' Changes values of existing skip-list entries only, matching names case-insensitively; when
    ''' several new entries match, the last one wins. For example, "\A=1::\B=1" with
    ''' "\B=NEVER::\C=NEVER" becomes "\A=1::\B=NEVER", and \C is not added.
    ''' </summary>
    Public Shared Sub ReplaceSkipListValue(ByRef params As String, newSkipList As String)
        '####SkipList Param value replacement
        Dim strSkipParam As String = HelpersAutoprov.Params.GetParamValue(params, "\SkipList", paramSeparator)
        ' A leading "=" is dropped so the first entry name parses cleanly.
        If strSkipParam > "" AndAlso strSkipParam.StartsWith("=") Then strSkipParam = strSkipParam.Substring(1)

        Dim sb_SkipList As New StringBuilder()
        For Each line As HelpersAutoprov.Params.STRUCT_PARAM In HelpersAutoprov.Params.GetParamsArray(strSkipParam, "::")
            Dim skipValue As String = line.paramValue
            For Each lineNewValue As HelpersAutoprov.Params.STRUCT_PARAM In HelpersAutoprov.Params.GetParamsArray(newSkipList, "::")
                If line.paramName.ToLower = lineNewValue.paramName.ToLower Then
                    skipValue = lineNewValue.paramValue
                End If
            Next
            sb_SkipList.AppendFormat("{0}={1}{2}", line.paramName, skipValue, "::")
        Next
        If sb_SkipList.Length > 0 Then
            ' Trims the trailing "::"; an empty skip list stays empty.
            sb_SkipList.Remove(sb_SkipList.Length - "::".Length, "::".Length)
        End If

        Dim sbParams As New StringBuilder(params)
        ' Writes the rebuilt list back under \SkipList with the same pipe separator used to read
        ' it.
        HelpersAutoprov.Params.SetParamValue(sbParams, "\SkipList", sb_SkipList.ToString, True, paramSeparator)
        params = sbParams.ToString()

    End Sub


#End Region

#Region "Enums"
    ''' <summary>
    ''' Chooses the text that responseErrorHTML writes into its table cell.
    ''' </summary>
    Enum errorMessage
        invalidLicence = 0
        dbNotAccessible = 1
    End Enum
#End Region
End Class
