Imports System.Web

''' <summary>
''' The start: Application_Start loads the server licence, the scheme profiles and the poll data
''' into the application state; Application_BeginRequest serves the pages of MyConfig.
''' </summary>
Public Class Global_asax
    Inherits HttpApplication

    Sub Application_Start(sender As Object, e As EventArgs)
        Application("AppVarName_License") = HelpersAutoprov.XLicense.GetLicense()
        Application("AppVarName_Profiles") = HelpersAutoprov.Profiles.GetAllProfiles()
        Application("AppVarName_PollData") = Queries2.Poll.GetPollData()
    End Sub

    Sub Application_BeginRequest(sender As Object, e As EventArgs)
        Select Case VirtualPathUtility.ToAppRelative(Request.Path).ToLowerInvariant()
            Case "~/poll.aspx", "~/poll2.aspx" : Global_pages.Poll.ResponsePage()
            Case "~/message.aspx" : Global_pages.Message.ResponsePage()
            Case "~/phonecall.aspx" : Global_pages.PhoneCall.ResponsePage()
            Case "~/webphoneapi.aspx" : Global_WebPhoneAPI.Handler.HandleRequest()
            Case "~/licensing.asmx" : Global_services_licensing.Response.ResponseCustomerLicenseKeys()
            Case "~/licensing.asmx/allshoplicenses" : Global_services_licensing.Response.DevTemp.ResponseAllShopLicenses()
            Case Else : Return
        End Select
        CompleteRequest()
    End Sub

End Class
