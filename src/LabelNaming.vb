' Turns text printed under icon selections into names. ReadAsync writes a downscaled, white-backed
' PNG to the temp folder and runs the ReadLabels.ps1 PowerShell script on it. It then parses the
' JSON word list the script prints and maps the word boxes back to original pixel coordinates.
' MatchLabels gives each word to the selection it sits just below and joins each group in reading
' order. Clean turns a label into a lowercase name.
Imports System.IO
Imports System.Text
Imports System.Text.Json
Imports System.Text.RegularExpressions
Imports System.Threading

Public Class LabelWord
    Public Property Text As String
    Public Property X As Double
    Public Property Y As Double
    Public Property Width As Double
    Public Property Height As Double
End Class

Public NotInheritable Class LabelNaming
    Public Shared Function Clean(text As String) As String
        ' Runs of characters that are not letters, digits, underscore or hyphen become one
        ' underscore, and then outer underscores are trimmed. For example, "  Red Car! " becomes
        ' "red_car".
        Dim name = Regex.Replace(text.ToLowerInvariant().Trim(), "[^\p{L}\p{Nd}_-]+", "_").
                         Trim("_"c)
        If name.Length > 80 Then name = name.Substring(0, 80)
        ' The name gets the icon_ prefix whenever IconNames.Validate returns non-empty text for
        ' it.
        If name <> "" AndAlso IconNames.Validate(name) <> "" Then name = "icon_" & name
        Return name
    End Function

    Public Shared Function MatchLabels(selections As IReadOnlyList(Of IconSelection),
                                words As IEnumerable(Of LabelWord)) As List(Of String)
        ' There is one word list per selection, in the same order, so the string at index i
        ' belongs to selections(i). A selection with no words gets an empty string.
        Dim groups = (From s In selections Select New List(Of LabelWord)).ToArray()

        For Each word In words
            Dim x = word.X + (word.Width / 2)
            Dim y = word.Y + (word.Height / 2)
            Dim index = -1
            Dim distance = Double.MaxValue

            For j = 0 To selections.Count - 1
                Dim selection = selections(j).Bounds
                ' The gap is the word's top minus the selection's bottom. It may be as low as -2
                ' and at most 0.55 of the selection height, clamped to 24..120. A height of 100
                ' allows 55 and a height of 20 allows 24.
                Dim gap = word.Y - selection.Bottom

                ' The word's centre must lie within the selection widened by 20% on each side.
                ' Words whose centre falls inside any selection are never assigned.
                If gap < -2 OrElse gap > Math.Min(120, Math.Max(24, selection.Height * 0.55)) OrElse
                   x < selection.Left - (selection.Width * 0.2) OrElse x > selection.Right + (selection.Width * 0.2) OrElse
                   selections.Any(Function(other) other.Bounds.Contains(CInt(Math.Round(x)), CInt(Math.Round(y)))) Then
                    Continue For
                End If

                ' The score adds the gap, floored at 0, to 0.35 times the horizontal offset from
                ' the selection centre. A gap of 10 and an offset of 20 give 17. The strict
                ' less-than keeps the earlier selection on ties.
                Dim candidate = Math.Max(0, gap) + (Math.Abs(x - (selection.Left + (selection.Width / 2))) * 0.35)
                If candidate < distance Then
                    index = j
                    distance = candidate
                End If
            Next

            If index >= 0 Then groups(index).Add(word)
        Next

        Return groups.Select(
            Function(group) String.Join(" ", group.OrderBy(Function(w) CInt(Math.Round(w.Y / 12))).
                                                    ThenBy(Function(w) w.X).
                                                    Select(Function(w) w.Text))).ToList()
    End Function

    Public Shared Async Function ReadAsync(image As Bitmap) As Task(Of List(Of LabelWord))
        Dim imagePath = Path.Combine(Path.GetTempPath(), "VelbedorOCR-" & Guid.NewGuid().ToString("N") & ".png")
        ' The scale caps the longer side at 2500 pixels and never enlarges. A 5000x3000 image is
        ' written at 2500x1500, while a 1000x800 image keeps a scale of 1.
        Dim scale = Math.Min(1.0R, 2500.0R / Math.Max(image.Width, image.Height))
        Try
            Using copy As New Bitmap(Math.Max(1, CInt(Math.Round(image.Width * scale))),
                                     Math.Max(1, CInt(Math.Round(image.Height * scale))))
                Using g = Graphics.FromImage(copy)
                    ' Clearing to white before drawing flattens transparent areas onto a white
                    ' background.
                    g.Clear(Color.White)
                    g.DrawImage(image, New Rectangle(0, 0, copy.Width, copy.Height))
                End Using
                copy.Save(imagePath, Imaging.ImageFormat.Png)
            End Using

            Dim psi As New ProcessStartInfo With {
                .FileName = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Windows),
                                        "System32\WindowsPowerShell\v1.0\powershell.exe"),
                .UseShellExecute = False,
                .CreateNoWindow = True,
                .RedirectStandardOutput = True,
                .RedirectStandardError = True
            }
            For Each arg In {"-NoProfile", "-NonInteractive", "-ExecutionPolicy", "Bypass", "-File",
                            Path.Combine(AppContext.BaseDirectory, "Tools", "ReadLabels.ps1"),
                            "-ImagePath", imagePath}
                psi.AddArgument(arg)
            Next
            psi.StandardOutputEncoding = Encoding.UTF8
            psi.StandardErrorEncoding = Encoding.UTF8

            Using labelProcess = Process.Start(psi)
                ' Both streams are read before waiting, so a child that fills a redirected pipe
                ' cannot block its own exit.
                Dim outputTask = labelProcess.StandardOutput.ReadToEndAsync()
                Dim errorTask = labelProcess.StandardError.ReadToEndAsync()
                Using timeout As New CancellationTokenSource(TimeSpan.FromSeconds(90))
                    Try
                        Await labelProcess.WaitForExitAsync(timeout.Token).ConfigureAwait(False)
                    Catch ex As OperationCanceledException
                        ' On timeout the whole process tree is killed and reaped before an error
                        ' is raised.
                        labelProcess.Kill(True)
                        labelProcess.WaitForExit()
                        Throw New InvalidOperationException("Reading labels took too long. Try a smaller sheet.")
                    End Try
                End Using

                Dim output = Await outputTask.ConfigureAwait(False)
                Dim [error] = Await errorTask.ConfigureAwait(False)
                ' A non-zero exit code surfaces the script's trimmed stderr as the error message.
                If labelProcess.ExitCode <> 0 Then Throw New InvalidOperationException([error].Trim())
                Dim words = JsonSerializer.Deserialize(Of List(Of LabelWord))(output)
                For Each word In words
                    ' Dividing by the scale maps each box back to the original image size. With a
                    ' scale of 0.5, X=100 becomes 200.
                    word.X /= scale
                    word.Y /= scale
                    word.Width /= scale
                    word.Height /= scale
                Next
                Return words
            End Using
        Finally
            ' The temp PNG is deleted on every path, including failures and timeouts.
            If File.Exists(imagePath) Then File.Delete(imagePath)
        End Try
    End Function
End Class
