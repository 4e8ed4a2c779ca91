Partial Class ExportOptionsForm
    Inherits Form

    Private ReadOnly trimBox As New CheckBox With {.Text = "Trim transparent borders", .AutoSize = True}
    Private ReadOnly originalBox As New CheckBox With {.Text = "Original-size PNG", .Checked = True, .AutoSize = True}
    Private ReadOnly icoBox As New CheckBox With {.Text = "Windows ICO (16 through 256 pixels)", .AutoSize = True}
    Private ReadOnly pixelBox As New CheckBox With {.Text = "Pixel art: nearest-neighbor resizing", .AutoSize = True}
    Private ReadOnly paddingInput As New NumericUpDown With {.Minimum = 0, .Maximum = 128, .Width = 70}
End Class
