''' <summary>
''' Finds separate icon-like regions on a sheet image and returns their bounding boxes in source
''' pixel coordinates, ordered in reading rows. Detect shrinks the image to at most 1800 pixels on
''' its longer side and copies the pixels into a byte buffer. A majority vote of 16 edge samples
''' picks the background colour, and pixels that differ from it are marked as content. An
''' 8-connected flood fill turns content into boxes, and FindRoot supports a union-find pass that
''' joins nearby boxes under size-based rules. The merged groups are scaled back, padded, and
''' sorted, and several stages throw InvalidOperationException when a count passes a fixed limit.
''' </summary>
Public NotInheritable Class IconDetector
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Follows parent links to the set's root, pointing each visited entry at its grandparent along
    ''' the way so later lookups take fewer steps; a root is an entry equal to its own index.
    ''' </summary>
    Private Shared Function FindRoot(parents As Integer(), index As Integer) As Integer
        Do While parents(index) <> index
            parents(index) = parents(parents(index))
            index = parents(index)
        Loop
        Return index
    End Function

    Public Shared Function Detect(image As Bitmap) As List(Of Rectangle)
        ' The scale is capped at 1, so images are only ever shrunk: a 3600x1200 sheet gives 0.5
        ' and a 1800x600 working copy.
        Dim workingScale = Math.Min(1.0R, 1800.0R / Math.Max(image.Width, image.Height))
        Dim workingWidth = Math.Max(1, CInt(Math.Round(image.Width * workingScale)))
        Dim workingHeight = Math.Max(1, CInt(Math.Round(image.Height * workingScale)))

        Using working As New Bitmap(workingWidth, workingHeight, Imaging.PixelFormat.Format32bppPArgb)
            Using canvas = Graphics.FromImage(working)
                ' SourceCopy writes alpha without blending, so transparent areas stay transparent
                ' in the working copy.
                canvas.CompositingMode = Drawing2D.CompositingMode.SourceCopy
                canvas.DrawImage(image, New Rectangle(0, 0, workingWidth, workingHeight))
            End Using

            Dim bytes(workingWidth * workingHeight * 4 - 1) As Byte
            Dim data = working.LockBits(New Rectangle(0, 0, workingWidth, workingHeight), Imaging.ImageLockMode.[ReadOnly], Imaging.PixelFormat.Format32bppPArgb)
            Try
                For y = 0 To workingHeight - 1
                    ' Rows are copied one at a time so stride padding is dropped and pixel (x, y)
                    ' starts at (y * width + x) * 4, in blue, green, red, alpha order.
                    Runtime.InteropServices.Marshal.Copy(IntPtr.Add(data.Scan0, y * data.Stride), bytes, y * workingWidth * 4, workingWidth * 4)
                Next
            Finally
                working.UnlockBits(data)
            End Try

            Dim colorVotes As New Dictionary(Of Integer, List(Of Integer))()
            ' Edge pixels and pixels two in from each edge give 4x4 = 16 votes; on tiny images
            ' some positions repeat and vote more than once.
            For Each x In {0, Math.Min(2, workingWidth - 1), Math.Max(0, workingWidth - 3), workingWidth - 1}
                For Each y In {0, Math.Min(2, workingHeight - 1), Math.Max(0, workingHeight - 3), workingHeight - 1}
                    Dim offset = (y * workingWidth + x) * 4
                    ' Each channel keeps its top 4 bits, and alpha, red, green and blue are packed
                    ' into one key from 0 to 65535, so near-identical colours share a bucket.
                    Dim bucket = CInt(bytes(offset + 3) \ 16 * 4096 + bytes(offset + 2) \ 16 * 256 + bytes(offset + 1) \ 16 * 16 + bytes(offset) \ 16)
                    If Not colorVotes.ContainsKey(bucket) Then colorVotes(bucket) = New List(Of Integer)()
                    colorVotes(bucket).Add(offset)
                Next
            Next

            ' The bucket with the most votes wins, and the first sample stored in that bucket
            ' becomes the reference background pixel.
            Dim winnerSamples = colorVotes.OrderByDescending(Function(pair) pair.Value.Count).First()
            Dim backgroundOffset = winnerSamples.Value(0)
            ' On a transparent background any pixel with alpha of at least 24 counts as content,
            ' whatever its colour.
            Dim backgroundTransparent = bytes(backgroundOffset + 3) < 16
            Dim content(workingWidth * workingHeight - 1) As Boolean
            For i = 0 To content.Length - 1
                Dim offset = i * 4
                ' Takes the largest per-channel difference, e.g. background (255,255,255) against
                ' pixel (240,200,250) gives 55, which is above 32, so the pixel is content.
                Dim channelDifference = Math.Max(Math.Abs(CInt(bytes(offset)) - CInt(bytes(backgroundOffset))), Math.Max(Math.Abs(CInt(bytes(offset + 1)) - CInt(bytes(backgroundOffset + 1))), Math.Abs(CInt(bytes(offset + 2)) - CInt(bytes(backgroundOffset + 2)))))
                ' Pixels with alpha below 24 never count as content.
                content(i) = bytes(offset + 3) >= 24 AndAlso (backgroundTransparent OrElse channelDifference > 32)
            Next

            ' One flood-fill queue serves every region. A pixel's content flag is cleared when it
            ' is queued, so it is queued at most once and the array is always large enough.
            Dim queue(workingWidth * workingHeight - 1) As Integer
            Dim boxes As New List(Of Rectangle)()
            ' Pixels are scanned in row-major order, and each content pixel still set starts a new
            ' breadth-first region.
            For index = 0 To content.Length - 1
                If Not content(index) Then Continue For

                Dim queueStart = 0
                Dim queueEnd = 1
                queue(0) = index
                content(index) = False

                Dim minimumX = index Mod workingWidth
                Dim maximumX = minimumX
                Dim minimumY = index \ workingWidth
                Dim maximumY = minimumY

                ' Entries between queueStart and queueEnd are still pending, and when the loop
                ' ends queueEnd equals the region's pixel count.
                While queueStart < queueEnd
                    Dim current = queue(queueStart)
                    queueStart += 1

                    Dim currentX = current Mod workingWidth
                    Dim currentY = current \ workingWidth
                    minimumX = Math.Min(minimumX, currentX)
                    maximumX = Math.Max(maximumX, currentX)
                    minimumY = Math.Min(minimumY, currentY)
                    maximumY = Math.Max(maximumY, currentY)

                    ' All 8 neighbours are checked, so diagonally touching pixels join one region,
                    ' and the centre pixel is skipped because it is already cleared.
                    For deltaY = -1 To 1
                        For deltaX = -1 To 1
                            Dim nextX = currentX + deltaX
                            Dim nextY = currentY + deltaY
                            If nextX < 0 OrElse nextX >= workingWidth OrElse nextY < 0 OrElse nextY >= workingHeight Then Continue For
                            Dim nextIndex = nextY * workingWidth + nextX
                            If Not content(nextIndex) Then Continue For
                            content(nextIndex) = False
                            queue(queueEnd) = nextIndex
                            queueEnd += 1
                        Next
                    Next
                End While

                ' A region is kept when it has at least 12 pixels and spans at least 4 pixels each
                ' way; max + 1 makes right and bottom exclusive.
                If queueEnd >= 12 AndAlso maximumX - minimumX >= 3 AndAlso maximumY - minimumY >= 3 Then
                    boxes.Add(Rectangle.FromLTRB(minimumX, minimumY, maximumX + 1, maximumY + 1))
                End If
                If boxes.Count > 30000 Then Throw New InvalidOperationException("This sheet is too detailed for solid-background detection. Try manual selections.")
            Next

            If boxes.Count = 0 Then Return New List(Of Rectangle)()

            ' A box is dropped only when it covers at least 95% of both the width and the height,
            ' as a frame around the whole sheet would.
            Dim candidates = boxes.Where(Function(box) box.Width < workingWidth * 0.95R OrElse box.Height < workingHeight * 0.95R).ToList()
            Dim largestShortSide = candidates.Select(Function(box) Math.Min(box.Width, box.Height)).DefaultIfEmpty(0).Max()
            ' Both thresholds follow the largest shorter side among the boxes that are kept, so a
            ' dropped border sets neither. A side of 100 gives minimumSize 18 and mergeGap 8.
            Dim minimumSize = Math.Max(6.0R, largestShortSide * 0.18R)
            Dim mergeGap = Math.Max(2, CInt(Math.Round(largestShortSide * 0.08R)))
            ' With at most 4000 candidates, the pairwise pass below checks fewer than 8 million
            ' pairs.
            If candidates.Count > 4000 Then Throw New InvalidOperationException("Too many small regions were found. Try a cleaner sheet or manual selections.")
            Dim parents(candidates.Count - 1) As Integer
            For i = 0 To candidates.Count - 1
                parents(i) = i
            Next
            For i = 0 To candidates.Count - 1
                For j = i + 1 To candidates.Count - 1
                    Dim first = candidates(i)
                    Dim second = candidates(j)
                    ' Because Right and Bottom are exclusive, boxes that touch or overlap on an
                    ' axis have a gap of 0 on it.
                    Dim horizontalGap = Math.Max(0, Math.Max(first.Left, second.Left) - Math.Min(first.Right, second.Right))
                    Dim verticalGap = Math.Max(0, Math.Max(first.Top, second.Top) - Math.Min(first.Bottom, second.Bottom))
                    If horizontalGap > mergeGap OrElse verticalGap > mergeGap Then Continue For

                    Dim overlap = first.IntersectsWith(second)
                    ' With minimumSize 18, boxes of heights 10 and 30 are neither both small nor
                    ' both large, but if they share rows they still join, because 10 is at least
                    ' 9.
                    Dim bothSmall = first.Height < minimumSize AndAlso second.Height < minimumSize
                    Dim bothLarge = first.Height >= minimumSize AndAlso second.Height >= minimumSize
                    Dim verticalOverlap = Math.Min(first.Bottom, second.Bottom) - Math.Max(first.Top, second.Top)
                    Dim sameRow = verticalOverlap > 0 AndAlso first.Height >= minimumSize * 0.5R AndAlso second.Height >= minimumSize * 0.5R
                    Dim smaller = If(first.Height < second.Height, first, second)
                    Dim larger = If(first.Height < second.Height, second, first)
                    ' A zero horizontal gap means the column ranges meet, so a wide, flat box
                    ' above or below the other counts as a label.
                    Dim horizontalLabel = horizontalGap = 0 AndAlso smaller.Width >= larger.Width * 0.25R AndAlso smaller.Width >= smaller.Height * 2.5R

                    If overlap OrElse bothSmall OrElse bothLarge OrElse sameRow OrElse horizontalLabel Then
                        Dim firstRoot = FindRoot(parents, i)
                        Dim secondRoot = FindRoot(parents, j)
                        ' Attaching the second root under the first is harmless when both roots
                        ' are already the same.
                        parents(secondRoot) = firstRoot
                    End If
                Next
            Next

            ' Every member box is unioned into one rectangle keyed by its set's root.
            Dim groupedBounds As New Dictionary(Of Integer, Rectangle)()
            For i = 0 To candidates.Count - 1
                Dim root = FindRoot(parents, i)
                If groupedBounds.ContainsKey(root) Then
                    groupedBounds(root) = Rectangle.Union(groupedBounds(root), candidates(i))
                Else
                    groupedBounds(root) = candidates(i)
                End If
            Next
            Dim groups = groupedBounds.Values.Where(Function(box) box.Width >= minimumSize AndAlso box.Height >= minimumSize).ToList()
            If groups.Count > 500 Then Throw New InvalidOperationException("More than 500 regions were found. Try a cleaner sheet or select icons manually.")
            Dim mapped As New List(Of Rectangle)()
            For Each box In groups
                ' Dividing by the scale and then flooring the left and top edges and ceiling the
                ' right and bottom edges covers the whole source area, e.g. scale 0.5 and left 10
                ' give 20 - 2 = 18, clamped to the image.
                Dim left = Math.Max(0, CInt(Math.Floor(box.Left / workingScale)) - 2)
                Dim top = Math.Max(0, CInt(Math.Floor(box.Top / workingScale)) - 2)
                Dim right = Math.Min(image.Width, CInt(Math.Ceiling(box.Right / workingScale)) + 2)
                Dim bottom = Math.Min(image.Height, CInt(Math.Ceiling(box.Bottom / workingScale)) + 2)
                mapped.Add(Rectangle.FromLTRB(left, top, right, bottom))
            Next

            Dim rows As New List(Of Rectangle)()
            While mapped.Count > 0
                ' Starting from the topmost box left, each pass takes every box whose top lies
                ' within 45% of the smaller of the two heights, orders that row by Left, and
                ' appends it.
                Dim first = mapped.OrderBy(Function(box) box.Top).First()
                Dim row = (From box In mapped
                           Where Math.Abs(box.Top - first.Top) <= Math.Min(box.Height, first.Height) * 0.45R
                           Order By box.Left).ToList()
                rows.AddRange(row)
                For Each box In row
                    mapped.Remove(box)
                Next
            End While
            Return rows
        End Using
    End Function

End Class
