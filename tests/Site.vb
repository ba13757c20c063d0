' Helpers for the tests: HTTP against the started site, SQL against its MariaDB, and the rows
' and files of a configuration scheme. The tests share one database: they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class Reply
    Public Status As Integer
    Public Body As String
    Public Bytes As Byte()
    Public Headers As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
End Class

Public Module Site
    Public Const BaseUrl As String = "http://127.0.0.1:8080/"
    Private ReadOnly Client As New HttpClient(New HttpClientHandler With {.AllowAutoRedirect = False}) With {.Timeout = TimeSpan.FromSeconds(180)}

    Private Function ToReply(resp As HttpResponseMessage) As Reply
        Dim r As New Reply With {.Status = CInt(resp.StatusCode), .Bytes = resp.Content.ReadAsByteArrayAsync().Result}
        r.Body = Text.Encoding.UTF8.GetString(r.Bytes)
        For Each h In resp.Headers.Concat(resp.Content.Headers)
            r.Headers(h.Key) = String.Join(", ", h.Value)
        Next
        Return r
    End Function

    ' GET of a path relative to the site root, e.g. "message.aspx?type=8".
    Public Function GetPage(path As String) As Reply
        Using resp = Client.GetAsync(BaseUrl & path).Result
            Return ToReply(resp)
        End Using
    End Function

    ' POST of raw bytes to a path relative to the site root.
    Public Function PostBytes(path As String, data As Byte()) As Reply
        Using resp = Client.PostAsync(BaseUrl & path, New ByteArrayContent(data)).Result
            Return ToReply(resp)
        End Using
    End Function

    Private Function NewCommand(con As MySqlConnection, sql As String, values() As Object) As MySqlCommand
        Dim cmd As New MySqlCommand(sql, con)
        For Each v In values
            cmd.Parameters.Add(New MySqlParameter With {.Value = v})
        Next
        Return cmd
    End Function

    Private Function Open() As MySqlConnection
        Dim con As New MySqlConnection(ConfigurationManager.ConnectionStrings("MariaDB").ConnectionString)
        con.Open()
        Return con
    End Function

    ' Runs SQL with positional ? parameters, returns the affected row count.
    Public Function Exec(sql As String, ParamArray values() As Object) As Integer
        Using con = Open(), cmd = NewCommand(con, sql, values)
            Return cmd.ExecuteNonQuery()
        End Using
    End Function

    ' The rows of a query with positional ? parameters.
    Public Function Rows(sql As String, ParamArray values() As Object) As DataTable
        Using con = Open(), cmd = NewCommand(con, sql, values), reader = cmd.ExecuteReader()
            Dim DT As New DataTable()
            DT.Load(reader)
            Return DT
        End Using
    End Function

    Public Function NewId() As String
        Return Guid.NewGuid().ToString("N")
    End Function

    ' An active scheme (phoneId = its GUID) with its scheme parameters (APR text "\A\B=v|…").
    Public Function NewScheme(aprParams As String, Optional validUntil As String = "1899-12-31") As String
        Dim id = NewId()
        Exec("INSERT INTO ninja_schemes (GUID, Description, phoneId, active, Deleted, ValidUntil) VALUES (?, ?, ?, 1, 0, ?)", id, "test " & id, id, validUntil)
        Exec("INSERT INTO ninja_params (GUID, SchemeGUID, paramsType, params, active, Deleted) VALUES (?, ?, 0, ?, 1, 0)", NewId(), id, aprParams)
        Return id
    End Function

    ' An APR template file with these parameters, readable by the site.
    Public Function NewTemplate(aprParams As String) As String
        Dim file = IO.Path.Combine(IO.Path.GetTempPath(), "tpl_" & NewId() & ".apr")
        IO.File.WriteAllText(file, aprParams)
        Return file
    End Function
End Module
