<%@ Page Inherits="LicenseFormPage" %>
<html>
<body>
<form id="form1" runat="server"><div>licence form</div></form>
<div id="div_alert" runat="server"><table><tr>
<td id="td_alert_anchor" runat="server"></td><td id="td_alert_image" runat="server"></td><td id="td_alert_message" runat="server"></td>
</tr></table></div>
<span id="result" runat="server"></span>
<div id="div_footer" runat="server">footer</div>
</body>
</html>
