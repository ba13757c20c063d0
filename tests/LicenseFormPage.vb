' A page that shows the licence form, for LicenseFormTests: test.sh serves LicenseFormPage.aspx
' (this class in tests.dll) from the site. It runs CheckQueryString on the request and shows the
' status of the query's "status" with Messages.ShowMessage.
Public Class LicenseFormPage
    Inherits System.Web.UI.Page

    Protected WithEvents form1 As System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents div_footer As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents div_alert As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents td_alert_anchor As System.Web.UI.HtmlControls.HtmlTableCell
    Protected WithEvents td_alert_image As System.Web.UI.HtmlControls.HtmlTableCell
    Protected WithEvents td_alert_message As System.Web.UI.HtmlControls.HtmlTableCell
    Protected WithEvents result As System.Web.UI.HtmlControls.HtmlGenericControl

    Protected Sub Page_Load(sender As Object, e As EventArgs)
        Dim params As New MyConfig.HelpersLicenseForm.RequestUrlParams(Request, MyConfig.Consts.Licensing.DefaultLCID)
        result.InnerText = "CheckQueryString=" & MyConfig.HelpersLicenseForm.CheckQueryString(Application("AppVarName_License"), params, div_footer)
        MyConfig.HelpersLicenseForm.Messages.ShowMessage(CInt(Request.QueryString("status")), params, td_alert_image, td_alert_message, div_alert.ClientID, td_alert_anchor.ClientID)
    End Sub
End Class
