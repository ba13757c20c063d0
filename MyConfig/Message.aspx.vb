Imports AutoprovConsts
Imports Microsoft.VisualBasic
Imports Queries2.XWCG
Imports System.Web
Imports HelpersObnorelPublic
Imports HelpersObnorelPublic.HTTP
Imports System.Text

Partial Public Class Global_pages

    Public Class Message

        ''' <summary>
        ''' Two request forms are served. One is a "type" parameter parsed into MessageTypes
        ''' together with "lcid". The other, used when "type" is absent, takes the whole query text
        ''' after "?" as a message name. Any message text found is post-processed and returned as
        ''' XML; when none is found nothing is written.
        ''' </summary>
        Public Shared Sub ResponsePage()

            Dim objRequest As HttpRequest = HttpContext.Current.Request

            Dim resLang As String

            ' -1 marks "no type parsed", so the licence-expiry substitution below can only fire in
            ' the "type" path.
            Dim messageType As MessageTypes = CType(-1, MessageTypes)
            Dim messageBody As String = ""

            ' VB string comparison treats a missing parameter (Nothing) as empty, so this is false
            ' when "type" is absent or blank.
            If objRequest.QueryString("type") > "" Then

                If [Enum].TryParse(Of MessageTypes)(objRequest.QueryString("type"), messageType) Then
                    If messageType > -1 Then
                        resLang = objRequest.QueryString("lcid")
                        messageBody = getMessage(messageType, resLang)
                    End If
                End If

            ElseIf objRequest.Url.Query > "" Then

                ' Url.Query keeps its leading "?", so a name needs at least two characters: "?ab"
                ' has length 3 and yields "ab". Any "&" pairs stay part of the name.
                If objRequest.Url.Query.Length > 2 Then
                    Dim messageName As String = objRequest.Url.Query.Substring(1)
                    messageBody = getMessage(messageName)
                End If

            End If

            If messageBody > "" Then
                If messageType = MessageTypes.licenseWillExpire Then
                    messageBody = Replace(messageBody, "%LICENCE_EXPIRE%", objRequest.QueryString("expires"))
                End If

                messageBody = cleanMessageTitleAndBody(messageBody)

                Dim sb As New Text.StringBuilder
                sb.Append(messageBody)

                ResponseBYTE(sb, "message.xml", ResponseType.XML, Nothing, False)
            End If

        End Sub

        Private Shared Function cleanMessageTitleAndBody(message As String) As String
            Dim sb As New Text.StringBuilder
            ' The title value runs from just after the marker to the first "/>" that follows,
            ' which the marker is expected to have. One pair of surrounding quotes is stripped,
            ' and the rest is HTML-encoded and re-quoted, so "a<b" becomes "a&lt;b".
            If message > "" AndAlso message.IndexOf("<MsgTitle Value=") > -1 Then
                Dim front As String = Left(message, message.IndexOf("<MsgTitle Value=") + "<MsgTitle Value=".Length)
                message = Right(message, message.Length - front.Length)
                Dim titleBody As String = Left(message, message.IndexOf("/>"))
                message = Right(message, message.Length - titleBody.Length)

                If titleBody.StartsWith("""") Then
                    titleBody = titleBody.Substring(1)
                End If
                If titleBody.EndsWith("""") Then
                    titleBody = titleBody.Substring(0, titleBody.Length - 1)
                End If
                titleBody = Web.HttpUtility.HtmlEncode(titleBody)

                sb.Append(front)
                sb.AppendFormat("""{0}""", titleBody)
            End If
            ' Searched only in the text left after the title, so a MsgBody marker placed before
            ' MsgTitle ends up inside front, unencoded.
            If message > "" AndAlso message.IndexOf("<MsgBody Value=") > -1 Then
                Dim front As String = Left(message, message.IndexOf("<MsgBody Value=") + "<MsgBody Value=".Length)
                message = Right(message, message.Length - front.Length)
                Dim titleBody As String = Left(message, message.IndexOf("/>"))
                message = Right(message, message.Length - titleBody.Length)

                If titleBody.StartsWith("""") Then
                    titleBody = titleBody.Substring(1)
                End If
                If titleBody.EndsWith("""") Then
                    titleBody = titleBody.Substring(0, titleBody.Length - 1)
                End If
                titleBody = Web.HttpUtility.HtmlEncode(titleBody)

                sb.Append(front)
                sb.AppendFormat("""{0}""", titleBody)
            End If
            sb.Append(message)
            ' Without either marker the builder is empty and the input comes back unchanged.
            cleanMessageTitleAndBody = sb.ToString
        End Function

    End Class

End Class
