Imports System.Formats.Asn1
Imports System.IO
Imports System.Net.Http
Imports System.Net.Sockets
Imports System.Runtime.CompilerServices
Imports System.Security.Cryptography
Imports System.Threading

''' <summary>
''' Members that the code calls in their newer .NET form, written for .NET Framework 4.8 and
''' Mono. Instance methods are extension methods, so their callers stay as they are.
''' </summary>
Public Module FrameworkCompatibility
    ''' <summary>Math.Clamp: min when value is below it, max when above it.</summary>
    Public Function Clamp(Of T As IComparable(Of T))(value As T, min As T, max As T) As T
        If min.CompareTo(max) > 0 Then Throw New ArgumentException("The minimum is greater than the maximum.")
        If value.CompareTo(min) < 0 Then Return min
        If value.CompareTo(max) > 0 Then Return max
        Return value
    End Function

    <Extension>
    Public Function Order(Of T)(source As IEnumerable(Of T)) As IOrderedEnumerable(Of T)
        Return source.OrderBy(Function(item) item)
    End Function

    ''' <summary>
    ''' File.Move with overwrite: an existing destination is replaced in one step, and without
    ''' overwrite an existing destination makes it throw.
    ''' </summary>
    Public Sub MoveFile(source As String, destination As String, overwrite As Boolean)
        If overwrite AndAlso File.Exists(destination) Then
            File.Replace(source, destination, Nothing)
        Else
            File.Move(source, destination)
        End If
    End Sub

    Public Function RandomBytes(count As Integer) As Byte()
        Dim bytes = New Byte(count - 1) {}
        Using generator = RandomNumberGenerator.Create()
            generator.GetBytes(bytes)
        End Using
        Return bytes
    End Function

    ''' <summary>
    ''' ProcessStartInfo.ArgumentList.Add: appends one argument, quoted so that it arrives as one.
    ''' </summary>
    <Extension>
    Public Sub AddArgument(info As ProcessStartInfo, value As String)
        info.Arguments &= If(info.Arguments = "", "", " ") & """" & value.Replace("""", "\""") & """"
    End Sub

    <Extension>
    Public Async Function WaitForExitAsync(process As Process, cancellationToken As CancellationToken) As Task
        Dim exited As New TaskCompletionSource(Of Boolean)()
        process.EnableRaisingEvents = True
        AddHandler process.Exited, Sub() exited.TrySetResult(True)
        If process.HasExited Then exited.TrySetResult(True)
        Using cancellationToken.Register(Sub() exited.TrySetCanceled(cancellationToken))
            Await exited.Task.ConfigureAwait(False)
        End Using
    End Function

    ''' <summary>Process.Kill(True): ends the process's children, then the process.</summary>
    <Extension>
    Public Sub Kill(process As Process, entireProcessTree As Boolean)
        If entireProcessTree Then
            Dim killer = If(Environment.OSVersion.Platform = PlatformID.Win32NT,
                            New ProcessStartInfo("taskkill", $"/T /F /PID {process.Id}"),
                            New ProcessStartInfo("pkill", $"-KILL -P {process.Id}"))
            killer.UseShellExecute = False
            killer.CreateNoWindow = True
            Using killing = Process.Start(killer)
                killing.WaitForExit()
            End Using
        End If
        If Not process.HasExited Then process.Kill()
    End Sub

    ''' <summary>RSA.ImportFromPem for a PEM "PUBLIC KEY" (SubjectPublicKeyInfo) RSA key.</summary>
    <Extension>
    Public Sub ImportFromPem(key As RSA, input As String)
        Dim body = String.Concat(input.Split(ChrW(10)).Where(Function(line) Not line.StartsWith("-----", StringComparison.Ordinal)))
        Dim publicKeyInfo = New AsnReader(Convert.FromBase64String(body), AsnEncodingRules.DER).ReadSequence()
        publicKeyInfo.ReadSequence()
        Dim unusedBits As Integer
        Dim rsaKey = New AsnReader(publicKeyInfo.ReadBitString(unusedBits), AsnEncodingRules.DER).ReadSequence()
        key.ImportParameters(New RSAParameters With {
            .Modulus = rsaKey.ReadIntegerBytes().ToArray().SkipWhile(Function(b) b = 0).ToArray(),
            .Exponent = rsaKey.ReadIntegerBytes().ToArray()
        })
    End Sub

    <Extension>
    Public Function Split(value As String, separator As Char, options As StringSplitOptions) As String()
        Return value.Split({separator}, options)
    End Function

    <Extension>
    Public Function Split(value As String, separator As Char, count As Integer) As String()
        Return value.Split({separator}, count)
    End Function

    <Extension>
    Public Function TryAdd(Of TKey, TValue)(dictionary As Dictionary(Of TKey, TValue), key As TKey, value As TValue) As Boolean
        If dictionary.ContainsKey(key) Then Return False
        dictionary.Add(key, value)
        Return True
    End Function

    ''' <summary>Cancelling stops the listener, which ends the wait.</summary>
    <Extension>
    Public Async Function AcceptTcpClientAsync(listener As TcpListener, cancellationToken As CancellationToken) As Task(Of TcpClient)
        cancellationToken.ThrowIfCancellationRequested()
        Using cancellationToken.Register(Sub() listener.Stop())
            Try
                Return Await listener.AcceptTcpClientAsync().ConfigureAwait(False)
            Catch ex As Exception When cancellationToken.IsCancellationRequested
                Throw New OperationCanceledException(cancellationToken)
            End Try
        End Using
    End Function

    <Extension>
    Public Function ReadAsStreamAsync(content As HttpContent, cancellationToken As CancellationToken) As Task(Of Stream)
        cancellationToken.ThrowIfCancellationRequested()
        Return content.ReadAsStreamAsync()
    End Function

    ''' <summary>
    ''' Opens a URL in the default browser: the shell on Windows, xdg-open elsewhere, since Mono's
    ''' shell execution cannot open a URL.
    ''' </summary>
    Public Sub OpenInBrowser(url As String)
        If Environment.OSVersion.Platform = PlatformID.Win32NT Then
            Process.Start(New ProcessStartInfo(url) With {.UseShellExecute = True})?.Dispose()
        Else
            Process.Start("xdg-open", url)?.Dispose()
        End If
    End Sub

    Private screenDpiValue As Integer

    ''' <summary>
    ''' Control.DeviceDpi: the system DPI, read once from the first control's graphics as Mono
    ''' reports it, since the program is not per-monitor aware. Painting asks for it often.
    ''' </summary>
    <Extension>
    Public Function ScreenDpi(control As Control) As Integer
        If screenDpiValue = 0 Then
            Using graphics = control.CreateGraphics()
                screenDpiValue = CInt(graphics.DpiX)
            End Using
        End If
        Return screenDpiValue
    End Function
End Module
