''' <summary>
''' Makes a background color transparent in a 32-bit copy of a bitmap. EstimateColor guesses the key
''' color from pixels near the corners. Remove copies the pixels into a tightly packed BGRA byte
''' array, then either clears alpha on every matching pixel or flood-fills outward from the border
''' (or from one wand point) through matching pixels. In connected mode, CloseForeground can build a
''' mask, using DetailRegions and Morph, that stops the fill from leaking through small gaps in
''' outlines, and RefineEdges then turns hard edges into partial alpha. Matches, Difference and
''' Enqueue all work on that shared byte array.
''' </summary>
Public NotInheritable Class BackgroundRemover
    ''' <summary>
    ''' A private constructor means only the shared members can be used.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Samples a 4-by-4 grid at columns and rows 0, 2, size-3 and size-1, which gives 16 samples;
    ''' in very small images some positions repeat. Each pixel is grouped by its ARGB channels
    ''' divided by 16, and the method returns the first pixel seen in the largest group.
    ''' </summary>
    Public Shared Function EstimateColor(image As Bitmap) As Color
        Dim counts As New Dictionary(Of Integer, List(Of Color))
        For Each x In {0, Math.Min(2, image.Width - 1), Math.Max(0, image.Width - 3), image.Width - 1}
            For Each y In {0, Math.Min(2, image.Height - 1), Math.Max(0, image.Height - 3), image.Height - 1}
                Dim pixel = image.GetPixel(x, y)
                ' Packs the four 4-bit levels into one key. For example, ARGB (255,250,250,250)
                ' gives 15*4096+15*256+15*16+15 = 65535.
                Dim bucket = (pixel.A \ 16) * 4096 + (pixel.R \ 16) * 256 + (pixel.G \ 16) * 16 + (pixel.B \ 16)
                If Not counts.ContainsKey(bucket) Then
                    counts(bucket) = New List(Of Color)
                End If
                counts(bucket).Add(pixel)
            Next
        Next

        Return counts.OrderByDescending(Function(pair) pair.Value.Count).First.Value(0)
    End Function

    Public Shared Function Remove(image As Bitmap,
                                  background As Color,
                                  tolerance As Integer,
                                  allMatching As Boolean,
                                  Optional seed As Point? = Nothing,
                                  Optional protectDetails As Boolean = True,
                                  Optional smoothEdges As Boolean = True) As Bitmap
        ' Tolerance is the largest allowed per-channel difference, from 0 to 128 inclusive.
        If tolerance < 0 OrElse tolerance > 128 Then
            Throw New ArgumentOutOfRangeException(NameOf(tolerance))
        End If
        ' CLng keeps the multiplication from overflowing Integer. The 25 million limit also keeps
        ' width*height*4, which is at most 100 million, inside Integer range for the arrays below.
        If CLng(image.Width) * image.Height > 25000000 Then
            Throw New InvalidOperationException("Background removal currently supports sheets up to 25 million pixels.")
        End If
        ' A wand point is only valid in connected-region mode and must lie inside the image.
        If seed.HasValue AndAlso (Not New Rectangle(0, 0, image.Width, image.Height).Contains(seed.Value) OrElse allMatching) Then
            Throw New ArgumentException("A wand point must be inside the image and use connected-region mode.")
        End If

        ' Cloning to Format32bppArgb gives a known layout of bytes B, G, R, A per pixel and leaves
        ' the caller's image untouched.
        Dim output = image.Clone(New Rectangle(0, 0, image.Width, image.Height), Drawing.Imaging.PixelFormat.Format32bppArgb)
        Try
            Dim width = output.Width
            Dim height = output.Height
            Dim pixels(width * height * 4 - 1) As Byte
            Dim data = output.LockBits(New Rectangle(0, 0, width, height),
                                       Drawing.Imaging.ImageLockMode.ReadWrite,
                                       Drawing.Imaging.PixelFormat.Format32bppArgb)
            Try
                ' Copies one row at a time because Stride can include padding beyond width*4. The
                ' array holds the rows with no gaps.
                For y = 0 To height - 1
                    Runtime.InteropServices.Marshal.Copy(IntPtr.Add(data.Scan0, y * data.Stride),
                                                         pixels,
                                                         y * width * 4,
                                                         width * 4)
                Next

                If allMatching Then
                    For i = 0 To width * height - 1
                        If Matches(pixels, i, background, tolerance) Then
                            pixels(i * 4 + 3) = 0
                        End If
                    Next
                Else
                    ' When details are protected and edges smoothed on a dark key (no channel
                    ' above 32), tolerance is raised to at least 16. For example, tolerance 5 on
                    ' key (10,10,20) becomes 16.
                    Dim effectiveTolerance = tolerance
                    If protectDetails AndAlso smoothEdges AndAlso
                       Math.Max(background.R, Math.Max(background.G, background.B)) <= 32 Then
                        effectiveTolerance = Math.Max(tolerance, 16)
                    End If
                    Dim protectedMask As Boolean() = Nothing
                    ' No mask is built for a near-transparent key, because in that case Matches
                    ' compares alpha instead of color.
                    If protectDetails AndAlso background.A >= 16 Then
                        protectedMask = CloseForeground(pixels, width, height, background, effectiveTolerance)
                    End If

                    ' Visited ensures each pixel enters the queue at most once, so a queue of
                    ' width*height entries is always large enough.
                    Dim visited(width * height - 1) As Boolean
                    Dim queue(width * height - 1) As Integer
                    Dim tail = 0
                    If seed.HasValue Then
                        Enqueue(pixels, visited, queue, tail, seed.Value.Y * width + seed.Value.X, background, effectiveTolerance, protectedMask)
                    Else
                        ' Seeds every border pixel. Corners are offered twice, and Enqueue's
                        ' visited check drops the repeat.
                        For x = 0 To width - 1
                            Enqueue(pixels, visited, queue, tail, x, background, effectiveTolerance, protectedMask)
                            Enqueue(pixels, visited, queue, tail, (height - 1) * width + x, background, effectiveTolerance, protectedMask)
                        Next
                        For y = 0 To height - 1
                            Enqueue(pixels, visited, queue, tail, y * width, background, effectiveTolerance, protectedMask)
                            Enqueue(pixels, visited, queue, tail, y * width + width - 1, background, effectiveTolerance, protectedMask)
                        Next
                    End If
                    Dim head = 0
                    While head < tail
                        Dim point = queue(head)
                        head += 1
                        ' Alpha is cleared when a pixel is dequeued, then its four orthogonal
                        ' neighbors are offered. The fill spreads in 4-connected steps.
                        pixels(point * 4 + 3) = 0
                        Dim x = point Mod width
                        Dim y = point \ width
                        If x > 0 Then Enqueue(pixels, visited, queue, tail, point - 1, background, effectiveTolerance, protectedMask)
                        If x + 1 < width Then Enqueue(pixels, visited, queue, tail, point + 1, background, effectiveTolerance, protectedMask)
                        If y > 0 Then Enqueue(pixels, visited, queue, tail, point - width, background, effectiveTolerance, protectedMask)
                        If y + 1 < height Then Enqueue(pixels, visited, queue, tail, point + width, background, effectiveTolerance, protectedMask)
                    End While
                End If

                If smoothEdges AndAlso Not allMatching Then
                    RefineEdges(pixels, width, height, background)
                End If

                For y = 0 To height - 1
                    Runtime.InteropServices.Marshal.Copy(pixels,
                                                         y * width * 4,
                                                         IntPtr.Add(data.Scan0, y * data.Stride),
                                                         width * 4)
                Next
            Finally
                ' Unlocks even when an exception occurs. The outer Catch then disposes the
                ' unfinished bitmap and rethrows, so a bitmap is returned only on success.
                output.UnlockBits(data)
            End Try
            Return output
        Catch
            output.Dispose()
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns true for pixels the fill must not cross. This covers all foreground pixels, and also
    ''' background gaps inside a large detail's bounding box that a closing would fill.
    ''' </summary>
    Private Shared Function CloseForeground(pixels() As Byte,
                                            width As Integer,
                                            height As Integer,
                                            background As Color,
                                            tolerance As Integer) As Boolean()
        Dim original(width * height - 1) As Boolean
        For i = 0 To original.Length - 1
            original(i) = Not Matches(pixels, i, background, tolerance)
        Next
        Dim strictForeground = CType(original.Clone(), Boolean())
        Dim details = DetailRegions(original, width, height)
        ' Radius is 0.5% of the shorter side, kept between 2 and 6. For 800x600 this gives
        ' 600*0.005 = 3.
        Dim radius = Clamp(CInt(Math.Min(width, height) * 0.005), 2, 6)
        ' Dilating horizontally and vertically, then eroding the same way, is a morphological
        ' closing with a (2r+1)-square box. It seals gaps up to about 2r pixels wide.
        Dim closed = Morph(original, width, height, radius, True, True)
        closed = Morph(closed, width, height, radius, True, False)
        closed = Morph(closed, width, height, radius, False, True)
        closed = Morph(closed, width, height, radius, False, False)

        Dim mask(original.Length - 1) As Boolean
        For i = 0 To mask.Length - 1
            ' AndAlso binds tighter than OrElse, so this means strict OR (closed AND details).
            ' Closing only adds pixels inside large regions.
            mask(i) = strictForeground(i) OrElse closed(i) AndAlso details(i)
        Next
        Return mask
    End Function

    ''' <summary>
    ''' Finds 8-connected groups of true pixels with a breadth-first search. For every group whose
    ''' bounding box is at least minSize in both directions, it marks the whole box.
    ''' </summary>
    Private Shared Function DetailRegions(mask() As Boolean,
                                          width As Integer,
                                          height As Integer) As Boolean()
        Dim remaining = CType(mask.Clone(), Boolean())
        Dim details(mask.Length - 1) As Boolean
        Dim queue(mask.Length - 1) As Integer
        ' For example, 1000x800 gives 800*0.025 = 20, so a 25x10 group is skipped because its
        ' height is below 20.
        Dim minSize = Clamp(CInt(Math.Min(width, height) * 0.025), 8, 32)
        For start = 0 To remaining.Length - 1
            If Not remaining(start) Then
                Continue For
            End If

            ' Clearing remaining as each pixel is queued means each pixel belongs to exactly one
            ' group, so the queue can restart at index 0 for every group.
            remaining(start) = False
            queue(0) = start
            Dim head = 0
            Dim tail = 1
            Dim minX = start Mod width
            Dim maxX = minX
            Dim minY = start \ width
            Dim maxY = minY
            While head < tail
                Dim point = queue(head)
                head += 1
                Dim x = point Mod width
                Dim y = point \ width
                minX = Math.Min(minX, x)
                maxX = Math.Max(maxX, x)
                minY = Math.Min(minY, y)
                maxY = Math.Max(maxY, y)
                For dy = -1 To 1
                    For dx = -1 To 1
                        Dim nextX = x + dx
                        Dim nextY = y + dy
                        If nextX >= 0 AndAlso nextX < width AndAlso
                           nextY >= 0 AndAlso nextY < height Then
                            Dim nextPoint = nextY * width + nextX
                            If remaining(nextPoint) Then
                                remaining(nextPoint) = False
                                queue(tail) = nextPoint
                                tail += 1
                            End If
                        End If
                    Next
                Next
            End While

            If maxX - minX + 1 >= minSize AndAlso maxY - minY + 1 >= minSize Then
                For y = minY To maxY
                    For x = minX To maxX
                        details(y * width + x) = True
                    Next
                Next
            End If
        Next
        Return details
    End Function

    ''' <summary>
    ''' Runs one 1-D pass of width 2*radius+1. Dilation sets true if any pixel in the window is
    ''' true, and erosion sets false if any is false. Positions outside the image take the nearest
    ''' edge pixel.
    ''' </summary>
    Private Shared Function Morph(input() As Boolean,
                                  width As Integer,
                                  height As Integer,
                                  radius As Integer,
                                  dilate As Boolean,
                                  horizontal As Boolean) As Boolean()
        Dim output(input.Length - 1) As Boolean
        For y = 0 To height - 1
            For x = 0 To width - 1
                Dim value = Not dilate
                For offset = -radius To radius
                    Dim nextX = If(horizontal, x + offset, x)
                    Dim nextY = If(horizontal, y, y + offset)
                    If input(Clamp(nextY, 0, height - 1) * width + Clamp(nextX, 0, width - 1)) = dilate Then
                        value = dilate
                        Exit For
                    End If
                Next
                output(y * width + x) = value
            Next
        Next
        Return output
    End Function

    ''' <summary>
    ''' Gives partial alpha to opaque pixels next to cleared ones and removes the key color's share
    ''' from their color. Reads come from a copy, so changes made earlier in the pass do not affect
    ''' later pixels.
    ''' </summary>
    Private Shared Sub RefineEdges(pixels() As Byte, width As Integer, height As Integer, background As Color)
        If background.A < 16 Then
            Return
        End If

        Dim source = CType(pixels.Clone(), Byte())
        For y = 0 To height - 1
            For x = 0 To width - 1
                Dim index = (y * width + x) * 4
                If source(index + 3) < 255 Then
                    Continue For
                End If

                Dim touchesHole = False
                Dim maxDifference = 0
                For dy = -1 To 1
                    For dx = -1 To 1
                        Dim nextX = x + dx
                        Dim nextY = y + dy
                        If nextX >= 0 AndAlso nextX < width AndAlso
                           nextY >= 0 AndAlso nextY < height Then
                            Dim nextIndex = (nextY * width + nextX) * 4
                            If source(nextIndex + 3) = 0 Then
                                touchesHole = True
                            Else
                                ' The neighborhood includes the pixel itself, so maxDifference is
                                ' the largest distance from the key among all opaque pixels in the
                                ' 3x3 area.
                                maxDifference = Math.Max(maxDifference, Difference(source, nextIndex, background))
                            End If
                        End If
                    Next
                Next
                If Not touchesHole OrElse maxDifference = 0 Then
                    Continue For
                End If

                ' Integer / Integer is floating division in VB. For example, an own difference of
                ' 60 against a maximum of 200 gives coverage 0.3, and the lower bound of 0.15
                ' keeps the division below from becoming too large.
                Dim coverage = Clamp(Difference(source, index, background) / maxDifference, 0.15, 1.0)
                If coverage >= 0.98 Then
                    Continue For
                End If
                ' For 255*0.3 = 76.5, CByte rounds half to even and gives 76.
                pixels(index + 3) = CByte(source(index + 3) * coverage)
                For channel = 0 To 2
                    Dim backgroundValue As Byte
                    Select Case channel
                        Case 0
                            backgroundValue = background.B
                        Case 1
                            backgroundValue = background.G
                        Case Else
                            backgroundValue = background.R
                    End Select
                    ' Reverses alpha blending over the key, c = (observed - (1-a)*key)/a. For
                    ' example, observed 100, key 20 and a = 0.5 give 180. Channels 0, 1 and 2 are
                    ' B, G and R.
                    pixels(index + channel) = CByte(Clamp(CInt((source(index + channel) - (1.0 - coverage) * backgroundValue) / coverage), 0, 255))
                Next
            Next
        Next
    End Sub

    Private Shared Function Difference(pixels() As Byte,
                                       index As Integer,
                                       background As Color) As Integer

        ' Returns the largest absolute per-channel difference between the pixel's color and the
        ' key, ignoring alpha.
        Return Math.Max(Math.Abs(CInt(pixels(index)) - background.B),
                        Math.Max(Math.Abs(CInt(pixels(index + 1)) - background.G),
                                 Math.Abs(CInt(pixels(index + 2)) - background.R)))
    End Function

    Private Shared Function Matches(pixels() As Byte,
                                    point As Integer,
                                    background As Color,
                                    tolerance As Integer) As Boolean

        Dim offset = point * 4
        ' A pixel that is already fully transparent always counts as background.
        If pixels(offset + 3) = 0 Then
            Return True
        End If
        If background.A < 16 Then
            ' With a near-transparent key, a match depends only on the pixel being almost
            ' transparent (alpha below 16).
            Return pixels(offset + 3) < 16
        End If

        ' Each channel must be within tolerance, inclusive. For key (200,200,200) and tolerance
        ' 10, a channel value of 210 passes and 211 fails.
        Return Math.Abs(CInt(pixels(offset)) - background.B) <= tolerance AndAlso
               Math.Abs(CInt(pixels(offset + 1)) - background.G) <= tolerance AndAlso
               Math.Abs(CInt(pixels(offset + 2)) - background.R) <= tolerance
    End Function

    Private Shared Sub Enqueue(pixels() As Byte,
                               visited() As Boolean,
                               queue() As Integer,
                               ByRef tail As Integer,
                               point As Integer,
                               background As Color,
                               tolerance As Integer,
                               protectedMask() As Boolean)

        If visited(point) Then
            Return
        End If

        ' The pixel is marked before the checks, so a rejected pixel is not tested again when
        ' another neighbor reaches it.
        visited(point) = True
        ' Protected pixels stop the fill unless they are already fully transparent. Those still
        ' pass, so existing holes stay connected.
        If protectedMask IsNot Nothing AndAlso protectedMask(point) AndAlso
           pixels(point * 4 + 3) > 0 Then
            Return
        End If
        If Not Matches(pixels, point, background, tolerance) Then
            Return
        End If

        queue(tail) = point
        tail += 1
    End Sub

End Class
