Imports System.Text.RegularExpressions
Imports System.Web
Imports Newtonsoft.Json


Partial Public Class Global_WebPhoneAPI

    ''' <summary>
    ''' Matches a JavaScript identifier. The first character must be a letter, a letter-number, $ or
    ''' _, and the rest may be letters, marks, digits, connector punctuation or $. For example,
    ''' "cb_1" matches, while "1cb" and "a.b" do not.
    ''' </summary>
    Private Shared ReadOnly JsIdentifierPattern As New Regex("^[\p{L}\p{Nl}$_][\p{L}\p{Nl}\p{Mn}\p{Mc}\p{Nd}\p{Pc}$]*$")

    Public Shared Sub ResponseJSONPObject(obj As Object, returnObjectName As String)
        ' The name is written verbatim into the script, so a missing or non-matching name ends the
        ' response with status 400 and no body.
        If returnObjectName Is Nothing OrElse Not JsIdentifierPattern.IsMatch(returnObjectName) Then
            With HttpContext.Current.Response
                .Clear()
                .StatusCode = 400
                .End()
            End With
            Return
        End If

        ' For example, the name "res" and an object with saved=True produce var res =
        ' {"saved":true};
        Dim json As String = String.Format("var {0} = {1};", returnObjectName, JsonConvert.SerializeObject(obj, Formatting.None))
        With HttpContext.Current.Response
            .Clear()
            .Charset = "utf-8"
            .ContentType = "text/javascript"
            .Write(json)
            .End()
        End With

    End Sub

    Public Shared Sub ResponseJSONObject(obj As Object)
        Dim json As String = JsonConvert.SerializeObject(obj, Formatting.None)
        With HttpContext.Current.Response
            .Clear()
            .Charset = "utf-8"
            .ContentType = "text/javascript"
            .Write(json)
            .End()
        End With

    End Sub

End Class
