Imports TalleVik

''' <summary>
''' Drives the canvas with synthetic drags on a 100 × 100 sheet and checks selections, names, undo
''' and background previews.
''' </summary>
Public Class SheetCanvasTests
    ''' <summary>
    ''' Each call saves its sheet in a new temp folder; the canvas loads from that path, so the
    ''' bitmap is disposed right after.
    ''' </summary>
    Private Function LoadedCanvas() As DrivenCanvas
        Dim canvas As New DrivenCanvas()
        Using image = Sheet(100, 100)
            canvas.LoadSheet(SheetFile(TempFolder(), image))
        End Using
        Return canvas
    End Function

    <Fact>
    Public Sub OpenDrawRenameDuplicateDeleteAndUndo()
        Using canvas = LoadedCanvas()
            Assert.True(canvas.HasSheet)
            ' 200 × 200 control, 100 × 100 sheet: scale 1, sheet origin at (50, 50).
            canvas.Drag(New Point(60, 60), New Point(80, 90))
            ' Screen points minus the sheet origin: 60 − 50 = 10 at the top left, and the drag to
            ' (80, 90) gives a width of 20 and a height of 30.
            Assert.Equal(New Rectangle(10, 10, 20, 30), canvas.ActiveSelection.Bounds)
            ' New boxes are numbered from icon_001.
            Assert.Equal("icon_001", canvas.ActiveSelection.Name)

            ' The name is trimmed, and an empty return value means the rename succeeded.
            Assert.Equal("", canvas.RenameActive("  Sword "))
            ' The duplicate is shifted 8 pixels in x and y, takes the name with _copy added, and
            ' becomes the active selection.
            canvas.DuplicateActive()
            Assert.Equal({"Sword", "Sword_copy"}, canvas.Selections.Select(Function(item) item.Name))
            Assert.Equal(New Rectangle(18, 18, 20, 30), canvas.ActiveSelection.Bounds)
            ' Deleting removes the active duplicate, leaving Sword.
            canvas.DeleteActive()
            Assert.Equal(1, canvas.Selections.Count)

            ' Each Undo steps back one action (delete, duplicate, rename, then the draw), after
            ' which nothing is left to undo.
            canvas.Undo()
            Assert.Equal(2, canvas.Selections.Count)
            canvas.Undo()
            canvas.Undo()
            Assert.Equal("icon_001", canvas.Selections.Single().Name)
            canvas.Undo()
            Assert.Empty(canvas.Selections)
            Assert.False(canvas.CanUndo)
        End Using
    End Sub

    <Fact>
    Public Sub MoveStaysInsideTheSheetAndResizeKeepsTheOppositeCorner()
        Using canvas = LoadedCanvas()
            canvas.Drag(New Point(60, 60), New Point(80, 80))
            ' Dragging the box far past the bottom right stops it at the sheet's edge.
            canvas.Drag(New Point(70, 70), New Point(400, 400))
            ' The move is clamped so the box's right and bottom edges sit at 100: 100 − 20 = 80.
            Assert.Equal(New Rectangle(80, 80, 20, 20), canvas.ActiveSelection.Bounds)
            ' The top-left handle at (130, 130) dragged past the bottom right keeps 1 px.
            canvas.Drag(New Point(130, 130), New Point(190, 190))
            ' Dragged past the opposite corner, the box shrinks to 1 pixel at 99,99 instead of
            ' flipping.
            Assert.Equal(New Rectangle(99, 99, 1, 1), canvas.ActiveSelection.Bounds)
            ' One Undo restores the box as it was before the resize.
            canvas.Undo()
            Assert.Equal(New Rectangle(80, 80, 20, 20), canvas.ActiveSelection.Bounds)
        End Using
    End Sub

    <Fact>
    Public Sub RenameRefusesInvalidAndClashingNamesButAllowsACaseChange()
        Using canvas = LoadedCanvas()
            canvas.Drag(New Point(60, 60), New Point(70, 70))
            ' Two boxes, icon_001 and icon_002, so a rename can clash with the other one.
            canvas.Drag(New Point(80, 80), New Point(90, 90))
            ' Each one returns a message: an empty name, reserved device names even with an
            ' extension, a path separator, a trailing dot, a tab, and 101 characters.
            For Each bad In {"", "CON", "lpt1.icons", "a/b", "name.", "ta" & vbTab & "b", New String("x"c, 101)}
                Assert.NotEqual("", canvas.RenameActive(bad))
            Next
            ' The clash check ignores case, so ICON_001 hits the other box's icon_001.
            Assert.Equal("Another selection already uses that PNG filename.", canvas.RenameActive("ICON_001"))
            ' Changing only the case of the box's own name is allowed.
            Assert.Equal("", canvas.RenameActive("ICON_002"))
            Assert.Equal("ICON_002", canvas.ActiveSelection.Name)
            ' Renaming to the same name again also succeeds, and the last undo step is still a
            ' rename.
            Assert.Equal("", canvas.RenameActive("ICON_002"))
            Assert.Equal("Rename selection", canvas.UndoDescription)
        End Using
    End Sub

    <Fact>
    Public Sub DetectedBoxesSkipOverlapsGetUniqueNamesAndUndoAsOneStep()
        Using canvas = LoadedCanvas()
            canvas.Drag(New Point(60, 60), New Point(70, 70))
            ' With replace True, a box running past the 100-pixel sheet throws, and the earlier
            ' selection survives, so the check runs before anything is replaced.
            Assert.Throws(Of ArgumentException)(Function() canvas.ApplyDetected({New Rectangle(95, 95, 10, 10)}, True))
            Assert.Single(canvas.Selections)
            ' Offset by 2 px the overlap is 80 % and skipped; by 3 px it is 70 % and added.
            Dim added = canvas.ApplyDetected({New Rectangle(12, 12, 10, 10), New Rectangle(13, 13, 10, 10), New Rectangle(40, 40, 5, 5)}, False)
            Assert.Equal(2, added)
            Assert.Equal({"icon_001", "icon_002", "icon_003"}, canvas.Selections.Select(Function(item) item.Name))
            ' The whole batch undoes in one step, leaving only the drawn box.
            canvas.Undo()
            Assert.Single(canvas.Selections)
            ' With replace True the two new boxes take the old one's place, and the given
            ' description becomes the undo step's name.
            Assert.Equal(2, canvas.ApplyDetected({New Rectangle(0, 0, 5, 5), New Rectangle(50, 50, 5, 5)}, True, "Grid selection"))
            Assert.Equal(2, canvas.Selections.Count)
            Assert.Equal("Grid selection", canvas.UndoDescription)
        End Using
    End Sub

    <Fact>
    Public Sub LabelNamesApplyAsOneUndoStepAndRefuseClashes()
        Using canvas = LoadedCanvas()
            ' Two boxes, icon_001 and icon_002, whose labels apply in order.
            canvas.ApplyDetected({New Rectangle(0, 0, 5, 5), New Rectangle(50, 50, 5, 5)}, False)
            ' Names clash regardless of case.
            Assert.Equal("Two icons use the same filename. Edit the suggestions or uncheck one.", canvas.RenameBatch({"save", "SAVE"}))
            ' A list whose count does not match the selections is refused.
            Assert.Equal("The selections changed. Read the labels again.", canvas.RenameBatch({"save"}))
            ' Both renames apply together, so one Undo restores both names.
            Assert.Equal("", canvas.RenameBatch({"save", "open"}))
            canvas.Undo()
            Assert.Equal({"icon_001", "icon_002"}, canvas.Selections.Select(Function(item) item.Name))
        End Using
    End Sub

    <Fact>
    Public Sub BackgroundRemovalAndTheWandPreviewWithUndo()
        Using canvas = LoadedCanvas(), sheetCopy = Sheet(60, 40, New Rectangle(10, 10, 10, 10), New Rectangle(40, 10, 10, 10))
            ' The sheet is mostly white, and the estimate comes out white.
            Dim color = BackgroundRemover.EstimateColor(sheetCopy)
            Assert.Equal(Color.White.ToArgb(), color.ToArgb())
            ' At tolerance 32 the white pixel at (0, 0) becomes transparent, while (15, 15) inside
            ' a blue square keeps full alpha.
            Using removed = BackgroundRemover.Remove(sheetCopy, color, 32, False)
                Assert.Equal(0, removed.GetPixel(0, 0).A)
                Assert.Equal(255, removed.GetPixel(15, 15).A)
            End Using
            ' The wand clears only the area connected to its point: the inside of a frame stays.
            Using framed = Sheet(60, 60)
                Using graphics = Drawing.Graphics.FromImage(framed), pen As New Pen(Color.Black, 3)
                    graphics.DrawRectangle(pen, 15, 15, 30, 30)
                End Using
                ' Seeded at (1, 1) outside the frame, the 3-pixel black frame stops the fill, so
                ' the white centre at (30, 30) stays opaque.
                Using wand = BackgroundRemover.Remove(framed, Color.White, 32, False, New Point(1, 1), False, False)
                    Assert.Equal(0, wand.GetPixel(1, 1).A)
                    Assert.Equal(255, wand.GetPixel(30, 30).A)
                End Using
                Assert.Throws(Of ArgumentException)(Function() BackgroundRemover.Remove(framed, Color.White, 32, True, New Point(1, 1)))
            End Using

            Using onCanvas = canvas.CopySheet()
                ' The preview becomes an undoable step on top of the loaded sheet.
                canvas.SetBackgroundPreview(BackgroundRemover.Remove(onCanvas, Color.White, 32, True))
            End Using
            Using visible = canvas.CopyVisibleSheet()
                Assert.Equal(0, visible.GetPixel(5, 5).A)
            End Using
            ' A preview whose size differs from the 100 × 100 sheet is refused and adds no undo
            ' step, so the next Undo removes the valid preview.
            Assert.Throws(Of ArgumentException)(Sub() canvas.SetBackgroundPreview(New Bitmap(3, 3)))
            canvas.Undo()
            Using visible = canvas.CopyVisibleSheet()
                Assert.Equal(255, visible.GetPixel(5, 5).A)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub AutoSelectFindsEachIconInReadingOrder()
        Using canvas As New DrivenCanvas(), image = Sheet(200, 120, New Rectangle(20, 20, 30, 30), New Rectangle(120, 20, 30, 30), New Rectangle(20, 75, 30, 30))
            canvas.LoadSheet(SheetFile(TempFolder(), image))
            ' ApplyDetected keeps the detector's order, which runs left to right and then on to
            ' the second row.
            Dim detected = IconDetector.Detect(canvas.CopySheet())
            Assert.Equal(3, canvas.ApplyDetected(detected, False))
            ' Contains rather than equality lets each detected box extend beyond its square.
            Assert.True(canvas.Selections(0).Bounds.Contains(New Rectangle(20, 20, 30, 30)))
            Assert.True(canvas.Selections(1).Bounds.Contains(New Rectangle(120, 20, 30, 30)))
            Assert.True(canvas.Selections(2).Bounds.Contains(New Rectangle(20, 75, 30, 30)))
            Using blank = Sheet(50, 50)
                ' A blank white sheet gives no boxes.
                Assert.Empty(IconDetector.Detect(blank))
            End Using
            ' A frame around the whole sheet is dropped and does not set the size of an icon.
            Using framed = Sheet(200, 200, New Rectangle(20, 20, 16, 16), New Rectangle(120, 20, 16, 16))
                Using graphics = Drawing.Graphics.FromImage(framed), pen As New Pen(Color.Black, 2)
                    graphics.DrawRectangle(pen, 4, 4, 191, 191)
                End Using
                ' Only the two squares remain.
                Assert.Equal(2, IconDetector.Detect(framed).Count)
            End Using
        End Using
    End Sub
End Class
