''' <summary>
''' Modal dialog that chooses which file kinds and pixel sizes the exporter writes. The caller
''' reads Options only after the dialog returns OK.
''' </summary>
Public Class ExportOptionsForm
    Inherits Form

    Private ReadOnly pngs As New CheckBox With {.Text = "PNG files", .Checked = True, .Width = 150}
    Private ReadOnly square As New CheckBox With {.Text = "Square PNGs", .Checked = True, .Width = 150}
    Private ReadOnly ico As New CheckBox With {.Text = "ICO files", .Checked = True, .Width = 150}
    Private ReadOnly out16 As New CheckBox With {.Text = "16 px", .Checked = True, .Width = 120}
    Private ReadOnly out32 As New CheckBox With {.Text = "32 px", .Checked = True, .Width = 120}
    Private ReadOnly out48 As New CheckBox With {.Text = "48 px", .Checked = True, .Width = 120}
    Private ReadOnly out64 As New CheckBox With {.Text = "64 px", .Checked = True, .Width = 120}
    Private ReadOnly out128 As New CheckBox With {.Text = "128 px", .Checked = True, .Width = 120}
    Private ReadOnly out256 As New CheckBox With {.Text = "256 px", .Checked = True, .Width = 120}

    ''' <summary>
    ''' Each read builds a new snapshot from the checkboxes, so a value the caller has already
    ''' taken does not follow later changes.
    ''' </summary>
    Public ReadOnly Property Options As IconExportOptions
        Get
            Return New IconExportOptions With {
                .ExportPng = pngs.Checked,
                .ExportSquarePng = square.Checked,
                .ExportIco = ico.Checked,
                .Export16 = out16.Checked,
                .Export32 = out32.Checked,
                .Export48 = out48.Checked,
                .Export64 = out64.Checked,
                .Export128 = out128.Checked,
                .Export256 = out256.Checked
            }
        End Get
    End Property

    Public Sub New()
        Text = "Export options"
        MinimumSize = New Size(420, 490)
        ClientSize = New Size(444, 500)
        StartPosition = FormStartPosition.CenterParent
        Font = New Font("Segoe UI", 10.0!)
        BackColor = ThemeColors.CardBackground
        ForeColor = ThemeColors.TextPrimary

        ' Four fixed 30 px rows hold the heading and the three type checkboxes. The last row
        ' takes the remaining height for the size checkboxes, which wrap.
        Dim root As New TableLayoutPanel With {.Dock = DockStyle.Fill, .Padding = New Padding(18), .RowCount = 5, .ColumnCount = 1, .BackColor = ThemeColors.CardBackground}
        For index = 1 To 4
            root.RowStyles.Add(New RowStyle(SizeType.Absolute, 30.0!))
        Next
        root.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0!))
        Controls.Add(root)

        Dim heading As New Label With {.Text = "Choose what the exporter creates:", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft, .ForeColor = ThemeColors.TextPrimary, .Font = New Font("Segoe UI Semibold", 11.0!)}
        pngs.ForeColor = ThemeColors.TextPrimary
        square.ForeColor = ThemeColors.TextPrimary
        ico.ForeColor = ThemeColors.TextPrimary
        root.Controls.Add(heading, 0, 0)
        root.Controls.Add(pngs, 0, 1)
        root.Controls.Add(square, 0, 2)
        root.Controls.Add(ico, 0, 3)

        Dim sizesPanel As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .WrapContents = True, .Padding = Padding.Empty}
        sizesPanel.Controls.Add(New Label With {.Text = "Available sizes:", .Width = 150, .Font = New Font("Segoe UI", 10.0!)})
        For Each sizeBox In {out16, out32, out48, out64, out128, out256}
            sizesPanel.Controls.Add(sizeBox)
        Next
        root.Controls.Add(sizesPanel, 0, 4)

        ' The two buttons sit directly on the form rather than in the layout table, at fixed
        ' points inside the 444 × 500 client area.
        Dim export As New VelbedorButton With {.Text = "Export", .Size = New Size(100, 38)}
        export.Anchor = AnchorStyles.Right
        export.Location = New Point(186, 456)
        AddHandler export.Click, AddressOf ExportAccepted
        Controls.Add(export)

        Dim cancel As New VelbedorButton With {.Text = "Cancel", .Size = New Size(100, 38)}
        cancel.Anchor = AnchorStyles.Right
        cancel.Location = New Point(304, 456)
        ' On a modal form, setting DialogResult closes it, so no Close call is needed.
        AddHandler cancel.Click, Sub(_sender, _e)
                                      DialogResult = DialogResult.Cancel
                                  End Sub
        Controls.Add(cancel)
        ' Esc clicks this button, which closes the dialog with Cancel.
        CancelButton = cancel
    End Sub

    ''' <summary>
    ''' The dialog stays open with its current checks until the options are not empty, so OK
    ''' never returns a choice that writes nothing.
    ''' </summary>
    Private Sub ExportAccepted(sender As Object, e As EventArgs)
        If Options.IsEmpty Then
            MessageBox.Show(Me, "Choose at least one output type and size.", "Export options", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        DialogResult = DialogResult.OK
    End Sub
End Class
