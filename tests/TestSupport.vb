Imports TalleVik

''' <summary>Sheets, folders, controls and stand-ins that the tests share.</summary>
Public Module TestSupport
    ''' <summary>A white sheet with a solid square for each box.</summary>
    Public Function Sheet(width As Integer, height As Integer, ParamArray boxes As Rectangle()) As Bitmap
        Dim result As New Bitmap(width, height, Imaging.PixelFormat.Format32bppArgb)
        Using graphics = Drawing.Graphics.FromImage(result)
            graphics.Clear(Color.White)
            For Each box In boxes
                graphics.FillRectangle(Brushes.DarkBlue, box)
            Next
        End Using
        Return result
    End Function

    Public Function TempFolder() As String
        Dim folder = Path.Combine(Path.GetTempPath(), "tallevik-tests-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    Public Function SheetFile(folder As String, image As Bitmap) As String
        Dim file = Path.Combine(folder, "sheet.png")
        image.Save(file, Imaging.ImageFormat.Png)
        Return file
    End Function

    ''' <summary>Every control under root, depth first.</summary>
    Public Function AllControls(root As Control) As IEnumerable(Of Control)
        Return root.Controls.Cast(Of Control)().SelectMany(Function(child) {child}.Concat(AllControls(child)))
    End Function

    Public Function Find(Of T As Control)(root As Control, text As String) As T
        Return AllControls(root).OfType(Of T)().First(Function(item) item.Text = text)
    End Function

    ''' <summary>The repository's stubs folder, found above the test output folder.</summary>
    Public Function StubsFolder() As String
        Dim folder = New DirectoryInfo(AppContext.BaseDirectory)
        Do Until Directory.Exists(Path.Combine(folder.FullName, "stubs", "path"))
            folder = folder.Parent
        Loop
        Return Path.Combine(folder.FullName, "stubs")
    End Function

    ''' <summary>Puts a folder in front of PATH, as the README's commands put stubs/path there.</summary>
    Public Sub PrependPath(folder As String)
        Environment.SetEnvironmentVariable("PATH", folder & Path.PathSeparator & Environment.GetEnvironmentVariable("PATH"))
    End Sub
End Module

''' <summary>A canvas whose mouse input the tests can drive, as the window's events do.</summary>
Public Class DrivenCanvas
    Inherits SheetCanvas

    Public Sub New()
        Size = New Size(200, 200)
        CreateControl()
    End Sub

    Public Sub Drag(from As Point, [to] As Point, Optional button As MouseButtons = MouseButtons.Left)
        OnMouseDown(New MouseEventArgs(button, 1, from.X, from.Y, 0))
        OnMouseMove(New MouseEventArgs(button, 0, [to].X, [to].Y, 0))
        OnMouseUp(New MouseEventArgs(button, 1, [to].X, [to].Y, 0))
    End Sub
End Class
