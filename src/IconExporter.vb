Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.IO

''' <summary>
''' Batch export of the selections as original-size PNGs, square PNGs in a folder per size, and
''' Windows ICO files, following IconExportOptions. Built on PngExporter's preflight, crop and
''' transactional save.
''' </summary>
Public NotInheritable Class IconExporter
    Private Sub New()
    End Sub

    ''' <summary>The sizes that one ICO file holds.</summary>
    Private Shared ReadOnly IcoSizes As Integer() = {16, 24, 32, 48, 64, 128, 256}

    ''' <summary>Every path that ExportAll writes for these options, selection by selection.</summary>
    Public Shared Function Targets(selections As IEnumerable(Of IconSelection), folder As String, options As IconExportOptions) As List(Of String)
        Dim root = Path.GetFullPath(folder)
        Return selections.SelectMany(Function(selection) SelectionTargets(selection, root, options)).ToList()
    End Function

    Private Shared Function SelectionTargets(selection As IconSelection, root As String, options As IconExportOptions) As List(Of String)
        Dim paths As New List(Of String)
        If options.OriginalPng Then paths.Add(OriginalPath(root, selection))
        For Each size In options.Sizes
            paths.Add(SizedPath(root, selection, size))
        Next
        If options.Ico Then paths.Add(IcoPath(root, selection))
        Return paths
    End Function

    Private Shared Function OriginalPath(root As String, selection As IconSelection) As String
        Return Path.Combine(root, IconNames.PngFileName(selection.Name))
    End Function

    Private Shared Function SizedPath(root As String, selection As IconSelection, size As Integer) As String
        Return Path.Combine(root, $"{size}x{size}", IconNames.PngFileName(selection.Name))
    End Function

    Private Shared Function IcoPath(root As String, selection As IconSelection) As String
        Return Path.Combine(root, selection.Name & ".ico")
    End Function

    ''' <summary>
    ''' Writes every file for every selection. The whole batch is checked before anything is
    ''' written; then an existing file is skipped unless overwrite is set, and a file that fails
    ''' is counted in Errors while the rest go on.
    ''' </summary>
    Public Shared Function ExportAll(image As Bitmap, selections As IEnumerable(Of IconSelection), folder As String,
                                     options As IconExportOptions, overwrite As Boolean,
                                     Optional protectedPaths As IEnumerable(Of String) = Nothing) As ExportResult
        options.Validate()
        Dim root = Path.GetFullPath(folder)
        Dim list = PngExporter.CheckBatch(image, selections, root, protectedPaths, Function(selection) SelectionTargets(selection, root, options))

        Dim result As New ExportResult()
        For Each selection In list
            Using piece = Prepare(image, selection.Bounds, options.Trim)
                If options.OriginalPng Then
                    PngExporter.ExportFile(result, selection, OriginalPath(root, selection), overwrite,
                             Sub(output) SaveFitted(output, piece, piece.Width + options.Padding * 2, piece.Height + options.Padding * 2, options))
                End If
                For Each size In options.Sizes
                    PngExporter.ExportFile(result, selection, SizedPath(root, selection, size), overwrite,
                             Sub(output) SaveFitted(output, piece, size, size, options))
                Next
                If options.Ico Then
                    PngExporter.ExportFile(result, selection, IcoPath(root, selection), overwrite, Sub(output) WriteIco(output, piece, options))
                End If
            End Using
        Next
        Return result
    End Function

    ''' <summary>The selection's crop, trimmed to its non-transparent pixels when asked.</summary>
    Private Shared Function Prepare(image As Bitmap, bounds As Rectangle, trim As Boolean) As Bitmap
        Dim piece = PngExporter.Crop(image, bounds)
        If Not trim Then Return piece
        Using piece
            Dim visible = VisibleBounds(piece)
            ' A crop with no visible pixel is kept whole.
            Return ImagePixels.Copy(piece, If(visible.IsEmpty, New Rectangle(Point.Empty, piece.Size), visible))
        End Using
    End Function

    Private Shared Function VisibleBounds(piece As Bitmap) As Rectangle
        Dim data = piece.LockBits(New Rectangle(Point.Empty, piece.Size), ImageLockMode.ReadOnly, PixelFormat.Format32bppArgb)
        Dim row = New Byte(piece.Width * 4 - 1) {}
        Dim left = piece.Width, top = piece.Height, right = -1, bottom = -1
        Try
            For y = 0 To piece.Height - 1
                Runtime.InteropServices.Marshal.Copy(IntPtr.Add(data.Scan0, y * data.Stride), row, 0, row.Length)
                For x = 0 To piece.Width - 1
                    ' Byte 3 of each BGRA pixel is its alpha.
                    If row(x * 4 + 3) <> 0 Then
                        left = Math.Min(left, x)
                        right = Math.Max(right, x)
                        top = Math.Min(top, y)
                        bottom = Math.Max(bottom, y)
                    End If
                Next
            Next
        Finally
            piece.UnlockBits(data)
        End Try
        Return If(right < 0, Rectangle.Empty, Rectangle.FromLTRB(left, top, right + 1, bottom + 1))
    End Function

    ''' <summary>
    ''' A transparent width × height bitmap with the piece scaled to fit inside the padding,
    ''' keeping its proportions, and centred.
    ''' </summary>
    Private Shared Function Fit(piece As Bitmap, width As Integer, height As Integer, options As IconExportOptions) As Bitmap
        Dim room = New SizeF(width - options.Padding * 2, height - options.Padding * 2)
        Dim scale = Math.Min(room.Width / piece.Width, room.Height / piece.Height)
        Dim drawn = New Size(Math.Max(1, CInt(Math.Round(piece.Width * scale))), Math.Max(1, CInt(Math.Round(piece.Height * scale))))
        Dim result As New Bitmap(width, height, PixelFormat.Format32bppArgb)
        Dim left = (width - drawn.Width) \ 2
        Dim top = (height - drawn.Height) \ 2
        If options.PixelArt Then
            ' Nearest neighbour pixel by pixel, so no pixel is blended with its neighbours or with
            ' the transparent border.
            For y = 0 To drawn.Height - 1
                For x = 0 To drawn.Width - 1
                    result.SetPixel(left + x, top + y, piece.GetPixel(x * piece.Width \ drawn.Width, y * piece.Height \ drawn.Height))
                Next
            Next
            Return result
        End If
        Using graphics = Drawing.Graphics.FromImage(result), attributes As New ImageAttributes()
            graphics.Clear(Color.Transparent)
            graphics.InterpolationMode = InterpolationMode.HighQualityBicubic
            graphics.PixelOffsetMode = PixelOffsetMode.Half
            graphics.CompositingMode = CompositingMode.SourceCopy
            ' Tiling the edge pixels keeps smooth resampling from fading the icon's border.
            attributes.SetWrapMode(WrapMode.TileFlipXY)
            graphics.DrawImage(piece, New Rectangle(left, top, drawn.Width, drawn.Height), 0, 0, piece.Width, piece.Height, GraphicsUnit.Pixel, attributes)
        End Using
        Return result
    End Function

    ''' <summary>The piece fitted into width × height, written as a PNG.</summary>
    Private Shared Sub SaveFitted(output As Stream, piece As Bitmap, width As Integer, height As Integer, options As IconExportOptions)
        Using fitted = Fit(piece, width, height, options)
            fitted.Save(output, ImageFormat.Png)
        End Using
    End Sub

    ''' <summary>
    ''' A Windows icon: a 6-byte header, a 16-byte directory entry per size, then each size as a
    ''' PNG image. A width or height of 256 is written as 0.
    ''' </summary>
    Private Shared Sub WriteIco(output As Stream, piece As Bitmap, options As IconExportOptions)
        Dim images = IcoSizes.Select(Function(size)
                                         Using memory As New MemoryStream()
                                             SaveFitted(memory, piece, size, size, options)
                                             Return memory.ToArray()
                                         End Using
                                     End Function).ToList()
        Using writer As New BinaryWriter(output, Text.Encoding.ASCII, True)
            writer.Write(0US)
            writer.Write(1US)
            writer.Write(CUShort(IcoSizes.Length))
            Dim offset = 6 + 16 * IcoSizes.Length
            For index = 0 To IcoSizes.Length - 1
                Dim side = CByte(IcoSizes(index) Mod 256)
                writer.Write(side)
                writer.Write(side)
                writer.Write(CByte(0))
                writer.Write(CByte(0))
                writer.Write(1US)
                writer.Write(32US)
                writer.Write(images(index).Length)
                writer.Write(offset)
                offset += images(index).Length
            Next
            For Each encoded In images
                writer.Write(encoded)
            Next
        End Using
    End Sub
End Class
