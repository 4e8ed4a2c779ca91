Imports System.Drawing.Imaging
Imports System.IO

' Exports cropped selection bitmaps as individual PNG files.
Public NotInheritable Class PngExporter
    Private Sub New()
    End Sub

    ' Crops a region out of the source into a new independent bitmap the caller owns. The
    ' requested bounds must lie wholly inside the source (already source-image pixel coords).
    Public Shared Function Crop(image As Bitmap, bounds As Rectangle) As Bitmap
        If bounds.Width < 1 OrElse bounds.Height < 1 OrElse Not New Rectangle(0, 0, image.Width, image.Height).Contains(bounds) Then
            Throw New ArgumentException("Crop bounds must be inside the source image.")
        End If
        Return ImagePixels.Copy(image, bounds)
    End Function

    ' Saves one bitmap as a PNG transactionally: write a sibling temp file, move it onto the
    ' target (File.Move refuses to overwrite unless directed). On any failure the temp file
    ' never replaces the target and is removed in every path, so a failed save cannot corrupt or
    ' replace an existing file.
    Public Shared Sub SavePng(image As Bitmap, path As String, overwrite As Boolean)
        SaveFile(path, overwrite, Sub(output) image.Save(output, ImageFormat.Png))
    End Sub

    ' Writes any file the same transactional way; write fills the temp file's stream.
    Friend Shared Sub SaveFile(path As String, overwrite As Boolean, write As Action(Of Stream))
        Dim target As String = IO.Path.GetFullPath(path)
        ' A sibling temp name keeps the final move on the same volume, and the GUID avoids
        ' clashing with existing files.
        Dim tmp As String = target & "." & Guid.NewGuid().ToString("N") & ".tmp"
        Try
            Using output As New FileStream(tmp, FileMode.CreateNew, FileAccess.Write, FileShare.None)
                write(output)
            End Using
            ' With overwrite False this throws if the target appeared meanwhile, leaving that file
            ' untouched.
            MoveFile(tmp, target, overwrite)
        Finally
            ' After a successful move the temp name no longer exists, so only a leftover from a
            ' failure is deleted.
            If File.Exists(tmp) Then File.Delete(tmp)
        End Try
    End Sub

    ' Crops each selection from the source and saves it as <SanitizedName>.png in folder. Names
    ' must be valid and unique; out-of-bounds boxes and collisions with protected paths (such as
    ' the source image or project file) are rejected up front; per-file failures are collected and
    ' counted rather than thrown.
    Public Shared Function ExportAll(image As Bitmap, selections As IEnumerable(Of IconSelection),
                                     folder As String, overwrite As Boolean,
                                     Optional protectedPaths As IEnumerable(Of String) = Nothing) As ExportResult
        Dim root As String = Path.GetFullPath(folder)
        Dim list = CheckBatch(image, selections, root, protectedPaths, Function(sel) {Path.Combine(root, IconNames.PngFileName(sel.Name))})

        ' Reached only after every selection passed, so a rejected batch writes no file.
        Dim result As New ExportResult()
        For Each sel In list
            Dim target As String = Path.Combine(root, IconNames.PngFileName(sel.Name))
            ExportFile(result, sel, target, overwrite,
                       Sub(output)
                           Using piece As Bitmap = Crop(image, sel.Bounds)
                               piece.Save(output, ImageFormat.Png)
                           End Using
                       End Sub)
        Next
        Return result
    End Function

    ' Writes one file of a batch and counts it: an existing target is skipped unless overwrite is
    ' set, and a failed write is recorded as "<name>: <message>" so the batch goes on. A missing
    ' folder for the target is created.
    Friend Shared Sub ExportFile(result As ExportResult, sel As IconSelection, target As String, overwrite As Boolean, write As Action(Of Stream))
        If Not overwrite AndAlso File.Exists(target) Then
            result.Skipped += 1
            Return
        End If
        Try
            Directory.CreateDirectory(Path.GetDirectoryName(target))
            SaveFile(target, overwrite, write)
            result.Written += 1
        Catch ex As IOException
            result.Errors.Add(sel.Name & ": " & ex.Message)
        Catch ex As UnauthorizedAccessException
            result.Errors.Add(sel.Name & ": " & ex.Message)
        Catch ex As System.Runtime.InteropServices.ExternalException
            result.Errors.Add(sel.Name & ": " & ex.Message)
        End Try
    End Sub

    ' The preflight of a batch export, before anything is written: targets gives every path that
    ' one selection would write.
    Friend Shared Function CheckBatch(image As Bitmap, selections As IEnumerable(Of IconSelection), root As String,
                                      protectedPaths As IEnumerable(Of String),
                                      targets As Func(Of IconSelection, IEnumerable(Of String))) As List(Of IconSelection)
        If Not Directory.Exists(root) Then Throw New DirectoryNotFoundException(root)

        Dim list = selections.ToList()
        If list.Count = 0 Then Throw New ArgumentException("There are no selections to export.")

        ' Preflight the whole batch: distinct valid names, one PNG name each, and every bound
        ' inside the source image.
        Dim planned As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        ' Full paths on both sides let relative and absolute forms of the same file match; null or
        ' empty entries are ignored.
        Dim protectedFullPaths As New HashSet(Of String)(
            (If(protectedPaths, Enumerable.Empty(Of String)())).Where(Function(path) Not String.IsNullOrEmpty(path)).Select(AddressOf Path.GetFullPath),
            StringComparer.OrdinalIgnoreCase)
        For Each sel In list
            ' Uniqueness is checked on the case-insensitive PNG file name, so names giving the
            ' same file, even by case alone, are rejected.
            If sel Is Nothing OrElse IconNames.Validate(sel.Name) <> "" OrElse Not planned.Add(IconNames.PngFileName(sel.Name)) Then
                Throw New ArgumentException("Selection filenames must be valid and unique.")
            End If
            ' Containment includes the edges: in a 100x80 image, (90,0,10,10) fits but
            ' (91,0,10,10) does not.
            If sel.Bounds.Width < 1 OrElse sel.Bounds.Height < 1 OrElse Not New Rectangle(0, 0, image.Width, image.Height).Contains(sel.Bounds) Then
                Throw New ArgumentException("A selection is outside the source image.")
            End If
            If targets(sel).Any(AddressOf protectedFullPaths.Contains) Then
                Throw New ArgumentException("An export filename matches the source image or project. Rename that selection first.")
            End If
        Next
        Return list
    End Function
End Class
