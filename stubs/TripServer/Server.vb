' Stand-in for the trip service's web server (connection check, auth.php, uploaddata.php) and for the
' licence server (api/uploader/index.php), which can't be had here. As a licence server it always refuses.
' TripServer.exe <prefix such as http://127.0.0.1:8080/> <accounts file, one "id password" a line> <upload folder>
' An upload is stored as <upload folder>/<id>/<n>.dat.
Public Module Server

    Sub Main(args As String())
        Dim listener As New HttpListener
        listener.Prefixes.Add(args(0))
        listener.Start()
        Console.WriteLine("Listening on " & args(0))
        Do
            Dim context = listener.GetContext()
            Dim reply As String
            Try
                reply = Answer(context.Request, args(1), args(2))
            Catch ex As Exception
                reply = "error: " & ex.Message
            End Try
            If reply Is Nothing Then
                context.Response.StatusCode = 404
                reply = "not found"
            End If
            Dim bytes = Text.Encoding.UTF8.GetBytes(reply)
            context.Response.OutputStream.Write(bytes, 0, bytes.Length)
            context.Response.Close()
        Loop
    End Sub

    Private Function Answer(request As HttpListenerRequest, accounts As String, uploads As String) As String
        Dim body = New BinaryReader(request.InputStream).ReadBytes(CInt(Math.Max(request.ContentLength64, 0)))
        Select Case request.Url.AbsolutePath
            Case "/"
                Return "ok"
            Case "/api/trackstick/auth.php"
                Dim form = Web.HttpUtility.ParseQueryString(Text.Encoding.UTF8.GetString(body))
                Return If(File.ReadAllLines(accounts).Contains(form("u") & " " & form("p")), "Ok", "Forkert brugernavn eller password")
            Case "/api/trackstick/uploaddata.php"
                Dim parts = MultipartParts(request.ContentType, body)
                If Not parts.ContainsKey("d") OrElse Not parts.ContainsKey("u") Then Return "no file"
                Dim user = Text.Encoding.UTF8.GetString(parts("u"))
                If Not File.ReadAllLines(accounts).Any(Function(line) line.StartsWith(user & " ")) Then Return "unknown user"
                Dim folder = Directory.CreateDirectory(Path.Combine(uploads, user)).FullName
                File.WriteAllBytes(Path.Combine(folder, Directory.GetFiles(folder).Length & ".dat"), parts("d"))
                Return "ok"
            Case "/api/uploader/index.php"
                Return "err,403,Licensen er afvist"
        End Select
        Return Nothing
    End Function

    ' The fields of a multipart/form-data body, by name.
    Private Function MultipartParts(contentType As String, body As Byte()) As Dictionary(Of String, Byte())
        Dim latin1 = Text.Encoding.GetEncoding(28591)
        Dim parts As New Dictionary(Of String, Byte())
        Dim boundary = "--" & Split(contentType, "boundary=")(1)
        For Each part In Split(latin1.GetString(body), boundary)
            Dim headerEnd = part.IndexOf(vbCrLf & vbCrLf)
            If headerEnd < 0 Then Continue For
            Dim name = Text.RegularExpressions.Regex.Match(part.Substring(0, headerEnd), "name=""([^""]*)""")
            Dim content = part.Substring(headerEnd + 4)
            If content.EndsWith(vbCrLf) Then content = content.Substring(0, content.Length - 2)
            If name.Success Then parts(name.Groups(1).Value) = latin1.GetBytes(content)
        Next
        Return parts
    End Function

End Module
