' Hosts a modal dialog that turns ten numeric fields into a grid of cell rectangles over a source
' image and shows them on a scaled preview. Every field change calls RefreshGrid. RefreshGrid
' builds a GridSettings from the inputs and asks it for rectangles sized to the image. It then
' hands the list to the preview, or shows the validation message and disables Apply. The suggest
' button detects icons on a background thread and feeds them through GridSettings.Suggest into the
' Rows and Columns fields. After an OK result the caller reads Rectangles and ReplaceSelections.
Imports System.Runtime.InteropServices

Public Class GridSelectionForm
    Inherits Form

    ''' <summary>
    ''' Keyed by the field captions, so Settings() must use exactly the strings the constructor
    ''' gives the labels.
    ''' </summary>
    Private ReadOnly inputs As New Dictionary(Of String, NumericUpDown)
    Private ReadOnly preview As GridSheetPreview
    Private ReadOnly description As New Label()
    Private ReadOnly applyButton As New VelbedorButton()
    Private ReadOnly replaceBox As New CheckBox() With {.Text = "Replace existing selections", .AutoSize = True}
    Private ReadOnly source As Bitmap
    ''' <summary>
    ''' Replaced rather than modified on each refresh; the preview holds the same list object, and
    ''' Rectangles returns it.
    ''' </summary>
    Private boxes As New List(Of Rectangle)

    Public Sub New(image As Bitmap, hasSelections As Boolean)
        SuspendLayout()
        source = image
        preview = New GridSheetPreview(image) With {.Dock = DockStyle.Fill}
        Text = "Grid selection"
        AutoScaleDimensions = New SizeF(96, 96)
        AutoScaleMode = AutoScaleMode.Dpi
        Font = New Font("Segoe UI", 10)
        ClientSize = New Size(1000, 670)
        MinimumSize = New Size(820, 650)
        StartPosition = FormStartPosition.CenterParent
        BackColor = ThemeColors.PanelBackground
        ForeColor = ThemeColors.TextPrimary
        ShowInTaskbar = False

        Dim mainLayout As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .Padding = New Padding(16), .ColumnCount = 2, .RowCount = 1}
        mainLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 320))
        mainLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        Controls.Add(mainLayout)

        Dim fieldPanel As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = 15, .Padding = New Padding(0, 0, 12, 0)}
        fieldPanel.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 65))
        fieldPanel.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 35))
        mainLayout.Controls.Add(fieldPanel, 0, 0)
        mainLayout.Controls.Add(preview, 1, 0)
        Dim help As New Label() With {.Text = "Adjust the grid against the preview." & vbCrLf & "All distances use source pixels.", .Dock = DockStyle.Fill, .ForeColor = ThemeColors.TextSecondary}
        fieldPanel.RowStyles.Add(New RowStyle(SizeType.Absolute, 56))
        fieldPanel.Controls.Add(help, 0, 0)
        fieldPanel.SetColumnSpan(help, 2)

        Dim fields = {"Rows", "Columns", "Left margin", "Top margin", "Right margin", "Bottom margin", "Horizontal gap", "Vertical gap", "Cell inset", "Label space"}
        For i = 0 To fields.Length - 1
            fieldPanel.RowStyles.Add(New RowStyle(SizeType.Absolute, 34))
            fieldPanel.Controls.Add(New Label() With {.Text = fields(i), .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}, 0, i + 1)
            ' The first two fields, Rows and Columns, take 1 to 500 and start at 4. The rest take
            ' 0 to 30000 and start at 0, the limits GridSettings.Rectangles also checks. The
            ' handler is attached after the initializer sets Value, so these starting values raise
            ' no refresh.
            Dim input = New NumericUpDown() With {.Minimum = If(i < 2, 1D, 0D), .Maximum = If(i < 2, 500D, 30000D), .Value = If(i < 2, 4D, 0D), .Dock = DockStyle.Fill, .BackColor = ThemeColors.InputBackground, .ForeColor = ThemeColors.TextPrimary}
            inputs.Add(fields(i), input)
            fieldPanel.Controls.Add(input, 1, i + 1)
            AddHandler input.ValueChanged, Sub() RefreshGrid()
        Next

        fieldPanel.RowStyles.Add(New RowStyle(SizeType.Absolute, 44))
        Dim suggest As New VelbedorButton() With {
            .Text = "Suggest rows / columns",
            .Dock = DockStyle.Fill
        }
        AddHandler suggest.Click, AddressOf SuggestCounts
        fieldPanel.Controls.Add(suggest, 0, 11)
        fieldPanel.SetColumnSpan(suggest, 2)

        fieldPanel.RowStyles.Add(New RowStyle(SizeType.Absolute, 36))
        ' With no existing selections there is nothing to replace, so the box stays unchecked and
        ' cannot be changed.
        replaceBox.Checked = hasSelections
        replaceBox.Enabled = hasSelections
        fieldPanel.Controls.Add(replaceBox, 0, 12)
        fieldPanel.SetColumnSpan(replaceBox, 2)

        fieldPanel.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        description.Dock = DockStyle.Fill
        description.ForeColor = ThemeColors.TextSecondary
        fieldPanel.Controls.Add(description, 0, 13)
        fieldPanel.SetColumnSpan(description, 2)

        fieldPanel.RowStyles.Add(New RowStyle(SizeType.Absolute, 44))
        Dim buttons As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .WrapContents = False, .Margin = Padding.Empty}
        applyButton.Text = "Apply grid"
        applyButton.Size = New Size(145, 38)
        ' Setting DialogResult closes the modal dialog; the button is enabled only while the
        ' current settings produced a valid grid.
        AddHandler applyButton.Click, Sub() DialogResult = DialogResult.OK
        Dim cancel As New VelbedorButton() With {.Text = "Cancel", .Size = New Size(125, 38), .DialogResult = DialogResult.Cancel}
        buttons.Controls.Add(applyButton)
        buttons.Controls.Add(cancel)
        fieldPanel.Controls.Add(buttons, 0, 14)
        fieldPanel.SetColumnSpan(buttons, 2)

        CancelButton = cancel
        ResumeLayout(True)
        ' Called directly because the starting values raised no ValueChanged, so this draws the
        ' initial 4 × 4 grid or shows why it does not fit.
        RefreshGrid()
    End Sub

    ''' <summary>
    ''' The list from the latest refresh, empty whenever the settings fail validation.
    ''' </summary>
    Public ReadOnly Property Rectangles As IReadOnlyList(Of Rectangle)
        Get
            Return boxes
        End Get
    End Property

    Public ReadOnly Property ReplaceSelections As Boolean
        Get
            Return replaceBox.Checked
        End Get
    End Property

    Private Function Settings() As GridSettings
        Return New GridSettings() With {
            .Rows = CInt(inputs("Rows").Value), .Columns = CInt(inputs("Columns").Value), .Left = CInt(inputs("Left margin").Value), .Top = CInt(inputs("Top margin").Value), .Right = CInt(inputs("Right margin").Value), .Bottom = CInt(inputs("Bottom margin").Value), .GapX = CInt(inputs("Horizontal gap").Value), .GapY = CInt(inputs("Vertical gap").Value), .Inset = CInt(inputs("Cell inset").Value), .LabelHeight = CInt(inputs("Label space").Value)}
    End Function

    Private Sub RefreshGrid()
        ' Settings() indexes all ten fields, so nothing is computed until every input has been
        ' registered.
        If inputs.Count <> 10 Then
            Return
        End If

        Try
            boxes = Settings().Rectangles(source.Size)
            preview.SetBoxes(boxes)
            description.Text = $"{boxes.Count} cells. Label space removes a strip from each cell's bottom; inset shrinks every side. Empty cells can be deleted after applying."
            applyButton.Enabled = True
        Catch ex As ArgumentException
            boxes = New List(Of Rectangle)()
            preview.SetBoxes(boxes)
            description.Text = ex.Message
            applyButton.Enabled = False
        End Try
    End Sub

    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        ' SuggestCounts disables the form while detection runs; refusing to close then keeps the
        ' form and its inputs alive for the code that resumes after the Await.
        If Not Enabled Then
            e.Cancel = True
        End If

        MyBase.OnFormClosing(e)
    End Sub

    ''' <summary>
    ''' Detects the icons in the image and suggests row and column counts when
    ''' they form a regular grid. Only the Rows and Columns fields change,
    ''' leaving the margins, gaps, inset, and label space up to the user.
    ''' </summary>
    Private Async Sub SuggestCounts(sender As Object, e As EventArgs)
        ' Blocks edits and repeated clicks during detection, and makes OnFormClosing refuse to
        ' close.
        Enabled = False
        UseWaitCursor = True

        Try
            ' Detection runs off the UI thread on its own copy of the sheet, so the window keeps
            ' painting the preview from the original while it works.
            Dim regions As List(Of Rectangle)
            Using copy As Bitmap = ImagePixels.Copy(source)
                regions = Await Task.Run(Function() IconDetector.Detect(copy))
            End Using
            ' Nothing comes back when fewer than two nonempty regions are found, when the rows
            ' hold unequal counts, or when the grid would exceed 500 cells.
            Dim suggestion = GridSettings.Suggest(regions)
            If suggestion Is Nothing Then
                MessageBox.Show(Me, "A regular grid could not be inferred. Set rows and columns manually using the preview.", "Grid suggestion", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If

            ' Suggest keeps both counts at least 1 and their product at most 500, inside the
            ' fields' ranges; each assignment that changes a value also triggers RefreshGrid.
            inputs("Rows").Value = suggestion.Rows
            inputs("Columns").Value = suggestion.Columns
            ' Called again because unchanged values raise no ValueChanged, and the check below
            ' needs a boxes list built from the suggested counts.
            RefreshGrid()
            ' A suggestion that does not fit keeps RefreshGrid's reason in the description.
            If boxes.Count > 0 Then description.Text = $"Suggested {suggestion.Rows} rows × {suggestion.Columns} columns. Review margins, gaps, and label space before applying."
        Catch ex As Exception When TypeOf ex Is ArgumentException OrElse TypeOf ex Is InvalidOperationException OrElse TypeOf ex Is ExternalException OrElse TypeOf ex Is OutOfMemoryException
            MessageBox.Show(Me, "Grid suggestion could not finish. " & ex.Message, "Grid selection")
        Finally
            ' Runs on every exit, including the early Return when no grid is inferred.
            Enabled = True
            UseWaitCursor = False
        End Try
    End Sub
End Class

''' <summary>
''' Paints the source image scaled to fit and centered, and outlines each cell rectangle at the same
''' scale.
''' </summary>
Friend Class GridSheetPreview
    Inherits Control

    Private ReadOnly source As Bitmap
    Private boxes As IReadOnlyList(Of Rectangle) = New List(Of Rectangle)()

    Public Sub New(image As Bitmap)
        source = image
        DoubleBuffered = True
        BackColor = ThemeColors.WindowBackground
    End Sub

    ''' <summary>
    ''' Keeps the given list by reference and repaints; the form passes a new list on every refresh.
    ''' </summary>
    Public Sub SetBoxes(value As IReadOnlyList(Of Rectangle))
        boxes = value
        Invalidate()
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)

        ' A collapsed control has nothing to draw into.
        If ClientSize.Width < 1 OrElse ClientSize.Height < 1 Then
            Return
        End If

        ' One factor for both axes keeps the aspect ratio. For an 800 × 600 client and a 1600 ×
        ' 800 source, the factor is 0.5 and the image draws 800 × 400 at (0, 100). A 100 × 100 box
        ' at (200, 100) then appears as 50 × 50 at (100, 150).
        Dim factor As Double = Math.Min(ClientSize.Width / source.Width, ClientSize.Height / source.Height)
        Dim x As Single = CSng((ClientSize.Width - source.Width * factor) / 2.0)
        Dim y As Single = CSng((ClientSize.Height - source.Height * factor) / 2.0)
        e.Graphics.DrawImage(source, x, y, CSng(source.Width * factor), CSng(source.Height * factor))

        ' Line width follows the screen scale: 1 at 96 DPI, 2 at 192, and never below 1.
        Using pen As New Pen(ThemeColors.Accent, Math.Max(1.0F, Me.ScreenDpi() / 96.0F))
            For Each box As Rectangle In boxes
                e.Graphics.DrawRectangle(pen, x + CSng(box.X * factor), y + CSng(box.Y * factor),
                                         CSng(box.Width * factor), CSng(box.Height * factor))
            Next
        End Using
    End Sub
End Class
