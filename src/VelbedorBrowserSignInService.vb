' Runs a browser-based sign-in with a proof key. SignInAsync opens the website's connect page with
' a fresh verifier challenge and a random state, then listens on a loopback port for the browser's
' redirect. WaitForCodeAsync, ReadHeadersAsync, TryParseCallback and ReplyAsync handle one raw
' HTTP request per connection until a valid callback arrives. ExchangeCodeAsync then posts the
' code and verifier to the token endpoint, and ParseTokenResponse checks the JSON before building
' the session. The redirect URI, state and verifier are created once and must pass unchanged
' through every step.
Imports System.Net
Imports System.Net.Http
Imports System.Net.Sockets
Imports System.Net.Http.Headers
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json
Imports System.Text.RegularExpressions

Public NotInheritable Class VelbedorBrowserSignInService
    Private Sub New()
    End Sub

    ''' <summary>
    ''' The vendor's website. The TALLEVIK_WEBSITE environment variable points it elsewhere, such
    ''' as a stand-in on this machine.
    ''' </summary>
    Friend Shared ReadOnly Property Website As String
        Get
            Return If(Environment.GetEnvironmentVariable("TALLEVIK_WEBSITE"), "https://mohavetechnologies.example").TrimEnd("/"c)
        End Get
    End Property
    ''' <summary>
    ''' Sent both in the authorization URL and in the token form, so the two requests name the same
    ''' client.
    ''' </summary>
    Private Const ClientId As String = "tallevik"
    ''' <summary>
    ''' Returns a session only after the browser callback and the token exchange both succeed. A
    ''' denial on the website surfaces as OperationCanceledException.
    ''' </summary>
    Public Shared Async Function SignInAsync(cancellationToken As Threading.CancellationToken) As Task(Of VelbedorAccountSession)
        ' `verifier` is sent as the code_verifier in ExchangeCodeAsync, and `challenge` is its
        ' S256 hash, so the two must come from the same string. 32 random bytes give a
        ' 43-character Base64Url value.
        Dim verifier = Base64Url(RandomBytes(32))
        Dim challenge = Base64Url(SHA256.Create().ComputeHash(Encoding.ASCII.GetBytes(verifier)))
        ' Echoed back as the callback's state parameter, and TryParseCallback rejects any
        ' mismatch.
        Dim authState = Base64Url(RandomBytes(32))
        ' Port 0 lets the OS pick a free port, and binding to loopback keeps the listener off
        ' other network interfaces.
        Dim listener As New TcpListener(Net.IPAddress.Loopback, 0)
        Using timeout = Threading.CancellationTokenSource.CreateLinkedTokenSource(cancellationToken)
            ' One ten-minute budget covers both waiting for the browser and the token exchange.
            ' Because the source is linked, the caller's token can still cancel earlier.
            timeout.CancelAfter(TimeSpan.FromMinutes(10))
            Try
                listener.Start(5)
                Dim port = DirectCast(listener.LocalEndpoint, Net.IPEndPoint).Port
                Dim redirectUri = $"http://127.0.0.1:{port}/velbedor/callback"
                Dim url = $"{Website}/account/connect/?client_id={ClientId}&response_type=code&redirect_uri={Uri.EscapeDataString(redirectUri)}&state={Uri.EscapeDataString(authState)}&code_challenge={Uri.EscapeDataString(challenge)}&code_challenge_method=S256"
                OpenInBrowser(url)
                Dim code = Await WaitForCodeAsync(listener, port, authState, timeout.Token)
                ' Stops accepting connections before the exchange starts. The Finally block also
                ' stops the listener when waiting throws or is cancelled.
                listener.Stop()
                Return Await ExchangeCodeAsync(code, verifier, redirectUri, timeout.Token)
            Finally
                listener.Stop()
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Returns True with a code for a valid callback, or True with denied set and code Nothing for
    ''' an access_denied callback. Anything else returns False, so the caller keeps waiting.
    ''' </summary>
    Friend Shared Function TryParseCallback(request As String, port As Integer, expectedState As String, ByRef code As String, ByRef denied As Boolean) As Boolean
        code = Nothing
        denied = False
        ' The 8192 limit matches the header cap in ReadHeadersAsync.
        If String.IsNullOrEmpty(request) OrElse request.Length > 8192 Then Return False
        ' The request arrives without its terminating blank line, so every element after the first
        ' is a header line.
        Dim lines = request.Split({vbCrLf}, StringSplitOptions.None)
        Dim parts = lines(0).Split(" "c, StringSplitOptions.None)
        ' The request line must have exactly three space-separated parts, for example "GET
        ' /velbedor/callback?state=x&code=y HTTP/1.1".
        If parts.Length <> 3 OrElse parts(0) <> "GET" OrElse (parts(2) <> "HTTP/1.1" AndAlso parts(2) <> "HTTP/1.0") OrElse Not parts(1).StartsWith("/velbedor/callback?", StringComparison.Ordinal) Then Return False
        Dim hostHeaders = 0
        For index = 1 To lines.Length - 1
            If lines(index).StartsWith("Host:", StringComparison.OrdinalIgnoreCase) Then
                hostHeaders += 1
                ' Substring(5) drops "Host:". A header such as "localhost:{port}" fails the
                ' ordinal comparison.
                If Not String.Equals(lines(index).Substring(5).Trim(), $"127.0.0.1:{port}", StringComparison.Ordinal) Then Return False
            End If
        Next
        ' A missing Host header or a duplicate one both reject the request.
        If hostHeaders <> 1 Then Return False
        Dim query = New Dictionary(Of String, String)(StringComparer.Ordinal)
        Try
            ' An empty query or an empty segment such as "a&&b" yields a part without "=", which
            ' is rejected on the next check.
            For Each part In parts(1).Substring("/velbedor/callback?".Length).Split("&"c, StringSplitOptions.None)
                Dim pair = part.Split("="c, 2)
                If pair.Length <> 2 OrElse pair(0).Length = 0 Then Return False
                ' "+" is turned into a space before unescaping, as in form encoding. A repeated
                ' key fails TryAdd and rejects the request.
                Dim key = Uri.UnescapeDataString(pair(0).Replace("+", " "))
                Dim value = Uri.UnescapeDataString(pair(1).Replace("+", " "))
                If Not query.TryAdd(key, value) Then Return False
            Next
        Catch ex As UriFormatException
            Return False
        End Try
        Dim state As String = Nothing
        ' Exactly two parameters are allowed: state plus either error or code. A callback carrying
        ' state, error and error_description has three entries and is rejected.
        If query.Count <> 2 OrElse Not query.TryGetValue("state", state) OrElse Not String.Equals(state, expectedState, StringComparison.Ordinal) Then Return False
        Dim protocolError As String = Nothing
        If query.TryGetValue("error", protocolError) Then
            ' Only access_denied counts as a denial. Other error values return False, leaving the
            ' listener waiting.
            denied = protocolError = "access_denied"
            Return denied
        End If
        ' The code must be exactly 64 lowercase hex characters.
        If Not query.TryGetValue("code", code) OrElse Not Regex.IsMatch(code, "\A[a-f0-9]{64}\z") Then
            code = Nothing
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' GetProperty throws when a member is missing, and GetString throws when a value is not a
    ''' string or null. Either way a malformed response fails before validation.
    ''' </summary>
    Friend Shared Function ParseTokenResponse(root As JsonElement, utcNow As DateTimeOffset) As VelbedorAccountSession
        Dim account = root.GetProperty("account")
        Dim session As New VelbedorAccountSession With {
            .AccessToken = root.GetProperty("access_token").GetString(),
            .AccountId = account.GetProperty("public_id").GetString(),
            .DisplayName = account.GetProperty("display_name").GetString(),
            .ConnectionId = root.GetProperty("connection_id").GetString(),
            .LastSeenUtc = utcNow
        }
        Dim accountId As Guid
        Dim expiresIn As Integer
        ' The token type comparison is case-sensitive. The 2592000 ceiling is 30 days in seconds.
        ' The account id must be a hyphenated GUID, though the parsed value is not kept.
        If root.GetProperty("token_type").GetString() <> "Bearer" OrElse Not root.GetProperty("expires_in").TryGetInt32(expiresIn) OrElse expiresIn <= 0 OrElse expiresIn > 2592000 OrElse
           session.AccessToken Is Nothing OrElse Not Regex.IsMatch(session.AccessToken, "\A[a-f0-9]{64}\z") OrElse Not Guid.TryParseExact(session.AccountId, "D", accountId) OrElse
           session.ConnectionId Is Nothing OrElse Not Regex.IsMatch(session.ConnectionId, "\A[a-f0-9]{32}\z") OrElse
           session.DisplayName Is Nothing OrElse session.DisplayName.Length > 200 Then
            Throw New IO.InvalidDataException("The website returned an invalid account connection.")
        End If
        ' Expiry is measured from the same utcNow stored as LastSeenUtc. For example, expires_in
        ' 3600 at 12:00 UTC gives 13:00 UTC.
        session.AccessTokenExpiresAtUtc = utcNow.AddSeconds(expiresIn)
        Return session
    End Function

    ''' <summary>
    ''' Handles one connection at a time, and any unusable request gets a 400 reply before the loop
    ''' continues. Stray requests such as a favicon fetch therefore cannot end the sign-in; only the
    ''' outer token stops the wait.
    ''' </summary>
    Friend Shared Async Function WaitForCodeAsync(listener As TcpListener, port As Integer, expectedState As String, cancellationToken As Threading.CancellationToken) As Task(Of String)
        While True
            cancellationToken.ThrowIfCancellationRequested()
            Using client = Await listener.AcceptTcpClientAsync(cancellationToken)
                Using connection = client.GetStream()
                    ' Each connection gets five seconds for reading and replying, so a silent
                    ' client cannot block the loop.
                    Using readCancellation = Threading.CancellationTokenSource.CreateLinkedTokenSource(cancellationToken)
                        readCancellation.CancelAfter(TimeSpan.FromSeconds(5))
                        Dim request As String = Nothing
                        Try
                            request = Await ReadHeadersAsync(connection, readCancellation.Token)
                        Catch ex As OperationCanceledException When Not cancellationToken.IsCancellationRequested
                            Continue While
                        Catch ex As IO.IOException
                            Continue While
                        End Try
                        Dim code As String = Nothing
                        Dim denied As Boolean
                        If Not TryParseCallback(request, port, expectedState, code, denied) Then
                            Try
                                ' Reply failures are ignored because the browser may already have
                                ' closed the connection.
                                Await ReplyAsync(connection, False, readCancellation.Token)
                            Catch ex As IO.IOException

                            Catch ex As OperationCanceledException When Not cancellationToken.IsCancellationRequested

                            End Try
                            Continue While
                        End If
                        Try
                            Await ReplyAsync(connection, True, readCancellation.Token)
                        Catch ex As IO.IOException

                        Catch ex As OperationCanceledException When Not cancellationToken.IsCancellationRequested

                        End Try
                        ' The denial is raised only after the 200 page has been sent, so the
                        ' browser still shows a finished page.
                        If denied Then Throw New OperationCanceledException("Sign-in was cancelled on the website.", cancellationToken)
                        Return code
                    End Using
                End Using
            End Using
        End While
    End Function

    ''' <summary>
    ''' Reads 256-byte chunks until the blank line that ends the headers. It returns the text before
    ''' that blank line, or Nothing on end of stream or once more than 8192 characters pass without
    ''' one. Bytes after the blank line in the same chunk are discarded.
    ''' </summary>
    Private Shared Async Function ReadHeadersAsync(stream As NetworkStream, cancellationToken As Threading.CancellationToken) As Task(Of String)
        Dim buffer(255) As Byte
        Dim received As New StringBuilder
        Do
            Dim read = Await stream.ReadAsync(buffer, 0, buffer.Length, cancellationToken)
            If read = 0 Then Return Nothing
            ' ASCII decoding turns non-ASCII bytes into "?", so such input cannot match the
            ' expected callback values.
            received.Append(Encoding.ASCII.GetString(buffer, 0, read))
            Dim headerEnd = received.ToString().IndexOf(vbCrLf & vbCrLf, StringComparison.Ordinal)
            If headerEnd >= 0 Then
                If headerEnd > 8192 Then Return Nothing
                Return received.ToString(0, headerEnd)
            End If
        Loop While received.Length <= 8192

        Return Nothing
    End Function

    ''' <summary>
    ''' Content-Length is taken from the UTF-8 byte count, not the string length.
    ''' </summary>
    Private Shared Async Function ReplyAsync(stream As NetworkStream, accepted As Boolean, cancellationToken As Threading.CancellationToken) As Task
        Dim heading = If(accepted, "Return to Icon Extractor", "Connection not accepted")
        Dim message = If(accepted, "Your browser step is complete. Return to TalleVik to view your account status.", "Return to TalleVik and select Sign In to start again.")
        Dim body = $"<!doctype html><html lang=""en""><head><meta charset=""utf-8""><meta name=""viewport"" content=""width=device-width, initial-scale=1""><title>TalleVik</title><style>*{{box-sizing:border-box}}body{{margin:0;min-height:100vh;display:grid;place-items:center;padding:24px;background:#101419;color:#edf3f7;font-family:Segoe UI,Arial,sans-serif}}main{{width:100%;max-width:540px;padding:42px 36px;background:#1b222a;border:1px solid #33404b;border-top:4px solid #36c5e9;border-radius:16px;box-shadow:0 20px 60px rgba(0,0,0,.3)}}.brand{{margin:0 0 28px;color:#36c5e9;font-size:13px;font-weight:700;letter-spacing:2px}}h1{{margin:0 0 18px;font-size:30px;line-height:1.2}}.message{{margin:0;color:#c7d2dc;font-size:17px;line-height:1.7}}footer{{margin-top:30px;padding-top:20px;border-top:1px solid #33404b;color:#94a5b4;font-size:14px}}@media(max-width:480px){{main{{padding:30px 24px}}h1{{font-size:26px}}}}</style></head><body><main aria-labelledby=""heading""><p class=""brand"">VELBEDOR TECHNOLOGIES</p><h1 id=""heading"">{heading}</h1><p class=""message"">{message}</p><footer>You can close this browser tab.</footer></main></body></html>"
        Dim bodyBytes = Encoding.UTF8.GetBytes(body)
        Dim status = If(accepted, "200 OK", "400 Bad Request")
        ' "Connection: close" matches the caller disposing the connection after a single response.
        Dim headers = $"HTTP/1.1 {status}{vbCrLf}Content-Type: text/html; charset=utf-8{vbCrLf}Cache-Control: no-store{vbCrLf}Referrer-Policy: no-referrer{vbCrLf}Content-Security-Policy: default-src 'none'; style-src 'unsafe-inline'; base-uri 'none'; frame-ancestors 'none'; form-action 'none'{vbCrLf}X-Content-Type-Options: nosniff{vbCrLf}Connection: close{vbCrLf}Content-Length: {bodyBytes.Length.ToString(Globalization.CultureInfo.InvariantCulture)}{vbCrLf}{vbCrLf}"
        Dim response = Encoding.ASCII.GetBytes(headers)
        Await stream.WriteAsync(response, 0, response.Length, cancellationToken)
        Await stream.WriteAsync(bodyBytes, 0, bodyBytes.Length, cancellationToken)
    End Function

    Private Shared Function Base64Url(bytes As Byte()) As String
        ' Uses the URL-safe alphabet without padding. For example, 32 bytes encode to 44
        ' characters ending in one "=", which leaves 43 after trimming.
        Return Convert.ToBase64String(bytes).TrimEnd("="c).Replace("+"c, "-"c).Replace("/"c, "_"c)
    End Function

    Private Shared Async Function ExchangeCodeAsync(code As String, verifier As String, redirectUri As String, cancellationToken As Threading.CancellationToken) As Task(Of VelbedorAccountSession)
        ' With redirects disabled, a 3xx reply fails the IsSuccessStatusCode check. The 30-second
        ' client timeout applies on top of the caller's token.
        Using handler As New HttpClientHandler() With {.AllowAutoRedirect = False}, client As New HttpClient(handler) With {.Timeout = TimeSpan.FromSeconds(30)}
            Dim form = New Dictionary(Of String, String) From {
                {"grant_type", "authorization_code"},
                {"code", code},
                {"code_verifier", verifier},
                {"client_id", ClientId},
                {"redirect_uri", redirectUri}
            }
            Using formContent As New FormUrlEncodedContent(form)
                Using request As New HttpRequestMessage(HttpMethod.Post, Website & "/api/desktop/token/") With {.Content = formContent}
                    ' ResponseHeadersRead leaves the body unread so ReadLimitedResponseAsync can
                    ' enforce its size cap.
                    Using response = Await client.SendAsync(request, HttpCompletionOption.ResponseHeadersRead, cancellationToken)
                        If Not response.IsSuccessStatusCode Then Throw New HttpRequestException("Website sign-in could not be completed. Start Sign In again.")
                        Dim content = Await ReadLimitedResponseAsync(response, cancellationToken)
                        Using json = JsonDocument.Parse(content)
                            Return ParseTokenResponse(json.RootElement, DateTimeOffset.UtcNow)
                        End Using
                    End Using
                End Using
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Reads in 1024-byte chunks and throws as soon as the total would pass 16384 bytes. Exactly
    ''' 16384 bytes is accepted; one more throws.
    ''' </summary>
    Friend Shared Async Function ReadLimitedResponseAsync(response As HttpResponseMessage, cancellationToken As Threading.CancellationToken) As Task(Of String)
        Using responseStream = Await response.Content.ReadAsStreamAsync(cancellationToken)
            Using received As New IO.MemoryStream()
                Dim buffer(1023) As Byte
                Do
                    Dim read = Await responseStream.ReadAsync(buffer, 0, buffer.Length, cancellationToken)
                    If read = 0 Then Exit Do
                    If received.Length + read > 16384 Then Throw New IO.InvalidDataException("The website response was too large.")
                    received.Write(buffer, 0, read)
                Loop
                Return Encoding.UTF8.GetString(received.ToArray())
            End Using
        End Using
    End Function
End Class
