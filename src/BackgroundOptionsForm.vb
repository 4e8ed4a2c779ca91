' Runs a modal dialog that collects the settings for background removal and returns them through
' read-only properties once it closes. The constructor fills the controls from the caller's
' values, then builds a one-column layout of nine fixed-height rows. The caller reads KeyColor and
' the other properties after ShowDialog returns. The protect and smooth checkboxes are disabled
' while "all matching" is checked, because BackgroundRemover.Remove applies those two options only
' in connected-region mode.
Imports System.ComponentModel

Partial Public Class BackgroundOptionsForm

    ''' <summary>
    ''' The optional parameters default to True, the same defaults that BackgroundRemover.Remove
    ''' uses for protectDetails and smoothEdges.
    ''' </summary>
    Public Sub New(color As Color, tolerance As Integer, allMatching As Boolean, autoColor As Boolean, Optional protectDetails As Boolean = True, Optional smoothEdges As Boolean = True)
        ' Paired with ResumeLayout(True) at the end, so the whole layout is calculated once after
        ' every control has been added.
        SuspendLayout()
        Text = "Background removal"
        Font = New Font("Segoe UI", 10.0!)
        ' With Dpi scaling and a 96 DPI base, every fixed pixel size below is written at 96 DPI
        ' and is scaled up on higher-DPI displays.
        AutoScaleDimensions = New SizeF(96.0!, 96.0!)
        AutoScaleMode = AutoScaleMode.Dpi
        ClientSize = New Size(520, 410)
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        BackColor = ThemeColors.PanelBackground
        ForeColor = ThemeColors.TextPrimary

        KeyColor = color
        toleranceInput.Value = tolerance
        toleranceInput.BackColor = ThemeColors.InputBackground
        toleranceInput.ForeColor = ThemeColors.TextPrimary
        protectOption.Checked = protectDetails
        smoothOption.Checked = smoothEdges
        allOption.Checked = allMatching
        ' Set by hand here because the CheckedChanged handler is attached only after
        ' allOption.Checked is assigned, so it never ran for the starting value.
        protectOption.Enabled = Not allMatching
        smoothOption.Enabled = Not allMatching
        AddHandler allOption.CheckedChanged, Sub()
            protectOption.Enabled = Not allOption.Checked
            smoothOption.Enabled = Not allOption.Checked
        End Sub
        autoOption.Checked = autoColor

        Dim mainLayout As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .Padding = New Padding(18),
            .ColumnCount = 1,
            .RowCount = 9
        }
        ' There are nine heights, one for each row index from 0 to 8 used below. The 80-pixel row
        ' holds the wrapping help text, and the last row holds the buttons.
        For Each rowHeight As Integer In {32, 32, 42, 42, 32, 32, 34, 80, 44}
            mainLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, rowHeight))
        Next

        mainLayout.Controls.Add(enabledOption, 0, 0)
        mainLayout.Controls.Add(autoOption, 0, 1)
        Dim pickColor As New VelbedorButton With {.Text = "Choose background color…", .Dock = DockStyle.Fill, .Margin = New Padding(0, 0, 0, 6)}
        ' Only an OK result changes anything. Choosing a color by hand clears the automatic option
        ' so the caller uses KeyColor, and the caption then shows the chosen RGB values but not
        ' alpha.
        AddHandler pickColor.Click, Sub()
            Using dialog As New ColorDialog With {.Color = KeyColor, .FullOpen = True}
                If dialog.ShowDialog(Me) = DialogResult.OK Then
                    KeyColor = dialog.Color
                    autoOption.Checked = False
                    pickColor.Text = $"Background: {KeyColor.R}, {KeyColor.G}, {KeyColor.B}"
                End If
            End Using
        End Sub
        mainLayout.Controls.Add(pickColor, 0, 2)

        Dim toleranceRow As New FlowLayoutPanel With {
            .Dock = DockStyle.Fill,
            .WrapContents = False,
            .Margin = Padding.Empty
        }
        toleranceRow.Controls.Add(New Label With {
            .Text = "Color tolerance",
            .AutoSize = True,
            .Padding = New Padding(0, 4, 12, 0)
        })
        toleranceRow.Controls.Add(toleranceInput)
        mainLayout.Controls.Add(toleranceRow, 0, 3)
        mainLayout.Controls.Add(protectOption, 0, 4)
        mainLayout.Controls.Add(smoothOption, 0, 5)
        mainLayout.Controls.Add(allOption, 0, 6)
        mainLayout.Controls.Add(New Label With {
            .Text = "Protect dark details seals small breaks in icon outlines. Smooth edges reduces dark fringes. The inside-icons option also removes matching interior colors. Uncheck Remove background to restore the original.",
            .Dock = DockStyle.Fill,
            .ForeColor = ThemeColors.TextSecondary,
            .Font = New Font("Segoe UI", 9.0!)
        }, 0, 7)

        Dim buttons As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = 1,
            .Margin = Padding.Empty
        }
        ' Two equal percentage columns split the row evenly between Apply and Cancel.
        buttons.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50.0!))
        buttons.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50.0!))
        ' Setting DialogResult on each button closes the modal form with that result, so neither
        ' button needs a click handler.
        Dim applyButton As New VelbedorButton With {.Text = "Apply", .DialogResult = DialogResult.OK, .Dock = DockStyle.Fill}
        Dim cancelActionButton As New VelbedorButton With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .Dock = DockStyle.Fill}
        buttons.Controls.Add(applyButton, 0, 0)
        buttons.Controls.Add(cancelActionButton, 1, 0)
        mainLayout.Controls.Add(buttons, 0, 8)

        Controls.Add(mainLayout)
        ' Enter presses Apply and Esc presses Cancel.
        AcceptButton = applyButton
        CancelButton = cancelActionButton
        ResumeLayout(True)
    End Sub

    ''' <summary>
    ''' Hidden stops the designer from writing this runtime-only value into generated code.
    ''' </summary>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property KeyColor As Color

    ''' <summary>
    ''' Each property reads its control's current state, so it reflects the user's last change when
    ''' read after the dialog closes.
    ''' </summary>
    Public ReadOnly Property RemovalEnabled As Boolean
        Get
            Return enabledOption.Checked
        End Get
    End Property

    Public ReadOnly Property AutomaticColor As Boolean
        Get
            Return autoOption.Checked
        End Get
    End Property

    Public ReadOnly Property AllMatching As Boolean
        Get
            Return allOption.Checked
        End Get
    End Property

    Public ReadOnly Property Tolerance As Integer
        Get
            ' CInt rounds any fractional value to the nearest integer, so Tolerance is always a
            ' whole number.
            Return CInt(toleranceInput.Value)
        End Get
    End Property

    Public ReadOnly Property ProtectDetails As Boolean
        Get
            Return protectOption.Checked
        End Get
    End Property

    Public ReadOnly Property SmoothEdges As Boolean
        Get
            Return smoothOption.Checked
        End Get
    End Property

End Class
