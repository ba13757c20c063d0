' Helpers for the tests: HTTP against the started site, SQL against its MariaDB.
Public Class Reply
    Public Status As Integer
    Public Body As String
    Public Headers As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
End Class

Public Module Site
    Public Const BaseUrl As String = "http://127.0.0.1:8080/"
    Private ReadOnly Client As New HttpClient(New HttpClientHandler With {.AllowAutoRedirect = False}) With {.Timeout = TimeSpan.FromSeconds(180)}

    ' GET of a path relative to the site root, e.g. "message.aspx?type=8".
    Public Function GetPage(path As String) As Reply
        Using resp = Client.GetAsync(BaseUrl & path).Result
            Dim r As New Reply With {.Status = CInt(resp.StatusCode), .Body = resp.Content.ReadAsStringAsync().Result}
            For Each h In resp.Headers.Concat(resp.Content.Headers)
                r.Headers(h.Key) = String.Join(", ", h.Value)
            Next
            Return r
        End Using
    End Function

    ' Runs SQL with positional ? parameters, returns the affected row count.
    Public Function Exec(sql As String, ParamArray values() As Object) As Integer
        Using con As New MySqlConnection(ConfigurationManager.ConnectionStrings("MariaDB").ConnectionString)
            con.Open()
            Using cmd As New MySqlCommand(sql, con)
                For Each v In values
                    cmd.Parameters.Add(New MySqlParameter With {.Value = v})
                Next
                Return cmd.ExecuteNonQuery()
            End Using
        End Using
    End Function
End Module
