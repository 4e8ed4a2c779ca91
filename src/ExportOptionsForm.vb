''' <summary>
''' A fixed-size dialog that collects icon export settings: trimming, transparent padding per side,
''' an original-size PNG, a set of square PNG sizes, an ICO file and a pixel-art flag. The
''' constructor builds the layout top to bottom and creates one checkbox per size. Each size
''' checkbox is recorded in sizeBoxes, with its size in Tag. Options reads the current control state
''' into a new IconExportOptions on every access. Continue closes the dialog with OK only after
''' Options.Validate passes, and Cancel closes it directly.
''' </summary>
Public Class ExportOptionsForm

    ''' <summary>
    ''' Filled in the order of sizeOptions, so Options returns the checked sizes in ascending order.
    ''' </summary>
    Private ReadOnly sizeBoxes As New List(Of CheckBox)

    Public Sub New()
        ' Paired with ResumeLayout(True) at the end, so the controls are added without a layout
        ' pass after each one.
        SuspendLayout()
        Text = "Export icons"
        Font = New Font("Segoe UI", 10)
        ' Layout values are given for 96 DPI, and Dpi mode scales the fixed sizes below on
        ' higher-DPI displays.
        AutoScaleDimensions = New SizeF(96, 96)
        AutoScaleMode = AutoScaleMode.Dpi
        ClientSize = New Size(530, 410)
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        BackColor = ThemeColors.PanelBackground
        ForeColor = ThemeColors.TextPrimary

        Dim content As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.TopDown, .WrapContents = False, .Padding = New Padding(20)}
        Controls.Add(content)
        content.Controls.Add(trimBox)
        Dim paddingRow As New FlowLayoutPanel With {.Width = 480, .Height = 38}
        paddingRow.Controls.Add(New Label With {.Text = "Transparent padding (pixels per side)", .AutoSize = True, .Padding = New Padding(0, 4, 10, 0)})
        paddingInput.BackColor = ThemeColors.InputBackground
        paddingInput.ForeColor = ThemeColors.TextPrimary
        paddingRow.Controls.Add(paddingInput)
        content.Controls.Add(paddingRow)
        content.Controls.Add(originalBox)
        content.Controls.Add(New Label With {.Text = "Square PNG sizes:", .AutoSize = True, .Margin = New Padding(3, 12, 3, 3)})
        Dim sizes As New FlowLayoutPanel With {.Width = 480, .Height = 36}
        Dim sizeOptions As Integer() = {16, 24, 32, 48, 64, 128, 256, 512}
        For Each sizeValue In sizeOptions
            ' Tag holds the Integer that Options converts back with CInt, and Text is only for
            ' display.
            Dim box As New CheckBox With {.Text = sizeValue.ToString, .Tag = sizeValue, .AutoSize = True}
            sizeBoxes.Add(box)
            sizes.Controls.Add(box)
        Next
        content.Controls.Add(sizes)
        content.Controls.Add(icoBox)
        content.Controls.Add(pixelBox)
        content.Controls.Add(New Label With {.Text = "Sizes keep proportions and center the icon. Padding is in output pixels." & vbCrLf & "PNG sizes use separate folders; ICO contains seven sizes." & vbCrLf & "Trimming uses transparency. Remove the background first if needed.", .Width = 480, .Height = 70, .ForeColor = ThemeColors.TextSecondary, .Margin = New Padding(3, 12, 3, 3)})

        Dim buttons As New FlowLayoutPanel With {.Width = 480, .Height = 44, .FlowDirection = FlowDirection.RightToLeft}
        Dim cancel As New VelbedorButton With {.Text = "Cancel", .Size = New Size(100, 38), .DialogResult = DialogResult.Cancel}
        ' No DialogResult is set here, so the form stays open until Continue_Click sets OK after
        ' validation.
        Dim continueButton As New VelbedorButton With {.Text = "Continue", .Size = New Size(110, 38)}
        AddHandler continueButton.Click, AddressOf Continue_Click
        buttons.Controls.Add(cancel)
        buttons.Controls.Add(continueButton)
        content.Controls.Add(buttons)
        ' Enter runs Continue_Click, and Escape triggers cancel, which closes the form with
        ' Cancel.
        AcceptButton = continueButton
        CancelButton = cancel
        ResumeLayout(True)
    End Sub

    Public ReadOnly Property Options As IconExportOptions
        Get
            Dim result As New IconExportOptions With {
                .Trim = trimBox.Checked,
                .Padding = Convert.ToInt32(paddingInput.Value),
                .OriginalPng = originalBox.Checked,
                .Ico = icoBox.Checked,
                .PixelArt = pixelBox.Checked
            }
            ' For example, checking 32 and 256 yields {32, 256}. Checking nothing yields an empty
            ' array, and Validate decides whether that is allowed.
            result.Sizes = sizeBoxes.Where(Function(b) b.Checked).Select(Function(b) CInt(b.Tag)).ToArray()
            Return result
        End Get
    End Property

    Private Sub Continue_Click(ByVal sender As Object, ByVal e As EventArgs)
        Try
            ' Options builds a fresh object here, and a caller reading Options after OK gets
            ' another one built from the same control state.
            Options.Validate()
            DialogResult = DialogResult.OK
        Catch ex As ArgumentException
            ' Only ArgumentException is caught. The message is shown and the dialog stays open for
            ' correction.
            MessageBox.Show(Me, ex.Message, "Export options", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Try
    End Sub
End Class
