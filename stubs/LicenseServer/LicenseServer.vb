' Stand-in for the licence server that LicenseService.Check_Server posts to. It is not the real
' server: it reads the Shift_JIS form that Check_Server sends, prints it, and always refuses with
' code 1, an LF, then a message naming the mode (prog_no) and the user name that it received.
' Usage: mono LicenseServer.exe [address] [port]   (default 127.0.0.1 8765; loopback only)
Public Module LicenseServer

    Public Sub Main(ByVal args() As String)
        Dim address As String = If(args.Length > 0, args(0), "127.0.0.1")
        Dim port As String = If(args.Length > 1, args(1), "8765")
        Dim sjis As System.Text.Encoding = System.Text.Encoding.GetEncoding("shift_jis")
        Dim listener As New System.Net.HttpListener()
        listener.Prefixes.Add("http://" & address & ":" & port & "/")
        listener.Start()
        Console.WriteLine("licence server stand-in listening on http://" & address & ":" & port & "/")
        Do
            Dim context As System.Net.HttpListenerContext = listener.GetContext()
            Dim body As String
            Using reader As New System.IO.StreamReader(context.Request.InputStream, sjis)
                body = reader.ReadToEnd()
            End Using
            ' Check_Server joins the fields as given, with no URL encoding.
            Dim fields As New Dictionary(Of String, String)
            For Each pair As String In body.Split("&"c)
                Dim at As Integer = pair.IndexOf("="c)
                If at > 0 Then fields(pair.Substring(0, at)) = pair.Substring(at + 1)
            Next
            Console.WriteLine(context.Request.HttpMethod & " " & context.Request.RawUrl & " " & body)
            Dim mode As String = Nothing, name As String = Nothing
            fields.TryGetValue("prog_no", mode)
            fields.TryGetValue("name", name)
            Dim reply As Byte() = sjis.GetBytes("1" & vbLf & "ライセンスは認められません (prog_no=" & mode & ", name=" & name & ")")
            context.Response.ContentType = "text/plain; charset=shift_jis"
            context.Response.ContentLength64 = reply.Length
            context.Response.OutputStream.Write(reply, 0, reply.Length)
            context.Response.Close()
        Loop
    End Sub

End Module
