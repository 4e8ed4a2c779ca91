''' <summary>
''' A connection to a Velbedor account: what the website's token answer gives, the signed
''' supporter entitlement last accepted for it, and the latest time seen while it was kept.
''' </summary>
Public Class VelbedorAccountSession
    Public Property AccessToken As String
    Public Property AccountId As String
    Public Property DisplayName As String
    Public Property ConnectionId As String
    Public Property AccessTokenExpiresAtUtc As DateTimeOffset
    ''' <summary>The latest time seen; the clock is never read as earlier than this.</summary>
    Public Property LastSeenUtc As DateTimeOffset
    ''' <summary>The signed entitlement that SupporterEntitlementVerifier accepted, or Nothing.</summary>
    Public Property Entitlement As String
End Class
