' A fixed-size dialog that shows an account's connection and supporter status and lets the user
' sign in, refresh, sign out or cancel. RefreshStatusView sets every label and button state. It
' runs at construction, on each timer tick, on the service's StatusChanged event (marshalled to
' the UI thread) and around each action. RunActionAsync runs one action at a time, using the busy
' flag and a CancellationTokenSource per action. Closing during an action is deferred: the close
' is cancelled, the action is asked to stop, and the form closes itself when the action finishes.
Imports System.ComponentModel
Imports System.Threading

Public Class VelbedorAccountForm

    Private ReadOnly service As VelbedorAccountService
    ''' <summary>
    ''' Non-Nothing only while an action runs; RunActionAsync creates and disposes it.
    ''' </summary>
    Private operation As CancellationTokenSource
    Private busy As Boolean
    ''' <summary>
    ''' False for sign-out, so Cancel stays disabled during that action.
    ''' </summary>
    Private canCancel As Boolean
    ''' <summary>
    ''' Set by a close attempt during an action; it suppresses error boxes and makes RunActionAsync
    ''' close the form afterwards.
    ''' </summary>
    Private closeRequested As Boolean

    Public Sub New(accountService As VelbedorAccountService)
        service = accountService
        SuspendLayout()
        Text = "TalleVik - Account"
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        ClientSize = New Size(680, 330)
        MaximizeBox = False
        MinimizeBox = False
        ShowIcon = False
        BackColor = ThemeColors.WindowBackground
        ForeColor = ThemeColors.TextPrimary
        Font = New Font("Segoe UI", 9.5F)
        Dim title As New Label() With {.Text = "Velbedor Account", .AutoSize = True, .Font = New Font("Segoe UI Semibold", 20), .Location = New Point(24, 20)}
        Controls.Add(title)
        lblAccount.SetBounds(28, 78, 624, 27)
        lblAccount.AutoEllipsis = True
        lblEdition.SetBounds(28, 112, 624, 26)
        lblEdition.Font = New Font("Segoe UI Semibold", 11)
        lblEdition.ForeColor = ThemeColors.Accent
        lblStatus.SetBounds(28, 154, 624, 82)
        lblStatus.ForeColor = ThemeColors.TextSecondary
        Controls.AddRange(New Control() {lblAccount, lblEdition, lblStatus})
        supporterLink.Text = "Lifetime Supporter access — $4.99 USD, paid once"
        supporterLink.SetBounds(28, 236, 624, 24)
        supporterLink.LinkColor = ThemeColors.Accent
        supporterLink.ActiveLinkColor = ThemeColors.TextPrimary
        supporterLink.VisitedLinkColor = ThemeColors.Accent
        ' Only Win32Exception and InvalidOperationException from the browser launch become a
        ' message; other exceptions propagate.
        AddHandler supporterLink.LinkClicked, Sub()
                                                  Try
                                                      OpenInBrowser("https://www.vendor.example/products/icon-extractor/contribute/")
                                                  Catch ex As Exception When TypeOf ex Is ComponentModel.Win32Exception OrElse TypeOf ex Is InvalidOperationException
                                                      MessageBox.Show(Me, "The checkout page could not be opened. Visit vendor.example to support Icon Extractor.", "Open checkout")
                                                  End Try
                                              End Sub
        Controls.Add(supporterLink)
        ConfigureButton(btnSignIn, "Sign In", 28, 120)
        ConfigureButton(btnRefresh, "Refresh Status", 160, 140)
        ConfigureButton(btnSignOut, "Sign Out", 312, 100)
        ConfigureButton(btnCancelAction, "Cancel", 424, 96)
        ConfigureButton(btnClose, "Close", 532, 120)
        AddHandler btnSignIn.Click, AddressOf SignInClicked
        AddHandler btnRefresh.Click, AddressOf RefreshClicked
        AddHandler btnSignOut.Click, AddressOf SignOutClicked
        ' The null-conditional makes a click with no running action do nothing.
        AddHandler btnCancelAction.Click, Sub() operation?.Cancel()
        AddHandler btnClose.Click, Sub() Close()
        ' Removed again in AccountFormClosed, so the service stops calling into a closed form.
        AddHandler service.StatusChanged, AddressOf ServiceStatusChanged
        AddHandler statusTimer.Tick, Sub() RefreshStatusView()
        AddHandler FormClosing, AddressOf AccountFormClosing
        AddHandler FormClosed, AddressOf AccountFormClosed
        ' The bounds above are pixel values at 96 DPI; Dpi scaling resizes them on ResumeLayout,
        ' for example doubling them at 192 DPI.
        AutoScaleDimensions = New SizeF(96.0F, 96.0F)
        AutoScaleMode = AutoScaleMode.Dpi
        ResumeLayout(True)
        ' Filled before the timer's first tick, so the labels are never shown empty.
        RefreshStatusView()
        statusTimer.Start()
    End Sub

    Private Sub ConfigureButton(button As VelbedorButton, caption As String, left As Integer, width As Integer)
        button.Text = caption
        ' All buttons share a top of 264 and a height of 36, so callers' left and width values lay
        ' them out in a row. For example, Sign In spans 28–148 and Refresh starts at 160.
        button.SetBounds(left, 264, width, 36)
        button.CornerRadius = 9
        button.BorderColor = ThemeColors.Accent
        button.BackColor = ThemeColors.ButtonBackground
        button.ForeColor = ThemeColors.TextPrimary
        button.Font = New Font("Segoe UI Semibold", 9)
        Controls.Add(button)
    End Sub
    Private Sub RefreshStatusView()
        ' Timer ticks or queued BeginInvoke calls can arrive after disposal.
        If IsDisposed OrElse Disposing Then Return
        Dim status = service.GetStatus()
        lblAccount.Text = If(status.IsConnected, "Connected as " & status.DisplayName, "No account connected")
        lblEdition.Text = If(status.IsSupporter, "Supporter access for Icon Extractor", "Free access for Icon Extractor")
        supporterLink.Visible = Not status.IsSupporter
        ' Without a configured verifier, a fixed notice replaces the service message, and Sign In
        ' stays disabled below.
        lblStatus.Text = If(SupporterEntitlementVerifier.IsConfigured,
                            status.Message,
                            "Icon Extractor account activation is awaiting website setup. Free features are available. Supporter access for other Velbedor products does not unlock Icon Extractor.")
        btnSignIn.Enabled = Not busy AndAlso Not status.IsConnected AndAlso SupporterEntitlementVerifier.IsConfigured
        btnRefresh.Enabled = Not busy AndAlso status.IsConnected
        btnSignOut.Enabled = Not busy AndAlso status.IsConnected
        btnCancelAction.Enabled = busy AndAlso canCancel AndAlso operation IsNot Nothing
        btnClose.Enabled = Not busy
    End Sub
    Private Sub ServiceStatusChanged(sender As Object, e As EventArgs)
        If IsDisposed OrElse Disposing Then Return
        ' StatusChanged may be raised off the UI thread; BeginInvoke queues the refresh without
        ' blocking the thread that raised it.
        If InvokeRequired Then
            BeginInvoke(New Action(AddressOf RefreshStatusView))
        Else
            RefreshStatusView()
        End If
    End Sub

    Private Sub AccountFormClosing(sender As Object, e As FormClosingEventArgs)
        ' Closing is refused while busy; RunActionAsync calls Close in its Finally once busy is
        ' cleared.
        If busy Then
            e.Cancel = True
            closeRequested = True
            operation?.Cancel()
        End If
    End Sub

    Private Sub AccountFormClosed(sender As Object, e As FormClosedEventArgs)
        ' Stops further ticks from calling RefreshStatusView.
        statusTimer.Stop()
        statusTimer.Dispose()
        RemoveHandler service.StatusChanged, AddressOf ServiceStatusChanged
    End Sub

    Private Async Sub SignInClicked(sender As Object, e As EventArgs)
        Await RunActionAsync(AddressOf service.SignInAsync)
    End Sub
    Private Async Sub RefreshClicked(sender As Object, e As EventArgs)
        Await RunActionAsync(AddressOf service.RefreshAsync)
    End Sub
    Private Async Sub SignOutClicked(sender As Object, e As EventArgs)
        ' Sign-out ignores the token and runs as non-cancellable.
        Await RunActionAsync(Function(token) service.SignOutAsync(), False)
    End Sub
    Private Async Function RunActionAsync(action As Func(Of CancellationToken, Task), Optional cancellable As Boolean = True) As Task
        ' Re-entrancy guard: a click queued while busy returns at once.
        If busy Then Return
        busy = True
        canCancel = cancellable
        operation = New CancellationTokenSource()
        ' Disables the buttons before the await yields to the UI loop.
        RefreshStatusView()
        Try
            Await action(operation.Token)
        Catch ex As OperationCanceledException
        Catch ex As Exception
            If Not closeRequested Then
                MessageBox.Show(Me, ex.Message, "Velbedor Account", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
        Finally
            ' The order matters: busy must be False before Close, or AccountFormClosing would
            ' cancel the close again.
            operation.Dispose()
            operation = Nothing
            busy = False
            RefreshStatusView()
            If closeRequested Then Close()
        End Try
    End Function
End Class
