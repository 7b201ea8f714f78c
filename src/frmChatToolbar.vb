''' <summary>
''' Small modeless window shown on the acceptor while its main form is minimised during a session.
''' Its button is the way back into chat; ChatClicked is raised on the UI thread.
''' </summary>
Public Class frmChatToolbar
    Inherits Form

    Public Event ChatClicked()

    Private ReadOnly chatButton As New Button()

    Public Sub New()
        Text = "WELLEDEX Remote"
        FormBorderStyle = FormBorderStyle.FixedToolWindow
        StartPosition = FormStartPosition.Manual
        ShowInTaskbar = False
        TopMost = True
        ClientSize = New Size(160, 44)
        chatButton.Text = "Chat"
        chatButton.Dock = DockStyle.Fill
        AddHandler chatButton.Click, Sub() RaiseEvent ChatClicked()
        Controls.Add(chatButton)
        Dim area As Rectangle = Screen.PrimaryScreen.WorkingArea
        Location = New Point(area.Right - Width - 12, area.Top + 12)
        AppBranding.ApplyFormIcon(Me)
        ThemeManager.ApplyTheme(Me)
    End Sub

End Class
