' Main editing window for cutting icons out of an image sheet. The constructor builds a layout
' with a header, two rows of action buttons, a canvas with a side panel of named selections, and a
' status line. Buttons, shortcuts and canvas events all route into a SheetCanvas, which owns the
' image, the selections and the undo history. The form itself tracks the current document paths, a
' dirty flag and the last background-removal settings, and those settings are written into and
' read back from project metadata. Long image jobs run through Task.Run while the form is
' disabled, and every continuation checks IsDisposed before touching the window again.
Imports System.IO
Imports System.Runtime.InteropServices

Public Class MainForm
    Inherits Form

    ''' <summary>
    ''' Shared by the supporter checks, the account dialog and the once-a-minute clock checkpoint.
    ''' Its GetStatus().IsSupporter value drives both feature gating and the account button caption.
    ''' </summary>
    Private ReadOnly accountService As New VelbedorAccountService(Nothing)
    Private accountButton As VelbedorButton
    ''' <summary>
    ''' 60000 ms means one tick per minute. The Tick handler is attached in InitializeAccount, and
    ''' the timer is stopped and disposed when the form closes.
    ''' </summary>
    Private ReadOnly accountTimer As New Timer() With {.Interval = 60000}
    ''' <summary>
    ''' Blocks a second update check from starting while an earlier one is still awaiting the
    ''' network; cleared in CheckUpdates' Finally block.
    ''' </summary>
    Private updateCheckRunning As Boolean

    Private ReadOnly canvas As New SheetCanvas() With {.Dock = DockStyle.Fill}
    Private ReadOnly status As New Label()
    Private ReadOnly sheetName As New Label()
    Private ReadOnly selectionInfo As New Label()
    Private ReadOnly zoomInfo As New Label()
    Private ReadOnly selectionList As New ListBox()
    ''' <summary>
    ''' Holds each selection's Name as it was at the last list rebuild, matched to
    ''' selectionList.Items by index. The list holds the selection objects themselves, so a rename
    ''' keeps the same object, and UpdateStatus compares these strings to notice that the displayed
    ''' text is stale.
    ''' </summary>
    Private ReadOnly displayedSelectionNames As New List(Of String)
    Private ReadOnly nameEditor As New TextBox()
    ''' <summary>
    ''' True while UpdateStatus is writing to selectionList. It stops the list's
    ''' SelectedIndexChanged handler from sending the programmatic selection back into the canvas.
    ''' </summary>
    Private syncing As Boolean
    ''' <summary>
    ''' Set only after a successful save or project open. While it is Nothing, the next plain save
    ''' asks for a file name, and RefreshTitle falls back to the sheet name.
    ''' </summary>
    Private currentProjectPath As String
    ''' <summary>
    ''' Path of the image file when the document came from Open sheet; Nothing after opening a
    ''' project. Passed to the exporter together with the project path.
    ''' </summary>
    Private currentSourcePath As String
    ''' <summary>
    ''' Set whenever the canvas raises DocumentEdited, and cleared after a sheet load, project open
    ''' or successful save. ConfirmDiscard reads it.
    ''' </summary>
    Private documentDirty As Boolean
    Private previewButton As VelbedorButton
    Private exportButton As VelbedorButton
    Private saveButton As VelbedorButton
    Private saveAsButton As VelbedorButton
    Private undoButton As VelbedorButton
    Private wandButton As VelbedorButton
    Private labelsButton As VelbedorButton
    ''' <summary>
    ''' Defaults for background removal: tolerance 32, detail protection and edge smoothing on,
    ''' all-matching off, automatic colour on, black key colour. They seed the Background… dialog,
    ''' the wand uses the tolerance, protect and smooth values, and all six are saved into project
    ''' metadata.
    ''' </summary>
    Private backgroundTolerance As Integer = 32
    Private backgroundProtect As Boolean = True
    Private backgroundSmooth As Boolean = True
    Private backgroundAll As Boolean
    Private backgroundAuto As Boolean = True
    Private backgroundColor As Color = Color.Black
    ''' <summary>
    ''' Holds the Rename, Duplicate and Delete buttons. UpdateStatus enables them only while the
    ''' canvas has an active selection.
    ''' </summary>
    Private ReadOnly selectionActions As New List(Of Button)

    ''' <summary>
    ''' Returns True right away when the feature is allowed for the current account status.
    ''' Otherwise it explains what the free tier includes, opens the account dialog, and then checks
    ''' again, so connecting an account inside that dialog lets the same click carry on. The last
    ''' line of the message depends on whether entitlement checking is configured.
    ''' </summary>
    Private Function RequireSupporter(feature As IconFeature, featureName As String) As Boolean
        If IconFeatureAccess.Allowed(feature, accountService.GetStatus().IsSupporter) Then Return True
        MessageBox.Show(Me, featureName & " is included with Icon Extractor Supporter." & vbCrLf & vbCrLf &
                        "Free includes manual selection, background removal, the wand, Undo, project saving, and individual PNG saving through Preview crop." & vbCrLf & vbCrLf &
                        If(SupporterEntitlementVerifier.IsConfigured, "Connect your Velbedor account to check Icon Extractor support.", "Account activation is awaiting website setup."),
                        "Icon Extractor Supporter", MessageBoxButtons.OK, MessageBoxIcon.Information)
        ShowAccount(Me, EventArgs.Empty)
        Return IconFeatureAccess.Allowed(feature, accountService.GetStatus().IsSupporter)
    End Function

    ''' <summary>
    ''' Shows the account dialog modally, then refreshes the caption, because the supporter status
    ''' may have changed while the dialog was open.
    ''' </summary>
    Private Sub ShowAccount(sender As Object, e As EventArgs)
        Using account As New VelbedorAccountForm(accountService)
            account.ShowDialog(Me)
        End Using
        RefreshAccountCaption()
    End Sub

    Private Sub RefreshAccountCaption()
        accountButton.Text = If(accountService.GetStatus().IsSupporter, "Supporter · Account", "Free · Account")
    End Sub

    ''' <summary>
    ''' Sets the caption once, then on every tick records a clock checkpoint and refreshes the
    ''' caption. IO, access and cryptography errors from the checkpoint are swallowed, so one failed
    ''' write neither stops the timer nor skips the caption refresh.
    ''' </summary>
    Private Sub InitializeAccount()
        RefreshAccountCaption()
        AddHandler accountTimer.Tick, Sub()
                                          Try
                                              accountService.CheckpointClock()
                                          Catch ex As Exception When TypeOf ex Is IOException OrElse
                                                                     TypeOf ex Is UnauthorizedAccessException OrElse
                                                                     TypeOf ex Is Security.Cryptography.CryptographicException
                                          End Try
                                          RefreshAccountCaption()
                                      End Sub
        accountTimer.Start()
        ' Stops and disposes the timer when the form closes, so no Tick handler runs against a
        ' closed window.
        AddHandler FormClosed, Sub()
                                   accountTimer.Stop()
                                   accountTimer.Dispose()
                               End Sub
    End Sub

    ''' <summary>
    ''' Layout is suspended while the whole control tree is built, then resumed with a forced layout
    ''' pass. The root grid stacks the header (100), the file actions (84), the tools (84), the body
    ''' that takes the remaining height, and the status line (34), inside 18 pixels of padding.
    ''' </summary>
    Public Sub New()
        SuspendLayout()
        AutoScaleDimensions = New SizeF(96.0!, 96.0!)
        AutoScaleMode = AutoScaleMode.Dpi
        Text = "TalleVik"
        ' Takes the window icon from the running executable's associated icon rather than from a
        ' separate resource.
        Icon = Icon.ExtractAssociatedIcon(Application.ExecutablePath)
        Font = New Font("Segoe UI", 10.0!)
        ClientSize = New Size(1180, 800)
        MinimumSize = New Size(900, 620)
        StartPosition = FormStartPosition.CenterScreen
        BackColor = ThemeColors.WindowBackground
        ForeColor = ThemeColors.TextPrimary

        Dim root As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 5, .Padding = New Padding(18)}
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 100.0!))
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 84.0!))
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 84.0!))
        root.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0!))
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 34.0!))
        Controls.Add(root)

        Dim header As New VelbedorHeaderPanel With {
            .Dock = DockStyle.Fill,
            .BackColor = ThemeColors.PanelBackground,
            .Margin = New Padding(0, 0, 0, 8)
        }
        root.Controls.Add(header, 0, 0)

        Dim actions As New FlowLayoutPanel With {
            .Dock = DockStyle.Fill,
            .WrapContents = False,
            .BackColor = ThemeColors.PanelBackground,
            .Padding = New Padding(10, 7, 10, 7),
            .Margin = New Padding(0, 0, 0, 12)
        }
        ' These buttons are kept in fields because UpdateStatus enables and disables them. The
        ' Open buttons and the tool buttons need no later access, so they are created inline.
        saveButton = MakeButton("Save project", Sub() SaveProjectFile(False))
        saveAsButton = MakeButton("Save as…", Sub() SaveProjectFile(True))
        previewButton = MakeButton("Preview crop", AddressOf PreviewCrop)
        exportButton = MakeButton("Export icons…", AddressOf ExportPngs)
        ' Each of these six buttons is resized to 120×38, replacing the width MakeButton chose
        ' from its caption.
        For Each buttonItem In {MakeButton("Open sheet…", AddressOf OpenSheet),
                               MakeButton("Open project…", AddressOf OpenProjectFile),
                               saveButton,
                               saveAsButton,
                               previewButton,
                               exportButton}
            buttonItem.Size = New Size(120, 38)
            actions.Controls.Add(buttonItem)
        Next
        ' The starting caption is replaced by RefreshAccountCaption in InitializeAccount. The 155
        ' width leaves room for the longer supporter caption.
        accountButton = MakeButton("Free · Account", AddressOf ShowAccount)
        accountButton.Width = 155
        actions.Controls.Add(accountButton)
        actions.Controls.Add(MakeButton("Updates…", AddressOf CheckUpdates))
        ' With WrapContents off, AutoScroll lets the row scroll sideways when the window is
        ' narrower than the buttons, instead of wrapping them onto a hidden line.
        actions.AutoScroll = True
        root.Controls.Add(actions, 0, 1)

        Dim tools As New FlowLayoutPanel With {
            .Dock = DockStyle.Fill,
            .WrapContents = False,
            .BackColor = ThemeColors.PanelBackground,
            .Padding = New Padding(10, 7, 10, 7),
            .Margin = New Padding(0, 0, 0, 12)
        }
        tools.Controls.Add(MakeButton("Fit to view", Sub() canvas.FitImage()))
        tools.Controls.Add(MakeButton("100%", Sub() canvas.ActualSize()))
        tools.Controls.Add(MakeButton("Auto-select", AddressOf AutoSelectIcons))
        tools.Controls.Add(MakeButton("Grid…", AddressOf SelectGrid))
        tools.Controls.Add(MakeButton("Background…", AddressOf ChangeBackground))
        ' Toggles wand mode on the canvas and rewrites the status hint to match. UpdateStatus sets
        ' the button's "Wand: ON" text and accent colour from the same flag.
        wandButton = MakeButton("Wand", Sub()
                                            canvas.BackgroundWandMode = Not canvas.BackgroundWandMode
                                            status.Text = If(canvas.BackgroundWandMode,
                                                "Background wand: click a connected background area to remove it. Background… sets tolerance; Esc returns to selections.",
                                                "Selection tool active.")
                                        End Sub)
        tools.Controls.Add(wandButton)
        undoButton = MakeButton("Undo", Sub() canvas.Undo())
        tools.Controls.Add(undoButton)
        tools.Controls.Add(MakeButton("Deselect", Sub() canvas.ClearSelection()))
        labelsButton = MakeButton("Read labels…", AddressOf ReadLabels)
        labelsButton.Width = 120
        tools.Controls.Add(labelsButton)
        tools.AutoScroll = True
        root.Controls.Add(tools, 0, 2)

        ' The body splits into the canvas, which takes all remaining width, and a fixed 290-pixel
        ' side panel.
        Dim body As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = 1, .Margin = Padding.Empty}
        body.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0!))
        body.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 290.0!))

        ' The frame's one-pixel padding, painted in the border colour, draws a thin outline around
        ' the canvas.
        Dim canvasFrame As New Panel With {.Dock = DockStyle.Fill, .BackColor = ThemeColors.Border, .Padding = New Padding(1), .Margin = New Padding(0, 0, 14, 0)}
        canvas.BackColor = ThemeColors.WindowBackground
        canvas.ForeColor = ThemeColors.TextSecondary
        canvasFrame.Controls.Add(canvas)
        body.Controls.Add(canvasFrame, 0, 0)

        ' Nine side rows: the two captions, the sheet name, the selection list (which takes the
        ' spare height), the rename row, the duplicate/delete row, the selection geometry, the
        ' zoom readout and a help label.
        Dim side As New TableLayoutPanel With {.Dock = DockStyle.Fill, .BackColor = ThemeColors.CardBackground, .ColumnCount = 1, .RowCount = 9, .Padding = New Padding(12), .Margin = Padding.Empty}
        side.RowStyles.Add(New RowStyle(SizeType.Absolute, 26.0!))
        side.RowStyles.Add(New RowStyle(SizeType.Absolute, 34.0!))
        side.RowStyles.Add(New RowStyle(SizeType.Absolute, 26.0!))
        side.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0!))
        side.RowStyles.Add(New RowStyle(SizeType.Absolute, 44.0!))
        side.RowStyles.Add(New RowStyle(SizeType.Absolute, 44.0!))
        side.RowStyles.Add(New RowStyle(SizeType.Absolute, 56.0!))
        side.RowStyles.Add(New RowStyle(SizeType.Absolute, 26.0!))
        side.RowStyles.Add(New RowStyle(SizeType.Absolute, 54.0!))

        side.Controls.Add(Caption("SOURCE SHEET"), 0, 0)
        sheetName.Text = "No sheet loaded"
        sheetName.Dock = DockStyle.Fill
        sheetName.AutoEllipsis = True
        side.Controls.Add(sheetName, 0, 1)
        side.Controls.Add(Caption("ICON SELECTIONS"), 0, 2)
        selectionList.Dock = DockStyle.Fill
        selectionList.BackColor = ThemeColors.InputBackground
        selectionList.ForeColor = ThemeColors.TextPrimary
        selectionList.BorderStyle = BorderStyle.FixedSingle
        selectionList.IntegralHeight = False
        ' Ignored while syncing. Otherwise the user's pick becomes the canvas's active selection;
        ' TryCast gives Nothing when the list has no selected item.
        AddHandler selectionList.SelectedIndexChanged, Sub()
                                                           If syncing Then Return
                                                           canvas.SelectItem(TryCast(selectionList.SelectedItem, IconSelection))
                                                       End Sub
        ' Delete removes and Ctrl+D duplicates the active selection. SuppressKeyPress keeps the
        ' ListBox from also treating the key as a type-ahead character.
        AddHandler selectionList.KeyDown, Sub(sender, e)
                                              If e.KeyCode = Keys.Delete Then
                                                  canvas.DeleteActive()
                                                  e.SuppressKeyPress = True
                                              ElseIf e.Control AndAlso e.KeyCode = Keys.D Then
                                                  canvas.DuplicateActive()
                                                  e.SuppressKeyPress = True
                                              End If
                                          End Sub
        side.Controls.Add(selectionList, 0, 3)
        Dim nameRow As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = 1, .Margin = Padding.Empty}
        nameRow.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0!))
        nameRow.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 88.0!))
        ' Anchored left and right with no docking, so the text box keeps its natural height and
        ' stays vertically centred in its table cell. MaxLength caps typed names at 100
        ' characters.
        nameEditor.Dock = DockStyle.None
        nameEditor.Anchor = AnchorStyles.Left Or AnchorStyles.Right
        nameEditor.Margin = New Padding(0)
        nameEditor.BackColor = ThemeColors.InputBackground
        nameEditor.ForeColor = ThemeColors.TextPrimary
        nameEditor.BorderStyle = BorderStyle.FixedSingle
        nameEditor.AccessibleName = "Selection filename"
        nameEditor.MaxLength = 100
        ' Enter commits the typed name. Suppressing the key press keeps the single-line text box
        ' from also handling Enter.
        AddHandler nameEditor.KeyDown, Sub(sender, e)
                                           If e.KeyCode = Keys.Enter Then
                                               CommitName()
                                               e.SuppressKeyPress = True
                                           End If
                                       End Sub
        nameRow.Controls.Add(nameEditor, 0, 0)
        ' Sized to the text box's preferred height so the two line up. Unlike the toolbar buttons,
        ' it has no minimum size and no padding.
        Dim renameButton As VelbedorButton = MakeButton("Rename", Sub() CommitName())
        renameButton.AutoSize = False
        renameButton.MinimumSize = Size.Empty
        renameButton.Dock = DockStyle.None
        renameButton.Anchor = AnchorStyles.Left Or AnchorStyles.Right
        renameButton.Height = nameEditor.PreferredHeight
        renameButton.Padding = Padding.Empty
        renameButton.Margin = New Padding(8, 0, 0, 0)
        ' Re-matches the button's height to the text box each time the row lays out, for example
        ' after DPI scaling changes the text box height.
        AddHandler nameRow.Layout, Sub()
                                       If renameButton.Height <> nameEditor.Height Then
                                           renameButton.Height = nameEditor.Height
                                       End If
                                   End Sub
        selectionActions.Add(renameButton)
        nameRow.Controls.Add(renameButton, 1, 0)
        side.Controls.Add(nameRow, 0, 4)
        Dim selectionButtonsPanel As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = 1, .Margin = Padding.Empty}
        selectionButtonsPanel.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50.0!))
        selectionButtonsPanel.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50.0!))
        Dim duplicateButton As VelbedorButton = MakeButton("Duplicate", Sub() canvas.DuplicateActive())
        Dim deleteButton As VelbedorButton = MakeButton("Delete", Sub() canvas.DeleteActive())
        selectionActions.AddRange({duplicateButton, deleteButton})
        For Each buttonItem In {duplicateButton, deleteButton}
            buttonItem.AutoSize = False
            buttonItem.MinimumSize = Size.Empty
            buttonItem.Dock = DockStyle.Fill
            buttonItem.Margin = New Padding(0, 0, 5, 5)
            buttonItem.Padding = Padding.Empty
        Next
        selectionButtonsPanel.Controls.Add(duplicateButton, 0, 0)
        selectionButtonsPanel.Controls.Add(deleteButton, 1, 0)
        side.Controls.Add(selectionButtonsPanel, 0, 5)
        selectionInfo.Dock = DockStyle.Fill
        side.Controls.Add(selectionInfo, 0, 6)
        zoomInfo.Dock = DockStyle.Fill
        zoomInfo.ForeColor = ThemeColors.Accent
        side.Controls.Add(zoomInfo, 0, 7)
        side.Controls.Add(New Label() With {.Text = "Drag: draw / move • Corners: resize" & vbCrLf &
                                                   "Ctrl+drag: draw over an icon" & vbCrLf &
                                                   "Right drag: pan • Wheel: zoom",
                                           .Dock = DockStyle.Fill, .Font = New Font("Segoe UI", 8.0!),
                                           .ForeColor = ThemeColors.TextSecondary}, 0, 8)
        body.Controls.Add(side, 1, 0)
        root.Controls.Add(body, 0, 3)

        status.Dock = DockStyle.Fill
        status.TextAlign = ContentAlignment.MiddleLeft
        status.ForeColor = ThemeColors.TextSecondary
        root.Controls.Add(status, 0, 4)

        ' Edits reported by the canvas mark the document dirty and add the asterisk to the title.
        ' View changes rerun UpdateStatus, and wand clicks arrive as a Point in sheet coordinates
        ' for UseBackgroundWand.
        AddHandler canvas.DocumentEdited, Sub()
                                              documentDirty = True
                                              RefreshTitle()
                                          End Sub
        AddHandler selectionList.DoubleClick, AddressOf PreviewCrop
        AddHandler canvas.BackgroundPointPicked, AddressOf UseBackgroundWand
        AddHandler canvas.ViewChanged, AddressOf UpdateStatus
        ' Runs once before any sheet exists, so the save, export, preview, wand and selection
        ' buttons start disabled and the status shows the ready prompt.
        UpdateStatus(Me, EventArgs.Empty)
        ResumeLayout(True)
        ' Must run after accountButton is assigned above, because it writes that button's caption.
        InitializeAccount()
    End Sub

    ''' <summary>
    ''' Builds the small accent-coloured heading labels used in the side panel.
    ''' </summary>
    Private Shared Function Caption(text As String) As Label
        Return New Label With {.Text = text, .Dock = DockStyle.Fill, .ForeColor = ThemeColors.Accent, .Font = New Font("Segoe UI Semibold", 9.0!)}
    End Function

    ''' <summary>
    ''' Picks the width from the caption: "100%" gets 64, "Undo" 75, "Deselect" 85, "Background…"
    ''' 110, and anything else 100, all at height 38. Callers may override the size afterwards. The
    ''' handler is attached to Click, so any EventHandler-shaped lambda or method works.
    ''' </summary>
    Private Shared Function MakeButton(text As String, handler As EventHandler) As VelbedorButton
        Dim button As New VelbedorButton With {.Text = text, .AutoSize = False}
        button.Size = New Size(If(text = "100%", 64, If(text = "Undo", 75, If(text = "Deselect", 85, If(text = "Background…", 110, 100)))), 38)
        button.MinimumSize = New Size(60, 36)
        button.Padding = New Padding(12, 0, 12, 0)
        button.Margin = New Padding(0, 0, 6, 0)
        button.CornerRadius = 9
        button.BorderColor = ThemeColors.Accent
        button.BackColor = ThemeColors.ButtonBackground
        button.ForeColor = ThemeColors.TextPrimary
        button.Font = New Font("Segoe UI Semibold", 10.0!)
        AddHandler button.Click, handler
        Return button
    End Function

    ''' <summary>
    ''' Runs before the focused control sees the key, so Ctrl+S and Ctrl+Shift+S save from anywhere.
    ''' Each branch compares the full key combination, so Ctrl+Shift+S does not match the Ctrl+S
    ''' test. Ctrl+Z is left to the name text box while it has focus. Escape is consumed only in
    ''' wand mode; otherwise it passes on. Returning True marks the key as handled.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        If keyData = (Keys.Control Or Keys.S) Then
            SaveProjectFile(False)
            Return True
        ElseIf keyData = (Keys.Control Or Keys.Shift Or Keys.S) Then
            SaveProjectFile(True)
            Return True
        ElseIf keyData = (Keys.Control Or Keys.Z) AndAlso Not nameEditor.Focused Then
            canvas.Undo()
            Return True
        ElseIf keyData = Keys.Escape AndAlso canvas.BackgroundWandMode Then
            canvas.BackgroundWandMode = False
            Return True
        End If
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    ''' <summary>
    ''' The supporter check runs first, and OrElse short-circuits, so a pending name is committed
    ''' only when the feature is allowed. A failed rename also stops the grid.
    ''' </summary>
    Private Sub SelectGrid(sender As Object, e As EventArgs)
        If Not RequireSupporter(IconFeature.GridSelection, "Grid selection") OrElse Not CommitPendingName() Then Return
        ' CopySheet gives a bitmap owned by this Using block, or Nothing when no sheet is loaded.
        ' The grid dialog is told whether selections already exist, and ApplyDetected returns how
        ' many boxes it added under the "Grid selection" undo label.
        Using sheet As Bitmap = canvas.CopySheet()
            If sheet Is Nothing Then
                MessageBox.Show(Me, "Open an icon sheet first.", "Grid selection")
                Return
            End If
            Using form As New GridSelectionForm(sheet, canvas.Selections.Count > 0)
                If form.ShowDialog(Me) <> DialogResult.OK Then Return
                Dim count = canvas.ApplyDetected(form.Rectangles, form.ReplaceSelections, "Grid selection")
                status.Text = $"Grid added {count} selections. Adjust individual boxes or delete empty cells as needed. Ctrl+Z undoes the grid."
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' The file is chosen before ConfirmDiscard runs, so cancelling the file dialog never triggers
    ''' a save prompt.
    ''' </summary>
    Private Sub OpenSheet(sender As Object, e As EventArgs)
        Using dialog As New OpenFileDialog() With {.Title = "Open icon sheet", .Filter = "Image sheets|*.png;*.jpg;*.jpeg;*.bmp|All files|*.*"}
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
            If Not ConfirmDiscard() Then Return
            Try
                ' Document state changes only after LoadSheet succeeds, so a failed load leaves
                ' the previous paths, dirty flag and name intact. Clearing the project path makes
                ' the next save ask for a new file.
                canvas.LoadSheet(dialog.FileName)
                currentProjectPath = Nothing
                currentSourcePath = dialog.FileName
                documentDirty = False
                sheetName.Text = Path.GetFileName(dialog.FileName)
                UpdateStatus(Me, EventArgs.Empty)
                RefreshTitle()
            Catch ex As Exception When TypeOf ex Is ArgumentException OrElse
                                         TypeOf ex Is IO.InvalidDataException OrElse
                                         TypeOf ex Is IOException OrElse
                                         TypeOf ex Is OutOfMemoryException OrElse
                                         TypeOf ex Is UnauthorizedAccessException OrElse
                                         TypeOf ex Is ExternalException
                ' Only the listed image-loading failures are reported here; any other exception
                ' type propagates.
                MessageBox.Show(Me, "The image could not be opened. " & ex.Message, "Open sheet", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Rebuilds the list only when its count differs from the canvas or some position holds a
    ''' different object or a changed name. For example, with 5 selections and the third renamed,
    ''' the counts match but the name check at index 2 triggers a rebuild. Otherwise the items stay
    ''' untouched and only the selection and buttons refresh. All list changes run with syncing set,
    ''' so they do not feed back into the canvas.
    ''' </summary>
    Private Sub UpdateStatus(sender As Object, e As EventArgs)
        syncing = True
        Try
            Dim rebuildList = selectionList.Items.Count <> canvas.Selections.Count
            If Not rebuildList Then
                ' The length check runs before displayedSelectionNames is indexed, so a shorter
                ' snapshot forces a rebuild instead of an out-of-range read.
                For index = 0 To selectionList.Items.Count - 1
                    If selectionList.Items(index) IsNot canvas.Selections(index) OrElse
                       index >= displayedSelectionNames.Count OrElse
                       displayedSelectionNames(index) <> canvas.Selections(index).Name Then rebuildList = True
                Next
            End If
            ' The scroll position is saved before clearing and restored afterwards, clamped to the
            ' new size. For example, a top index of 12 with 8 items left becomes 7.
            Dim previousTop = selectionList.TopIndex
            If rebuildList Then
                selectionList.Items.Clear()
                displayedSelectionNames.Clear()
                For Each item In canvas.Selections
                    selectionList.Items.Add(item)
                    displayedSelectionNames.Add(item.Name)
                Next
            End If
            ' Captured before the list selection is overwritten. The editor text is replaced only
            ' when the active selection changed or the editor is not focused, so a view refresh
            ' does not wipe out a name the user is still typing.
            Dim previouslySelected = TryCast(selectionList.SelectedItem, IconSelection)
            selectionList.SelectedItem = canvas.ActiveSelection
            If rebuildList AndAlso selectionList.Items.Count > 0 Then
                selectionList.TopIndex = Math.Min(previousTop, selectionList.Items.Count - 1)
            End If
            If previouslySelected IsNot canvas.ActiveSelection OrElse Not nameEditor.Focused Then
                nameEditor.Text = If(canvas.ActiveSelection Is Nothing, "", canvas.ActiveSelection.Name)
            End If
            nameEditor.Enabled = canvas.ActiveSelection IsNot Nothing
            For Each actionButton In selectionActions
                actionButton.Enabled = canvas.ActiveSelection IsNot Nothing
            Next
            selectionList.Invalidate()
        Finally
            syncing = False
        End Try
        ' These updates sit outside the syncing block because they do not touch the list. Save and
        ' the wand need a sheet, export and label reading need at least one selection, and preview
        ' needs an active one.
        labelsButton.Enabled = canvas.Selections.Count > 0
        previewButton.Enabled = canvas.ActiveSelection IsNot Nothing
        exportButton.Enabled = canvas.Selections.Count > 0
        saveButton.Enabled = canvas.HasSheet
        saveAsButton.Enabled = canvas.HasSheet
        undoButton.Enabled = canvas.CanUndo
        undoButton.AccessibleDescription = "Undo " & canvas.UndoDescription
        wandButton.Enabled = canvas.HasSheet
        wandButton.Text = If(canvas.BackgroundWandMode, "Wand: ON", "Wand")
        wandButton.BackColor = If(canvas.BackgroundWandMode, ThemeColors.AccentDark, ThemeColors.ButtonBackground)
        ' canvas.Selection is a rectangle in source pixels; when it is empty, a drawing hint is
        ' shown instead of its position and size.
        Dim selected = canvas.Selection
        selectionInfo.Text = If(selected.IsEmpty, "No selection" & vbCrLf & "Drag around an icon to begin.",
                               $"X {selected.X}    Y {selected.Y}" & vbCrLf & $"{selected.Width} × {selected.Height} pixels")
        ' The P0 format shows the factor as a whole percentage in the current culture's style, so
        ' 1.5 is shown as roughly 150 %.
        zoomInfo.Text = $"VIEW ZOOM   {canvas.ZoomFactor:P0}"
        ' Detects "no sheet" by matching the placeholder text set in the constructor, so changing
        ' that placeholder also changes this test.
        status.Text = If(sheetName.Text = "No sheet loaded",
                         "Ready — open an icon sheet to begin.",
                         $"{canvas.Selections.Count} selections • Source pixels • Esc cancels a drag • Delete removes • Ctrl+D duplicates")
    End Sub

    ''' <summary>
    ''' RenameActive returns an empty string on success or a message explaining the rejection. On
    ''' success the editor is reloaded with the name as the canvas stored it, and the list is
    ''' redrawn to show the new text.
    ''' </summary>
    Private Sub CommitName()
        Dim problem = canvas.RenameActive(nameEditor.Text)
        If problem <> "" Then
            MessageBox.Show(Me, problem, "Selection name", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Else
            nameEditor.Text = canvas.ActiveSelection.Name
            selectionList.Refresh()
        End If
    End Sub

    ''' <summary>
    ''' Prefers the project file name, then the sheet label when a sheet is loaded, and otherwise no
    ''' document name.
    ''' </summary>
    Private Sub RefreshTitle()
        Dim documentName = If(currentProjectPath IsNot Nothing, Path.GetFileName(currentProjectPath), If(canvas.HasSheet, sheetName.Text, ""))
        ' Example: an unsaved change to icons.mohaveicons gives "TalleVik — icons.mohaveicons
        ' *"; with no sheet loaded the title is just "TalleVik".
        Text = "TalleVik" & If(documentName = "", "", " — " & documentName) & If(documentDirty, " *", "")
    End Sub

    ''' <summary>
    ''' Returns True when there is no active selection or the editor already matches its name.
    ''' Otherwise it tries the rename and returns False after showing the problem, and callers use
    ''' that False to abort save, preview, export, grid and label reading.
    ''' </summary>
    Private Function CommitPendingName() As Boolean
        If canvas.ActiveSelection Is Nothing OrElse nameEditor.Text = canvas.ActiveSelection.Name Then Return True
        Dim problem = canvas.RenameActive(nameEditor.Text)
        If problem = "" Then Return True
        MessageBox.Show(Me, problem, "Selection name", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Return False
    End Function

    ''' <summary>
    ''' A typed but uncommitted name counts as an unsaved change. Yes returns whatever
    ''' SaveProjectFile returns, so cancelling the save dialog or a failed save also cancels the
    ''' discard. No returns True without saving.
    ''' </summary>
    Private Function ConfirmDiscard() As Boolean
        Dim hasPendingName = canvas.ActiveSelection IsNot Nothing AndAlso nameEditor.Text <> canvas.ActiveSelection.Name
        If Not documentDirty AndAlso Not hasPendingName Then Return True
        Dim answer = MessageBox.Show(Me, "Save changes to this Icon Extractor project?" & vbCrLf &
                                         "Yes: save • No: discard • Cancel: keep working",
                                         "Unsaved changes",
                                         MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question)
        If answer = DialogResult.Cancel Then Return False
        Return If(answer = DialogResult.Yes, SaveProjectFile(False), True)
    End Function

    ''' <summary>
    ''' The form is disabled only while a background image job runs, so closing is refused in that
    ''' state rather than disposing the window under a running task. Otherwise the unsaved-changes
    ''' prompt can cancel the close. The base call still raises FormClosing for other listeners.
    ''' </summary>
    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        If Not Enabled Then
            e.Cancel = True
            status.Text = "Please wait for the current image operation to finish."
        ElseIf Not ConfirmDiscard() Then
            e.Cancel = True
        End If
        MyBase.OnFormClosing(e)
    End Sub

    ''' <summary>
    ''' Returns True only after the project file is written. A plain save reuses currentProjectPath,
    ''' while Save as, or having no path yet, opens the dialog first.
    ''' </summary>
    Private Function SaveProjectFile(saveAs As Boolean) As Boolean
        If Not canvas.HasSheet OrElse Not CommitPendingName() Then Return False
        Dim projectPath As String = currentProjectPath
        If saveAs OrElse projectPath Is Nothing Then
            ' DefaultExt together with AddExtension appends the project extension when the typed
            ' name lacks it, and OverwritePrompt asks before an existing file is replaced.
            Using save As New SaveFileDialog() With {.Filter = "Velbedor icon project|*.mohaveicons", .DefaultExt = "mohaveicons", .AddExtension = True, .OverwritePrompt = True}
                save.FileName = If(projectPath Is Nothing, "Icon collection.mohaveicons", Path.GetFileName(projectPath))
                If save.ShowDialog(Me) <> DialogResult.OK Then Return False
                projectPath = save.FileName
            End Using
        End If
        UseWaitCursor = True
        Try
            ' The project is built from the canvas state and the sheet label, and the six
            ' background settings are copied into its metadata so reopening restores them. The
            ' Using block disposes it after writing.
            Using project = canvas.CreateProject(sheetName.Text)
                project.Metadata.Tolerance = backgroundTolerance
                project.Metadata.AllMatching = backgroundAll
                project.Metadata.AutoColor = backgroundAuto
                project.Metadata.ColorArgb = backgroundColor.ToArgb()
                project.Metadata.ProtectDetails = backgroundProtect
                project.Metadata.SmoothEdges = backgroundSmooth
                project.Save(projectPath)
            End Using
            ' Path and dirty state change only after Save returns, so a failed save keeps the
            ' previous path and the asterisk.
            currentProjectPath = projectPath
            documentDirty = False
            RefreshTitle()
            status.Text = "Project saved, including original image, current background edits, and all named selections."
            Return True
        Catch ex As Exception When TypeOf ex Is IO.InvalidDataException OrElse
                                     TypeOf ex Is IOException OrElse
                                     TypeOf ex Is UnauthorizedAccessException OrElse
                                     TypeOf ex Is ArgumentException OrElse
                                     TypeOf ex Is ExternalException OrElse
                                     TypeOf ex Is OutOfMemoryException
            MessageBox.Show(Me, "Project could not be saved. " & ex.Message, "Save project", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        Finally
            UseWaitCursor = False
        End Try
    End Function

    Private Sub OpenProjectFile(sender As Object, e As EventArgs)
        Using open As New OpenFileDialog() With {.Filter = "Velbedor icon project|*.mohaveicons", .Title = "Open Icon Extractor project"}
            ' The file is chosen first. OrElse then skips ConfirmDiscard when the dialog was
            ' cancelled, and a Cancel in ConfirmDiscard stops before anything is loaded.
            If open.ShowDialog(Me) <> DialogResult.OK OrElse Not ConfirmDiscard() Then Return
            UseWaitCursor = True
            Try
                ' The canvas is restored and the background fields are read back inside the Using
                ' block, so the next Background… dialog and wand click use the settings that were
                ' saved.
                Using project = ExtractorProject.Load(open.FileName)
                    canvas.RestoreProject(project)
                    sheetName.Text = project.Metadata.SourceName
                    backgroundTolerance = project.Metadata.Tolerance
                    backgroundAll = project.Metadata.AllMatching
                    backgroundAuto = project.Metadata.AutoColor
                    backgroundColor = Color.FromArgb(project.Metadata.ColorArgb)
                    backgroundProtect = project.Metadata.ProtectDetails
                    backgroundSmooth = project.Metadata.SmoothEdges
                End Using
                currentProjectPath = open.FileName
                ' The source path is cleared because the image now comes from inside the project
                ' file rather than from a separate file on disk.
                currentSourcePath = Nothing
                documentDirty = False
                RefreshTitle()
                ' UpdateStatus writes its own status text, so the opened message is set after it
                ' to stay visible.
                UpdateStatus(Me, EventArgs.Empty)
                status.Text = "Project opened. Embedded images and named selections restored."
            Catch ex As Exception When TypeOf ex Is IO.InvalidDataException OrElse
                                         TypeOf ex Is IOException OrElse
                                         TypeOf ex Is UnauthorizedAccessException OrElse
                                         TypeOf ex Is ArgumentException OrElse
                                         TypeOf ex Is ExternalException OrElse
                                         TypeOf ex Is Text.Json.JsonException OrElse
                                         TypeOf ex Is OutOfMemoryException
                MessageBox.Show(Me, "Project could not be opened. " & ex.Message, "Open project", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Finally
                UseWaitCursor = False
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Also called on a double-click in the selection list. CopyActiveCrop gives Nothing when there
    ''' is no active selection, and the method then returns silently. The crop bitmap lives until
    ''' the preview dialog closes.
    ''' </summary>
    Private Sub PreviewCrop(sender As Object, e As EventArgs)
        If Not CommitPendingName() Then Return
        Using crop = canvas.CopyActiveCrop()
            If crop Is Nothing Then Return
            Using preview As New CropPreviewForm(crop, canvas.ActiveSelection.Name)
                preview.ShowDialog(Me)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' The export runs only after the supporter check passes, the pending name commits, and there
    ''' is at least one selection; each check short-circuits the next.
    ''' </summary>
    Private Sub ExportPngs(sender As Object, e As EventArgs)
        If Not RequireSupporter(IconFeature.BatchExport, "Batch PNG, sized PNG, and ICO export") OrElse
           Not CommitPendingName() OrElse
           canvas.Selections.Count = 0 Then Return
        Dim options As IconExportOptions
        Using optionsForm As New ExportOptionsForm()
            If optionsForm.ShowDialog(Me) <> DialogResult.OK Then Return
            options = optionsForm.Options
        End Using
        Using folder As New FolderBrowserDialog() With {.Description = "Choose a folder for the exported icons"}
            If folder.ShowDialog(Me) <> DialogResult.OK Then Return
            Dim overwriteExports = False
            ' Targets lists every file path the export would write for these options. When any of
            ' them exists, the user picks overwrite, skip or cancel, with No (skip) as the default
            ' button.
            Dim targets = IconExporter.Targets(canvas.Selections, folder.SelectedPath, options)
            If targets.Any(Function(path) IO.File.Exists(path)) Then
                Dim answer = MessageBox.Show(Me, "Some export filenames already exist." & vbCrLf &
                                                 "Yes: overwrite existing files" & vbCrLf &
                                                 "No: skip existing files" & vbCrLf &
                                                 "Cancel: export nothing",
                                                 "Export icons",
                                                 MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question,
                                                 MessageBoxDefaultButton.Button2)
                If answer = DialogResult.Cancel Then Return
                overwriteExports = answer = DialogResult.Yes
            End If
            UseWaitCursor = True
            Try
                ' Exports from CopyVisibleSheet, whereas grid and auto-select work on CopySheet.
                ' The result counts written, skipped and failed files, for example "Exported 12
                ' files. Skipped 3. Failed 1.", and the message box lists at most the first five
                ' error texts.
                Using sheet As Bitmap = canvas.CopyVisibleSheet()
                    Dim exportResult = IconExporter.ExportAll(sheet, canvas.Selections, folder.SelectedPath, options, overwriteExports, {currentSourcePath, currentProjectPath})
                    Dim report = $"Exported {exportResult.Written} files. Skipped {exportResult.Skipped}. Failed {exportResult.Errors.Count}."
                    status.Text = report
                    MessageBox.Show(Me, report & If(exportResult.Errors.Count = 0, "", vbCrLf & String.Join(vbCrLf, exportResult.Errors.Take(5))),
                                    "Export icons", MessageBoxButtons.OK,
                                    If(exportResult.Errors.Count = 0, MessageBoxIcon.Information, MessageBoxIcon.Warning))
                End Using
            Catch ex As Exception When TypeOf ex Is IO.InvalidDataException OrElse
                                         TypeOf ex Is IOException OrElse
                                         TypeOf ex Is UnauthorizedAccessException OrElse
                                         TypeOf ex Is ArgumentException OrElse
                                         TypeOf ex Is ExternalException OrElse
                                         TypeOf ex Is OutOfMemoryException
                MessageBox.Show(Me, "Export could not finish. " & ex.Message, "Export icons", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Finally
                UseWaitCursor = False
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Handles a wand click. It reads the clicked pixel, treats a fully transparent pixel as
    ''' already removed, and otherwise runs BackgroundRemover off the UI thread with all-matching
    ''' off and the click point as the start, using the stored tolerance, protect and smooth values.
    ''' The Using block keeps the source bitmap alive until the awaited task has finished with it.
    ''' </summary>
    Private Async Sub UseBackgroundWand(location As Point)
        Using source As Bitmap = canvas.CopyVisibleSheet()
            If source Is Nothing Then Return
            Dim color = source.GetPixel(location.X, location.Y)
            If color.A = 0 Then
                status.Text = "That area is already transparent. Click another area or press Esc for selections."
                Return
            End If
            Enabled = False
            UseWaitCursor = True
            Try
                ' Await resumes on the UI thread, but the form may have been closed meanwhile, so
                ' the new preview is disposed instead of being handed to a disposed canvas.
                Dim preview = Await Task.Run(Function() BackgroundRemover.Remove(source, color, backgroundTolerance, False, location, backgroundProtect, backgroundSmooth))
                If IsDisposed Then
                    preview.Dispose()
                    Return
                End If
                canvas.SetBackgroundPreview(preview)
                ' Remembers the clicked colour and turns automatic colour off, so the next
                ' Background… dialog opens with this colour preselected.
                backgroundColor = color
                backgroundAuto = False
                status.Text = "Wand removed the clicked connected area. Click another area, Undo / Ctrl+Z to restore, or Esc for selections."
            Catch ex As Exception When TypeOf ex Is InvalidOperationException OrElse
                                         TypeOf ex Is ArgumentException OrElse
                                         TypeOf ex Is OutOfMemoryException OrElse
                                         TypeOf ex Is ExternalException
                If Not IsDisposed Then MessageBox.Show(Me, "The wand could not finish. " & ex.Message, "Background wand", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Finally
                If Not IsDisposed Then
                    Enabled = True
                    UseWaitCursor = False
                End If
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Estimates a background colour from the sheet and opens the options dialog with either that
    ''' estimate or the last manual colour. Turning removal off clears the preview. Otherwise the
    ''' removal runs off the UI thread over the whole sheet with no start point.
    ''' </summary>
    Private Async Sub ChangeBackground(sender As Object, e As EventArgs)
        Using sheet As Bitmap = canvas.CopySheet()
            If sheet Is Nothing Then
                MessageBox.Show(Me, "Open an icon sheet first.", "Background removal", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If
            Dim automatic = BackgroundRemover.EstimateColor(sheet)
            Using form As New BackgroundOptionsForm(If(backgroundAuto, automatic, backgroundColor), backgroundTolerance, backgroundAll, backgroundAuto,
                                                    backgroundProtect, backgroundSmooth)
                If form.ShowDialog(Me) <> DialogResult.OK Then Return
                If Not form.RemovalEnabled Then
                    canvas.SetBackgroundPreview(Nothing)
                    status.Text = "Original background restored. Selections were kept."
                Else
                    ' The dialog values are copied into locals on the UI thread before Task.Run,
                    ' so the background task works with plain values instead of reading the
                    ' dialog.
                    Dim color = If(form.AutomaticColor, automatic, form.KeyColor)
                    Dim tolerance = form.Tolerance
                    Dim allMatching = form.AllMatching
                    Dim protect = form.ProtectDetails
                    Dim smooth = form.SmoothEdges
                    Enabled = False
                    UseWaitCursor = True
                    Try
                        Dim preview = Await Task.Run(Function() BackgroundRemover.Remove(sheet, color, tolerance, allMatching, Nothing, protect, smooth))
                        If IsDisposed Then
                            preview.Dispose()
                            Return
                        End If
                        canvas.SetBackgroundPreview(preview)
                        ' The settings are stored only after the preview is applied, so a failed
                        ' removal leaves the previous tolerance, colour and options for the next
                        ' attempt.
                        backgroundTolerance = tolerance
                        backgroundProtect = protect
                        backgroundSmooth = smooth
                        backgroundAll = allMatching
                        backgroundAuto = form.AutomaticColor
                        backgroundColor = color
                        status.Text = "Background removed in preview. Checkerboard = transparency; original pixels and selections are preserved."
                    Catch ex As Exception When TypeOf ex Is InvalidOperationException OrElse
                                                 TypeOf ex Is ArgumentException OrElse
                                                 TypeOf ex Is OutOfMemoryException OrElse
                                                 TypeOf ex Is ExternalException
                        If Not IsDisposed Then MessageBox.Show(Me, "Background removal could not finish. " & ex.Message, "Background removal", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Finally
                        If Not IsDisposed Then
                            Enabled = True
                            UseWaitCursor = False
                        End If
                    End Try
                End If
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Runs IconDetector off the UI thread on a copy of the sheet. The form is re-enabled before
    ''' any message box appears. When nothing is found the selections are left unchanged. When
    ''' selections already exist, the user chooses replace, add (skipping overlaps) or cancel, and
    ''' add is the default.
    ''' </summary>
    Private Async Sub AutoSelectIcons(sender As Object, e As EventArgs)
        If Not RequireSupporter(IconFeature.AutoSelect, "Automatic selection") Then Return
        Using sheet As Bitmap = canvas.CopySheet()
            If sheet Is Nothing Then
                MessageBox.Show(Me, "Open an icon sheet first.", "Auto-select", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If
            Enabled = False
            UseWaitCursor = True
            Try
                Dim detected = Await Task.Run(Function() IconDetector.Detect(sheet))
                If IsDisposed Then Return
                Enabled = True
                UseWaitCursor = False
                If detected.Count = 0 Then
                    MessageBox.Show(Me, "No icon-sized regions were found. This works best on sheets with a solid or transparent background. Your selections have been kept.",
                                    "Auto-select", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Return
                End If
                ' Stays False when there are no existing selections, so a first run simply adds
                ' the detected boxes under the "Auto-select" undo label.
                Dim replaceSelections = False
                If canvas.Selections.Count > 0 Then
                    Dim answer = MessageBox.Show(Me, $"Found {detected.Count} possible icons." & vbCrLf & vbCrLf &
                                                  "Yes: replace existing selections" & vbCrLf &
                                                  "No: add new regions, skipping overlaps" & vbCrLf &
                                                  "Cancel: keep everything unchanged", "Auto-select",
                                                  MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question,
                                                  MessageBoxDefaultButton.Button2)
                    If answer = DialogResult.Cancel Then Return
                    replaceSelections = answer = DialogResult.Yes
                End If
                Dim added = canvas.ApplyDetected(detected, replaceSelections, "Auto-select")
                status.Text = $"Auto-select added {added} selections. Review the boxes and adjust as needed; labels and detached details may need correction."
            Catch ex As Exception When TypeOf ex Is InvalidOperationException OrElse
                                         TypeOf ex Is ArgumentException OrElse
                                         TypeOf ex Is OutOfMemoryException OrElse
                                         TypeOf ex Is ExternalException
                If Not IsDisposed Then MessageBox.Show(Me, "Auto-select could not finish. " & ex.Message, "Auto-select", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Finally
                If Not IsDisposed Then
                    Enabled = True
                    UseWaitCursor = False
                End If
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Needs the supporter feature, a committed pending name and at least one selection. The label
    ''' reading is awaited directly rather than through Task.Run. MatchLabels then proposes names
    ''' per selection, and the review dialog receives the canvas itself, so accepted names are
    ''' applied there.
    ''' </summary>
    Private Async Sub ReadLabels(sender As Object, e As EventArgs)
        If Not RequireSupporter(IconFeature.LabelNaming, "OCR-assisted naming") OrElse Not CommitPendingName() OrElse canvas.Selections.Count = 0 Then Return
        Using sheet As Bitmap = canvas.CopySheet()
            Enabled = False
            UseWaitCursor = True
            status.Text = "Reading labels on this PC…"
            Try
                Dim words = Await LabelNaming.ReadAsync(sheet)
                If IsDisposed Then Return
                Dim proposedNames = LabelNaming.MatchLabels(canvas.Selections, words)
                Enabled = True
                UseWaitCursor = False
                Using review As New LabelReviewForm(canvas, proposedNames)
                    If review.ShowDialog(Me) = DialogResult.OK Then
                        ' After the review is accepted, the editor and list are refreshed from the
                        ' canvas, because the dialog may have renamed the active selection.
                        nameEditor.Text = If(canvas.ActiveSelection Is Nothing, "", canvas.ActiveSelection.Name)
                        selectionList.Refresh()
                        status.Text = "Reviewed names applied. Ctrl+Z undoes this batch."
                    End If
                End Using
            Catch ex As Exception When TypeOf ex Is InvalidOperationException OrElse
                                         TypeOf ex Is IOException OrElse
                                         TypeOf ex Is UnauthorizedAccessException OrElse
                                         TypeOf ex Is ComponentModel.Win32Exception OrElse
                                         TypeOf ex Is Text.Json.JsonException OrElse
                                         TypeOf ex Is ArgumentException OrElse
                                         TypeOf ex Is OutOfMemoryException OrElse
                                         TypeOf ex Is ExternalException
                ' Re-enables the form before showing the message, so the window is active again
                ' while the error is displayed.
                If Not IsDisposed Then
                    Enabled = True
                    MessageBox.Show(Me, "Labels could not be read. " & ex.Message, "Read labels", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
            Finally
                If Not IsDisposed Then
                    Enabled = True
                    UseWaitCursor = False
                End If
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Ignores clicks while a check is already running and disables the sender when it is a Button.
    ''' The check gets a 25-second timeout, whose cancellation is caught as
    ''' OperationCanceledException. Nothing means no release is published. Otherwise the offered
    ''' version is compared with the product version cut at '+', so "1.2.0+abc123" is compared as
    ''' "1.2.0".
    ''' </summary>
    Private Async Sub CheckUpdates(sender As Object, e As EventArgs)
        If updateCheckRunning Then Return
        updateCheckRunning = True
        Dim button = TryCast(sender, Button)
        If button IsNot Nothing Then button.Enabled = False
        Try
            Using service As New IconUpdateService()
                Using cancellation As New Threading.CancellationTokenSource(TimeSpan.FromSeconds(25))
                    Dim update = Await service.CheckAsync(cancellation.Token)
                    If IsDisposed Then Return
                    If update Is Nothing Then
                        MessageBox.Show(Me, "No public Icon Extractor release has been published yet.", "Updates",
                                        MessageBoxButtons.OK, MessageBoxIcon.Information)
                    ElseIf Not IconUpdateService.IsNewer(update.Version, Application.ProductVersion.Split("+"c)(0)) Then
                        MessageBox.Show(Me, "You have the latest published version.", "Updates", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    ElseIf MessageBox.Show(Me, "Icon Extractor " & update.Version & " is available." & vbCrLf &
                                                "Open its download link in your browser?", "Update available",
                                                MessageBoxButtons.YesNo, MessageBoxIcon.Information) = DialogResult.Yes Then
                        ' The link opens in the default browser only after the user answers Yes.
                        OpenInBrowser(update.DownloadUrl)
                    End If
                End Using
            End Using
        Catch ex As Exception When TypeOf ex Is Net.Http.HttpRequestException OrElse
                                     TypeOf ex Is IOException OrElse
                                     TypeOf ex Is IO.InvalidDataException OrElse
                                     TypeOf ex Is Text.Json.JsonException OrElse
                                     TypeOf ex Is OperationCanceledException OrElse
                                     TypeOf ex Is ArgumentException OrElse
                                     TypeOf ex Is ComponentModel.Win32Exception
            If Not IsDisposed Then MessageBox.Show(Me, "The update check could not finish. " & ex.Message, "Updates", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Finally
            ' Always clears the running flag, and re-enables the button only if the form and the
            ' button still exist.
            updateCheckRunning = False
            If Not IsDisposed AndAlso button IsNot Nothing AndAlso Not button.IsDisposed Then button.Enabled = True
        End Try
    End Sub
End Class
