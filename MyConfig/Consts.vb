' Exposes application settings and fixed paths as module-level values that any code in the project
' can read. The string settings come straight from the AppSettings section, and a missing key
' leaves the value Nothing. The nested classes group constant URLs by purpose. Those URLs use "~"
' so that ASP.NET resolves them against the application root.
Imports System.Configuration
Imports System.Collections.Specialized

Public Module Consts
    Public Const g_WebMaster As String = "webmaster@company.example"
    ''' <summary>
    ''' Shared field initializers run in declaration order, so this field must stay above every
    ''' field that reads it, or those fields would find it still Nothing.
    ''' </summary>
    Private appSetts As NameValueCollection = ConfigurationManager.AppSettings
    Public g_WC_LICENCE_DATA_PATH As String = appSetts("LICENCE_DATA_PATH")
    Public g_WC_CONFIG_DATA_PATH As String = appSetts("CONFIG_DATA_PATH")
    Public g_WC_LOG_REQUESTS As String = appSetts("LOG_REQUESTS")
    Public g_WC_LOG_REQUESTS_FILE_PATH As String = appSetts("LOG_REQUESTS_FILE_PATH")
    ''' <summary>
    ''' Only the exact text "1" gives True; a missing key, "true" or " 1" all give False.
    ''' </summary>
    Public g_WC_LOG_POLLS As Boolean = (appSetts("LOG_POLLS") = "1")
    Public g_WC_LOG_POLLS_SUCCESS As Boolean = (appSetts("LOG_POLLS_SUCCESS") = "1")
    Public g_WC_BAND_WIDTH_MUST_AGENT As String = appSetts("BAND_WIDTH_MUST_AGENT")
    Public g_WC_BAND_WIDTH_MUST_AGENT_DATA_SIZE As String = appSetts("BAND_WIDTH_MUST_AGENT_DATA_SIZE")
    Public g_WC_BAND_WIDTH_OTHER_AGENTS_DATA_SIZE As String = appSetts("BAND_WIDTH_OTHER_AGENTS_DATA_SIZE")
    Public g_WC_ACS_REQUESTS_LOG_BOOTSTRAP As String = appSetts("ACS_REQUESTS_LOG_BOOTSTRAP")
    Public g_WC_ACS_REQUESTS_LOG_PERIODIC As String = appSetts("ACS_REQUESTS_LOG_PERIODIC")
    Public g_WC_ACS_REQUESTS_LOG_EXTERNAL As String = appSetts("ACS_REQUESTS_LOG_EXTERNAL")
    Public g_WC_ACS_REQUESTS_LOG_FOLDER As String = appSetts("ACS_REQUESTS_LOG_FOLDER")
    ''' <summary>
    ''' The format adds no separator before App_Data, so the {0} argument must already end with a
    ''' backslash.
    ''' </summary>
    Public Const format_xwcg_demo_apr As String = "{0}App_Data\xwcg_demo.apr"
    Public Const masterLicenseOnlineCheck As String = "MasterLicenseOnlineCheck.xml"

    Public Class Licensing
        Public Const DefaultLCID As Integer = 1033
    End Class

    Public Class URLs
        Public Class JSx
            Public Const jQuery As String = "~/js/jquery.js"
            Public Const jQueryAK As String = "~/js/jquery.ak.js"
            Public Const jsonParser As String = "~/js/json_parser.js"
            Public Const qwebchannel As String = "~/js/qwebchannel.js"
        End Class

        Public Class CSSx
            Public Class Licensing
                ''' <summary>
                ''' The brackets are needed because Default is a Visual Basic keyword.
                ''' </summary>
                Public Class [Default]
                    Public Const Style As String = "~/licensing/default/style.css"
                End Class
                Public Class Dalmetro
                    Public Const Style As String = "~/licensing/dalmetro/style.css"
                End Class
            End Class
        End Class
    End Class
End Module
