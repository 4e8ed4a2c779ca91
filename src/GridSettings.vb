' Describes a grid by its counts plus source-pixel margins, gaps, inset and label space, and turns
' it into one rectangle per cell for a given image size. Suggest works the other way, inferring
' row and column counts from detected regions.
Imports System.Drawing

Public Class GridSettings
    Public Property Rows As Integer = 4
    Public Property Columns As Integer = 4
    ''' <summary>
    ''' Source pixels outside the grid's bounding box; every other field is
    ''' likewise a source-pixel distance.
    ''' </summary>
    Public Property Left As Integer
    Public Property Top As Integer
    Public Property Right As Integer
    Public Property Bottom As Integer
    ''' <summary>
    ''' Space between adjacent cells.
    ''' </summary>
    Public Property GapX As Integer
    Public Property GapY As Integer
    ''' <summary>
    ''' Removed from every side of each cell.
    ''' </summary>
    Public Property Inset As Integer
    ''' <summary>
    ''' Extra space removed from the bottom of each cell for a label,
    ''' applied in addition to Inset.
    ''' </summary>
    Public Property LabelHeight As Integer

    Public Function Rectangles(imageSize As Size) As List(Of Rectangle)
        ' Rows × Columns is computed as a Long before the 500-cell limit is checked, so large
        ' counts cannot overflow.
        If Rows < 1 OrElse Columns < 1 OrElse CLng(Rows) * Columns > 500 Then
            Throw New ArgumentException("Choose between 1 and 500 grid cells.")
        End If

        If {Left, Top, Right, Bottom, GapX, GapY, Inset, LabelHeight}.Any(Function(n) n < 0 OrElse n > 30000) Then
            Throw New ArgumentException("Margins, gaps, inset, and label space must be nonnegative source pixels.")
        End If

        Dim cellWidth As Long = CLng(imageSize.Width) - Left - Right - CLng(Columns - 1) * GapX
        Dim cellHeight As Long = CLng(imageSize.Height) - Top - Bottom - CLng(Rows - 1) * GapY
        ' Each cell must be at least 2 × Inset + 1 wide and 2 × Inset + LabelHeight + 1 tall, so
        ' every rectangle keeps a positive size after shrinking.
        If cellWidth < Columns * (2L * Inset + 1L) OrElse cellHeight < Rows * (2L * Inset + LabelHeight + 1L) Then
            Throw New ArgumentException("The grid does not fit. Reduce margins, gaps, inset, or label space.")
        End If

        Dim cells As New List(Of Rectangle)()
        For row As Integer = 0 To Rows - 1
            Dim y As Long = Top + row * cellHeight \ Rows + CLng(row) * GapY
            Dim nextY As Long = Top + (row + 1) * cellHeight \ Rows + CLng(row) * GapY
            For column As Integer = 0 To Columns - 1
                ' Integer division spreads leftover pixels, and rows follow the same scheme. With
                ' cellWidth 91, three columns and GapX 5, the columns span 0–30, 35–65 and 70–101,
                ' so widths differ by at most one.
                Dim x As Long = Left + column * cellWidth \ Columns + CLng(column) * GapX
                Dim nextX As Long = Left + (column + 1) * cellWidth \ Columns + CLng(column) * GapX
                cells.Add(Rectangle.FromLTRB(CInt(x + Inset), CInt(y + Inset), CInt(nextX - Inset), CInt(nextY - Inset - LabelHeight)))
            Next
        Next
        Return cells
    End Function

    Public Shared Function Suggest(boxes As IEnumerable(Of Rectangle)) As GridSettings
        Dim ordered = boxes.Where(Function(r) r.Width > 0 AndAlso r.Height > 0).OrderBy(Function(r) r.Top + r.Height / 2.0).ToList()
        If ordered.Count < 2 Then
            Return Nothing
        End If

        ' The tolerance is half the median height, taking the upper middle value for even counts.
        Dim heights = ordered.Select(Function(r) r.Height).Order().ToArray()
        Dim tolerance As Double = heights(heights.Length \ 2) * 0.5
        Dim rowGroups As New List(Of List(Of Rectangle))()
        For Each box In ordered
            Dim center As Double = box.Top + box.Height / 2.0
            ' A box joins the current row while its center lies within tolerance of that row's
            ' average center, so rows come out top to bottom. Heights 10, 12 and 40 give tolerance
            ' 6, so centers 5 and 8 share a row while 30 starts another.
            If rowGroups.Count = 0 OrElse Math.Abs(center - rowGroups.Last().Average(Function(r) r.Top + r.Height / 2.0)) > tolerance Then
                rowGroups.Add(New List(Of Rectangle)())
            End If

            rowGroups.Last().Add(box)
        Next

        Dim columnCount As Integer = rowGroups(0).Count
        ' Any row whose count differs from the first rejects the suggestion, so a partly filled
        ' last row yields Nothing.
        If rowGroups.Any(Function(row) row.Count <> columnCount) OrElse rowGroups.Count * columnCount > 500 Then
            Return Nothing
        End If

        ' Only the counts are set; margins, gaps, inset and label space stay 0.
        Return New GridSettings() With {.Rows = rowGroups.Count, .Columns = columnCount}
    End Function
End Class
