' Paints a header panel in two stages. OnPaintBackground fills a four-stop horizontal gradient,
' draws a fixed fractional crop of the artwork at 85% opacity toward the right, and feathers both
' its sides with fades whose opaque colours come from GradientColor. It then draws a thin accent
' line along the bottom. OnPaint afterwards draws the logo, a two-line title and the version text
' on top. Both images are loaded once in the constructor from a Resources folder beside the
' executable, and a missing file only skips its drawing step.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.IO

''' <summary>
''' The branded header. A cropped section of the project's source artwork sits
''' behind the title (faded into the dark gradient so text stays legible), with
''' the logo at the left.
''' </summary>
Public Class VelbedorHeaderPanel
  Inherits Panel

  Private ReadOnly artwork As Image ' source artwork; only a cropped section of it shows
  ''' <summary>
  ''' Stays Nothing when the logo file does not exist.
  ''' </summary>
  Private ReadOnly logo As Image

  Public Sub New()
    DoubleBuffered = True
    ResizeRedraw = True

    ' FromFile locks the file for the lifetime of the Image object.
    ' A bitmap copy releases the lock while keeping the artwork.
    Dim artworkPath As String = Path.Combine(AppContext.BaseDirectory, "Resources", "icon-extractor-header.png")
    ' A missing file leaves the field Nothing, and painting checks for that instead of failing.
    If File.Exists(artworkPath) Then
      Using source As Image = Image.FromFile(artworkPath)
        artwork = New Bitmap(source)
      End Using
    End If

    Dim logoPath As String = Path.Combine(AppContext.BaseDirectory, "Resources", "velbedor_logo_256.png")
    If File.Exists(logoPath) Then
      Using source As Image = Image.FromFile(logoPath)
        logo = New Bitmap(source)
      End Using
    End If
  End Sub

  Protected Overrides Sub OnPaintBackground(e As PaintEventArgs)
    ' A zero-sized client rectangle cannot back a LinearGradientBrush, so painting stops here.
    If ClientSize.Width < 1 OrElse ClientSize.Height < 1 Then Return

    Dim dpiScale As Single = Me.ScreenDpi() / 96.0F
    Using gradient As New LinearGradientBrush(ClientRectangle, Color.Black, Color.Black, LinearGradientMode.Horizontal)
      ' These colours and positions are repeated in GradientColor and must be changed together
      ' there.
      gradient.InterpolationColors = New ColorBlend With {
        .Colors = New Color() {
          Color.FromArgb(6, 19, 33),
          Color.FromArgb(13, 40, 65),
          Color.FromArgb(17, 58, 85),
          Color.FromArgb(7, 24, 40)
        },
        .Positions = New Single() {0.0F, 0.42F, 0.72F, 1.0F}
      }
      e.Graphics.FillRectangle(gradient, ClientRectangle)
    End Using

    If artwork IsNot Nothing Then
      ' The crop starts 44.5% across and 18% down and is 39% wide and 62% tall, so a 1000×800
      ' artwork gives (445, 144, 390, 496).
      Dim artworkCrop As New RectangleF(
                artwork.Width * 0.445F,
                artwork.Height * 0.18F,
                artwork.Width * 0.39F,
                artwork.Height * 0.62F)
      ' The drawn artwork is 15% taller than the panel and vertically centred, so it overhangs top
      ' and bottom equally. Its width keeps the crop's aspect: a 100 px panel with the example
      ' crop gives 115 high by about 90.4 wide.
      Dim destinationHeight As Single = Height * 1.15F
      Dim destinationWidth As Single = destinationHeight * artworkCrop.Width / artworkCrop.Height
      ' The right edge sits 155 px (scaled) from the panel's right, the same width the title area
      ' leaves free for the version text.
      Dim destinationBounds As New RectangleF(
                ClientSize.Width - 155.0F * dpiScale - destinationWidth, (Height - destinationHeight) / 2.0F, destinationWidth, destinationHeight)

      e.Graphics.InterpolationMode = InterpolationMode.HighQualityBicubic
      Using attributes As New ImageAttributes()
        Dim alphaMatrix As New ColorMatrix()
        ' Matrix33 scales each pixel's alpha, so the artwork is drawn at 85% opacity over the
        ' gradient.
        alphaMatrix.Matrix33 = 0.85F
        attributes.SetColorMatrix(alphaMatrix)
        e.Graphics.DrawImage(
                    artwork,
                    Rectangle.Round(destinationBounds),
                    artworkCrop.X, artworkCrop.Y, artworkCrop.Width, artworkCrop.Height,
                GraphicsUnit.Pixel, attributes)
      End Using

      ' Feather the artwork into the gradient so no hard crop edge is visible.
      Dim fade As Single = Math.Min(60.0F * dpiScale, destinationWidth / 3.0F)
      ' Each fade's opaque end takes the gradient colour at that artwork edge, given as a fraction
      ' of the panel width, so it matches the background beneath. The fade is at most 60 px scaled
      ' or a third of the artwork width.
      Dim leftColor As Color = GradientColor(destinationBounds.Left / ClientSize.Width)
      Dim rightColor As Color = GradientColor(destinationBounds.Right / ClientSize.Width)
      Using leftFade As New LinearGradientBrush(
                New RectangleF(destinationBounds.Left, 0, fade, Height),
                leftColor,
                Color.FromArgb(0, leftColor),
                LinearGradientMode.Horizontal)
        ' The left fade runs from opaque at the artwork's left edge to transparent inward, and the
        ' right fade mirrors it.
        e.Graphics.FillRectangle(leftFade, destinationBounds.Left, 0, fade, Height)
      End Using

      Using rightFade As New LinearGradientBrush(
                New RectangleF(destinationBounds.Right - fade, 0, fade, Height),
                Color.FromArgb(0, rightColor),
                rightColor,
                LinearGradientMode.Horizontal)
        e.Graphics.FillRectangle(rightFade, destinationBounds.Right - fade, 0, fade, Height)
      End Using
    End If

    Using accentGradient As New LinearGradientBrush(
            ClientRectangle,
            Color.FromArgb(0, 190, 255),
            Color.FromArgb(10, 48, 72),
            LinearGradientMode.Horizontal)
      ' The accent line is one scaled pixel high, never under 1, drawn along the bottom edge and
      ' darkening from left to right.
      e.Graphics.FillRectangle(accentGradient, 0, Height - Math.Max(1.0F, dpiScale), Width, Math.Max(1.0F, dpiScale))
    End Using
  End Sub

  ' Matches the header gradient's stops at the given horizontal position, so the
  ' faded edges of the artwork blend seamlessly back into the background.
  Private Shared Function GradientColor(position As Single) As Color
    Dim colors As Color() = {
      Color.FromArgb(6, 19, 33),
      Color.FromArgb(13, 40, 65),
      Color.FromArgb(17, 58, 85),
      Color.FromArgb(7, 24, 40)
    }
    Dim stops As Single() = {0.0F, 0.42F, 0.72F, 1.0F}
    ' Clamping maps positions left of or beyond the panel to the end colours.
    position = Clamp(position, 0.0F, 1.0F)

    ' Finds the first segment whose upper stop is at least the position and interpolates each
    ' channel linearly: position 0.57 lies in 0.42–0.72 with amount 0.5, giving (15, 49, 75).
    For index As Integer = 0 To stops.Length - 2
      If position <= stops(index + 1) Then
        Dim amount As Single = (position - stops(index)) / (stops(index + 1) - stops(index))
        Return Color.FromArgb(
                    CInt(colors(index).R + (CInt(colors(index + 1).R) - colors(index).R) * amount),
                    CInt(colors(index).G + (CInt(colors(index + 1).G) - colors(index).G) * amount),
                    CInt(colors(index).B + (CInt(colors(index + 1).B) - colors(index).B) * amount))
      End If
    Next

    ' Returned only when no segment matched in the loop.
    Return colors(colors.Length - 1)
  End Function

  Protected Overrides Sub OnPaint(e As PaintEventArgs)
    MyBase.OnPaint(e)
    Dim dpiScale As Single = Me.ScreenDpi() / 96.0F

    ' The logo is 64 px at 96 DPI but shrinks to leave 10 px above and below, so a 60 px high
    ' panel at 96 DPI gets 40.
    Dim logoSize As Integer = CInt(Math.Min(64.0F * dpiScale, Height - 20.0F * dpiScale))
    If logo IsNot Nothing Then
      e.Graphics.DrawImage(logo, New Rectangle(CInt(12.0F * dpiScale), (Height - logoSize) \ 2, logoSize, logoSize))
    End If

    Dim textLeft As Integer = CInt(92.0F * dpiScale)
    ' Text starts at 92 px scaled, right of the logo, and its width leaves 155 px scaled at the
    ' right for the version column, never less than 1.
    Dim textWidth As Integer = Math.Max(1, ClientSize.Width - textLeft - CInt(155.0F * dpiScale))
    ' Both fonts are created and disposed on every paint.
    Using titleFont As New Font("Segoe UI Semibold", 19.0F)
      Using subtitleFont As New Font("Segoe UI", 10.0F)
        Dim titleHeight As Integer = TextRenderer.MeasureText("VELBEDOR  |  ICON EXTRACTOR", titleFont).Height
        Dim subtitleHeight As Integer = TextRenderer.MeasureText("Your icon sheets. Ready for a closer look.", subtitleFont).Height
        Dim lineSpacing As Integer = CInt(2.0F * dpiScale)
        ' The measured heights let the title and subtitle be centred vertically as one block with
        ' 2 px (scaled) between them.
        Dim textTop As Integer = (Height - titleHeight - lineSpacing - subtitleHeight) \ 2
        Dim textFlags As TextFormatFlags = TextFormatFlags.NoPadding Or TextFormatFlags.EndEllipsis Or TextFormatFlags.SingleLine Or TextFormatFlags.VerticalCenter

        TextRenderer.DrawText(e.Graphics, "VELBEDOR  |  ICON EXTRACTOR", titleFont, New Rectangle(textLeft, textTop, textWidth, titleHeight), ThemeColors.TextPrimary, textFlags)
        TextRenderer.DrawText(e.Graphics, "Your icon sheets. Ready for a closer look.", subtitleFont, New Rectangle(textLeft, textTop + titleHeight + lineSpacing, textWidth, subtitleHeight), ThemeColors.TextSecondary, textFlags)
        ' The version string drops everything from the first '+' in ProductVersion and is shown on
        ' two lines, right-aligned in the 130 px column.
        Dim versionText As String = "VERSION" & vbCrLf & "v" & Application.ProductVersion.Split("+"c)(0)
        TextRenderer.DrawText(e.Graphics, versionText, subtitleFont, New Rectangle(ClientSize.Width - CInt(145.0F * dpiScale), 0, CInt(130.0F * dpiScale), Height), ThemeColors.Accent, TextFormatFlags.Right Or TextFormatFlags.VerticalCenter)
      End Using
    End Using
  End Sub

  Protected Overrides Sub Dispose(disposing As Boolean)
    If disposing Then
      ' Disposes the bitmap copies made in the constructor.
      artwork?.Dispose()
      logo?.Dispose()
    End If
    MyBase.Dispose(disposing)
  End Sub
End Class
