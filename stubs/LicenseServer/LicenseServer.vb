' Stands for the licence server that HomeGrownLicenseManager (part 002) calls. It listens on loopback only,
' on the port given as its argument, and refuses every licence request: 403 with {"detail": ...} on the
' manager's four endpoints. A GET of its root path is answered 200 with an empty JSON object, as the
' running server answers the registration form's connection check; 404 elsewhere. It writes
' "METHOD path" of each request to standard output.
' Usage: mono LicenseServer.exe 8765
Imports System.Net
Imports System.Text

Module LicenseServer

    Private ReadOnly Endpoints As String() = {"/api/v1/mc5/activate", "/api/v1/mc5/validate", "/api/v1/mc5/activations", "/api/v1/mc5/deactivate-by-token"}

    Sub Main(args As String())
        Dim listener As New HttpListener()
        listener.Prefixes.Add($"http://127.0.0.1:{CInt(args(0))}/")
        listener.Start()
        Console.WriteLine("listening")
        Do
            Dim context = listener.GetContext()
            Dim path = context.Request.Url.AbsolutePath
            Console.WriteLine(context.Request.HttpMethod + " " + path)
            Dim known = Endpoints.Contains(path)
            Dim root = path = "/" AndAlso context.Request.HttpMethod = "GET"
            Dim body = Encoding.UTF8.GetBytes(If(root, "{}", If(known, "{""detail"": ""License not valid.""}", "{""detail"": ""Not Found""}")))
            context.Response.StatusCode = If(root, 200, If(known, 403, 404))
            context.Response.ContentType = "application/json"
            context.Response.OutputStream.Write(body, 0, body.Length)
            context.Response.Close()
        Loop
    End Sub

End Module
