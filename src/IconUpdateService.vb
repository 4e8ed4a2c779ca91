Imports System.Net
Imports System.Net.Http
Imports System.Text.Json
Imports System.Text.RegularExpressions
Imports System.Threading

''' <summary>A published release: its version and where to download it.</summary>
Public Class IconRelease
    Public Property Version As String
    Public Property DownloadUrl As String
End Class

''' <summary>Asks the vendor's website for the latest published release.</summary>
Public NotInheritable Class IconUpdateService
    Implements IDisposable

    Private ReadOnly client As New HttpClient() With {.Timeout = TimeSpan.FromSeconds(30)}

    ''' <summary>
    ''' Returns the latest published release, or Nothing when none is published. A failed
    ''' request throws HttpRequestException, and an answer that is not a valid release throws
    ''' InvalidDataException or JsonException.
    ''' </summary>
    Public Async Function CheckAsync(cancellationToken As CancellationToken) As Task(Of IconRelease)
        Using response = Await client.GetAsync(VelbedorBrowserSignInService.Website & "/api/desktop/releases/latest/", HttpCompletionOption.ResponseHeadersRead, cancellationToken)
            If response.StatusCode = HttpStatusCode.NotFound Then Return Nothing
            If Not response.IsSuccessStatusCode Then Throw New HttpRequestException($"The website could not be asked for updates ({CInt(response.StatusCode)}).")
            Dim content = Await VelbedorBrowserSignInService.ReadLimitedResponseAsync(response, cancellationToken)
            Using json = JsonDocument.Parse(content)
                Dim root = json.RootElement
                Dim version As JsonElement
                Dim downloadUrl As JsonElement
                Dim link As Uri = Nothing
                If root.ValueKind <> JsonValueKind.Object OrElse
                   Not root.TryGetProperty("version", version) OrElse version.ValueKind <> JsonValueKind.String OrElse
                   Not Regex.IsMatch(version.GetString(), "\A[0-9]{1,9}(\.[0-9]{1,9}){0,3}\z") OrElse
                   Not root.TryGetProperty("download_url", downloadUrl) OrElse downloadUrl.ValueKind <> JsonValueKind.String OrElse
                   Not Uri.TryCreate(downloadUrl.GetString(), UriKind.Absolute, link) OrElse
                   (link.Scheme <> Uri.UriSchemeHttps AndAlso link.Scheme <> Uri.UriSchemeHttp) Then
                    Throw New IO.InvalidDataException("The website returned an invalid release.")
                End If
                Return New IconRelease With {.Version = version.GetString(), .DownloadUrl = link.AbsoluteUri}
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Compares dotted version numbers part by part as numbers, a missing part counting as 0, so
    ''' 1.10.0 is newer than 1.9.2. A version that is not dotted numbers is never newer.
    ''' </summary>
    Public Shared Function IsNewer(candidate As String, current As String) As Boolean
        Dim candidateParts = ParseVersion(candidate)
        Dim currentParts = ParseVersion(current)
        If candidateParts Is Nothing OrElse currentParts Is Nothing Then Return False
        For index = 0 To Math.Max(candidateParts.Length, currentParts.Length) - 1
            Dim left = If(index < candidateParts.Length, candidateParts(index), 0L)
            Dim right = If(index < currentParts.Length, currentParts(index), 0L)
            If left <> right Then Return left > right
        Next
        Return False
    End Function

    Private Shared Function ParseVersion(text As String) As Long()
        If text Is Nothing OrElse Not Regex.IsMatch(text, "\A[0-9]{1,9}(\.[0-9]{1,9})*\z") Then Return Nothing
        Return text.Split("."c).Select(Function(part) Long.Parse(part, Globalization.CultureInfo.InvariantCulture)).ToArray()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        client.Dispose()
    End Sub
End Class
