''' <summary>
''' One named box on the sheet, in source-image pixels. The selection list shows it by its name.
''' </summary>
Public Class IconSelection
    Public Property Name As String = ""
    Public Property Bounds As Rectangle

    Public Overrides Function ToString() As String
        Return Name
    End Function
End Class
