''' <summary>
''' Lists the canvas selections and, on OK, renames each checked one to the proposed name at the
''' same position. List rows, canvas.Selections and proposedNames are linked only by index, so
''' all three must keep the same order and count while the dialog is open.
''' </summary>
Public Class LabelReviewForm
    Inherits Form

    Private ReadOnly canvas As SheetCanvas
    Private ReadOnly proposedNames As List(Of String)
    Private ReadOnly list As New CheckedListBox() With {.Dock = DockStyle.Fill}
    ''' <summary>
    ''' The trackbar holds whole percents from 35 to 95.
    ''' </summary>
    Private ReadOnly confidence As New TrackBar() With {.Dock = DockStyle.Fill, .Minimum = 35, .Maximum = 95, .TickStyle = TickStyle.None, .AccessibleName = "Naming confidence threshold"}
    ''' <summary>
    ''' Set while the form itself changes the list or the canvas, so the handlers it triggers do
    ''' not echo the change back.
    ''' </summary>
    Private internalChange As Boolean

    Public ReadOnly Property ConfidenceThreshold As Double
        Get
            ' Example: a trackbar value of 70 gives 0.70, and the full range maps to
            ' 0.35–0.95.
            Return confidence.Value / 100.0R
        End Get
    End Property

    Public Sub New(targetCanvas As SheetCanvas, names As List(Of String))
        canvas = targetCanvas
        proposedNames = names

        Text = "Review proposed names"
        MinimumSize = New Size(820, 560)
        ClientSize = New Size(860, 600)
        StartPosition = FormStartPosition.CenterParent
        Font = New Font("Segoe UI", 10.0!)
        BackColor = ThemeColors.WindowBackground
        ForeColor = ThemeColors.TextPrimary

        Dim root As New TableLayoutPanel With {.Dock = DockStyle.Fill, .Padding = New Padding(18), .ColumnCount = 2, .RowCount = 3, .BackColor = ThemeColors.WindowBackground}
        root.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 56.0!))
        root.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 44.0!))
        root.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0!))
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 54.0!))
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 48.0!))
        Controls.Add(root)

        Dim leftGroup As New GroupBox With {.Text = "ICON LABELS", .Dock = DockStyle.Fill, .ForeColor = ThemeColors.Accent, .Font = New Font("Segoe UI Semibold", 9.0!)}
        list.BackColor = ThemeColors.InputBackground
        list.ForeColor = ThemeColors.TextPrimary
        list.BorderStyle = BorderStyle.FixedSingle
        leftGroup.Controls.Add(list)
        root.Controls.Add(leftGroup, 0, 0)

        Dim controlsFlow As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.TopDown, .WrapContents = False}
        controlsFlow.Controls.Add(New Label With {
                                      .Text = "Words only above the threshold are saved automatically. Lower confidence only for proposals you verify.",
                                      .AutoSize = False,
                                      .Width = 340,
                                      .Height = 62,
                                      .ForeColor = ThemeColors.TextSecondary,
                                      .Padding = New Padding(0, 0, 0, 12)
                                  })
        controlsFlow.Controls.Add(New Label With {.Text = "Save threshold", .AutoSize = True, .Margin = New Padding(0, 0, 0, 10), .ForeColor = ThemeColors.TextSecondary})
        confidence.Width = 300
        controlsFlow.Controls.Add(confidence)

        ' Only a row change moves the canvas's active selection. The trackbar passes False, so
        ' it never does.
        AddHandler list.SelectedIndexChanged, Sub() Sync(True)
        AddHandler confidence.ValueChanged, Sub() Sync(False)
        ' Fills the list before any Sync runs. The selection change it makes happens under
        ' internalChange and is not pushed back to the canvas.
        Refresh()
        Sync(False)

        Dim leftButtons As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.LeftToRight, .WrapContents = False, .Margin = New Padding(0, 18, 0, 0)}
        Dim accept As New VelbedorButton With {.Text = "Check all", .Size = New Size(100, 38)}
        accept.Width = 120
        AddHandler accept.Click, Sub() SetChecks(True)
        leftButtons.Controls.Add(accept)
        Dim clear As New VelbedorButton With {.Text = "Clear checks", .Size = New Size(100, 38)}
        clear.Width = 130
        AddHandler clear.Click, Sub() SetChecks(False)
        leftButtons.Controls.Add(clear)
        controlsFlow.Controls.Add(leftButtons)
        root.Controls.Add(controlsFlow, 1, 0)

        Dim status As New Label With {.Dock = DockStyle.Fill, .ForeColor = ThemeColors.TextSecondary, .Text = "Ctrl+click changes single checks. Click Apply once to rename checked, editable selections."}
        root.Controls.Add(status, 0, 1)
        root.SetColumnSpan(status, 2)

        Dim footer As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.RightToLeft, .WrapContents = False, .Margin = Padding.Empty}
        Dim apply As New VelbedorButton With {.Text = "Apply", .Size = New Size(100, 38)}
        AddHandler apply.Click, Sub()
                                    DialogResult = DialogResult.OK
                                    Close()
                                End Sub
        AcceptButton = apply
        footer.Controls.Add(apply)
        Dim cancel As New VelbedorButton With {.Text = "Cancel", .Size = New Size(100, 38)}
        AddHandler cancel.Click, Sub()
                                     DialogResult = DialogResult.Cancel
                                     Close()
                                 End Sub
        CancelButton = cancel
        footer.Controls.Add(cancel)
        root.Controls.Add(footer, 0, 2)
        root.SetColumnSpan(footer, 2)
    End Sub

    ''' <summary>
    ''' Rows are plain text with no link to their selection. Example: selection 3 named "save"
    ''' shows as " 3. save", because the index is padded to two characters; an edited name adds
    ''' " [edited]".
    ''' </summary>
    Private Sub Refresh()
        internalChange = True
        list.BeginUpdate()
        list.Items.Clear()
        For index = 0 To canvas.Selections.Count - 1
            Dim item = canvas.Selections(index)
            Dim suffix = If(item.NameHasBeenEdited, " [edited]", "")
            list.Items.Add($"{index + 1,2}. {item.Name}{suffix}")
        Next
        list.EndUpdate()
        ' The active index is clamped into range, so an index of -1 highlights the first row.
        If list.Items.Count > 0 Then list.SelectedIndex = Math.Min(Math.Max(canvas.ActiveIndex, 0), list.Items.Count - 1)
        internalChange = False
    End Sub

    Private Sub Sync(selectRegion As Boolean)
        ' Ignores changes the form makes itself and rows that no longer match a selection.
        If internalChange OrElse list.SelectedIndex < 0 OrElse list.SelectedIndex >= canvas.Selections.Count Then Return
        internalChange = True
        If selectRegion Then canvas.ActiveIndex = list.SelectedIndex
        internalChange = False
    End Sub

    ''' <summary>
    ''' Rows with no label text or with a user-edited name are always left unchecked, whatever
    ''' value is asked for.
    ''' </summary>
    Private Sub SetChecks(value As Boolean)
        internalChange = True
        canvas.ActiveIndex = -1
        For index = 0 To canvas.Selections.Count - 1
            Dim item = canvas.Selections(index)
            If String.IsNullOrWhiteSpace(item.LabelText) OrElse item.NameHasBeenEdited Then
                list.SetItemChecked(index, False)
            Else
                list.SetItemChecked(index, value)
            End If
        Next
        internalChange = False
    End Sub

    ''' <summary>
    ''' Renames happen here rather than in the Apply handler, so every OK close applies them,
    ''' including Enter through AcceptButton.
    ''' </summary>
    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        If DialogResult = DialogResult.OK Then
            For index = 0 To canvas.Selections.Count - 1
                Dim item = canvas.Selections(index)
                ' The filters from SetChecks are tested again, so a row checked by hand still
                ' cannot overwrite an edited name or use a selection without label text.
                If list.GetItemChecked(index) AndAlso Not item.NameHasBeenEdited AndAlso Not String.IsNullOrWhiteSpace(item.LabelText) Then
                    canvas.RenameSelectionSilently(index, proposedNames(index))
                End If
            Next
        End If
        MyBase.OnFormClosing(e)
    End Sub
End Class
