' Builds a window that previews one bitmap. The constructor lays out a three-row table: a caption,
' a CropView filling the middle, and a strip of buttons wired to the view and to a PNG save
' dialog. CropView holds the bitmap returned by ImagePixels.Copy and paints it centred over a
' DPI-scaled checkerboard, either fitted to the client area or at 1:1, depending on ActualSize.
' The save handler writes the crop argument itself, not the view's bitmap, so the caller's bitmap
' must stay usable while the window is open.
Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports System.IO

''' <summary>
''' Shows the selected icon's native bitmap - checkered where transparent -
''' so the whole picture can be inspected even when the panel is small.
''' Toggles between fit-to-window and 100% (actual pixels).
''' A crop can also be saved as PNG.
''' </summary>
Public Class CropPreviewForm
  Inherits Form
  ''' <summary>
  ''' The view owns the bitmap it draws, while the save button reads the constructor's crop argument
  ''' instead.
  ''' </summary>
  Private ReadOnly preview As CropView

  Public Sub New(crop As Bitmap, name As String)
    preview = New CropView() With {
            .Dock = DockStyle.Fill
        }

    ' Layout stays suspended while properties and children are set, and ResumeLayout(True) at the
    ' end performs a single layout pass.
    SuspendLayout()

    Text = "Crop preview — " & name
    Font = New Font("Segoe UI", 10.0F)
    ' With Dpi scaling and a 96 base, the sizes below are written for 96 DPI and scaled by the
    ' current DPI over 96, e.g. 1.5 times at 144 DPI.
    AutoScaleDimensions = New SizeF(96.0F, 96.0F)
    AutoScaleMode = AutoScaleMode.Dpi
    ClientSize = New Size(620, 550)
    MinimumSize = New Size(400, 350)
    StartPosition = FormStartPosition.CenterParent
    BackColor = ThemeColors.PanelBackground
    ForeColor = ThemeColors.TextPrimary

    ' SetImage disposes any bitmap the view held before and keeps the result of ImagePixels.Copy,
    ' which the view disposes along with itself.
    preview.SetImage(crop)

    Dim content As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 3,
            .Padding = New Padding(14)
        }
    ' Row 0 is a fixed 36 px caption and row 2 a fixed 48 px button strip, and the preview in row
    ' 1 takes all remaining height.
    content.RowStyles.Add(New RowStyle(SizeType.Absolute, 36))
    content.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
    content.RowStyles.Add(New RowStyle(SizeType.Absolute, 48))

    ' The caption reports the source size of crop, not the drawn size, so it does not change
    ' between Fit and 100%.
    content.Controls.Add(New Label() With {
            .Text = $"{name}   •   {crop.Width} × {crop.Height} source pixels",
            .Dock = DockStyle.Fill,
            .ForeColor = ThemeColors.Accent,
            .AutoEllipsis = True}, 0, 0)

    content.Controls.Add(preview, 0, 1)

    Dim actions As New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .WrapContents = False
        }
    Dim fitButton As New VelbedorButton() With {
            .Text = "Fit",
            .Size = New Size(85, 38)
        }
    Dim actualButton As New VelbedorButton() With {
            .Text = "100%",
            .Size = New Size(85, 38)
        }
    Dim saveButton As New VelbedorButton() With {
            .Text = "Save PNG…",
            .Size = New Size(125, 38)
        }

    ' Fit and 100% only flip ActualSize, and its setter invalidates the view so the next paint
    ' recomputes the scale.
    AddHandler fitButton.Click, Sub() preview.ActualSize = False
    AddHandler actualButton.Click, Sub() preview.ActualSize = True
    AddHandler saveButton.Click, Sub(sender, e)
                                     Using dialog As New SaveFileDialog() With {
                                             .Filter = "PNG image|*.png",
                                             .FileName = IconNames.PngFileName(name),
                                             .DefaultExt = "png",
                                             .AddExtension = True,
                                             .OverwritePrompt = True
                                         }
                                         ' Cancelling the dialog returns without writing anything.
                                         If dialog.ShowDialog(Me) <> DialogResult.OK Then Return

                                         Try
                                             ' Only I/O, access and GDI+ ExternalException
                                             ' failures are caught and shown to the user, and any
                                             ' other exception propagates out of the click
                                             ' handler.
                                             PngExporter.SavePng(crop, dialog.FileName, True)
                                         Catch ex As Exception When TypeOf ex Is IOException OrElse
                                                                    TypeOf ex Is UnauthorizedAccessException OrElse
                                                                    TypeOf ex Is Runtime.InteropServices.ExternalException
                                             ' An unwritable folder, locked file, etc.: tell the user instead of crashing.
                                             MessageBox.Show(Me, "PNG could not be saved. " & ex.Message, "Save PNG",
                                                             MessageBoxButtons.OK, MessageBoxIcon.Warning)
                                         End Try
                                     End Using
                                 End Sub

    actions.Controls.AddRange({fitButton, actualButton, saveButton})
    content.Controls.Add(actions, 0, 2)
    Controls.Add(content)

    ResumeLayout(True)
    End Sub

End Class

''' <summary>
''' A double-buffered control that owns one bitmap and paints it centred over a checkerboard, either
''' scaled to fit or at 1:1.
''' </summary>
Friend Class CropView
  Inherits Control
    Private image As Bitmap
    ''' <summary>
    ''' Backs ActualSize, and the default False means fit-to-window.
    ''' </summary>
    Private actual As Boolean

    Public Sub New()
        DoubleBuffered = True
        ' Both the fit scale and the centring depend on ClientSize, so every resize must repaint
        ' the whole control.
        ResizeRedraw = True
    End Sub

    Public Sub SetImage(value As Bitmap)
        ' The previous bitmap is disposed before it is replaced, so repeated SetImage calls do not
        ' accumulate bitmaps.
        image?.Dispose()
        image = ImagePixels.Copy(value)
        Invalidate()
    End Sub

    ''' <summary>
    ''' Hidden keeps the designer from writing this runtime flag into generated code.
    ''' </summary>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property ActualSize As Boolean
        Get
            Return actual
        End Get
        Set
            actual = Value
            Invalidate()
        End Set
    End Property

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        ' The checker square is 10 px at 96 DPI scaled by DPI, never under 8: at 144 DPI it is 15,
        ' and at 72 DPI CInt(7.5) gives 8.
        Dim square As Integer = Math.Max(8, CInt(10 * Me.ScreenDpi() / 96.0F))

        ' The tile is two squares each way with light squares at top-left and bottom-right, and
        ' the TextureBrush repeats it across the client area on every paint.
        Using tile As New Bitmap(square * 2, square * 2)
            Using tileGraphics = Graphics.FromImage(tile)
                Using light As New SolidBrush(Color.FromArgb(231, 234, 237))
                    tileGraphics.Clear(Color.FromArgb(248, 249, 250))
                    tileGraphics.FillRectangle(light, 0, 0, square, square)
                    tileGraphics.FillRectangle(light, square, square, square, square)
                End Using
            End Using
            Using background As New TextureBrush(tile)
                e.Graphics.FillRectangle(background, ClientRectangle)
            End Using
        End Using

        ' Without an image only the checkerboard is shown.
        If image Is Nothing Then Return
        ' Fit mode takes the smaller ratio so the whole picture shows: a 64×32 image in a 400×300
        ' client gives min(6.25, 9.375) = 6.25, drawn at 400×200.
        Dim scale As Single = If(actual, 1.0F, CSng(Math.Min(ClientSize.Width / image.Width, ClientSize.Height / image.Height)))
        ' Offsets centre the image. The 400×200 example sits at y = 50, and at 100% an image
        ' larger than the client gets negative offsets, so it is clipped equally on both sides.
        Dim area As New RectangleF(
            (ClientSize.Width - image.Width * scale) / 2.0F,
            (ClientSize.Height - image.Height * scale) / 2.0F,
            image.Width * scale,
            image.Height * scale)
        ' At 1:1 or when enlarging, nearest-neighbour keeps source pixels as sharp blocks, and
        ' bicubic is used only when fitting shrinks the image.
        e.Graphics.InterpolationMode = If(actual OrElse scale >= 1.0F, InterpolationMode.NearestNeighbor, InterpolationMode.HighQualityBicubic)
        ' HighQuality shifts pixel centres by half a pixel, keeping enlarged nearest-neighbour
        ' blocks aligned with the destination rectangle's edges.
        e.Graphics.PixelOffsetMode = PixelOffsetMode.HighQuality
        ' The source rectangle is the whole bitmap in pixels, mapped onto area.
        e.Graphics.DrawImage(image, area, New RectangleF(0, 0, image.Width, image.Height), GraphicsUnit.Pixel)
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        ' The owned bitmap is released only on explicit disposal, not from a finalizer.
        If disposing Then image?.Dispose()
        MyBase.Dispose(disposing)
    End Sub
End Class
