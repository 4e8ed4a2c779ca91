' Outcome of exporting a batch of selection PNGs to a folder.
Public Class ExportResult
    Public Property Written As Integer
    Public Property Skipped As Integer
    ''' <summary>
    ''' Each entry is "&lt;name&gt;: &lt;message&gt;" for one selection whose save failed.
    ''' </summary>
    Public ReadOnly Property Errors As New List(Of String)()
End Class
