' Draws a Button entirely itself. OnPaint first paints the parent's background under the control,
' then fills and outlines a rounded path, and draws an optional image to the left of the text plus
' a focus rectangle. Three flags (mouseInside, mousePressed, keyboardPressed) are set and cleared
' by the mouse, key, capture, focus and enabled overrides, each of which ends with Invalidate.
' OnPaint chooses the fill from these flags in order: disabled colours, then pressed, then hover,
' otherwise BackColor. Radius, outline width and image and text offsets are given at 96 DPI and
' multiplied by ScreenDpi()/96 at paint time.
Imports System.ComponentModel
Imports System.Drawing.Drawing2D

''' <summary>
''' A custom button control that draws itself entirely with GDI+ so it sits
''' flush against the dark canvas - no white standard-button chrome around it.
''' </summary>
Public Class VelbedorButton
  Inherits Button

  ''' <summary>
  ''' Corner radius at 96 DPI, scaled when painting.
  ''' </summary>
  Private _cornerRadius As Integer = 9
  Private _borderColor As Color = ThemeColors.Accent

    ''' <summary>
    ''' Pointer is over the control, left button went down on it, and Space is held, respectively.
    ''' </summary>
    Private mouseInside As Boolean
    Private mousePressed As Boolean
    Private keyboardPressed As Boolean

    ''' <summary>
    ''' DefaultValue(9) must equal the field's initial value, or the designer treats the initial
    ''' radius as a change and serializes it.
    ''' </summary>
    <Category("Velbedor"), DefaultValue(9)>
    Public Property CornerRadius As Integer
        Get
            Return _cornerRadius
        End Get
        Set
            ' Negative values clamp to 0, which GetRoundPath draws as a plain rectangle.
            _cornerRadius = Math.Max(0, Value)
            Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' Visible makes the designer serialize the colour even though no default is declared.
    ''' </summary>
    <Category("Velbedor"), DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)>
    Public Property BorderColor As Color
        Get
            Return _borderColor
        End Get
        Set
            _borderColor = Value
            Invalidate()
        End Set
    End Property

    Public Sub New()
        ' A flat style with a zero border and no visual-style back colour removes the stock
        ' chrome, and UserPaint below hands all drawing to OnPaint.
        FlatStyle = FlatStyle.Flat
        FlatAppearance.BorderSize = 0
        UseVisualStyleBackColor = False

        BackColor = ThemeColors.ButtonBackground
        ForeColor = ThemeColors.TextPrimary
        Font = New Font("Segoe UI Semibold", 11.0F)
        Cursor = Cursors.Hand

        DoubleBuffered = True
        ' AllPaintingInWmPaint with OptimizedDoubleBuffer puts the copied parent background and
        ' the button into one buffer, so hover repaints do not flicker.
        SetStyle(ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw, True)
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        ' The parent background goes down first so the anti-aliased corners outside the path blend
        ' with whatever the parent shows there.
        PaintParentBackground(e)

        ' Below 4 px the inset rectangle (Width - 3) would be zero or negative, so only the
        ' background is drawn.
        If Width < 4 OrElse Height < 4 Then
            Return
        End If

        e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
        Dim dpiScale As Single = Me.ScreenDpi() / 96.0F
        Dim fillColor As Color = BackColor
        Dim outlineColor As Color = BorderColor
        Dim textColor As Color = ForeColor

        If Not Enabled Then
            fillColor = ThemeColors.InputBackground
            outlineColor = ThemeColors.Border
            textColor = ThemeColors.TextDisabled
        ElseIf keyboardPressed OrElse (mousePressed AndAlso mouseInside) Then
            fillColor = ThemeColors.ButtonPressed
        ElseIf mouseInside Then
            fillColor = ThemeColors.ButtonHover
        End If

        ' The rectangle is inset by 1 px and shrunk by 3 so the outline pen stays within the
        ' control. At 96 DPI a 100×38 button gets (1,1,97,35) with radius 9, and at 192 DPI the
        ' radius is 18.
        Using path As GraphicsPath = GetRoundPath(New Rectangle(1, 1, Width - 3, Height - 3), CInt(CornerRadius * dpiScale))
            Using brush As New SolidBrush(fillColor)
                e.Graphics.FillPath(brush, path)
            End Using

            ' The pen is 1.5 px at 96 DPI and never thinner than 1 px.
            Using pen As New Pen(outlineColor, Math.Max(1.0F, 1.5F * dpiScale))
                e.Graphics.DrawPath(pen, path)
            End Using
        End Using

        Dim textRect As Rectangle = ClientRectangle
        Dim textFlags = TextFormatFlags.VerticalCenter Or TextFormatFlags.SingleLine Or TextFormatFlags.EndEllipsis
        ' Without mnemonics an ampersand is drawn literally, and with mnemonics but hidden
        ' keyboard cues the prefix character is still consumed and its underline hidden.
        If Not UseMnemonic Then
            textFlags = textFlags Or TextFormatFlags.NoPrefix
        ElseIf Not ShowKeyboardCues Then
            textFlags = textFlags Or TextFormatFlags.HidePrefix
        End If

        If Image IsNot Nothing Then
            Dim imageLeft As Integer = CInt(12.0F * dpiScale)
            ' The icon is 26 px at 96 DPI but shrinks to leave 7 px above and below, and is never
            ' under 1: a 38 px high button at 96 DPI gets min(26, 24) = 24.
            Dim imageSize As Integer = Math.Max(1, Math.Min(CInt(26.0F * dpiScale), Height - CInt(14.0F * dpiScale)))
            Dim imageRect As New Rectangle(imageLeft, (Height - imageSize) \ 2, imageSize, imageSize)
            If Enabled Then
                e.Graphics.DrawImage(Image, imageRect)
            Else
                ' DrawImageDisabled draws at the bitmap's own size, so the image is first resized
                ' into a temporary bitmap of imageRect.Size.
                Using disabledImage As New Bitmap(Image, imageRect.Size)
                    ControlPaint.DrawImageDisabled(e.Graphics, disabledImage, imageRect.X, imageRect.Y, fillColor)
                End Using
            End If

            ' Text starts 10 px (scaled) right of the icon and keeps a right margin equal to
            ' imageLeft, left-aligned instead of centred.
            Dim textLeft As Integer = imageRect.Right + CInt(10.0F * dpiScale)
            textRect = New Rectangle(textLeft, 0, Math.Max(1, Width - textLeft - imageLeft), Height)
            textFlags = textFlags Or TextFormatFlags.Left
        Else
            textFlags = textFlags Or TextFormatFlags.HorizontalCenter
        End If

        TextRenderer.DrawText(e.Graphics, Text, Font, textRect, textColor, textFlags)

        ' The focus rectangle is inset at least 4 px and skipped when the button is too small to
        ' leave it a positive size.
        If Enabled AndAlso Focused AndAlso ShowFocusCues Then
            Dim inset As Integer = Math.Max(4, CInt(5.0F * dpiScale))
            Dim focusRect As Rectangle = ClientRectangle
            focusRect.Inflate(-inset, -inset)
            If focusRect.Width > 0 AndAlso focusRect.Height > 0 Then
                ControlPaint.DrawFocusRectangle(e.Graphics, focusRect, ThemeColors.TextPrimary, fillColor)
            End If
        End If
    End Sub

    Protected Overrides Sub OnMouseEnter(e As EventArgs)
        mouseInside = True
        MyBase.OnMouseEnter(e)
        Invalidate()
    End Sub

    Protected Overrides Sub OnMouseLeave(e As EventArgs)
        mouseInside = False
        MyBase.OnMouseLeave(e)
        Invalidate()
    End Sub

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        ' Only a left press on an enabled button counts, and the base call still runs so Button's
        ' own click handling is unchanged.
        If Enabled AndAlso e.Button = MouseButtons.Left Then
            mousePressed = True
        End If
        MyBase.OnMouseDown(e)
        Invalidate()
    End Sub

    Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
        If e.Button = MouseButtons.Left Then
            mousePressed = False
        End If
        ' Hover is recomputed from the release point because the pointer may have left while the
        ' mouse was captured.
        mouseInside = ClientRectangle.Contains(e.Location)
        MyBase.OnMouseUp(e)
        Invalidate()
    End Sub

    Protected Overrides Sub OnMouseCaptureChanged(e As EventArgs)
        ' Losing capture without a button-up clears the press, so the button cannot stay drawn
        ' pressed.
        If Not Capture Then
            mousePressed = False
        End If
        MyBase.OnMouseCaptureChanged(e)
        Invalidate()
    End Sub

    Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
        ' Only Space without modifiers sets the flag, while key-up clears it whatever modifiers
        ' are held.
        If Enabled AndAlso e.KeyCode = Keys.Space AndAlso e.Modifiers = Keys.None Then
            keyboardPressed = True
        End If
        MyBase.OnKeyDown(e)
        Invalidate()
    End Sub

    Protected Overrides Sub OnKeyUp(e As KeyEventArgs)
        If e.KeyCode = Keys.Space Then
            keyboardPressed = False
        End If
        MyBase.OnKeyUp(e)
        Invalidate()
    End Sub

    Protected Overrides Sub OnGotFocus(e As EventArgs)
        MyBase.OnGotFocus(e)
        Invalidate()
    End Sub

    Protected Overrides Sub OnLostFocus(e As EventArgs)
        ' After focus moves away, the matching key-up or mouse-up may never reach this control, so
        ' both presses are cleared here.
        keyboardPressed = False
        mousePressed = False
        MyBase.OnLostFocus(e)
        Invalidate()
    End Sub

    Protected Overrides Sub OnEnabledChanged(e As EventArgs)
        mousePressed = False
        keyboardPressed = False
        ' Re-enabling while the pointer is already over the button restores hover at once.
        ' IsHandleCreated avoids calling PointToClient before the control has a window.
        mouseInside = Enabled AndAlso IsHandleCreated AndAlso ClientRectangle.Contains(PointToClient(MousePosition))
        MyBase.OnEnabledChanged(e)
        Invalidate()
    End Sub

    Protected Overrides Sub OnChangeUICues(e As UICuesEventArgs)
        MyBase.OnChangeUICues(e)
        ' Cue changes affect the prefix underline and the focus rectangle, so the button repaints.
        Invalidate()
    End Sub

    Private Shared Function GetRoundPath(bounds As Rectangle, radius As Integer) As GraphicsPath
        Dim path As New GraphicsPath()
        ' The radius is clamped to half the shorter side: bounds 97×35 with radius 30 give r = 17,
        ' so opposite arcs meet without overlapping.
        Dim r As Integer = Math.Max(0, Math.Min(radius, Math.Min(bounds.Width, bounds.Height) \ 2))

        If r = 0 Then
            path.AddRectangle(bounds)
            Return path
        End If

        Dim diameter As Integer = r * 2
        ' Arcs run clockwise from top-left, the straight edges are implied between consecutive
        ' arcs, and CloseFigure joins the last arc back to the first.
        path.AddArc(bounds.Left, bounds.Top, diameter, diameter, 180.0F, 90.0F)
        path.AddArc(bounds.Right - diameter, bounds.Top, diameter, diameter, 270.0F, 90.0F)
        path.AddArc(bounds.Right - diameter, bounds.Bottom - diameter, diameter, diameter, 0.0F, 90.0F)
        path.AddArc(bounds.Left, bounds.Bottom - diameter, diameter, diameter, 90.0F, 90.0F)
        path.CloseFigure()

        Return path
    End Function

    Private Sub PaintParentBackground(e As PaintEventArgs)
        If Parent Is Nothing Then
            ' Without a parent there is no background to copy, so the theme window colour is used.
            e.Graphics.Clear(ThemeColors.WindowBackground)
            Return
        End If

        ' The state is saved so the translation is undone in Finally even if the parent's
        ' background painting throws.
        Dim state As GraphicsState = e.Graphics.Save()
        Try
            ' Shifting by -Left,-Top lets the parent paint in its own coordinates, with this
            ' control's bounds in parent coordinates as the clip rectangle.
            e.Graphics.TranslateTransform(-Left, -Top)
            Using parentEventArgs As New PaintEventArgs(e.Graphics, New Rectangle(Left, Top, Width, Height))
                InvokePaintBackground(Parent, parentEventArgs)
            End Using
        Finally
            e.Graphics.Restore(state)
        End Try
    End Sub
End Class
