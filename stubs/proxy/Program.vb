' Stand-in for what this machine lacks: an HTTPS proxy on a loopback port that speaks TLS as
' login.microsoftonline.com (a plain sign-in of the one account $SIGN_IN_AS, no passwords) and as
' graph.microsoft.com (POST /v1.0/me/sendMail delivers into $MAILBOXES). A CONNECT to any other
' host is tunnelled untouched. Usage: Proxy DIR; it writes DIR/cert.pem, then DIR/port.
Module Program
    ReadOnly Hosts As String() = {"login.microsoftonline.com", "graph.microsoft.com"}
    ReadOnly Account As String = If(Environment.GetEnvironmentVariable("SIGN_IN_AS"), "user@example.org")
    ReadOnly Mailboxes As String = Environment.GetEnvironmentVariable("MAILBOXES")
    ReadOnly Oid As String = Guid.NewGuid().ToString(), Tid As String = Guid.NewGuid().ToString()
    ReadOnly Codes As New ConcurrentDictionary(Of String, Boolean)
    ReadOnly Tokens As New ConcurrentDictionary(Of String, String)
    Private Cert As X509Certificate2

    Sub Main(args As String())
        Dim request As New CertificateRequest("CN=ExQL stand-in", RSA.Create(2048), HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1)
        Dim names As New SubjectAlternativeNameBuilder()
        For Each host In Hosts : names.AddDnsName(host) : Next
        request.CertificateExtensions.Add(names.Build())
        Cert = request.CreateSelfSigned(DateTimeOffset.Now.AddDays(-1), DateTimeOffset.Now.AddDays(30))
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        File.WriteAllText(Path.Combine(args(0), "cert.pem"), Cert.ExportCertificatePem())
        File.WriteAllText(Path.Combine(args(0), "port"), CType(listener.LocalEndpoint, IPEndPoint).Port.ToString())
        Do
            Dim client = listener.AcceptTcpClient()
            Task.Run(Sub() Serve(client))
        Loop
    End Sub

    ''' <summary>Reads a request line and its headers, up to the empty line; Nothing at the end of the stream.</summary>
    Function ReadHead(stream As Stream) As String()
        Dim head As New StringBuilder()
        Do
            Dim b = stream.ReadByte()
            If b < 0 Then Return Nothing
            head.Append(ChrW(b))
        Loop Until head.Length > 3 AndAlso head.ToString(head.Length - 4, 4) = vbCrLf & vbCrLf
        Return head.ToString().Split(vbCrLf)
    End Function

    Sub Write(stream As Stream, text As String)
        stream.Write(Encoding.UTF8.GetBytes(text))
    End Sub

    Sub Serve(client As TcpClient)
        Using client
            Try
                Dim stream As Stream = client.GetStream()
                Dim target = ReadHead(stream)(0).Split(" "c)(1).Split(":"c)
                Dim host = target(0)
                If Not Hosts.Contains(host) Then
                    Using upstream As New TcpClient(host, CInt(target(1)))
                        Write(stream, "HTTP/1.1 200 Connection Established" & vbCrLf & vbCrLf)
                        Task.WaitAny(stream.CopyToAsync(upstream.GetStream()), upstream.GetStream().CopyToAsync(stream))
                    End Using
                    Return
                End If
                Write(stream, "HTTP/1.1 200 Connection Established" & vbCrLf & vbCrLf)
                Dim tls As New SslStream(stream)
                tls.AuthenticateAsServer(Cert)
                Do
                    Dim head = ReadHead(tls)
                    If head Is Nothing Then Exit Do
                    Dim headers As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                    For Each line In head.Skip(1)
                        Dim colon = line.IndexOf(":"c)
                        If colon > 0 Then headers(line.Substring(0, colon)) = line.Substring(colon + 1).Trim()
                    Next
                    Dim body(CInt(headers.GetValueOrDefault("Content-Length", "0")) - 1) As Byte
                    tls.ReadExactly(body)
                    Dim url = head(0).Split(" "c)(1).Split("?"c)
                    Dim reply = Answer($"{head(0).Split(" "c)(0)} {host}{url(0)}", HttpUtility.ParseQueryString(If(url.Length > 1, url(1), "")), headers, Encoding.UTF8.GetString(body))
                    Dim bytes = Encoding.UTF8.GetBytes(reply.Body)
                    Write(tls, $"HTTP/1.1 {reply.Status} {CType(reply.Status, HttpStatusCode)}{vbCrLf}Content-Type: {If(reply.Body.StartsWith("<"), "text/html", "application/json")}{vbCrLf}Content-Length: {bytes.Length}{vbCrLf}{vbCrLf}")
                    tls.Write(bytes)
                Loop
            Catch
            End Try
        End Using
    End Sub

    Function Answer(request As String, query As Specialized.NameValueCollection, headers As Dictionary(Of String, String), body As String) As (Status As Integer, Body As String)
        Select Case request
            Case "GET login.microsoftonline.com/common/discovery/instance"
                Return (200, "{""tenant_discovery_endpoint"":""https://login.microsoftonline.com/common/v2.0/.well-known/openid-configuration"",""api-version"":""1.1"",""metadata"":[{""preferred_network"":""login.microsoftonline.com"",""preferred_cache"":""login.windows.net"",""aliases"":[""login.microsoftonline.com"",""login.windows.net""]}]}")
            Case "GET login.microsoftonline.com/common/oauth2/v2.0/authorize"
                ' What the sign-in page's form does in a browser: post a one-time code back to MSAL.
                Dim code = Convert.ToHexString(RandomNumberGenerator.GetBytes(16))
                Codes(code) = True
                Using http As New HttpClient()
                    ' The real authorize endpoint shows an interactive sign-in page and redirects
                    ' only after the user signs in; this one posts the code and state to
                    ' redirect_uri itself before it returns any page.
                    http.PostAsync(query("redirect_uri"), New FormUrlEncodedContent(New Dictionary(Of String, String) From {{"code", code}, {"state", query("state")}})).Result.Dispose()
                End Using
                Return (200, "<html><body>Signed in as " & Account & ".</body></html>")
            Case "POST login.microsoftonline.com/common/oauth2/v2.0/token"
                Dim form = HttpUtility.ParseQueryString(body)
                ' Only the authorization_code grant is accepted, so a request with grant_type
                ' refresh_token gets invalid_grant here, whereas the real Microsoft identity
                ' platform token endpoint redeems the refresh tokens it issues.
                If form("grant_type") <> "authorization_code" OrElse Not Codes.TryRemove(If(form("code"), ""), Nothing) Then
                    Return (400, "{""error"":""invalid_grant"",""error_description"":""The code is unknown or used.""}")
                End If
                Dim token = Convert.ToHexString(RandomNumberGenerator.GetBytes(32))
                Tokens(token) = Account
                Dim now = DateTimeOffset.UtcNow.ToUnixTimeSeconds()
                Dim claims = JsonSerializer.Serialize(New With {.aud = form("client_id"), .iss = $"https://login.microsoftonline.com/{Tid}/v2.0", .iat = now, .nbf = now, .exp = now + 3600, .ver = "2.0", .tid = Tid, .oid = Oid, .preferred_username = Account, .name = Account})
                Return (200, JsonSerializer.Serialize(New With {.token_type = "Bearer", .scope = form("scope"), .expires_in = 3600, .access_token = token, .refresh_token = Convert.ToHexString(RandomNumberGenerator.GetBytes(32)),
                    .id_token = Base64Url("{""alg"":""none"",""typ"":""JWT""}") & "." & Base64Url(claims) & ".", .client_info = Base64Url($"{{""uid"":""{Oid}"",""utid"":""{Tid}""}}")}))
            Case "POST graph.microsoft.com/v1.0/me/sendMail"
                Return SendMail(headers.GetValueOrDefault("Authorization", ""), body)
        End Select
        Console.Error.WriteLine("stand-in: no answer for " & request)
        Return (404, "")
    End Function

    Function Base64Url(text As String) As String
        Return Buffers.Text.Base64Url.EncodeToString(Encoding.UTF8.GetBytes(text))
    End Function

    Function GraphError(code As String, message As String) As String
        Return $"{{""error"":{{""code"":""{code}"",""message"":""{message}""}}}}"
    End Function

    ''' <summary>Delivers the message from the token's account into each recipient's Inbox and, when asked, the sender's SentItems.</summary>
    Function SendMail(authorization As String, body As String) As (Integer, String)
        Dim sender As String = Nothing
        ' Access tokens are checked only by lookup and never expire here, although expires_in and
        ' exp say 3600 seconds; the real Microsoft Graph rejects expired tokens.
        If Not authorization.StartsWith("Bearer ") OrElse Not Tokens.TryGetValue(authorization.Substring(7), sender) Then
            Return (401, GraphError("InvalidAuthenticationToken", "Access token is empty or unknown."))
        End If
        Dim message As JsonObject, recipients As String(), save As Boolean
        Try
            Dim request = JsonNode.Parse(body)
            message = request("message").AsObject()
            recipients = message("toRecipients").AsArray().Select(Function(r) r("emailAddress")("address").GetValue(Of String)()).ToArray()
            save = request("saveToSentItems") Is Nothing OrElse request("saveToSentItems").GetValue(Of Boolean)()
        Catch
            Return (400, GraphError("BadRequest", "Unable to read JSON request payload."))
        End Try
        Dim address As MailAddress = Nothing
        For Each recipient In recipients
            If Not MailAddress.TryCreate(recipient, address) OrElse address.Address <> recipient Then
                Return (400, GraphError("ErrorInvalidRecipients", "At least one recipient is not valid."))
            End If
        Next
        message("from") = New JsonObject From {{"emailAddress", New JsonObject From {{"address", sender}}}}
        Dim id = Guid.NewGuid().ToString()
        For Each recipient In recipients
            Store(recipient, "Inbox", id, message)
        Next
        If save Then Store(sender, "SentItems", id, message)
        Return (202, "")
    End Function

    Sub Store(mailbox As String, folder As String, id As String, message As JsonObject)
        Dim dir = Path.Combine(Mailboxes, mailbox, folder)
        Directory.CreateDirectory(dir)
        File.WriteAllText(Path.Combine(dir, id & ".json"), message.ToJsonString())
    End Sub
End Module
