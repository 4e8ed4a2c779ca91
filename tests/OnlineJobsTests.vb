Imports System.Security.Cryptography
Imports System.Text.Json
Imports System.Threading
Imports StandIns
Imports TalleVik

''' <summary>
''' The jobs that reach outside the program: the account and the update check against the website
''' stand-in, and label reading through the PowerShell stand-in. They change process-wide
''' settings (TALLEVIK_WEBSITE, PATH), so they run one at a time.
''' </summary>
<CollectionDefinition("Stand-ins", DisableParallelization:=True)>
Public Class StandInCollection
End Class

<Collection("Stand-ins")>
Public Class AccountTests
    ''' <summary>
    ''' A shared field initializer, so PATH is prepended and the website started once, and every
    ''' test instance in the class reuses the same address.
    ''' </summary>
    Private Shared ReadOnly Website As StandInWebsite = StartWebsite()

    Private Shared Function StartWebsite() As StandInWebsite
        ' Prepending rather than replacing keeps the rest of PATH reachable while the stubs win
        ' any lookup by name, and it happens before Start is called.
        PrependPath(Path.Combine(StubsFolder(), "path"))
        ' Nothing goes where UpdateTests passes its release file; "Test Supporter" is the display
        ' name the sign-in test later expects back from GetStatus.
        Return StandInWebsite.Start(0, Nothing, "Test Supporter")
    End Function

    ''' <summary>
    ''' xUnit builds a new instance for each test, so this resets TALLEVIK_WEBSITE before every
    ''' test; without it the unreachable address set by SignInEndsWhenCancelled, or UpdateTests'
    ''' address, would leak into later tests.
    ''' </summary>
    Public Sub New()
        Environment.SetEnvironmentVariable("TALLEVIK_WEBSITE", Website.Address)
    End Sub

    ''' <summary>
    ''' TempFolder creates a new folder on each call, so every test gets a session path with no
    ''' earlier file in it.
    ''' </summary>
    Private Shared Function SessionFile() As String
        Return Path.Combine(TempFolder(), "account.dat")
    End Function

    <Fact>
    Public Async Function SignInRefreshAndSignOutThroughTheBrowser() As Task
        Dim file = SessionFile()
        Dim service As New VelbedorAccountService(file)
        Dim changes = 0
        ' Interlocked keeps the count correct if StatusChanged is raised from another thread
        ' during the awaited calls.
        AddHandler service.StatusChanged, Sub() Interlocked.Increment(changes)
        ' The 60-second limit bounds the browser round trip, so a stuck sign-in fails the test
        ' instead of hanging it.
        Using cancellation As New CancellationTokenSource(TimeSpan.FromSeconds(60))
            Await service.SignInAsync(cancellation.Token)
        End Using
        Dim status = service.GetStatus()
        Assert.True(status.IsConnected)
        Assert.False(status.IsSupporter)
        Assert.Equal("Test Supporter", status.DisplayName)
        ' A second service reading the same file also sees the connection, so SignInAsync saved
        ' the session to disk and did not only hold it in memory.
        Assert.True(New VelbedorAccountService(file).GetStatus().IsConnected)

        ' Refresh keeps the account connected, but the website grants no supporter access, and the
        ' status message says so.
        Await service.RefreshAsync(CancellationToken.None)
        status = service.GetStatus()
        Assert.False(status.IsSupporter)
        Assert.Contains("no Icon Extractor Supporter access", status.Message)

        Await service.SignOutAsync()
        Assert.False(service.GetStatus().IsConnected)
        ' A new reader of the file sees no connection either, so sign-out changed the saved
        ' session as well as the in-memory state.
        Assert.False(New VelbedorAccountService(file).GetStatus().IsConnected)
        ' Exactly three StatusChanged raises are expected across the sign-in, refresh and sign-out
        ' calls; one more or one fewer fails here.
        Assert.Equal(3, changes)
    End Function

    <Fact>
    Public Async Function SignInEndsWhenCancelled() As Task
        ' Nothing answers there, so no callback ever comes.
        Environment.SetEnvironmentVariable("TALLEVIK_WEBSITE", "http://127.0.0.1:9")
        ' The 2-second token is then the only thing that can end SignInAsync.
        Dim service As New VelbedorAccountService(SessionFile())
        Using cancellation As New CancellationTokenSource(TimeSpan.FromSeconds(2))
            ' ThrowsAnyAsync also accepts subtypes such as TaskCanceledException.
            Await Assert.ThrowsAnyAsync(Of OperationCanceledException)(Function() service.SignInAsync(cancellation.Token))
        End Using
        ' A cancelled sign-in leaves no connection behind.
        Assert.False(service.GetStatus().IsConnected)
    End Function

    ''' <summary>
    ''' Base64url as JWTs use it: the padding is stripped and + and / become - and _.
    ''' </summary>
    Private Shared Function Base64Url(bytes As Byte()) As String
        Return Convert.ToBase64String(bytes).TrimEnd("="c).Replace("+"c, "-"c).Replace("/"c, "_"c)
    End Function

    ''' <summary>The entitlement's header passes, so its signature is checked against the key, and fails.</summary>
    <Fact>
    Public Sub AClockSetBackKeepsTheLatestTimeAndAnUnverifiedEntitlementGivesFreeAccess()
        Dim file = SessionFile()
        ' A LastSeenUtc three days ahead makes the machine's clock look set back; CheckpointClock
        ' must keep this later time rather than overwrite it with the current one.
        Dim later = DateTimeOffset.UtcNow.AddDays(3)
        ' The entitlement has a JWT's three dot-separated parts, and its signature part is 384
        ' zero bytes, the length of an RS256 signature made with a 3072-bit key.
        Dim session As New VelbedorAccountSession With {
            .AccessToken = New String("a"c, 64), .AccountId = Guid.NewGuid().ToString("D"), .ConnectionId = New String("b"c, 32),
            .DisplayName = "Saved", .LastSeenUtc = later,
            .Entitlement = Base64Url(Text.Encoding.ASCII.GetBytes("{""alg"":""RS256"",""typ"":""JWT"",""kid"":""tallevik-20261024-v1""}")) & ".e30." & Base64Url(New Byte(383) {})}
        ' Written as the service reads it: the JSON-serialized session encrypted with DPAPI for
        ' the current user, with no extra entropy.
        System.IO.File.WriteAllBytes(file, ProtectedData.Protect(JsonSerializer.SerializeToUtf8Bytes(session), Nothing, DataProtectionScope.CurrentUser))

        Dim service As New VelbedorAccountService(file)
        Assert.Equal("Saved", service.GetStatus().DisplayName)
        ' The saved display name still loads, but the entitlement that fails verification leaves
        ' IsSupporter false.
        Assert.False(service.GetStatus().IsSupporter)
        service.CheckpointClock()
        ' The file is decrypted after CheckpointClock to show that the saved time is still the
        ' later one.
        Dim saved = JsonSerializer.Deserialize(Of VelbedorAccountSession)(ProtectedData.Unprotect(System.IO.File.ReadAllBytes(file), Nothing, DataProtectionScope.CurrentUser))
        Assert.Equal(later, saved.LastSeenUtc)

        System.IO.File.WriteAllText(file, "not protected")
        ' Plain text cannot be unprotected, so a new service starts disconnected instead of
        ' throwing from its constructor.
        Assert.False(New VelbedorAccountService(file).GetStatus().IsConnected)
    End Sub

    <Fact>
    Public Sub TheAccountDialogShowsTheStatusAndSupporterFeaturesStayLocked()
        ' A new session path means no saved account, so the dialog opens in the disconnected
        ' state.
        Dim service As New VelbedorAccountService(SessionFile())
        Using form As New VelbedorAccountForm(service)
            form.Show()
            ' Find uses First, so a missing label throws before NotNull runs; either way the test
            ' fails.
            Assert.NotNull(Find(Of Label)(form, "No account connected"))
            Assert.NotNull(Find(Of Label)(form, "Free access for Icon Extractor"))
            Assert.True(Find(Of VelbedorButton)(form, "Sign In").Enabled)
            Assert.False(Find(Of VelbedorButton)(form, "Sign Out").Enabled)
        End Using
        ' Every IconFeature value is checked: locked without supporter access and open with it, so
        ' a feature added to the enum is covered here too.
        For Each feature As IconFeature In [Enum].GetValues(GetType(IconFeature))
            Assert.False(IconFeatureAccess.Allowed(feature, service.GetStatus().IsSupporter))
            Assert.True(IconFeatureAccess.Allowed(feature, True))
        Next
    End Sub
End Class

''' <summary>
''' Same collection as AccountTests, since each class sets TALLEVIK_WEBSITE to its own website.
''' </summary>
<Collection("Stand-ins")>
Public Class UpdateTests
    ''' <summary>
    ''' One release file for the whole class; Check rewrites or deletes it before each request, so
    ''' the service sees what the last Check wrote.
    ''' </summary>
    Private Shared ReadOnly ReleaseFile As String = Path.Combine(TempFolder(), "release.json")
    Private Shared ReadOnly Website As StandInWebsite = StandInWebsite.Start(0, ReleaseFile, "Test Supporter")

    Public Sub New()
        Environment.SetEnvironmentVariable("TALLEVIK_WEBSITE", Website.Address)
    End Sub

    ''' <summary>
    ''' Nothing deletes the file, so the website has no release to offer; any other text replaces
    ''' the file's content as it stands.
    ''' </summary>
    Private Shared Async Function Check(release As String) As Task(Of IconRelease)
        If release Is Nothing Then
            File.Delete(ReleaseFile)
        Else
            File.WriteAllText(ReleaseFile, release)
        End If
        ' A new service for each check, disposed afterwards, with 25 seconds before cancellation.
        Using service As New IconUpdateService(), cancellation As New CancellationTokenSource(TimeSpan.FromSeconds(25))
            Return Await service.CheckAsync(cancellation.Token)
        End Using
    End Function

    <Fact>
    Public Async Function EachAnswerOfTheWebsite() As Task
        ' With no release file the check returns Nothing rather than failing.
        Assert.Null(Await Check(Nothing))
        Dim older = Await Check("{""version"":""0.9.5"",""download_url"":""https://www.vendor.example/old""}")
        ' 0.9.5 parses but is older than 1.0.0.
        Assert.False(IconUpdateService.IsNewer(older.Version, "1.0.0"))
        Dim newer = Await Check("{""version"":""1.10.0"",""download_url"":""https://www.vendor.example/new""}")
        ' 1.10.0 beats 1.0.0 at the second part, 10 against 0.
        Assert.True(IconUpdateService.IsNewer(newer.Version, "1.0.0"))
        Assert.Equal("https://www.vendor.example/new", newer.DownloadUrl)
        ' A version that is not numeric is refused with InvalidDataException.
        Await Assert.ThrowsAsync(Of InvalidDataException)(Function() Check("{""version"":""one"",""download_url"":""https://www.vendor.example/""}"))
        ' A download URL using the file scheme is refused the same way, even with a valid version.
        Await Assert.ThrowsAsync(Of InvalidDataException)(Function() Check("{""version"":""2.0"",""download_url"":""file:///etc/passwd""}"))
        ' Text that is not JSON fails in the JSON parser; ThrowsAnyAsync accepts JsonException's
        ' subtypes.
        Await Assert.ThrowsAnyAsync(Of JsonException)(Function() Check("<html>"))
        Await Assert.ThrowsAsync(Of InvalidDataException)(Function() Check(New String(" "c, 20000) & "{}"))
    End Function

    <Fact>
    Public Async Function ACancelledCheckStops() As Task
        Using service As New IconUpdateService(), cancellation As New CancellationTokenSource()
            ' The token is cancelled before CheckAsync is called.
            cancellation.Cancel()
            Await Assert.ThrowsAnyAsync(Of OperationCanceledException)(Function() service.CheckAsync(cancellation.Token))
        End Using
    End Function

    <Fact>
    Public Sub VersionsCompareAsNumbers()
        ' Parts compare as numbers, so 1.10.0 against 1.9.2 is decided by 10 against 9, not by
        ' text order.
        Assert.True(IconUpdateService.IsNewer("1.10.0", "1.9.2"))
        ' 2 against 1.99 is decided at the first part.
        Assert.True(IconUpdateService.IsNewer("2", "1.99"))
        ' 1.2 and 1.2.0 count as equal, so the missing part acts as 0, and equal is not newer.
        Assert.False(IconUpdateService.IsNewer("1.2", "1.2.0"))
        ' 2 against 10 at the second part makes 1.2.0 the older one.
        Assert.False(IconUpdateService.IsNewer("1.2.0", "1.10"))
        ' An unparseable part makes IsNewer return false rather than throw.
        Assert.False(IconUpdateService.IsNewer("1.x", "1.0"))
    End Sub
End Class
