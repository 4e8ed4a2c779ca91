Partial Class VelbedorAccountForm
    Inherits Form

    Private ReadOnly lblAccount As Label = New Label()
    Private ReadOnly lblEdition As Label = New Label()
    Private ReadOnly lblStatus As Label = New Label()
    Private ReadOnly btnSignIn As VelbedorButton = New VelbedorButton()
    Private ReadOnly btnRefresh As VelbedorButton = New VelbedorButton()
    Private ReadOnly btnSignOut As VelbedorButton = New VelbedorButton()
    Private ReadOnly btnCancelAction As VelbedorButton = New VelbedorButton()
    Private ReadOnly btnClose As VelbedorButton = New VelbedorButton()
    Private ReadOnly supporterLink As LinkLabel = New LinkLabel()
    Private ReadOnly statusTimer As New Timer() With {.Interval = 1000}
End Class
