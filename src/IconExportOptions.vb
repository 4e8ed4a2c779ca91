''' <summary>
''' Holds the export settings, and Validate checks them in order, throwing ArgumentException at the
''' first rule broken.
''' </summary>
Public Class IconExportOptions
    Public Property Trim As Boolean
    Public Property Padding As Integer
    Public Property PixelArt As Boolean
    Public Property OriginalPng As Boolean = True
    Public Property Ico As Boolean
    Public Property Sizes As Integer() = {}

    Public Sub Validate()
        If Padding < 0 OrElse Padding > 128 Then
            Throw New ArgumentException("Padding must be between 0 and 128 pixels.")
        End If
        ' Null Sizes, or any size outside the listed set, is rejected.
        If Sizes Is Nothing OrElse Sizes.Any(Function(n) Not {16, 24, 32, 48, 64, 128, 256, 512}.Contains(n)) Then
            Throw New ArgumentException("Unsupported export size.")
        End If
        ' At least one output is required: the original PNG, a resized size, or an ICO.
        If Not OriginalPng AndAlso Sizes.Length = 0 AndAlso Not Ico Then
            Throw New ArgumentException("Choose at least one output format.")
        End If
        ' Padding on both sides must stay below every chosen size, so padding 8 rejects size 16.
        If Sizes.Any(Function(n) Padding * 2 >= n) Then
            Throw New ArgumentException("Padding must leave room inside the smallest selected size.")
        End If
        If Ico AndAlso Padding * 2 >= 16 Then
            Throw New ArgumentException("ICO padding must be less than 8 pixels.")
        End If
    End Sub
End Class
