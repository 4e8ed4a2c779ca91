''' <summary>
''' A modal dialog lists each canvas selection beside its OCR-detected label and a suggested name,
''' lets the user tick and edit rows, then sends one complete list of names back to the canvas. The
''' constructor snapshots the current names into originals and fills the grid row by row from
''' labels. ApplyNames later reads the grid by the same row index, so labels is indexed in step with
''' canvas.Selections. The dialog closes with OK only when RenameBatch returns an empty message;
''' otherwise the message is shown and the dialog stays open.
''' </summary>
Public Class LabelReviewForm
    Inherits Form

    Private ReadOnly grid As New DataGridView
    ''' <summary>
    ''' Current selection names, one per grid row in the same order; unchecked rows and empty
    ''' suggestions fall back to these.
    ''' </summary>
    Private ReadOnly originals As List(Of String)
    Private ReadOnly canvas As SheetCanvas

    ' Show a review grid where OCR text can be accepted or corrected in bulk.
    Public Sub New(ownerCanvas As SheetCanvas, labels As IReadOnlyList(Of String))
        SuspendLayout()

        canvas = ownerCanvas
        ' Captured before any row is built, so both suggestion de-duplication and ApplyNames
        ' compare against the names as they were when the dialog opened.
        originals = canvas.Selections.Select(Function(item) item.Name).ToList()

        Text = "Review label names"
        AutoScaleDimensions = New SizeF(96, 96)
        AutoScaleMode = AutoScaleMode.Dpi
        Font = New Font("Segoe UI", 10)
        ClientSize = New Size(850, 520)
        MinimumSize = New Size(680, 400)
        StartPosition = FormStartPosition.CenterParent
        BackColor = ThemeColors.PanelBackground
        ForeColor = ThemeColors.TextPrimary
        ShowInTaskbar = False

        Dim layoutPanel As New TableLayoutPanel With {.Dock = DockStyle.Fill, .Padding = New Padding(16), .ColumnCount = 1, .RowCount = 3}
        layoutPanel.RowStyles.Add(New RowStyle(SizeType.Absolute, 56))
        layoutPanel.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        layoutPanel.RowStyles.Add(New RowStyle(SizeType.Absolute, 50))
        Controls.Add(layoutPanel)
        layoutPanel.Controls.Add(New Label With {.Text = "Review the text matched beneath each icon. Edit suggested filenames, or uncheck a row to keep its current name." & vbCrLf & "OCR can misread artwork. Applying names can be undone with Ctrl+Z.", .Dock = DockStyle.Fill}, 0, 0)

        grid.Dock = DockStyle.Fill
        grid.BackgroundColor = ThemeColors.InputBackground
        grid.DefaultCellStyle.BackColor = ThemeColors.CardBackground
        grid.DefaultCellStyle.ForeColor = ThemeColors.TextPrimary
        grid.DefaultCellStyle.SelectionBackColor = ThemeColors.ButtonBackground
        grid.DefaultCellStyle.SelectionForeColor = ThemeColors.TextPrimary
        grid.ColumnHeadersDefaultCellStyle.BackColor = ThemeColors.PanelBackground
        grid.ColumnHeadersDefaultCellStyle.ForeColor = ThemeColors.Accent
        grid.EnableHeadersVisualStyles = False
        grid.AllowUserToAddRows = False
        grid.AllowUserToDeleteRows = False
        grid.RowHeadersVisible = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        grid.Columns.Add(New DataGridViewCheckBoxColumn With {.Name = "Apply", .HeaderText = "Use", .FillWeight = 18})
        grid.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "Current", .HeaderText = "Current name", .ReadOnly = True})
        grid.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "Detected", .HeaderText = "Detected text", .ReadOnly = True})
        grid.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "Suggested", .HeaderText = "Suggested filename"})
        For Each col As DataGridViewColumn In grid.Columns
            col.SortMode = DataGridViewColumnSortMode.NotSortable
        Next

        ' Seeded with the PNG filenames of every current name, compared case-insensitively, so
        ' suggestions avoid names already on the canvas.
        Dim usedNames As New HashSet(Of String)(originals.Select(Function(n) IconNames.PngFileName(n)), StringComparer.OrdinalIgnoreCase)
        For index As Integer = 0 To labels.Count - 1
            Dim clean As String = LabelNaming.Clean(labels(index))
            Dim baseName As String = clean
            Dim suffix As Integer = 2
            ' Appends _2, _3 and so on until the filename is free: if "Home" is taken, the
            ' suggestion becomes "Home_2", then "Home_3". A clash with the row's own current name
            ' is not counted, so a label matching its existing name keeps it unchanged. Empty
            ' labels skip the loop.
            While clean <> "" AndAlso usedNames.Contains(IconNames.PngFileName(clean)) AndAlso Not String.Equals(IconNames.PngFileName(clean), IconNames.PngFileName(originals(index)), StringComparison.OrdinalIgnoreCase)
                clean = baseName & "_" & suffix.ToString()
                suffix += 1
            End While
            If clean <> "" Then
                ' Reserving the chosen name makes later rows in this batch pick a different suffix
                ' instead of repeating it.
                usedNames.Add(IconNames.PngFileName(clean))
            End If
            ' Rows start ticked only when a usable name was found; otherwise the suggestion shows
            ' the current name and the detected column shows a placeholder.
            grid.Rows.Add(clean <> "", originals(index), If(labels(index) = "", "(No label found)", labels(index)), If(clean = "", originals(index), clean))
        Next
        layoutPanel.Controls.Add(grid, 0, 1)

        Dim buttons As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.RightToLeft}
        Dim cancelNamesButton As New VelbedorButton With {.Text = "Cancel", .Size = New Size(100, 38), .DialogResult = DialogResult.Cancel}
        Dim applyButton As New VelbedorButton With {.Text = "Apply names", .Size = New Size(140, 38)}
        AddHandler applyButton.Click, AddressOf ApplyNames
        buttons.Controls.Add(cancelNamesButton)
        buttons.Controls.Add(applyButton)
        layoutPanel.Controls.Add(buttons, 0, 2)
        ' Escape triggers the Cancel button, whose DialogResult closes the form without renaming.
        CancelButton = cancelNamesButton

        ResumeLayout(True)
    End Sub

    ' Validate every row together so conflicts are not hidden behind partial application.
    Private Sub ApplyNames(sender As Object, e As EventArgs)
        ' Commits any cell still being edited, so a suggestion typed without leaving the cell is
        ' read below.
        grid.EndEdit()
        Dim replacements As New List(Of String)
        For row As Integer = 0 To originals.Count - 1
            ' Checked rows use the trimmed suggested text and unchecked rows keep the original, so
            ' the list always has one entry per selection.
            replacements.Add(If(Convert.ToBoolean(grid.Rows(row).Cells(0).Value), Convert.ToString(grid.Rows(row).Cells(3).Value).Trim(), originals(row)))
        Next

        ' The whole list is passed in one call, and a non-empty return is treated as a message
        ' explaining why the names were not applied.
        Dim message As String = canvas.RenameBatch(replacements)
        If message <> "" Then
            MessageBox.Show(Me, message, "Review names", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Else
            DialogResult = DialogResult.OK
        End If
    End Sub
End Class
