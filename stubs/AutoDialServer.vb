' Stand-in for the auto-dial server and the phone it drives, which are not to be had here. It
' dials nothing: it answers each request with what it received, so a reply shows exactly what
' ClientAutoDialer sent.
Imports System.IO
Imports System.Net

Public Module AutoDialServer
    Sub Main(ByVal args() As String)
        Dim port As String = If(args.Length > 0, args(0), File.ReadAllLines(Path.Combine(AppContext.BaseDirectory, "port.txt"))(0).Trim)
        Dim listener As HttpListener = Listen(port)
        Console.WriteLine("Stand-in auto-dial server listening on port " & port)
        Serve(listener)
    End Sub

    Public Function Listen(ByVal port As String) As HttpListener
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://localhost:" & port & "/")
        listener.Start()
        Return listener
    End Function

    Public Sub Serve(ByVal listener As HttpListener)
        Do
            Dim context As HttpListenerContext = listener.GetContext()
            Dim query = context.Request.QueryString
            Dim action As String = Nothing
            If context.Request.Url.AbsolutePath = "/AutoDialRequest" Then action = "dial"
            If context.Request.Url.AbsolutePath = "/AutoDialDisconnectRequest" Then action = "disconnect"
            Dim reply As String = "not found"
            If action Is Nothing Then
                context.Response.StatusCode = 404
            Else
                reply = action & " mobileno=" & query("mobileno") & " waitresponse=" & query("waitresponse")
                If query("callback") IsNot Nothing Then reply &= " callback=" & query("callback")
            End If
            Dim body() As Byte = Text.Encoding.UTF8.GetBytes(reply)
            context.Response.OutputStream.Write(body, 0, body.Length)
            context.Response.Close()
        Loop
    End Sub
End Module
