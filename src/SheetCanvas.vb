''' <summary>Owns the displayed sheet, pan and zoom, selections, and mouse input.</summary>
Public Class SheetCanvas
    Inherits Control

#Region "Sheet, pan, zoom, selections"
    ''' <summary>
    ''' Tracks what the current mouse gesture does: None means no drag is in progress. The mouse
    ''' handlers read it to decide how a move updates state, and CancelDrag resets it.
    ''' </summary>
    Private Enum DragMode
        None
        Draw
        Move
        Resize
        Pan
    End Enum

    ''' <summary>The source sheet, last processed sheet, and screen mapping. <c>OnPaint</c> draws the image, <c>PixelAt</c> maps to the source image, and <c>ScreenBox</c> maps the original image to the screen.</summary>
    Private sheet As Bitmap
    Private processedSheet As Bitmap
    Private viewScale As Single = 1
    Private offset As PointF

    ''' <summary>Selection state. The list order is the order that icons will be numbered in. <c>draft</c> is the image preview for dragging, <c>startPixel</c> is where the drag began, <c>originalBounds</c> is used to reset the selection when the drag is moved or resized, and <c>resizeCorner</c> refers to the corner that was dragged between 0 and 3.</summary>
    Private ReadOnly items As New List(Of IconSelection)
    Private active As IconSelection
    Private draft As Rectangle
    Private startPixel As Point
    Private originalBounds As Rectangle
    ''' <summary>
    ''' Holds the previous screen position during a pan only. Each mouse move adds the difference
    ''' since this point to offset, then stores the new position.
    ''' </summary>
    Private lastMouse As Point
    Private resizeCorner As Integer
    Private mode As DragMode
    ''' <summary>
    ''' Counter for default names such as icon_001. Drawing and auto-select increase it; duplicating
    ''' does not. Undo and project restore bring back its saved value.
    ''' </summary>
    Private nextNumber As Integer = 1

    ''' <summary>Undo history for edits to selections or the background preview.</summary>
    Private Class EditState
        Public Items As List(Of IconSelection)
        Public ActiveIndex As Integer
        Public NextNumber As Integer
        Public Preview As Bitmap
        Public Description As String
    End Class

    ''' <summary>
    ''' Oldest state first; Undo pops from the end.
    ''' </summary>
    Private ReadOnly history As New List(Of EditState)
    ''' <summary>
    ''' Taken on mouse down before anything moves. It is saved to history only if the drag actually
    ''' changes something, so an empty click adds no undo entry.
    ''' </summary>
    Private dragBefore As EditState

    ''' <summary>Click-to-pick mode for choosing the background color.</summary>
    Private wandEnabled As Boolean
    ''' <summary>
    ''' The point is in source-image pixels, already mapped through PixelAt.
    ''' </summary>
    Public Event BackgroundPointPicked As BackgroundPointPickedEventHandler
    Public Delegate Sub BackgroundPointPickedEventHandler(location As Point)

    ''' <summary>
    ''' Hidden from designer serialization, so the form designer never writes this runtime-only mode
    ''' into generated code.
    ''' </summary>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property BackgroundWandMode As Boolean
        Get
            Return wandEnabled
        End Get
        Set(value As Boolean)
            ' Any half-finished drag is cancelled first, so switching modes never leaves a moved
            ' or resized box in an intermediate position.
            CancelDrag()
            wandEnabled = value
            Cursor = If(value, Cursors.Cross, Cursors.Default)
            Changed()
        End Set
    End Property

    Public ReadOnly Property HasSheet As Boolean
        Get
            Return sheet IsNot Nothing
        End Get
    End Property

    Public ReadOnly Property CanUndo As Boolean
        Get
            Return history.Count > 0
        End Get
    End Property

    Public ReadOnly Property UndoDescription As String
        Get
            ' Returns an empty string when nothing can be undone, so callers can show it directly
            ' without a null check.
            Return If(history.Count = 0, "", history(history.Count - 1).Description)
        End Get
    End Property

    ''' <summary>Copies the current selection and background preview before making a change.</summary>
    Private Function CaptureEdit() As EditState
        ' ActiveIndex is -1 when no selection is active; Undo checks the range before using it.
        Return New EditState With {
            .Items = items.Select(Function(item) New IconSelection With {.Name = item.Name, .Bounds = item.Bounds}).ToList(),
            .ActiveIndex = items.IndexOf(active),
            .NextNumber = nextNumber,
            .Preview = processedSheet
        }
    End Function

    Private Sub SaveHistory(state As EditState, description As String)
        ' The description is set here rather than in CaptureEdit because the snapshot is often
        ' taken before the caller knows which operation it records.
        state.Description = description
        history.Add(state)
        RaiseEvent DocumentEdited(Me, EventArgs.Empty)
        ' Trimming runs after the DocumentEdited event, so listeners see the edit even if old
        ' states are then dropped.
        TrimHistory()
    End Sub

    ''' <summary>Bytes used by the distinct previews in the history and on screen.</summary>
    Private Function PreviewMemory() As Long
        ' Estimates 4 bytes per pixel. A 2000x1000 preview counts as 8,000,000 bytes, so about 33
        ' distinct previews of that size reach the 256 MiB limit. Distinct makes a Bitmap shared
        ' by several states, or by a state and the screen, count once.
        Return history.Select(Function(state) state.Preview).
            Append(processedSheet).
            Where(Function(image) image IsNot Nothing).
            Distinct().
            Sum(Function(image) CLng(image.Width) * image.Height * 4)
    End Function

    Private Sub ReleaseUnused(image As Bitmap)
        ' Disposes the image only if it is neither displayed nor referenced by any remaining
        ' history state. This makes it safe to call after replacing or removing any reference.
        If image IsNot Nothing AndAlso image IsNot processedSheet AndAlso Not history.Any(Function(state) state.Preview Is image) Then
            image.Dispose()
        End If
    End Sub

    ''' <summary>Drops the oldest states while there are more than 50 or the previews use more than 256 MiB.</summary>
    Private Sub TrimHistory()
        ' The count check stops the loop even when the on-screen preview alone exceeds the memory
        ' limit. In that case the history is emptied rather than looping forever.
        Do While history.Count > 0 AndAlso
                (history.Count > 50 OrElse PreviewMemory() > 256L * 1024 * 1024)
            ' The preview is read before removal so ReleaseUnused can see whether a newer state
            ' still shares it.
            Dim image = history(0).Preview
            history.RemoveAt(0)
            ReleaseUnused(image)
        Loop
    End Sub

    Private Sub ClearHistory()
        ' The distinct previews are collected before clearing, because ReleaseUnused only disposes
        ' images that no history state still references.
        Dim images = history.
            Select(Function(state) state.Preview).
            Where(Function(image) image IsNot Nothing).
            Distinct().
            ToList()

        history.Clear()
        For Each image In images
            ReleaseUnused(image)
        Next
    End Sub

    Public Sub Undo()
        ' If a drag is in progress, Ctrl+Z only cancels that drag and repaints. The history is
        ' left untouched, so the stored state is not undone as well.
        Dim repaint = mode <> DragMode.None
        CancelDrag()
        If repaint OrElse history.Count = 0 Then
            Changed()
            Return
        End If

        Dim state = history(history.Count - 1)
        history.RemoveAt(history.Count - 1)
        ' The outgoing preview is released only after the restored one is assigned. If both are
        ' the same Bitmap, it is therefore still displayed and not disposed.
        Dim current = processedSheet
        processedSheet = state.Preview
        items.Clear()
        ' Fresh copies are made so that later edits to the live list cannot change a state that
        ' might be captured again.
        items.AddRange(state.Items.Select(Function(item) New IconSelection With {.Name = item.Name, .Bounds = item.Bounds}))
        ' The index is checked against the rebuilt list, so a snapshot taken with no active item
        ' (-1) restores no active selection.
        active = If(state.ActiveIndex >= 0 AndAlso state.ActiveIndex < items.Count, items(state.ActiveIndex), Nothing)
        nextNumber = state.NextNumber
        ReleaseUnused(current)
        RaiseEvent DocumentEdited(Me, EventArgs.Empty)
        Changed()
    End Sub
#End Region

    ''' <summary>Raised whenever the visible document or selection changes.</summary>
    Public Event ViewChanged As EventHandler
    ''' <summary>
    ''' Raised only for changes that add or pop history, unlike ViewChanged, which also fires for
    ''' pan, zoom and selection focus.
    ''' </summary>
    Public Event DocumentEdited As EventHandler

    Public Sub New()
        ' Double buffering avoids flicker, since every mouse move triggers a full repaint.
        ' ResizeRedraw repaints the whole control when its size changes.
        DoubleBuffered = True
        ResizeRedraw = True
        TabStop = True
        ' Being selectable lets OnMouseDown take focus, so ProcessCmdKey receives the keyboard
        ' shortcuts.
        SetStyle(ControlStyles.Selectable, True)
    End Sub

    Public ReadOnly Property Selections As IReadOnlyList(Of IconSelection)
        Get
            ' A read-only wrapper over the live list. The IconSelection objects inside can still
            ' be changed by callers.
            Return items.AsReadOnly()
        End Get
    End Property

    Public ReadOnly Property ActiveSelection As IconSelection
        Get
            Return active
        End Get
    End Property

    ''' <summary>Current overlay rectangle in source-image coordinates.</summary>
    Public ReadOnly Property Selection As Rectangle
        Get
            ' While drawing, the new box exists only as draft, not yet in items.
            If mode = DragMode.Draw Then Return draft
            Return If(active?.Bounds, Rectangle.Empty)
        End Get
    End Property

    Public ReadOnly Property ZoomFactor As Single
        Get
            Return viewScale
        End Get
    End Property

    ''' <summary>Replaces the source sheet and clears all extraction state.</summary>
    Public Sub LoadSheet(path As String)
        Dim loaded As Bitmap
        ' The source image is copied and then disposed, so the canvas keeps no tie to the file.
        ' The load happens before any state is cleared, so a failed load leaves the current sheet
        ' untouched.
        Using source = Image.FromFile(path)
            loaded = ImagePixels.Copy(DirectCast(source, Bitmap))
        End Using

        CancelDrag()
        ClearHistory()
        wandEnabled = False
        Dim old = sheet
        ' The old preview is disposed directly. ClearHistory has just emptied the history, so
        ' nothing else refers to it.
        processedSheet?.Dispose()
        processedSheet = Nothing
        sheet = loaded
        old?.Dispose()
        items.Clear()
        active = Nothing
        nextNumber = 1
        ' FitImage also raises ViewChanged, which tells listeners the document was replaced.
        FitImage()
    End Sub

    ''' <summary>Displays the processed sheet without changing selection coordinates. A <c>Nothing</c> means show the original sheet.</summary>
    Public Sub SetBackgroundPreview(image As Bitmap)
        ' The preview must match the source size exactly because selections are stored in source
        ' pixels and are used unchanged on either image.
        If image IsNot Nothing AndAlso
                (sheet Is Nothing OrElse image.Size <> sheet.Size) Then
            Throw New ArgumentException("Preview dimensions must match the source.")
        End If
        ' Passing the displayed instance again is a no-op and creates no history entry.
        If image Is processedSheet Then Return

        CancelDrag()
        Dim before = CaptureEdit()
        Dim old = processedSheet
        ' The canvas takes over this Bitmap. It may later be disposed by ReleaseUnused once it is
        ' neither displayed nor held in history, so callers should not dispose it themselves.
        processedSheet = image
        SaveHistory(before, "Background change")
        ReleaseUnused(old)
        Changed()
    End Sub

    ''' <summary>Returns a copy of the sheet that is actually displayed so the user cannot accidentally save something that visually differs.</summary>
    Public Function CopyVisibleSheet() As Bitmap
        ' The copy belongs to the caller and is independent of later undo or preview changes.
        Return If(sheet Is Nothing, Nothing, ImagePixels.Copy(If(processedSheet, sheet)))
    End Function

    Public Function CopySheet() As Bitmap
        If sheet Is Nothing Then Return Nothing
        CancelDrag()
        Return ImagePixels.Copy(sheet)
    End Function

    ''' <summary>Crops the active selection from the displayed sheet.</summary>
    Public Function CopyActiveCrop() As Bitmap
        ' Crops from the processed preview when one exists. The exported icon then matches what
        ' the user sees in the box.
        Return If(sheet Is Nothing OrElse active Is Nothing,
                  Nothing,
                  PngExporter.Crop(If(processedSheet, sheet), active.Bounds))
    End Function

#Region "Project save and restore"
    ''' <summary>Copies the current state into a project document.</summary>
    Public Function CreateProject(sourceName As String) As ExtractorProject
        CancelDrag()
        Dim document As New ExtractorProject
        Try
            ' Each image is copied into the document, which owns its copies. If any later step
            ' throws, the Catch disposes the partly built document so no bitmap leaks.
            document.Original = CopySheet()
            If processedSheet IsNot Nothing Then
                document.Processed = CopyVisibleSheet()
            End If
            document.Metadata.SourceName = sourceName
            ' Saved as an index, not a reference, because selections are stored as plain values in
            ' the project.
            document.Metadata.ActiveIndex = items.IndexOf(active)
            document.Metadata.NextNumber = nextNumber
            document.Metadata.Selections = items.Select(Function(item) New ProjectSelection With {
                .Name = item.Name,
                .X = item.Bounds.X,
                .Y = item.Bounds.Y,
                .Width = item.Bounds.Width,
                .Height = item.Bounds.Height
            }).ToList()
            Return document
        Catch
            document.Dispose()
            Throw
        End Try
    End Function

    Public Sub RestoreProject(document As ExtractorProject)
        ' Validation runs before any copy or state change, so an invalid document leaves the
        ' canvas as it was.
        document.Validate()

        ' Both copies are made before the current sheet is touched. If the preview copy fails,
        ' only the new sheet copy is disposed and the displayed state stays intact.
        Dim newSheet = ImagePixels.Copy(document.Original)
        Dim newPreview As Bitmap = Nothing
        Try
            If document.Processed IsNot Nothing Then
                newPreview = ImagePixels.Copy(document.Processed)
            End If
        Catch
            newSheet.Dispose()
            Throw
        End Try

        CancelDrag()
        ClearHistory()
        sheet?.Dispose()
        processedSheet?.Dispose()
        sheet = newSheet
        processedSheet = newPreview
        items.Clear()
        items.AddRange(document.Metadata.Selections.Select(
            Function(selection) selection.ToSelection()))
        ' An index of -1 means no active selection; other values are used to index the restored
        ' list.
        active = If(document.Metadata.ActiveIndex >= 0,
                    items(document.Metadata.ActiveIndex),
                    Nothing)
        nextNumber = document.Metadata.NextNumber
        wandEnabled = False
        FitImage()
    End Sub
#End Region

#Region "Automatic groups"
    ''' <summary>Adds suggested boxes, skipping those that mostly overlap an existing selection.</summary>
    Public Function ApplyDetected(rectangles As IEnumerable(Of Rectangle),
                                  replace As Boolean,
                                  Optional operationName As String = "Auto-select") As Integer
        If sheet Is Nothing Then Return 0
        Dim bounds = New Rectangle(0, 0, sheet.Width, sheet.Height)
        ' Materialized once, so the input is enumerated only a single time. The Throw then runs
        ' before any state changes.
        Dim accepted = rectangles.ToList()
        If accepted.Any(Function(box) box.Width < 1 OrElse
                            box.Height < 1 OrElse
                            Not bounds.Contains(box)) Then
            Throw New ArgumentException("Detected rectangles must be inside the source image.")
        End If

        CancelDrag()
        Dim before = CaptureEdit()
        If replace Then
            items.Clear()
            active = Nothing
        End If

        Dim added = 0
        For Each box In accepted
            ' A box is skipped when the intersection covers at least 80% of the smaller of the two
            ' areas. For example, an existing 10x10 item (area 100) and a detected 10x9 box (area
            ' 90) intersect in 90, which is at least 0.8 x 90 = 72, so the box is skipped. Because
            ' accepted boxes join items, duplicates within the input are also skipped.
            If items.Any(Function(item)
                             Dim overlap = Rectangle.Intersect(item.Bounds, box)
                             Return overlap.Width * CDbl(overlap.Height) >=
                                    Math.Min(item.Bounds.Width * CDbl(item.Bounds.Height),
                                             box.Width * CDbl(box.Height)) * 0.8
                         End Function) Then
                Continue For
            End If

            active = New IconSelection With {
                .Name = UniqueName($"icon_{nextNumber:000}"),
                .Bounds = box
            }
            nextNumber += 1
            items.Add(active)
            added += 1
        Next

        ' A replace that removed earlier selections is recorded even when nothing new was added,
        ' so it can be undone.
        If added > 0 OrElse (replace AndAlso before.Items.Count > 0) Then
            SaveHistory(before, operationName)
        End If
        Changed()
        Return added
    End Function
#End Region

#Region "Zoom and selection editing"
    Public Sub FitImage()
        ' A zero-sized client area, for example while minimized, would give a zero scale, so
        ' fitting is skipped.
        If sheet Is Nothing OrElse ClientSize.Width <= 0 OrElse ClientSize.Height <= 0 Then Return
        CancelDrag()
        ' The limit of 1 means fitting only shrinks, never enlarges. A 1600x900 sheet in an
        ' 800x600 client gives min(1, 0.5, 0.667) = 0.5. CenterImage then sets offset to
        ' ((800-800)/2, (600-450)/2) = (0, 75).
        viewScale = CSng(Math.Min(1,
            Math.Min(ClientSize.Width / sheet.Width,
                     ClientSize.Height / sheet.Height)))
        CenterImage()
    End Sub

    Public Sub ActualSize()
        If sheet Is Nothing Then Return
        CancelDrag()
        viewScale = 1
        CenterImage()
    End Sub

    Private Sub CenterImage()
        ' offset is the screen position of the image's top-left pixel; ScreenBox and PixelAt both
        ' rely on it.
        offset = New PointF(
            (ClientSize.Width - sheet.Width * viewScale) / 2,
            (ClientSize.Height - sheet.Height * viewScale) / 2)
        Changed()
    End Sub

    ''' <summary>Shares a selected item between the canvas and list.</summary>
    Public Sub SelectItem(item As IconSelection)
        CancelDrag()
        ' An item not in the list is ignored, so a stale object from the list view cannot become
        ' active.
        If item Is Nothing OrElse items.Contains(item) Then
            active = item
            Changed()
        End If
    End Sub

    Public Sub ClearSelection()
        SelectItem(Nothing)
    End Sub

    Public Sub DeleteActive()
        CancelDrag()
        If active IsNot Nothing Then
            ' The snapshot is saved before removal, so Undo brings the item back at its original
            ' index.
            SaveHistory(CaptureEdit(), "Delete selection")
            Dim index = items.IndexOf(active)
            items.Remove(active)
            ' Keeps focus near the deleted position. With three items, deleting index 2 gives
            ' min(2, 1) = 1, the new last item.
            active = If(items.Count = 0, Nothing, items(Math.Min(index, items.Count - 1)))
            Changed()
        End If
    End Sub

    Public Sub DuplicateActive()
        CancelDrag()
        If active Is Nothing OrElse sheet Is Nothing Then Return
        SaveHistory(CaptureEdit(), "Duplicate selection")
        Dim copied = active.Bounds
        ' The copy is shifted 8 pixels right and down, but kept inside the sheet. A 20-wide box at
        ' X=75 on a 100-wide sheet gives min(83, 80) = 80.
        copied.X = Math.Min(copied.X + 8, sheet.Width - copied.Width)
        copied.Y = Math.Min(copied.Y + 8, sheet.Height - copied.Height)
        active = New IconSelection With {.Name = UniqueName(active.Name & "_copy"), .Bounds = copied}
        items.Add(active)
        Changed()
    End Sub

    ''' <summary>Renames all selections at once, in list order.</summary>
    Public Function RenameBatch(names As IReadOnlyList(Of String)) As String
        ' The result is an error message, or an empty string on success. A count mismatch means
        ' the list changed after the names were produced.
        If names.Count <> items.Count Then Return "The selections changed. Read the labels again."

        ' Two names that map to the same PNG filename would overwrite each other on export.
        Dim fileNames As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each requested In names
            Dim message = IconNames.Validate(requested)
            If message <> "" Then Return message
            ' PngFileName is compared without regard to case, so names differing only in letter
            ' case count as a collision.
            If Not fileNames.Add(IconNames.PngFileName(requested)) Then
                Return "Two icons use the same filename. Edit the suggestions or uncheck one."
            End If
        Next

        ' If no name changed, nothing is recorded in history.
        If items.Select(Function(item) item.Name).SequenceEqual(names) Then Return ""

        SaveHistory(CaptureEdit(), "Apply label names")
        For i = 0 To items.Count - 1
            items(i).Name = names(i)
        Next
        Changed()
        Return ""
    End Function

    Public Function RenameActive(name As String) As String
        If active Is Nothing Then Return "Select an icon first."
        ' Trimming happens before validation and the duplicate check, so surrounding spaces can
        ' neither cause nor hide a collision.
        name = name.Trim()
        Dim permitted = IconNames.Validate(name)
        If permitted <> "" Then Return permitted
        If items.Any(Function(item) item IsNot active AndAlso
                               String.Equals(IconNames.PngFileName(item.Name),
                                             IconNames.PngFileName(name),
                                             StringComparison.OrdinalIgnoreCase)) Then
            Return "Another selection already uses that PNG filename."
        End If
        ' Comes after the collision check, so renaming to the current name returns success without
        ' an undo entry.
        If active.Name = name Then Return String.Empty

        SaveHistory(CaptureEdit(), "Rename selection")
        active.Name = name
        Changed()
        Return String.Empty
    End Function
#End Region

    Private Function UniqueName(basis As String) As String
        Dim result = basis
        Dim suffix = 2
        ' Adds _2, _3 and so on until no existing item maps to the same PNG filename, ignoring
        ' case. If icon_004 is taken, icon_004_2 is tried, then icon_004_3.
        Do While items.Any(Function(item) String.Equals(IconNames.PngFileName(item.Name),
                                                        IconNames.PngFileName(result),
                                                        StringComparison.OrdinalIgnoreCase))
            result = $"{basis}_{suffix}"
            suffix += 1
        Loop
        Return result
    End Function

    Private Sub Changed()
        ' Every state change goes through here, so repaint and ViewChanged listeners stay in step.
        Invalidate()
        RaiseEvent ViewChanged(Me, EventArgs.Empty)
    End Sub

#Region "Mouse drawing and resizing"
    Private Function PixelAt(location As Point) As Point
        ' Inverse of ScreenBox. Floor picks the pixel that contains the point. The upper limit is
        ' Width or Height, not one less, so a drag to the far edge can produce a right or bottom
        ' edge equal to the image size. With offset (0, 75) and scale 0.5, screen (101, 175) gives
        ' pixel (202, 200).
        Return New Point(
            Clamp(CInt(Math.Floor((location.X - offset.X) / viewScale)), 0, sheet.Width),
            Clamp(CInt(Math.Floor((location.Y - offset.Y) / viewScale)), 0, sheet.Height))
    End Function

    Private Function ScreenBox(bounds As Rectangle) As RectangleF
        Return New RectangleF(offset.X + bounds.X * viewScale,
                              offset.Y + bounds.Y * viewScale,
                              bounds.Width * viewScale,
                              bounds.Height * viewScale)
    End Function

    ''' <summary>
    ''' The order is top-left, top-right, bottom-right, bottom-left, which matches resizeCorner
    ''' values 0 to 3.
    ''' </summary>
    Private Function Corners(bounds As Rectangle) As PointF()
        Dim r = ScreenBox(bounds)
        Return {New PointF(r.Left, r.Top), New PointF(r.Right, r.Top),
                New PointF(r.Right, r.Bottom), New PointF(r.Left, r.Bottom)}
    End Function

    Private Function HitCorner(location As Point) As Integer
        If active Is Nothing Then Return -1
        Dim [handles] = Corners(active.Bounds)
        ' A 6-pixel hit radius scaled by the ratio of ScreenDpi to 96, so it is 9 pixels at 144
        ' DPI. The test is a square, not a circle.
        Dim radius = 6 * Me.ScreenDpi() / 96.0F
        For index = 0 To 3
            If Math.Abs(location.X - [handles](index).X) <= radius AndAlso
                    Math.Abs(location.Y - [handles](index).Y) <= radius Then Return index
        Next
        Return -1
    End Function

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        ' Taking focus here lets the keyboard shortcuts work right after clicking the canvas.
        Focus()
        ' A second button pressed during a drag is ignored, so one gesture cannot start another.
        If sheet Is Nothing OrElse mode <> DragMode.None Then Return

        If e.Button = MouseButtons.Middle OrElse e.Button = MouseButtons.Right Then
            mode = DragMode.Pan
            lastMouse = e.Location
            Cursor = Cursors.Hand
        ElseIf e.Button = MouseButtons.Left Then
            If wandEnabled Then
                If Not New RectangleF(offset.X,
                                      offset.Y,
                                      sheet.Width * viewScale,
                                      sheet.Height * viewScale).Contains(e.Location) Then Return
                RaiseEvent BackgroundPointPicked(PixelAt(e.Location))
                Return
            End If
            ' The snapshot is taken before the gesture changes anything, including the active
            ' item.
            dragBefore = CaptureEdit()
            startPixel = PixelAt(e.Location)
            ' Corner handles are tested first, so a handle overlapping another box resizes the
            ' active one rather than selecting the other.
            resizeCorner = HitCorner(e.Location)
            If resizeCorner >= 0 Then
                mode = DragMode.Resize
                originalBounds = active.Bounds
            Else
                ' The list is searched in reverse because later items are painted on top, so the
                ' visible box wins.
                Dim hit = items.AsEnumerable().Reverse().FirstOrDefault(
                Function(item) ScreenBox(item.Bounds).Contains(e.Location))
                ' Holding Ctrl skips the hit, which lets the user draw a new box starting inside
                ' an existing one.
                If hit IsNot Nothing AndAlso (ModifierKeys And Keys.Control) = 0 Then
                    active = hit
                    originalBounds = active.Bounds
                    mode = DragMode.Move
                Else
                    If Not New RectangleF(offset.X,
                                          offset.Y,
                                          sheet.Width * viewScale,
                                          sheet.Height * viewScale).Contains(e.Location) Then Return
                    active = Nothing
                    draft = Rectangle.Empty
                    mode = DragMode.Draw
                End If
            End If
        Else
            Return
        End If

        ' Capturing the mouse keeps move events coming when the pointer leaves the control
        ' mid-drag.
        Capture = True
        Changed()
    End Sub

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        If sheet Is Nothing Then Return

        Select Case mode
            Case DragMode.Draw
                Dim current = PixelAt(e.Location)
                ' The rectangle is normalized from both corners, so dragging up or left still
                ' gives positive width and height.
                draft = Rectangle.FromLTRB(Math.Min(startPixel.X, current.X),
                                           Math.Min(startPixel.Y, current.Y),
                                           Math.Max(startPixel.X, current.X),
                                           Math.Max(startPixel.Y, current.Y))
            Case DragMode.Move
                Dim current = PixelAt(e.Location)
                ' The original size is kept and the position is limited so the box stays fully
                ' inside the sheet. With X=10, width 20, a 100-wide sheet and a +90 drag, X
                ' becomes 100, limited to 80.
                active.Bounds = New Rectangle(
                    Clamp(originalBounds.X + current.X - startPixel.X, 0, sheet.Width - originalBounds.Width),
                    Clamp(originalBounds.Y + current.Y - startPixel.Y, 0, sheet.Height - originalBounds.Height),
                    originalBounds.Width,
                    originalBounds.Height)
            Case DragMode.Resize
                Dim current = PixelAt(e.Location)
                Dim newLeft = originalBounds.Left
                Dim newTop = originalBounds.Top
                Dim newRight = originalBounds.Right
                Dim newBottom = originalBounds.Bottom
                ' Corners 0 and 3 move the left edge; 0 and 1 move the top edge. The opposite edge
                ' stays fixed, and the size never drops below 1 pixel.
                If resizeCorner = 0 OrElse resizeCorner = 3 Then
                    newLeft = Math.Min(current.X, newRight - 1)
                Else
                    newRight = Math.Max(current.X, newLeft + 1)
                End If
                If resizeCorner = 0 OrElse resizeCorner = 1 Then
                    newTop = Math.Min(current.Y, newBottom - 1)
                Else
                    newBottom = Math.Max(current.Y, newTop + 1)
                End If
                active.Bounds = Rectangle.FromLTRB(newLeft, newTop, newRight, newBottom)
            Case DragMode.Pan
                ' Panning moves by screen pixels, independent of zoom.
                offset.X += e.X - lastMouse.X
                offset.Y += e.Y - lastMouse.Y
                lastMouse = e.Location
            Case Else
                If wandEnabled Then
                    Cursor = Cursors.Cross
                    Return
                End If
                Dim corner = HitCorner(e.Location)
                ' Even corners (top-left, bottom-right) use the diagonal NW-SE cursor, odd ones
                ' NE-SW.
                Cursor = If(corner < 0, Cursors.Cross,
                    If(corner Mod 2 = 0, Cursors.SizeNWSE, Cursors.SizeNESW))
                Return
        End Select
        Changed()
    End Sub

    Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
        MyBase.OnMouseUp(e)
        ' Only releasing the button that started the gesture ends it: middle or right for pan,
        ' left for the others. Other releases are ignored.
        If mode = DragMode.None OrElse
                (mode = DragMode.Pan AndAlso
                    e.Button <> MouseButtons.Middle AndAlso
                    e.Button <> MouseButtons.Right) OrElse
                (Not mode = DragMode.Pan AndAlso
                    e.Button <> MouseButtons.Left) Then Return

        ' A move or resize that ends where it started adds no undo entry.
        If (mode = DragMode.Move OrElse mode = DragMode.Resize) AndAlso
                active.Bounds <> originalBounds Then
            SaveHistory(dragBefore, If(mode = DragMode.Move, "Move selection", "Resize selection"))
        End If
        If mode = DragMode.Draw AndAlso draft.Width > 0 AndAlso draft.Height > 0 Then
            ' The pre-drag snapshot is saved before the box is added, so Undo removes the new box
            ' and restores the previous active item.
            SaveHistory(dragBefore, "Draw selection")
            active = New IconSelection With {.Name = UniqueName($"icon_{nextNumber:000}"), .Bounds = draft}
            nextNumber += 1
            items.Add(active)
        End If
        ' Clearing the mode before Capture = False means OnMouseCaptureChanged sees no drag and
        ' does not cancel the finished gesture.
        dragBefore = Nothing
        mode = DragMode.None
        Capture = False
        Changed()
    End Sub

    Private Sub CancelDrag()
        ' Moves and resizes change active.Bounds live, so cancelling puts back the bounds saved at
        ' mouse down. Draws only touched draft, which is cleared below.
        If (mode = DragMode.Move OrElse mode = DragMode.Resize) AndAlso
                active IsNot Nothing Then active.Bounds = originalBounds
        mode = DragMode.None
        draft = Rectangle.Empty
        dragBefore = Nothing
        ' Mode is already None here, so the capture-changed handler this may trigger has nothing
        ' further to cancel.
        Capture = False
        Cursor = Cursors.Default
    End Sub

    Protected Overrides Sub OnMouseCaptureChanged(e As EventArgs)
        MyBase.OnMouseCaptureChanged(e)
        ' Losing capture outside OnMouseUp, for example when focus moves to another window,
        ' abandons the drag and restores the box.
        If Not Capture AndAlso mode <> DragMode.None Then
            CancelDrag()
            Changed()
        End If
    End Sub

    ''' <summary>Handles the keyboard shortcuts for the canvas.</summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        ' Escape also leaves background-pick mode, without going through the property setter.
        If keyData = Keys.Escape Then
            wandEnabled = False
            CancelDrag()
            Changed()
            Return True
        ElseIf keyData = Keys.Delete Then
            DeleteActive()
            Return True
        ElseIf keyData = (Keys.Control Or Keys.D) Then
            DuplicateActive()
            Return True
        ElseIf keyData = (Keys.Control Or Keys.Z) Then
            Undo()
            Return True
        End If
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    Protected Overrides Sub OnMouseWheel(e As MouseEventArgs)
        MyBase.OnMouseWheel(e)
        If sheet Is Nothing OrElse mode <> DragMode.None Then Return

        ' Each wheel notch of 120 scales by 1.2, limited to 0.01 to 32.
        Dim factor = CSng(Clamp(viewScale * Math.Pow(1.2, e.Delta / 120.0), 0.01, 32.0))
        ' Keeps the image pixel under the cursor fixed. At scale 1 with offset.X 100 and cursor X
        ' 400, one notch gives scale 1.2 and offset.X 400 - 300 x 1.2 = 40. Pixel 300 then still
        ' maps to 40 + 360 = 400.
        offset = New PointF(
            e.X - (e.X - offset.X) * factor / viewScale,
            e.Y - (e.Y - offset.Y) * factor / viewScale)
        viewScale = factor
        Changed()
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        If sheet Is Nothing Then
            TextRenderer.DrawText(e.Graphics, "Open an icon sheet to begin",
                                  Font, ClientRectangle, ThemeColors.TextSecondary,
                                  TextFormatFlags.HorizontalCenter Or
                                  TextFormatFlags.VerticalCenter)
            Return
        End If

        Dim imageArea = New RectangleF(offset.X, offset.Y,
                                       sheet.Width * viewScale,
                                       sheet.Height * viewScale)
        ' A checkerboard behind the image shows transparent pixels. Its cell size scales with DPI
        ' but is never under 8 pixels.
        Dim checkSize = Math.Max(8, CInt(10 * Me.ScreenDpi() / 96.0F))
        Using checker As New Bitmap(checkSize * 2, checkSize * 2)
            Using painter = Graphics.FromImage(checker),
                  brush As New SolidBrush(Color.FromArgb(231, 234, 237))
                painter.Clear(Color.FromArgb(248, 249, 250))
                painter.FillRectangle(brush, 0, 0, checkSize, checkSize)
                painter.FillRectangle(brush, checkSize, checkSize, checkSize, checkSize)
            End Using
            Using background As New TextureBrush(checker)
                ' Moving the texture origin to the image's corner makes the checker pattern pan
                ' with the image instead of staying fixed to the control.
                background.TranslateTransform(offset.X, offset.Y)
                e.Graphics.FillRectangle(background, imageArea)
            End Using
        End Using

        ' Nearest-neighbour sampling with half-pixel offset keeps zoomed pixels sharp and aligned
        ' with the selection edges that ScreenBox computes.
        e.Graphics.InterpolationMode = Drawing2D.InterpolationMode.NearestNeighbor
        e.Graphics.PixelOffsetMode = Drawing2D.PixelOffsetMode.Half
        ' The source rectangle is always the full sheet. This works for the processed preview too,
        ' because SetBackgroundPreview requires matching dimensions.
        e.Graphics.DrawImage(If(processedSheet, sheet), imageArea,
                             New RectangleF(0, 0, sheet.Width, sheet.Height),
                             GraphicsUnit.Pixel)

        For Each item In items
            DrawSelection(e.Graphics, item.Bounds, item Is active)
        Next
        ' The draft is drawn last and styled as active, so it appears above existing boxes.
        If mode = DragMode.Draw Then DrawSelection(e.Graphics, draft, True)

        If active IsNot Nothing Then
            Dim handleSize = 7 * Me.ScreenDpi() / 96.0F
            For Each handle As PointF In Corners(active.Bounds)
                Using brush As New SolidBrush(ThemeColors.Accent)
                    e.Graphics.FillRectangle(brush,
                        handle.X - handleSize / 2,
                        handle.Y - handleSize / 2,
                        handleSize, handleSize)
                End Using
            Next
        End If
    End Sub

    Private Sub DrawSelection(graphics As Graphics, bounds As Rectangle, isActive As Boolean)
        ' Skips the empty draft drawn right after mouse down, before any movement.
        If bounds.Width < 1 OrElse bounds.Height < 1 Then Return
        Dim box = ScreenBox(bounds)
        ' The active box gets a stronger fill (alpha 40 against 12) and a 2-pixel accent border.
        ' Border widths scale with DPI.
        Using fill As New SolidBrush(Color.FromArgb(If(isActive, 40, 12), ThemeColors.Accent)),
              edge As New Pen(If(isActive, ThemeColors.Accent, ThemeColors.TextSecondary),
                              (If(isActive, 2, 1) * Me.ScreenDpi() / 96.0F))
            graphics.FillRectangle(fill, box)
            graphics.DrawRectangle(edge, box.X, box.Y, box.Width, box.Height)
        End Using
    End Sub

#End Region

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            ' ClearHistory disposes previews held only in history first. The displayed sheet and
            ' preview are then disposed directly.
            ClearHistory()
            sheet?.Dispose()
            processedSheet?.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub
End Class
