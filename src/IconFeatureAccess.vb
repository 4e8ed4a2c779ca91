''' <summary>
''' Decides which features a user may run. Every IconFeature is a Supporter feature; Free covers
''' only what needs no IconFeature check.
''' </summary>
Public NotInheritable Class IconFeatureAccess
    Private Sub New()
    End Sub

    Public Shared Function Allowed(feature As IconFeature, isSupporter As Boolean) As Boolean
        Return isSupporter
    End Function
End Class
