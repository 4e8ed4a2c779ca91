Imports TalleVik

''' <summary>
''' xUnit runs the tests of one collection one at a time. This matters because these tests change
''' the process-wide PATH.
''' </summary>
<Collection("Stand-ins")>
Public Class LabelTests
    ''' <summary>
    ''' xUnit builds a new instance for each test, so this constructor puts the stubs path folder
    ''' first on PATH before every test.
    ''' </summary>
    Public Sub New()
        PrependPath(Path.Combine(StubsFolder(), "path"))
    End Sub

    Private Shared Function Word(text As String, x As Double, y As Double) As LabelWord
        Return New LabelWord With {.Text = text, .X = x, .Y = y, .Width = 20, .Height = 10}
    End Function

    <Fact>
    Public Sub ReadLabelsAndApplyTheReviewedNames()
        ' The labels are drawn at y 86, just below both 60 px icons, which end at y 80. "Save
        ' File" starts left of its icon but stays under it.
        Using canvas As New DrivenCanvas(), image = Sheet(420, 160, New Rectangle(40, 20, 60, 60), New Rectangle(260, 20, 60, 60))
            Using graphics = Drawing.Graphics.FromImage(image), font As New Font(FontFamily.GenericSansSerif, 22, GraphicsUnit.Pixel)
                graphics.DrawString("Save File", font, Brushes.Black, 20, 86)
                graphics.DrawString("Open", font, Brushes.Black, 262, 86)
            End Using
            canvas.LoadSheet(SheetFile(TempFolder(), image))
            canvas.ApplyDetected({New Rectangle(40, 20, 60, 60), New Rectangle(260, 20, 60, 60)}, False)

            ' Waited for here, so the forms stay on the test's own thread.
            Dim words = LabelNaming.ReadAsync(canvas.CopySheet()).GetAwaiter().GetResult()
            Dim proposed = LabelNaming.MatchLabels(canvas.Selections, words)
            Assert.Equal({"Save File", "Open"}, proposed)
            Using review As New LabelReviewForm(canvas, proposed)
                review.Show()
                Find(Of VelbedorButton)(review, "Apply names").PerformClick()
                ' Clicking Apply names must close the review with OK. The names are then cleaned
                ' to lower case with underscores.
                Assert.Equal(DialogResult.OK, review.DialogResult)
            End Using
            Assert.Equal({"save_file", "open"}, canvas.Selections.Select(Function(item) item.Name))
            ' One Undo restores both default names, so applying the reviewed names counts as a
            ' single undoable step.
            canvas.Undo()
            Assert.Equal({"icon_001", "icon_002"}, canvas.Selections.Select(Function(item) item.Name))
        End Using
    End Sub

    <Fact>
    Public Async Function AFailedScriptReportsItsError() As Task
        Dim failing = TempFolder()
        Dim script = Path.Combine(failing, "System32", "WindowsPowerShell", "v1.0", "powershell.exe")
        Directory.CreateDirectory(Path.GetDirectoryName(script))
        ' The script writes its message with a trailing newline and exits with 3. The exception
        ' message is expected without that newline.
        File.WriteAllText(script, "#!/bin/sh" & vbLf & "echo 'Windows OCR is not available.' >&2" & vbLf & "exit 3" & vbLf)
        ' Mono finds the backslash name in PATH (it must be executable), then starts the script.
        Dim lookedUp = Path.Combine(failing, "System32\WindowsPowerShell\v1.0\powershell.exe")
        ' On Linux a backslash is an ordinary file-name character, so this is one empty file
        ' directly in the temp folder.
        File.WriteAllText(lookedUp, "")
        Process.Start("chmod", $"+x ""{script}"" ""{lookedUp}""").WaitForExit()
        Dim before = Environment.GetEnvironmentVariable("PATH")
        PrependPath(failing)
        Try
            Using image = Sheet(20, 20)
                Dim problem = Await Assert.ThrowsAsync(Of InvalidOperationException)(Function() LabelNaming.ReadAsync(image))
                Assert.Equal("Windows OCR is not available.", problem.Message)
            End Using
        Finally
            Environment.SetEnvironmentVariable("PATH", before)
        End Try
    End Function

    <Fact>
    Public Sub WordsGoToTheNearestIconBelowThemInReadingOrder()
        Dim selections = {New IconSelection With {.Bounds = New Rectangle(0, 0, 100, 100)},
                          New IconSelection With {.Bounds = New Rectangle(200, 0, 100, 100)},
                          New IconSelection With {.Bounds = New Rectangle(0, 300, 40, 40)}}
        ' "one" at y 102 and "two" at y 104 count as one line, read left to right although given
        ' in reverse. "wrapped" at y 118 follows. "inside" lies within the first icon and is left
        ' out.
        Dim words = {Word("two", 60, 104), Word("one", 30, 102), Word("wrapped", 30, 118),
                     Word("right", 230, 110),
                     Word("inside", 40, 40),
                     Word("far", 40, 170),
                     Word("late", 0, 360)}
        ' A 40 px icon allows 24 px below it: "late" at 20 px is taken, "far" at 70 px is not.
        Assert.Equal({"one two wrapped", "right", "late"}, LabelNaming.MatchLabels(selections, words))
    End Sub

    <Fact>
    Public Sub CleanMakesUsableFileNames()
        ' Cleaning trims, lower-cases, turns spaces into underscores and drops punctuation. It
        ' prefixes the reserved name CON, keeps accented letters, hyphens and digits, and caps the
        ' length at 80.
        Assert.Equal("save_file", LabelNaming.Clean("  Save File!! "))
        Assert.Equal("icon_con", LabelNaming.Clean("CON"))
        Assert.Equal("", LabelNaming.Clean("?!"))
        Assert.Equal("épée-2", LabelNaming.Clean("Épée-2"))
        Assert.Equal(80, LabelNaming.Clean(New String("a"c, 90)).Length)
    End Sub
End Class
