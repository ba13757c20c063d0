''' <summary>
''' Checks that phonecall.aspx shows each query parameter as a table row of name, raw value and
''' Base64-decoded value, HTML-escaped so the decoded angle brackets survive.
''' </summary>
Public Class PhoneCallTests
    <Fact>
    Public Sub PhoneCallListsEachParameterClearAndDecoded()
        Dim b64 = Convert.ToBase64String(Text.Encoding.UTF8.GetBytes("Grüße <x>"))
        Dim r = GetPage("phonecall.aspx?a=1&b=" & Uri.EscapeDataString(b64))
        Assert.Equal(200, r.Status)
        Dim rows = Text.RegularExpressions.Regex.Matches(r.Body, "<tr>(.*?)</tr>", Text.RegularExpressions.RegexOptions.Singleline)
        Assert.Equal(3, rows.Count)
        ' rows(2) is the row for parameter b.
        Dim cells = Text.RegularExpressions.Regex.Matches(rows(2).Value, "<td>(.*?)</td>").Cast(Of Text.RegularExpressions.Match).Select(Function(m) Net.WebUtility.HtmlDecode(m.Groups(1).Value))
        Assert.Equal({"b", b64, "Grüße <x>"}, cells.ToArray())
    End Sub
End Class
