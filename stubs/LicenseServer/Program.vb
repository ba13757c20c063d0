' Stand-in for the vendor's licence server (and its admin service), for local runs and tests.
' It refuses every request: HTTP 403 with an empty body, so the licence check stays in force.
' Listens on the prefix given as the first argument, else on the appSetting ListenPrefix.
Module Program
    Sub Main(args As String())
        Dim prefix = If(args.Length > 0, args(0), ConfigurationManager.AppSettings("ListenPrefix"))
        Dim listener As New HttpListener()
        listener.Prefixes.Add(prefix)
        listener.Start()
        Console.WriteLine("licence server stand-in refusing every request on " & prefix)
        Do
            Dim context = listener.GetContext()
            context.Response.StatusCode = 403
            context.Response.ContentLength64 = 0
            context.Response.Close()
        Loop
    End Sub
End Module
