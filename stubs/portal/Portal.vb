' Stand-in for the carrier's web portal, which is gone. The programs reach it through http_proxy:
' it answers their CONNECT, speaks TLS with the certificate that make-cert.sh makes, and serves the
' pages that both xtraSMS classes ask for, all in memory, for one account given when it starts.
' A login starts a session, kept in a cookie, and pages are gzip-compressed for a client that asks so.
' It prints one line for each thing it does.
' Usage: Portal.exe USERID PASSWORD MESSAGES [PORT]   (PORT: 8080 when not given)
Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading

Module Portal

    Private ReadOnly Latin1 As Encoding = Encoding.GetEncoding(28591)
    Private _certificate As X509Certificate2
    Private _userid, _password As String
    Private _balance As Integer
    Private _loggedon As Boolean = False
    Private ReadOnly _sessions As New HashSet(Of String)
    Private ReadOnly _pictures As New List(Of Picture)
    Private _nextid As Integer = 1000
    Private _upload As Byte()
    Private _mmspick As Integer = -1
    Private _selected As Integer = -1

    Private Class Picture
        Public Id As Integer
        Public Name As String
        Public Data As Byte()
    End Class

    Private Class Request
        Public Method, Path, Query, Version As String
        Public ReadOnly Headers As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        ' Field values; an uploaded file's bytes stand here as Latin-1 text, its file name in FileName.
        Public ReadOnly Form As New Dictionary(Of String, String)
        Public FileName As String = ""
    End Class

    Function Main(ByVal args As String()) As Integer
        If args.Length < 3 Then
            Console.WriteLine("Usage: Portal.exe USERID PASSWORD MESSAGES [PORT]")
            Return 2
        End If
        _userid = args(0)
        _password = args(1)
        _balance = CInt(args(2))
        Dim port As Integer = If(args.Length > 3, CInt(args(3)), 8080)
        _certificate = New X509Certificate2(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "portal.pfx"), "")

        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("portal listening on 127.0.0.1:{0}, account {1}, {2} messages left", port, _userid, _balance)
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim t As New Thread(Sub() Serve(client))
            t.IsBackground = True
            t.Start()
        Loop
    End Function

    ''' <summary>Answers the proxy CONNECT, then serves the HTTP requests that come through the tunnel.</summary>
    Private Sub Serve(ByVal client As TcpClient)
        Try
            Using client
                Dim raw As NetworkStream = client.GetStream()
                Dim head As String = ReadHead(raw)
                ' Any CONNECT target is accepted and the tunnel ends here, with this program
                ' speaking TLS itself, unlike a real HTTP proxy, which opens a connection to the
                ' named host and relays bytes both ways. A first request that is not a CONNECT
                ' closes the connection with no reply, where a proxy would forward it.
                If head Is Nothing OrElse Not head.StartsWith("CONNECT ") Then Return
                Dim ok As Byte() = Latin1.GetBytes("HTTP/1.1 200 Connection established" & vbCrLf & vbCrLf)
                raw.Write(ok, 0, ok.Length)
                Using ssl As New SslStream(raw)
                    ssl.AuthenticateAsServer(_certificate)
                    Do
                        Dim req As Request = ReadRequest(ssl)
                        If req Is Nothing Then Exit Do
                        Dim location As String = Nothing
                        Dim session As String = Nothing
                        Dim html As String
                        SyncLock _pictures
                            html = Handle(req, location, session)
                        End SyncLock
                        Dim body As Byte() = Encoding.UTF8.GetBytes(html)
                        Dim gzip As Boolean = Header(req, "Accept-Encoding").ToLower.Contains("gzip")
                        If gzip Then
                            Dim packed As New MemoryStream
                            Using zip As New GZipStream(packed, CompressionMode.Compress)
                                zip.Write(body, 0, body.Length)
                            End Using
                            body = packed.ToArray
                        End If
                        Dim keepalive As Boolean = If(req.Version = "HTTP/1.0", Header(req, "Connection").ToLower = "keep-alive", Header(req, "Connection").ToLower <> "close")
                        Dim sb As New StringBuilder
                        sb.Append(req.Version & If(location Is Nothing, " 200 OK", " 302 Found") & vbCrLf)
                        If location IsNot Nothing Then sb.Append("Location: " & location & vbCrLf)
                        If session IsNot Nothing Then sb.Append("Set-Cookie: SessionId=" & session & "; path=/" & vbCrLf)
                        If gzip Then sb.Append("Content-Encoding: gzip" & vbCrLf)
                        sb.Append("Content-Type: text/html; charset=utf-8" & vbCrLf)
                        sb.Append("Content-Length: " & body.Length & vbCrLf)
                        sb.Append("Connection: " & If(keepalive, "keep-alive", "close") & vbCrLf & vbCrLf)
                        Dim bytes As Byte() = Latin1.GetBytes(sb.ToString)
                        ssl.Write(bytes, 0, bytes.Length)
                        ssl.Write(body, 0, body.Length)
                        ssl.Flush()
                        If Not keepalive Then Exit Do
                    Loop
                End Using
            End Using
        Catch ex As Exception
            ' The client closed the connection or broke off the handshake; this one connection ends.
        End Try
    End Sub

    ''' <summary>Reads up to the empty line that ends a request's head; Nothing when the stream ends first.</summary>
    Private Function ReadHead(ByVal s As Stream) As String
        Dim sb As New StringBuilder
        Do Until sb.Length >= 4 AndAlso sb.ToString(sb.Length - 4, 4) = vbCrLf & vbCrLf
            Dim b As Integer = s.ReadByte()
            If b < 0 Then Return Nothing
            sb.Append(ChrW(b))
        Loop
        Return sb.ToString
    End Function

    Private Function ReadRequest(ByVal s As Stream) As Request
        Dim head As String = ReadHead(s)
        If head Is Nothing Then Return Nothing
        Dim lines As String() = head.Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
        Dim first As String() = lines(0).Split(" "c)
        Dim req As New Request With {.Method = first(0), .Version = first(2)}
        Dim q As Integer = first(1).IndexOf("?"c)
        req.Path = If(q < 0, first(1), first(1).Substring(0, q))
        req.Query = If(q < 0, "", first(1).Substring(q + 1))
        For i As Integer = 1 To lines.Length - 1
            Dim c As Integer = lines(i).IndexOf(":"c)
            If c > 0 Then req.Headers(lines(i).Substring(0, c).Trim) = lines(i).Substring(c + 1).Trim
        Next

        If Header(req, "Expect").ToLower = "100-continue" Then
            Dim cont As Byte() = Latin1.GetBytes("HTTP/1.1 100 Continue" & vbCrLf & vbCrLf)
            s.Write(cont, 0, cont.Length)
        End If
        Dim length As Integer = If(Header(req, "Content-Length") = "", 0, CInt(Header(req, "Content-Length")))
        Dim body(length - 1) As Byte
        Dim read As Integer = 0
        Do While read < length
            Dim n As Integer = s.Read(body, read, length - read)
            If n <= 0 Then Return Nothing
            read += n
        Loop

        Dim contenttype As String = Header(req, "Content-Type")
        If contenttype.StartsWith("multipart/form-data") Then
            ReadMultipart(req, Latin1.GetString(body), contenttype.Substring(contenttype.IndexOf("boundary=") + 9))
        Else
            For Each pair As String In Encoding.UTF8.GetString(body).Split("&"c)
                Dim e As Integer = pair.IndexOf("="c)
                If e > 0 Then req.Form(Decode(pair.Substring(0, e))) = Decode(pair.Substring(e + 1))
            Next
        End If
        Return req
    End Function

    Private Sub ReadMultipart(ByVal req As Request, ByVal body As String, ByVal boundary As String)
        For Each part As String In body.Split({"--" & boundary}, StringSplitOptions.None)
            Dim e As Integer = part.IndexOf(vbCrLf & vbCrLf)
            If e < 0 Then Continue For
            Dim head As String = part.Substring(0, e)
            Dim value As String = part.Substring(e + 4)
            If value.EndsWith(vbCrLf) Then value = value.Substring(0, value.Length - 2)
            Dim name As String = Regex.Match(head, "name=""([^""]*)""").Groups(1).Value
            Dim filename As String = Regex.Match(head, "filename=""([^""]*)""").Groups(1).Value
            If filename <> "" Then req.FileName = filename
            req.Form(name) = value
        Next
    End Sub

    Private Function Decode(ByVal s As String) As String
        Return Uri.UnescapeDataString(s.Replace("+"c, " "c))
    End Function

    Private Function Header(ByVal req As Request, ByVal name As String) As String
        Return If(req.Headers.ContainsKey(name), req.Headers(name), "")
    End Function

    Private Function Field(ByVal req As Request, ByVal name As String) As String
        Return If(req.Form.ContainsKey(name), req.Form(name), "")
    End Function

    ''' <summary>The index N of the first field whose name has the form prefix &amp; N &amp; ":..."; -1 when none has.</summary>
    Private Function PickedIndex(ByVal req As Request, ByVal prefix As String) As Integer
        For Each name As String In req.Form.Keys
            Dim m As Match = Regex.Match(name, "^" & Regex.Escape(prefix) & "(\d+):")
            If m.Success Then Return CInt(m.Groups(1).Value)
        Next
        Return -1
    End Function

    ''' <summary>Serves one request; sets location for a redirect, session for a new session cookie.</summary>
    Private Function Handle(ByVal req As Request, ByRef location As String, ByRef session As String) As String
        Dim page As String = req.Path.Substring(req.Path.LastIndexOf("/"c) + 1)
        _loggedon = _sessions.Contains(Regex.Match(Header(req, "Cookie"), "SessionId=(\w+)").Groups(1).Value)

        If req.Method = "POST" AndAlso req.Query = "login" AndAlso (page = "youth_zone_home-de.aspx" OrElse page = "sms_senden-de.aspx") Then
            Dim uid As String = Field(req, "isiwebuserid")
            _loggedon = (uid = _userid AndAlso Field(req, "isiwebpasswd") = _password)
            If _loggedon Then session = Guid.NewGuid.ToString("N") : _sessions.Add(session)
            Console.WriteLine("login {0}: {1}", If(_loggedon, "accepted", "refused"), uid)
            Return Html("Login")
        End If

        Select Case req.Method & " " & page
            Case "GET SelfRegistration"
                Return Html("Login form")
            Case "POST sms_senden-de.aspx"
                Dim text As String = Field(req, "CobYouthSMSSenden:txtMessage")
                Dim receiver As String = Field(req, "CobYouthSMSSenden:txtNewReceiver")
                If CanSend() AndAlso Regex.IsMatch(receiver, "^\+?\d{3,15}$") AndAlso text.Length >= 1 AndAlso text.Length <= 454 Then
                    _balance -= 1
                    Console.WriteLine("SMS delivered to {0}: {1}", receiver, text)
                Else
                    Console.WriteLine("SMS refused to {0}: {1}", receiver, text)
                End If
                Return Html("SMS senden")
            Case "GET mms_senden-de.aspx"
                _mmspick = -1
                Return Html("MMS senden")
            Case "POST mms_senden-de.aspx"
                Dim pick As Integer = PickedIndex(req, "CobYouthMMSSenden:dgdImages:_ctl")
                If pick >= 0 Then _mmspick = If(pick < _pictures.Count, pick, -1)
                If req.Form.ContainsKey("CobYouthMMSSenden:btnSend") Then
                    Dim receiver As String = Field(req, "CobYouthMMSSenden:txtNewReceiver")
                    Dim subject As String = Field(req, "CobYouthMMSSenden:txtSubject")
                    Dim text As String = Field(req, "CobYouthMMSSenden:txtMessage")
                    If CanSend() AndAlso _mmspick >= 0 Then
                        _balance -= 1
                        Console.WriteLine("MMS delivered to {0}: subject ""{1}"", text ""{2}"", picture {3}", receiver, subject, text, _pictures(_mmspick).Name)
                    Else
                        Console.WriteLine("MMS refused to {0}: no picture picked or no message left", receiver)
                    End If
                    _mmspick = -1
                End If
                Return Html("MMS senden" & PictureList("CobYouthMMSSenden:dgdImages:_ctl{0}:_ctl{0}"))
            Case "GET eigene_bilder-de.aspx"
                Return Html("Eigene Bilder" & PictureList("COBControl29477:lstMyImages:_ctl{0}:btnImage"))
            Case "POST eigene_bilder-de.aspx"
                If req.FileName <> "" AndAlso _loggedon Then
                    _upload = Latin1.GetBytes(Field(req, "COBControl29466:FileInputBox"))
                    Return Html("Bild hochladen Step 2")
                End If
                Dim pick As Integer = PickedIndex(req, "COBControl29477:lstMyImages:_ctl")
                If pick >= 0 Then _selected = pick
                If req.Form.ContainsKey("COBControl29477:btnDeleteImage") Then Return Html("Bild wirklich löschen?")
                If req.Form.ContainsKey("COBControl29477:btnDeleteYes") AndAlso _loggedon AndAlso _selected >= 0 AndAlso _selected < _pictures.Count Then
                    Console.WriteLine("picture deleted: {0} ({1} bytes)", _pictures(_selected).Name, _pictures(_selected).Data.Length)
                    _pictures.RemoveAt(_selected)
                    _selected = -1
                End If
                Return Html("Eigene Bilder" & PictureList("COBControl29477:lstMyImages:_ctl{0}:btnImage"))
            Case "POST bild-hochladen-2-de.aspx", "GET bild-hochladen-3-de.aspx"
                Return Html("Bild hochladen Step 3")
            Case "POST bild-hochladen-3-de.aspx"
                Dim name As String = Field(req, "CobYouthImageUploadStep3:Bildname")
                If _upload Is Nothing OrElse name = "" OrElse Not req.Form.ContainsKey("CobYouthImageUploadStep3:btnweiter") Then Return Html("Bild hochladen Step 3")
                _pictures.Add(New Picture With {.Id = _nextid, .Name = name, .Data = _upload})
                _nextid += 1
                Console.WriteLine("picture stored: {0} ({1} bytes)", name, _upload.Length)
                _upload = Nothing
                location = "https://" & Header(req, "Host") & "/youth/eigene_bilder-de.aspx"
                Return Html("Object moved")
        End Select
        Return Html("Not found: " & req.Path)
    End Function

    Private Function CanSend() As Boolean
        Return _loggedon AndAlso _balance > 0
    End Function

    ''' <summary>The stored pictures as image buttons, each named after its index N in the given pattern.</summary>
    Private Function PictureList(ByVal pattern As String) As String
        Dim sb As New StringBuilder
        For i As Integer = 0 To _pictures.Count - 1
            Dim name As String = String.Format(pattern, i)
            sb.AppendFormat("<input type=""image"" name=""{0}"" id=""{1}"" src=""assets/aspx/showimage.aspx?ShowPreview=true&amp;ImgID={2}&amp;FrameID=1"" alt=""{3}"" style=""border-width:0px;"" />", name, name.Replace(":"c, "_"c), _pictures(i).Id, _pictures(i).Name)
        Next
        Return sb.ToString
    End Function

    ''' <summary>A page; while logged in it carries the balance.</summary>
    Private Function Html(ByVal content As String) As String
        Dim balance As String = If(_loggedon, "<span id=""CobYouthMMSSMSKonto_lblGuthaben"">" & _balance & "</span>", "")
        Return "<html><body>" & balance & "<p>" & content & "</p></body></html>"
    End Function

End Module
