' Stand-in for the vendor's website (see stubs/README.md).
Imports System.Collections.Concurrent
Imports System.IO
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json
Imports System.Web

''' <summary>
''' Stand-in for the vendor's website, on 127.0.0.1: the sign-in page (it approves at once), the
''' token endpoint with its PKCE check, the entitlement endpoint (a licence server's stand-in, so
''' it always refuses), sign-out, and the latest release, read from a file on every request.
''' </summary>
Public Class StandInWebsite
    Private ReadOnly listener As New HttpListener()
    Private ReadOnly releasesPath As String
    Private ReadOnly displayName As String
    ''' <summary>Codes waiting for their token exchange: client id, redirect URI, challenge.</summary>
    Private ReadOnly codes As New ConcurrentDictionary(Of String, String())
    Private ReadOnly tokens As New ConcurrentDictionary(Of String, Boolean)

    Public ReadOnly Property Address As String

    Private Sub New(port As Integer, releasesPath As String, displayName As String)
        Me.releasesPath = releasesPath
        Me.displayName = displayName
        Address = $"http://127.0.0.1:{port}"
        listener.Prefixes.Add(Address & "/")
    End Sub

    ''' <summary>Port 0 takes a free port.</summary>
    Public Shared Function Start(port As Integer, releasesPath As String, displayName As String) As StandInWebsite
        If port = 0 Then
            Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
            probe.Start()
            port = DirectCast(probe.LocalEndpoint, IPEndPoint).Port
            probe.Stop()
        End If
        Dim website As New StandInWebsite(port, releasesPath, displayName)
        website.listener.Start()
        Task.Run(AddressOf website.ServeAsync)
        Return website
    End Function

    Public Sub [Stop]()
        listener.Close()
    End Sub

    Private Async Function ServeAsync() As Task
        While listener.IsListening
            Dim context As HttpListenerContext
            Try
                context = Await listener.GetContextAsync()
            Catch ex As Exception When TypeOf ex Is HttpListenerException OrElse TypeOf ex Is ObjectDisposedException
                Return
            End Try
            Try
                Handle(context)
            Catch ex As Exception
                Console.Error.WriteLine("Stand-in website: " & ex.Message)
                context.Response.StatusCode = 500
            Finally
                context.Response.Close()
            End Try
        End While
    End Function

    Private Sub Handle(context As HttpListenerContext)
        Dim request = context.Request
        Dim response = context.Response
        Select Case request.HttpMethod & " " & request.Url.AbsolutePath
            Case "GET /account/connect/"
                Dim query = request.QueryString
                Dim redirectUri = query("redirect_uri")
                If query("response_type") <> "code" OrElse query("code_challenge_method") <> "S256" OrElse String.IsNullOrEmpty(query("client_id")) OrElse
                   String.IsNullOrEmpty(query("state")) OrElse String.IsNullOrEmpty(query("code_challenge")) OrElse
                   redirectUri Is Nothing OrElse Not redirectUri.StartsWith("http://127.0.0.1:", StringComparison.Ordinal) Then
                    Reply(response, 400, "{""error"":""invalid_request""}")
                    Return
                End If
                Dim code = Hex(32)
                ' A code stays valid until its first exchange attempt removes it, with no time
                ' limit. The attempt removes it even when the exchange then fails.
                codes(code) = {query("client_id"), redirectUri, query("code_challenge")}
                response.StatusCode = 302
                response.RedirectLocation = $"{redirectUri}?code={code}&state={Uri.EscapeDataString(query("state"))}"
            Case "POST /api/desktop/token/"
                Dim form As Specialized.NameValueCollection
                Using reader As New StreamReader(request.InputStream, Encoding.UTF8)
                    form = HttpUtility.ParseQueryString(reader.ReadToEnd())
                End Using
                Dim issued As String() = Nothing
                If form("grant_type") <> "authorization_code" OrElse form("code") Is Nothing OrElse Not codes.TryRemove(form("code"), issued) OrElse
                   form("client_id") <> issued(0) OrElse form("redirect_uri") <> issued(1) OrElse form("code_verifier") Is Nothing OrElse
                   Base64Url(SHA256.Create().ComputeHash(Encoding.ASCII.GetBytes(form("code_verifier")))) <> issued(2) Then
                    Reply(response, 400, "{""error"":""invalid_grant""}")
                    Return
                End If
                Dim token = Hex(32)
                tokens(token) = True
                Reply(response, 200, JsonSerializer.Serialize(New Dictionary(Of String, Object) From {
                    {"access_token", token},
                    {"token_type", "Bearer"},
                    {"expires_in", 3600},
                    {"connection_id", Hex(16)},
                    {"account", New Dictionary(Of String, String) From {{"public_id", Guid.NewGuid().ToString("D")}, {"display_name", displayName}}}
                }))
            Case "GET /api/desktop/entitlement/"
                ' A licence server's stand-in: a signed-in account is refused, never granted.
                If Not tokens.ContainsKey(BearerToken(request)) Then
                    Reply(response, 401, "{""error"":""invalid_token""}")
                Else
                    Reply(response, 403, "{""error"":""no_entitlement""}")
                End If
            Case "POST /api/desktop/sign-out/"
                Dim removed As Boolean
                tokens.TryRemove(BearerToken(request), removed)
                response.StatusCode = 204
            Case "GET /api/desktop/releases/latest/"
                Dim release = If(releasesPath IsNot Nothing AndAlso File.Exists(releasesPath), File.ReadAllText(releasesPath).Trim(), "")
                If release = "" Then
                    Reply(response, 404, "{""error"":""no_release""}")
                Else
                    Reply(response, 200, release)
                End If
            Case Else
                Reply(response, 404, "{""error"":""not_found""}")
        End Select
    End Sub

    Private Shared Function BearerToken(request As HttpListenerRequest) As String
        Dim header = If(request.Headers("Authorization"), "")
        Return If(header.StartsWith("Bearer ", StringComparison.Ordinal), header.Substring(7), "")
    End Function

    Private Shared Sub Reply(response As HttpListenerResponse, status As Integer, json As String)
        Dim body = Encoding.UTF8.GetBytes(json)
        response.StatusCode = status
        response.ContentType = "application/json"
        response.ContentLength64 = body.Length
        response.OutputStream.Write(body, 0, body.Length)
    End Sub

    Private Shared Function Hex(byteCount As Integer) As String
        Dim bytes = New Byte(byteCount - 1) {}
        Using generator = RandomNumberGenerator.Create()
            generator.GetBytes(bytes)
        End Using
        Return String.Concat(bytes.Select(Function(b) b.ToString("x2")))
    End Function

    Private Shared Function Base64Url(bytes As Byte()) As String
        Return Convert.ToBase64String(bytes).TrimEnd("="c).Replace("+"c, "-"c).Replace("/"c, "_"c)
    End Function
End Class
