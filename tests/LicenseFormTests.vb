''' <summary>
''' Drives LicenseFormPage over HTTP. With licensing disabled, the form shows failed check 1001,
''' CheckQueryString returns False, and the query's status is shown with its text in the requested
''' language. A status without text shows its name with the info icon and is not logged, so the
''' phone ends with three log rows. The footer hides only for the settings editor, and log rows are
''' keyed by phone id, its MD5 and the brand.
''' </summary>
Public Class LicenseFormTests
    <Fact>
    Public Sub LicenceFormShowsTheFirstFailedCheckAndTheStatusMessage()
        Dim phone = NewId()
        ' Unlicensed server: the first check (Licensing.Enabled) fails; the footer hides for the settings editor.
        Dim r = GetPage("LicenseFormPage.aspx?id=x&sessionId=s&bid=1&parentWindow=TfrmSettingsEditor&lcid=1031&status=3061&licid=" & phone)
        Assert.Equal(200, r.Status)
        Assert.Contains("<img src='images/ico32_alert.png' /><br>ERROR [1001] Failure License Check has been disabled</div>", r.Body)
        Assert.DoesNotContain("licence form", r.Body)
        Assert.DoesNotContain("footer", r.Body)
        Assert.Contains("CheckQueryString=False", r.Body)
        Assert.Contains("<td id=""td_alert_image""><img src=""images/ico32_alert.png"" /></td>", r.Body)
        Assert.Contains("ERROR [3061] Dieses Telefon ist gesperrt.", r.Body)
        Assert.Contains("$('#div_alert').css({", r.Body)
        Dim md5 = HelpersObnorelPublic.Crypt.MD5.MD5Hash(phone)
        Assert.Equal({1001, 3061}, Rows("SELECT ErrorType FROM ninja_keys_license_codes_errorlogs WHERE PhoneId=? AND MD5=? AND BrandID=1 ORDER BY ErrorType", phone, md5).Rows.Cast(Of DataRow).Select(Function(x) CInt(x(0))))

        ' A status without a text shows its name (info icon, no log); the footer stays for another window.
        r = GetPage("LicenseFormPage.aspx?parentWindow=TfrmLicenseSplash&lcid=1036&status=9203&licid=" & phone)
        Assert.Contains("footer", r.Body)
        Assert.Contains("<img src=""images/ico32_info.png"" /></td>", r.Body)
        Assert.Contains("ERROR [9203] ResponseStatusLicenseResetted", r.Body)
        Assert.Equal(3, Rows("SELECT * FROM ninja_keys_license_codes_errorlogs WHERE PhoneId=?", phone).Rows.Count)
    End Sub
End Class
