' Saves and loads an extraction project as a zip archive holding project.json (ProjectMetadata as
' JSON), original.png and, optionally, processed.png. ProjectSelection is the flat serializable
' form of a selection, and ToSelection turns it into an IconSelection. ExtractorProject owns both
' bitmaps and disposes them. Save validates first, writes to a uniquely named temporary file
' beside the target, then moves it into place. Load checks the file size, entry names, entry sizes
' and PNG headers before decoding, then runs the same Validate, disposing the partial project if
' anything fails.
Imports System.Buffers.Binary
Imports System.IO
Imports System.IO.Compression
Imports System.Text.Json

''' <summary>
''' The rectangle is stored as four plain integers so the serializer writes simple numeric fields.
''' </summary>
Public Class ProjectSelection
    Public Property Name As String = ""
    Public Property X As Integer
    Public Property Y As Integer
    Public Property Width As Integer
    Public Property Height As Integer

    Public Function ToSelection() As IconSelection
        Return New IconSelection With {.Name = Me.Name, .Bounds = New Rectangle(X, Y, Width, Height)}
    End Function
End Class

Public Class ProjectMetadata
    Public Property FormatVersion As Integer = 1
    Public Property SourceName As String = "Sheet"
    Public Property Selections As New List(Of ProjectSelection)
    ''' <summary>
    ''' -1 means no active selection, and Validate accepts -1 through Selections.Count - 1.
    ''' </summary>
    Public Property ActiveIndex As Integer = -1
    Public Property NextNumber As Integer = 1
    Public Property Tolerance As Integer = 32
    Public Property AllMatching As Boolean
    Public Property AutoColor As Boolean = True
    Public Property ColorArgb As Integer = Color.Black.ToArgb()
    Public Property ProtectDetails As Boolean = True
    Public Property SmoothEdges As Boolean = True
End Class

Public NotInheritable Class ExtractorProject
    Implements IDisposable

    Public Property Metadata As New ProjectMetadata
    Public Property Original As Bitmap
    Public Property Processed As Bitmap

    Public Sub Validate()
        ' Load can produce a null Metadata when the JSON is null, so Nothing is rejected here
        ' along with any version other than 1.
        If Metadata Is Nothing OrElse Metadata.FormatVersion <> 1 Then Throw New InvalidDataException("Unsupported project format.")
        ' CLng makes the product 64-bit. For example, 6000 by 5000 gives 30,000,000, which exceeds
        ' the 25,000,000 pixel limit and is rejected instead of overflowing.
        If Original Is Nothing OrElse CLng(Original.Width) * Original.Height > 25000000 Then Throw New InvalidDataException("The project image is missing or too large.")
        If Processed IsNot Nothing AndAlso Processed.Size <> Original.Size Then Throw New InvalidDataException("Processed and original image sizes differ.")
        If Metadata.Selections Is Nothing OrElse Metadata.Selections.Count > 5000 Then Throw New InvalidDataException("Invalid selection list.")
        If Metadata.SourceName Is Nothing OrElse Metadata.SourceName.Length > 260 OrElse Metadata.Tolerance < 0 OrElse Metadata.Tolerance > 128 OrElse Metadata.NextNumber < 1 OrElse Metadata.NextNumber > 1000000 OrElse Metadata.ActiveIndex < -1 OrElse Metadata.ActiveIndex >= Metadata.Selections.Count Then Throw New InvalidDataException("Invalid project settings.")
        ' Duplicates are judged by the PNG file name and without case, so two names that map to
        ' the same file differ only in appearance.
        Dim names As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each selected In Metadata.Selections
            If selected Is Nothing OrElse IconNames.Validate(selected.Name) <> "" OrElse Not names.Add(IconNames.PngFileName(selected.Name)) Then Throw New InvalidDataException("Invalid or duplicate selection filenames.")
            ' The right and bottom edges are exclusive. On a 100-pixel-wide image, X = 80 with
            ' Width = 20 reaches 100 and passes, while X = 90 with Width = 20 reaches 110 and
            ' fails.
            If selected.X < 0 OrElse selected.Y < 0 OrElse selected.Width < 1 OrElse selected.Height < 1 OrElse selected.X + CLng(selected.Width) > Original.Width OrElse selected.Y + CLng(selected.Height) > Original.Height Then Throw New InvalidDataException("A selection is outside the source image.")
        Next
    End Sub
    Public Sub Save(ByVal path As String)
        Validate()
        Dim destination = IO.Path.GetFullPath(path)
        ' The GUID makes the temporary name unique, so CreateNew does not collide, and the file
        ' sits in the destination's folder.
        Dim temp = destination & "." & Guid.NewGuid().ToString("N") & ".tmp"
        Try
            Using output = New IO.FileStream(temp, IO.FileMode.CreateNew, IO.FileAccess.Write, IO.FileShare.None)
                Using archive = New ZipArchive(output, ZipArchiveMode.Create)
                    Using stream = archive.CreateEntry("project.json", CompressionLevel.Optimal).Open()
                        JsonSerializer.Serialize(stream, Metadata, New JsonSerializerOptions With {.WriteIndented = True})
                    End Using
                    WriteImage(archive, "original.png", Original)
                    If Processed IsNot Nothing Then WriteImage(archive, "processed.png", Processed)
                End Using
            End Using
            ' Runs only after the Using blocks have closed, when the archive's central directory
            ' has been written.
            MoveFile(temp, destination, True)
        Finally
            ' Removes the temporary file whenever it is still present, including after a failed
            ' write.
            If IO.File.Exists(temp) Then IO.File.Delete(temp)
        End Try
    End Sub

    Private Shared Sub WriteImage(ByVal archive As ZipArchive, ByVal name As String, ByVal image As Bitmap)
        ' PNG data is already compressed, so the entry is stored without compression.
        Using stream = archive.CreateEntry(name, CompressionLevel.NoCompression).Open()
            image.Save(stream, Imaging.ImageFormat.Png)
        End Using
    End Sub

    Public Shared Function Load(ByVal path As String) As ExtractorProject
        ' The size limit is checked before the archive is opened.
        If New IO.FileInfo(path).Length > 270000000 Then Throw New InvalidDataException("Project file is too large.")
        Dim project As New ExtractorProject
        Try
            Using archive = ZipFile.OpenRead(path)
                Dim allowed As New HashSet(Of String)(StringComparer.Ordinal) From {"project.json", "original.png", "processed.png"}
                Dim seen As New HashSet(Of String)(StringComparer.Ordinal)
                For Each entry In archive.Entries
                    ' seen rejects a name that appears twice, because GetEntry below would return
                    ' only one of the entries.
                    If Not allowed.Contains(entry.FullName) OrElse Not seen.Add(entry.FullName) Then Throw New InvalidDataException("Unexpected or duplicate project entries.")
                Next
                Dim metadataEntry = archive.GetEntry("project.json")
                Dim originalEntry = archive.GetEntry("original.png")
                If metadataEntry Is Nothing OrElse originalEntry Is Nothing Then Throw New InvalidDataException("Incomplete project.")
                ' The JSON is read through ReadEntry with a 2,000,000 byte cap before
                ' deserializing.
                Using metadataStream = New IO.MemoryStream(ReadEntry(metadataEntry, 2000000))
                    project.Metadata = JsonSerializer.Deserialize(Of ProjectMetadata)(metadataStream)
                End Using
                project.Original = ReadImage(originalEntry)
                Dim processedEntry = archive.GetEntry("processed.png")
                If processedEntry IsNot Nothing Then project.Processed = ReadImage(processedEntry)
            End Using
            project.Validate()
            Return project
        Catch
            project.Dispose()
            Throw
        End Try
    End Function

    Private Shared Function ReadEntry(ByVal entry As ZipArchiveEntry, ByVal limit As Integer) As Byte()
        ' entry.Length is the declared uncompressed size. It is checked here and also during the
        ' read, where the actual stream could run longer.
        If entry.Length <= 0 OrElse entry.Length > limit Then Throw New InvalidDataException("A project entry has an invalid size.")
        Using stream = entry.Open(), memory = New IO.MemoryStream()
            Dim buffer = New Byte(8191) {}
            Dim read = stream.Read(buffer, 0, buffer.Length)
            Do While read > 0
                ' For example, with a limit of 2,000,000, 1,995,000 bytes already stored and 8,192
                ' more read, the total 2,003,192 throws before the write.
                If memory.Length + read > limit Then Throw New InvalidDataException("A project entry exceeded its size limit.")
                memory.Write(buffer, 0, read)
                read = stream.Read(buffer, 0, buffer.Length)
            Loop
            Return memory.ToArray()
        End Using
    End Function

    Private Shared Function ReadImage(ByVal entry As ZipArchiveEntry) As Bitmap
        Dim data = ReadEntry(entry, 130000000)
        Dim signature = New Byte() {137, 80, 78, 71, 13, 10, 26, 10}
        ' 33 bytes covers the 8-byte PNG signature plus the IHDR chunk: a 4-byte length, a 4-byte
        ' type, 13 data bytes and a 4-byte CRC.
        If data.Length < 33 OrElse Not data.Take(8).SequenceEqual(signature) Then Throw New InvalidDataException("Project images must be PNG files.")
        ' In the PNG header the IHDR width and height are big-endian at offsets 16 and 20.
        Dim width = BinaryPrimitives.ReadUInt32BigEndian(data.AsSpan(16, 4))
        Dim height = BinaryPrimitives.ReadUInt32BigEndian(data.AsSpan(20, 4))
        ' The header dimensions are checked before decoding, and the product is computed in 64
        ' bits, so oversized images are refused without being decoded.
        If width = 0UI OrElse height = 0UI OrElse CULng(width) * height > 25000000 Then Throw New InvalidDataException("Project image dimensions are invalid or too large.")
        ' A Bitmap built from a stream depends on that stream, so the returned image is a copy,
        ' and both the decoded image and the stream are disposed here.
        Using source = New IO.MemoryStream(data), image = New Bitmap(source)
            Return ImagePixels.Copy(image)
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Null-conditional calls let a project without a processed image, or a partly loaded one,
        ' be disposed.
        Original?.Dispose()
        Processed?.Dispose()
    End Sub
End Class
