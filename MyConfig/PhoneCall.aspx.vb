Imports Microsoft.VisualBasic
Imports System.Web
Imports System.Collections.Specialized
Imports System.Web.UI.WebControls
Imports HelpersObnorelPublic

Partial Public Class Global_pages

    Public Class PhoneCall

        ''' <summary>
        ''' Debugging echo page. Each query parameter is listed with its raw value and a
        ''' Base64-decoded reading of it, all HTML-encoded. The page is written directly and the
        ''' response is ended.
        ''' </summary>
        Public Shared Sub ResponsePage()

            Dim objRequest As HttpRequest = HttpContext.Current.Request
            ' ParseQueryString URL-decodes names and values; a name given more than once yields
            ' its values joined by commas.
            Dim query As NameValueCollection = Web.HttpUtility.ParseQueryString(objRequest.Url.Query)

            Dim table As New Table()

            ' The Boolean is True only for the first of each three cells, matching the name, raw
            ' and decoded column layout used for every row.
            HTML.AddTD(table, True, "Param name", "header", "")
            HTML.AddTD(table, False, "Clear param value", "header", "")
            HTML.AddTD(table, False, "Base64-decode param value", "header", "")

            For Each name As String In query.AllKeys
                HTML.AddTD(table, True, Web.HttpUtility.HtmlEncode(name))
                HTML.AddTD(table, False, Web.HttpUtility.HtmlEncode(query.Item(name)))
                ' Decoding is attempted on every value, whether or not it was written as Base64
                ' text.
                HTML.AddTD(table, False, Web.HttpUtility.HtmlEncode(Common.Base64Decode(query.Item(name), Common.Base64Coding.UTF8)))
            Next

            Dim sbCss As New text.StringBuilder
            ' Odd rows are shaded and first cells are bold italic; the header class overrides that
            ' italic with !important.
            sbCss.AppendLine() : sbCss.Append("html, body, form, table { font:12px tahoma; }")
            sbCss.AppendLine() : sbCss.Append("table { border-spacing:0; border-collapse:collapse; }")
            sbCss.AppendLine() : sbCss.Append("tr:nth-child(odd) { background:#eee; }")
            sbCss.AppendLine() : sbCss.Append("td { padding:10px; border-bottom:1px solid silver; }")
            sbCss.AppendLine() : sbCss.Append("td:first-child { font-style:italic; font-weight:bold; }")
            sbCss.AppendLine() : sbCss.Append(".header { font-style:normal !important; font-weight:bold; color:gainsboro; background:dimgray; }")
            sbCss.AppendLine() : sbCss.Append("span { display:block; line-height:24px; }")
            sbCss.AppendLine() : sbCss.Append("span.lbl_title { font-weight:bold; color:gray; }")
            sbCss.AppendLine() : sbCss.Append("span.lbl_value { font-size:75%; }")
            sbCss.AppendLine()

            Dim sb As New Text.StringBuilder
            sb.Append("<!DOCTYPE html>")
            sb.AppendLine()
            sb.Append("<html xmlns=""http://www.w3.org/1999/xhtml"" >")
            sb.AppendLine()
            sb.Append("<head>")
            sb.AppendLine()
            ' The stylesheet text is embedded inline in the head, so the page needs no separate
            ' CSS request.
            sb.AppendFormat("<style type=""text/css"" rel=""stylesheet"">{0}</style>", sbCss)
            sb.AppendLine()
            sb.Append("</head>")
            sb.AppendLine()
            sb.Append("<body>")
            sb.AppendLine()
            sb.AppendFormat("<span class=""lbl_title"">{0}</span>", "Query:")
            sb.AppendLine()
            ' The raw query, including its leading "?", is shown encoded above the table.
            sb.AppendFormat("<span class=""lbl_value"">{0}</span>", Web.HttpUtility.HtmlEncode(objRequest.Url.Query))
            sb.AppendLine()
            sb.AppendFormat("<span class=""lbl_title"">{0}</span>", "Results:")
            sb.AppendLine()
            sb.Append("")
            sb.AppendLine()
            sb.Append(HTML.RenderControl(table))
            sb.AppendLine()
            sb.Append("</body>")
            sb.AppendLine()
            sb.Append("</html>")

            Dim objResponse As HttpResponse = HttpContext.Current.Response
            objResponse.Write(sb)
            ' Ending the response keeps anything else in the pipeline from appending to the
            ' hand-built HTML.
            objResponse.End()

        End Sub

    End Class

End Class
