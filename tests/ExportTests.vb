Imports TalleVik

Public Class ExportTests
    Private Shared Function Selection(name As String, bounds As Rectangle) As IconSelection
        Return New IconSelection With {.Name = name, .Bounds = bounds}
    End Function

    ''' <summary>Width, height and the alpha of the centre and corner pixels of a written PNG.</summary>
    Private Shared Function Read(file As String) As (Size As Size, Centre As Color, Corner As Color)
        Using image As New Bitmap(file)
            Return (image.Size, image.GetPixel(image.Width \ 2, image.Height \ 2), image.GetPixel(0, 0))
        End Using
    End Function

    ''' <summary>
    ''' Saving the same crop twice with overwrite on must succeed, and a third save with overwrite
    ''' off must throw IOException because the PNG now exists.
    ''' </summary>
    <Fact>
    Public Sub PreviewCropSavesOnePngAndReplacesOnlyWhenAsked()
        Dim folder = TempFolder()
        Dim target = Path.Combine(folder, IconNames.PngFileName("Sword"))
        Using canvas As New DrivenCanvas(), image = Sheet(100, 100, New Rectangle(10, 10, 20, 30))
            canvas.LoadSheet(SheetFile(folder, image))
            canvas.ApplyDetected({New Rectangle(10, 10, 20, 30)}, False)
            Using crop = canvas.CopyActiveCrop(), preview As New CropPreviewForm(crop, "Sword")
                preview.Show()
                PngExporter.SavePng(crop, target, True)
                PngExporter.SavePng(crop, target, True)
                Assert.Throws(Of IOException)(Sub() PngExporter.SavePng(crop, target, False))
            End Using
            ' The assert expects pixel (5,5), outside the crop at (10,10), to stay white, so
            ' copying and previewing the crop must leave the loaded sheet unchanged.
            Using unchanged = canvas.CopySheet()
                Assert.Equal(Color.White.ToArgb(), unchanged.GetPixel(5, 5).ToArgb())
            End Using
        End Using
        ' The written PNG has the 20 × 30 size of the crop bounds, not the 100 × 100 size of the
        ' sheet.
        Assert.Equal(New Size(20, 30), Read(target).Size)
        ' The folder must hold exactly the sheet file and one Sword.png, so the repeated saves
        ' replace the file in place and leave no extra copies.
        Assert.Equal({"sheet.png", "Sword.png"}, Directory.GetFiles(folder).Select(AddressOf Path.GetFileName).OrderBy(Function(name) name))
    End Sub

    <Fact>
    Public Sub PngBatchSkipsExistingFilesAndRefusesProtectedPathsBeforeWriting()
        Dim folder = TempFolder()
        Using image = Sheet(50, 50, New Rectangle(0, 0, 10, 10))
            Dim selections = {Selection("a", New Rectangle(0, 0, 10, 10)), Selection("b", New Rectangle(10, 10, 10, 10))}
            Dim protectedPath = Path.Combine(folder, "b.png")
            ' Protecting b.png stops the whole batch, and the next assert shows that not even
            ' a.png, which comes first, is written: the check runs before any write.
            Assert.Throws(Of ArgumentException)(Function() PngExporter.ExportAll(image, selections, folder, True, {protectedPath}))
            Assert.Empty(Directory.GetFiles(folder))
            ' "a" and "A" are expected to clash as one target even though their bounds differ, so
            ' two names that differ only in case are refused.
            Assert.Throws(Of ArgumentException)(Function() PngExporter.ExportAll(image, {selections(0), Selection("A", New Rectangle(0, 0, 2, 2))}, folder, True))
            ' With overwrite off, the first run writes both files, and the second run finds them
            ' and counts both as skipped.
            Assert.Equal(2, PngExporter.ExportAll(image, selections, folder, False).Written)
            Dim again = PngExporter.ExportAll(image, selections, folder, False)
            Assert.Equal(0, again.Written)
            Assert.Equal(2, again.Skipped)
        End Using
    End Sub

    <Fact>
    Public Sub ExportDialogOptionsWriteSizedPngsAndAnIcoWithSevenSizes()
        Dim folder = TempFolder()
        Dim options As IconExportOptions
        ' The export dialog must produce its options from its controls: size 32, ICO output, and
        ' its only NumericUpDown, which the later asserts read as 4 px of padding.
        Using form As New ExportOptionsForm()
            Find(Of CheckBox)(form, "32").Checked = True
            Find(Of CheckBox)(form, "Windows ICO (16 through 256 pixels)").Checked = True
            AllControls(form).OfType(Of NumericUpDown)().Single().Value = 4
            options = form.Options
        End Using
        Using image = Sheet(60, 40, New Rectangle(0, 0, 20, 10))
            Dim result = IconExporter.ExportAll(image, {Selection("wide", New Rectangle(0, 0, 20, 10))}, folder, options, False, Nothing)
            ' One selection gives three files: wide.png at its own size, 32x32/wide.png, and
            ' wide.ico.
            Assert.Equal(3, result.Written)
            Assert.Empty(result.Errors)
        End Using

        ' Original size plus 4 px of padding per side.
        Dim original = Read(Path.Combine(folder, "wide.png"))
        ' 20 + 2 × 4 = 28 and 10 + 2 × 4 = 18, and the corner pixel of the padding is fully
        ' transparent.
        Assert.Equal(New Size(28, 18), original.Size)
        Assert.Equal(0, original.Corner.A)
        ' 32 px with 4 px padding leaves 24: the 20 × 10 icon becomes 24 × 12, centred.
        Using sized As New Bitmap(Path.Combine(folder, "32x32", "wide.png"))
            Assert.Equal(New Size(32, 32), sized.Size)
            ' The scale is 24 / 20 = 1.2, so the icon covers x 4 to 27 and y 10 to 21, since (32 −
            ' 12) / 2 = 10; y 9 and y 22 fall just outside this area and must be transparent.
            Assert.Equal(0, sized.GetPixel(16, 9).A)
            Assert.Equal(255, sized.GetPixel(6, 12).A)
            Assert.Equal(255, sized.GetPixel(25, 19).A)
            Assert.Equal(0, sized.GetPixel(16, 22).A)
        End Using

        Dim ico = File.ReadAllBytes(Path.Combine(folder, "wide.ico"))
        ' The ICO header has six bytes in three little-endian words: reserved 0, type 1 for an
        ' icon, and an image count of 7.
        Assert.Equal({0, 0, 1, 0, 7, 0}, ico.Take(6).Select(Function(b) CInt(b)))
        Dim icoSizes = {16, 24, 32, 48, 64, 128, 256}
        For index = 0 To 6
            ' Each 16-byte directory entry follows the 6-byte header. In ICO, a width byte of 0
            ' means 256, bytes 8 to 11 hold the image's byte length, and bytes 12 to 15 hold its
            ' offset in the file.
            Dim entry = 6 + index * 16
            Dim side = If(ico(entry) = 0, 256, CInt(ico(entry)))
            Dim length = BitConverter.ToInt32(ico, entry + 8)
            Dim offset = BitConverter.ToInt32(ico, entry + 12)
            ' Each embedded image must decode as a square bitmap with the size its entry states,
            ' in the order 16 through 256.
            Using stream As New MemoryStream(ico, offset, length), image As New Bitmap(stream)
                Assert.Equal(icoSizes(index), side)
                Assert.Equal(New Size(side, side), image.Size)
            End Using
        Next
    End Sub

    <Fact>
    Public Sub TrimPixelArtAndOverwriteRules()
        Dim folder = TempFolder()
        Using image As New Bitmap(8, 8, Imaging.PixelFormat.Format32bppArgb)
            ' A 2 × 2 checker of red and blue in the middle of a transparent crop.
            image.SetPixel(3, 3, Color.Red)
            image.SetPixel(4, 3, Color.Blue)
            image.SetPixel(3, 4, Color.Blue)
            image.SetPixel(4, 4, Color.Red)
            Dim selections = {Selection("dot", New Rectangle(0, 0, 8, 8))}
            Dim options As New IconExportOptions With {.Trim = True, .PixelArt = True, .Sizes = {16}}
            ' Trim with one size gives two files: dot.png cut down to the 2 × 2 opaque checker,
            ' and 16x16/dot.png.
            Assert.Equal(2, IconExporter.ExportAll(image, selections, folder, options, False).Written)
            Assert.Equal(New Size(2, 2), Read(Path.Combine(folder, "dot.png")).Size)
            ' Scaling 2 to 16 makes each source pixel an 8 × 8 block, so (0,0) and (7,7) stay in
            ' the red top-left block and (8,0) begins the blue block.
            Using sized As New Bitmap(Path.Combine(folder, "16x16", "dot.png"))
                ' Nearest neighbour keeps whole 8 × 8 blocks of one colour.
                Assert.Equal(Color.Red.ToArgb(), sized.GetPixel(0, 0).ToArgb())
                Assert.Equal(Color.Red.ToArgb(), sized.GetPixel(7, 7).ToArgb())
                Assert.Equal(Color.Blue.ToArgb(), sized.GetPixel(8, 0).ToArgb())
            End Using

            ' Without overwrite, both targets already exist and are skipped, so dot.png keeps its
            ' trimmed 2 × 2 size.
            Dim skipped = IconExporter.ExportAll(image, selections, folder, New IconExportOptions With {.Sizes = {16}}, False)
            Assert.Equal(2, skipped.Skipped)
            Assert.Equal(New Size(2, 2), Read(Path.Combine(folder, "dot.png")).Size)
            ' With overwrite and without trim, dot.png is the full 8 × 8 crop, and the 16 px copy
            ' is scaled smoothly. Pixel (7,7) then lies at the edge of the checker and must not be
            ' pure red.
            Dim replaced = IconExporter.ExportAll(image, selections, folder, New IconExportOptions With {.Sizes = {16}}, True)
            Assert.Equal(2, replaced.Written)
            Assert.Equal(New Size(8, 8), Read(Path.Combine(folder, "dot.png")).Size)
            Using smooth As New Bitmap(Path.Combine(folder, "16x16", "dot.png"))
                Assert.NotEqual(Color.Red.ToArgb(), smooth.GetPixel(7, 7).ToArgb())
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub TargetsAreWhatExportWritesAndProtectedPathsStopTheBatch()
        Dim folder = TempFolder()
        ' Each selection gives four targets: its PNG, 16x16 and 64x64 copies, and an ICO. Two
        ' selections give the eight files written below.
        Dim options As New IconExportOptions With {.Ico = True, .Sizes = {16, 64}}
        Using image = Sheet(40, 40)
            Dim selections = {Selection("one", New Rectangle(0, 0, 10, 10)), Selection("two", New Rectangle(10, 10, 10, 10))}
            Dim targets = IconExporter.Targets(selections, folder, options)
            ' The call must throw before it creates anything, not even a size subfolder, as the
            ' next assert checks with file system entries.
            Assert.Throws(Of ArgumentException)(Function() IconExporter.ExportAll(image, selections, folder, options, True, {Nothing, targets.Last()}))
            Assert.Empty(Directory.GetFileSystemEntries(folder))
            Assert.Throws(Of ArgumentException)(Function() IconExporter.ExportAll(image, selections, folder, New IconExportOptions With {.Ico = True, .Padding = 8}, True))

            Assert.Equal(8, IconExporter.ExportAll(image, selections, folder, options, False).Written)
            ' Targets must list exactly the files that ExportAll writes. Both sides are sorted
            ' because neither order is asserted.
            Assert.Equal(targets.OrderBy(Function(name) name), Directory.GetFiles(folder, "*", SearchOption.AllDirectories).OrderBy(Function(name) name))
        End Using
    End Sub
End Class
