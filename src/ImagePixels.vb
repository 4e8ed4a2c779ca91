' Copies a rectangle of a bitmap into a new 32bpp ARGB bitmap. It locks both images and moves one
' pixel row at a time through a managed byte buffer. The crop defaults to the whole source and
' must lie fully inside it. The caller owns the returned bitmap, which is disposed if copying
' throws.
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices

Public NotInheritable Class ImagePixels
    Private Sub New()
    End Sub

    Public Shared Function Copy(source As Bitmap,
                                Optional crop As Rectangle? = Nothing) As Bitmap
        Dim rect = If(crop, New Rectangle(0, 0, source.Width, source.Height))
        ' Empty crops and crops that reach past any edge of the source are rejected before any
        ' bitmap is allocated.
        If rect.Width < 1 OrElse rect.Height < 1 OrElse
           Not New Rectangle(0, 0, source.Width, source.Height).Contains(rect) Then
            Throw New ArgumentException("Image copy bounds must be inside the source.")
        End If

        Dim result As New Bitmap(rect.Width, rect.Height, PixelFormat.Format32bppArgb)
        Try
            Dim from As BitmapData = Nothing
            Dim into As BitmapData = Nothing
            Try
                ' Locking in 32bpp ARGB makes every pixel four bytes whatever the source format,
                ' so X offsets are X*4; rows are addressed by Stride. For example, X=10, Y=5 and
                ' stride 400 start the first row at 5*400+40=2040.
                from = source.LockBits(New Rectangle(0, 0, source.Width, source.Height),
                                       ImageLockMode.ReadOnly, PixelFormat.Format32bppArgb)
                into = result.LockBits(New Rectangle(0, 0, result.Width, result.Height),
                                     ImageLockMode.WriteOnly, PixelFormat.Format32bppArgb)
                Dim buffer = New Byte(rect.Width * 4 - 1) {}
                For y = 0 To rect.Height - 1
                    Marshal.Copy(IntPtr.Add(from.Scan0, (rect.Y + y) * from.Stride + rect.X * 4),
                                 buffer, 0, buffer.Length)
                    Marshal.Copy(buffer, 0, IntPtr.Add(into.Scan0, y * into.Stride), buffer.Length)
                Next
            Finally
                If into IsNot Nothing Then result.UnlockBits(into)
                If from IsNot Nothing Then source.UnlockBits(from)
            End Try

            Return result
        Catch
            result.Dispose()
            Throw
        End Try
    End Function
End Class
