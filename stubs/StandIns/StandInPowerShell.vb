' Stand-in for Windows PowerShell with Windows OCR (see stubs/README.md).
Imports System.IO
Imports System.Text
Imports System.Text.Json

''' <summary>
''' Stand-in for Windows PowerShell running Tools/ReadLabels.ps1 with Windows OCR, which this
''' machine lacks: Debian's tesseract reads the words of -ImagePath, and the same JSON array that
''' the script prints goes to standard output. A failure goes to standard error with exit code 1.
''' </summary>
Public Module StandInPowerShell
    Public Function Run(args As String()) As Integer
        Dim script = ArgumentAfter(args, "-File")
        Dim imagePath = ArgumentAfter(args, "-ImagePath")
        If script Is Nothing OrElse Not File.Exists(script) Then
            Console.Error.WriteLine($"The argument '{script}' to the -File parameter does not exist.")
            Return 1
        End If
        If imagePath Is Nothing OrElse Not File.Exists(imagePath) Then
            Console.Error.WriteLine($"Cannot find path '{imagePath}' because it does not exist.")
            Return 1
        End If
        Dim tesseract As New ProcessStartInfo("tesseract", $"""{imagePath}"" stdout --psm 11 tsv") With {
            .UseShellExecute = False,
            .RedirectStandardOutput = True,
            .RedirectStandardError = True
        }
        Dim output As String
        Dim errors As String
        Try
            Using reading = Process.Start(tesseract)
                Dim errorTask = reading.StandardError.ReadToEndAsync()
                output = reading.StandardOutput.ReadToEnd()
                reading.WaitForExit()
                errors = errorTask.Result
                If reading.ExitCode <> 0 Then
                    Console.Error.WriteLine("OCR failed: " & errors.Trim())
                    Return 1
                End If
            End Using
        Catch ex As ComponentModel.Win32Exception
            Console.Error.WriteLine("OCR is not available: " & ex.Message)
            Return 1
        End Try
        ' TSV columns: level page block paragraph line word left top width height conf text; level 5 is a word.
        Dim words As New List(Of Dictionary(Of String, Object))
        For Each line In output.Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).Skip(1)
            Dim cells = line.TrimEnd(ChrW(13)).Split(ControlChars.Tab)
            If cells.Length < 12 OrElse cells(0) <> "5" OrElse cells(11).Trim() = "" Then Continue For
            words.Add(New Dictionary(Of String, Object) From {
                {"Text", cells(11).Trim()},
                {"X", CDbl(cells(6))}, {"Y", CDbl(cells(7))}, {"Width", CDbl(cells(8))}, {"Height", CDbl(cells(9))}
            })
        Next
        Using stdout = Console.OpenStandardOutput()
            Dim json = Encoding.UTF8.GetBytes(JsonSerializer.Serialize(words))
            stdout.Write(json, 0, json.Length)
        End Using
        Return 0
    End Function

    Private Function ArgumentAfter(args As String(), name As String) As String
        Dim index = Array.FindIndex(args, Function(arg) String.Equals(arg, name, StringComparison.OrdinalIgnoreCase))
        Return If(index >= 0 AndAlso index + 1 < args.Length, args(index + 1), Nothing)
    End Function
End Module
