Namespace AutoprovConsts

    ''' <summary>The program's tables: each member's name is the table's name (HelpersAutoprov.DB.GetTableName).</summary>
    Public Enum dbTables
        ''' <summary>
        ''' Members take default values counting from 0 in this order, so a table inserted between
        ''' two others shifts the numbers of every member after it.
        ''' </summary>
        ninja_accountcredentials
        ninja_accounts
        ninja_agents
        ninja_backups
        ninja_configuration
        ninja_configuration_forms
        ninja_consts
        ninja_contact_groups
        ninja_contacts
        ninja_files
        ninja_groups
        ninja_keys_license_codes
        ninja_keys_license_codes_errorlogs
        ninja_keys_license_codes_logs
        ninja_keys_license_codes_params
        ninja_keys_license_codes_phoneids
        ninja_keys_license_codes_phoneids_logs
        ninja_keys_license_codes_yodalogs
        ninja_keys_license_request_customers
        ninja_keys_license_request_license
        ninja_keys_license_request_license_h
        ninja_license_codes
        ninja_license_codes_counters
        ninja_license_codes_errors
        ninja_logs
        ninja_logs_poll_force_demo
        ninja_messages
        ninja_messages_editor
        ninja_params
        ninja_poll_action
        ninja_poll_message
        ninja_polls
        ninja_polls_incoming
        ninja_schemes
    End Enum

    ''' <summary>
    ''' The values are set explicitly, so these numbers stay the same if the members are reordered.
    ''' </summary>
    Public Enum ParamsTypes
        ParamsScheme = 0
        params_phoneautoprov = 1
        ParamsSystemMessages = 2
    End Enum

    ''' <summary>ninja_messages.messageType and ninja_params.messageType of the system messages.</summary>
    Public Enum MessageTypes
        ''' <summary>
        ''' These numbers are stored in the messageType columns, so they must not change. Number 8
        ''' has no member, and invalidLicense1 takes 0.
        ''' </summary>
        invalidLicense1 = 0
        invalidNumber = 1
        invalidKey = 2
        licenceExpired = 3
        schemeExpired = 4
        simultaneousPolls = 5
        licenseWillExpire = 6
        willExpire = 7
        emptyScheme = 9
    End Enum

    ''' <summary>ninja_logs.errorIndex: 0 is no error.</summary>
    Public Enum ErrorTypes
        ''' <summary>
        ''' Numbering starts at 1 because 0 in errorIndex means no error. Each major_ kind sits
        ''' directly after its plain kind.
        ''' </summary>
        licence = 1
        major_licence = 2
        scheme = 3
        major_scheme = 4
        type_license_simulpolls_exceed = 5
        phoneparams = 6
        invalidConfig = 7
    End Enum

    Public Enum Polls
        ConnectionError = 0
        Message = 1
        Reload = 2
        Action_pollData = 3
    End Enum

    ''' <summary>The type index of ninja_accounts.PcInfo ("index|value").</summary>
    Public Enum PcInfoTypes
        ''' <summary>
        ''' This is the number before the bar in a PcInfo entry. For example, "5|value" holds the
        ''' PC's IP.
        ''' </summary>
        Unknown = 0
        WindowsUser = 1
        Workgroup = 2
        Domain = 3
        ComputerName = 4
        PcIP = 5
    End Enum

    Namespace Intern
        Public Enum MessagePosition
            Center = 0
            TopLeft = 1
            TopRight = 2
            BottomLeft = 3
            BottomRight = 4
        End Enum

        ''' <summary>ninja_consts.SettingType.</summary>
        Public Enum SettingType
            ''' <summary>
            ''' Only one setting type is defined. The value 1 is what ninja_consts.SettingType holds
            ''' for automatic backups.
            ''' </summary>
            AutoBackup = 1
        End Enum
    End Namespace

    Namespace XWCG
        Public Class xwcgModule
        End Class
    End Namespace

    Public Class Params
        ''' <summary>The parameters that only a brand scheme may send.</summary>
        Public Shared ReadOnly BrandParams As String() = {"\Brand\BrandID", "\CompilerValue\BrandFileName"}
    End Class

End Namespace

''' <summary>ninja_keys_license_codes_phoneids.PhoneStatus.</summary>
Public Class ninja_keys_license_codes_phoneids_class
    ''' <summary>
    ''' The numbers match the stored PhoneStatus column. RegPhone writes 0 for a registration, and
    ''' UnregisterPhone writes 1.
    ''' </summary>
    Public Enum PhoneStatus
        Initiated = 0
        Unregistered = 1
        Banned = 2
    End Enum
End Class
