Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Security.Cryptography
Imports System.Text.Json
Imports System.Threading

''' <summary>What the account dialog and the supporter check read.</summary>
Public Class VelbedorAccountStatus
    Public Property IsConnected As Boolean
    Public Property IsSupporter As Boolean
    Public Property DisplayName As String
    Public Property Message As String
End Class

''' <summary>
''' Keeps the Velbedor account session, protected for the current user on disk, and answers
''' whether supporter access is active. Supporter access needs a signed entitlement that
''' SupporterEntitlementVerifier accepts for this account and connection.
''' </summary>
Public Class VelbedorAccountService
    Private ReadOnly sessionPath As String
    Private ReadOnly gate As New Object()
    Private session As VelbedorAccountSession
    ''' <summary>The outcome of the last action, shown until the next one.</summary>
    Private lastMessage As String

    Public Event StatusChanged As EventHandler

    ''' <summary>
    ''' sessionPath is the file that keeps the session; Nothing means the user's own, under
    ''' Local Application Data.
    ''' </summary>
    Public Sub New(sessionPath As String)
        Me.sessionPath = If(sessionPath, Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "TalleVik", "account.dat"))
        session = LoadSession()
    End Sub

    Public Function GetStatus() As VelbedorAccountStatus
        SyncLock gate
            If session Is Nothing Then
                Return New VelbedorAccountStatus With {.Message = If(lastMessage, "Sign in with your Velbedor account to check Icon Extractor Supporter access.")}
            End If
            Dim expires As DateTimeOffset
            Dim supporter = SupporterEntitlementVerifier.TryValidate(session.Entitlement, session.AccountId, session.ConnectionId, ClockNow(), expires)
            Return New VelbedorAccountStatus With {
                .IsConnected = True,
                .IsSupporter = supporter,
                .DisplayName = session.DisplayName,
                .Message = If(supporter,
                              $"Supporter access is confirmed until {expires.ToLocalTime():g}.",
                              If(lastMessage, "Select Refresh Status to check Icon Extractor Supporter access."))
            }
        End SyncLock
    End Function

    Public Async Function SignInAsync(cancellationToken As CancellationToken) As Task
        Dim connected = Await VelbedorBrowserSignInService.SignInAsync(cancellationToken)
        SyncLock gate
            session = connected
            lastMessage = "Connected. Select Refresh Status to check Icon Extractor Supporter access."
            SaveSession()
        End SyncLock
        RaiseEvent StatusChanged(Me, EventArgs.Empty)
    End Function

    ''' <summary>
    ''' Asks the website for this account's signed supporter entitlement. A refusal, or an
    ''' entitlement that does not verify, leaves Free access and says so in the status.
    ''' </summary>
    Public Async Function RefreshAsync(cancellationToken As CancellationToken) As Task
        Dim current As VelbedorAccountSession
        SyncLock gate
            current = session
        End SyncLock
        If current Is Nothing Then Return
        Dim entitlement As String = Nothing
        Dim message As String
        Using client As New HttpClient() With {.Timeout = TimeSpan.FromSeconds(30)},
              request As New HttpRequestMessage(HttpMethod.Get, VelbedorBrowserSignInService.Website & "/api/desktop/entitlement/")
            request.Headers.Authorization = New AuthenticationHeaderValue("Bearer", current.AccessToken)
            Using response = Await client.SendAsync(request, HttpCompletionOption.ResponseHeadersRead, cancellationToken)
                If response.StatusCode = HttpStatusCode.Forbidden OrElse response.StatusCode = HttpStatusCode.NotFound Then
                    message = "The website found no Icon Extractor Supporter access for this account. Free features are available."
                ElseIf Not response.IsSuccessStatusCode Then
                    Throw New HttpRequestException($"The website could not check Supporter access ({CInt(response.StatusCode)}).")
                Else
                    Dim content = Await VelbedorBrowserSignInService.ReadLimitedResponseAsync(response, cancellationToken)
                    Using json = JsonDocument.Parse(content)
                        Dim value As JsonElement
                        If json.RootElement.ValueKind = JsonValueKind.Object AndAlso json.RootElement.TryGetProperty("entitlement", value) AndAlso value.ValueKind = JsonValueKind.String Then entitlement = value.GetString()
                    End Using
                    message = "The website's Supporter confirmation could not be verified. Free features are available."
                End If
            End Using
        End Using
        SyncLock gate
            If session IsNot current Then Return
            Dim expires As DateTimeOffset
            If entitlement IsNot Nothing AndAlso SupporterEntitlementVerifier.TryValidate(entitlement, current.AccountId, current.ConnectionId, ClockNow(), expires) Then
                current.Entitlement = entitlement
                lastMessage = Nothing
            Else
                current.Entitlement = Nothing
                lastMessage = message
            End If
            SaveSession()
        End SyncLock
        RaiseEvent StatusChanged(Me, EventArgs.Empty)
    End Function

    ''' <summary>Tells the website, then forgets the session whether or not the website answered.</summary>
    Public Async Function SignOutAsync() As Task
        Dim current As VelbedorAccountSession
        SyncLock gate
            current = session
        End SyncLock
        If current Is Nothing Then Return
        Try
            Using client As New HttpClient() With {.Timeout = TimeSpan.FromSeconds(15)},
                  request As New HttpRequestMessage(HttpMethod.Post, VelbedorBrowserSignInService.Website & "/api/desktop/sign-out/")
                request.Headers.Authorization = New AuthenticationHeaderValue("Bearer", current.AccessToken)
                Using response = Await client.SendAsync(request)
                End Using
            End Using
        Catch ex As Exception When TypeOf ex Is HttpRequestException OrElse TypeOf ex Is OperationCanceledException
        Finally
            SyncLock gate
                session = Nothing
                lastMessage = "Signed out. Free features are available."
                If File.Exists(sessionPath) Then File.Delete(sessionPath)
            End SyncLock
        End Try
        RaiseEvent StatusChanged(Me, EventArgs.Empty)
    End Function

    ''' <summary>
    ''' Records the latest time seen, so that setting the clock back does not lengthen supporter
    ''' access.
    ''' </summary>
    Public Sub CheckpointClock()
        SyncLock gate
            If session Is Nothing Then Return
            Dim now = ClockNow()
            If now = session.LastSeenUtc Then Return
            session.LastSeenUtc = now
            SaveSession()
        End SyncLock
    End Sub

    ''' <summary>The current time, never earlier than the latest time seen.</summary>
    Private Function ClockNow() As DateTimeOffset
        Dim now = DateTimeOffset.UtcNow
        Return If(session IsNot Nothing AndAlso session.LastSeenUtc > now, session.LastSeenUtc, now)
    End Function

    Private Sub SaveSession()
        Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(sessionPath)))
        Dim data = ProtectedData.Protect(JsonSerializer.SerializeToUtf8Bytes(session), Nothing, DataProtectionScope.CurrentUser)
        PngExporter.SaveFile(sessionPath, True, Sub(output) output.Write(data, 0, data.Length))
    End Sub

    ''' <summary>A missing, damaged or foreign session file means no account is connected.</summary>
    Private Function LoadSession() As VelbedorAccountSession
        Try
            If Not File.Exists(sessionPath) Then Return Nothing
            Dim data = ProtectedData.Unprotect(File.ReadAllBytes(sessionPath), Nothing, DataProtectionScope.CurrentUser)
            Dim loaded = JsonSerializer.Deserialize(Of VelbedorAccountSession)(data)
            Return If(loaded Is Nothing OrElse String.IsNullOrEmpty(loaded.AccessToken), Nothing, loaded)
        Catch ex As Exception When TypeOf ex Is IOException OrElse
                                   TypeOf ex Is UnauthorizedAccessException OrElse
                                   TypeOf ex Is CryptographicException OrElse
                                   TypeOf ex Is JsonException
            Return Nothing
        End Try
    End Function
End Class
