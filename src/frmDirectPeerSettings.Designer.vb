Partial Class frmDirectPeerSettings
    Inherits Form

    Private ReadOnly peerList As New ListBox()
    Private ReadOnly idBox As New TextBox()
    Private ReadOnly hostBox As New TextBox()
    Private ReadOnly portBox As New TextBox()
    Private ReadOnly pinBox As New TextBox()
    Private ReadOnly localIdentityBox As New TextBox()
    Private ReadOnly statusLabel As New Label()
    Private ReadOnly discoveredList As New ComboBox()
    Private ReadOnly discoverButton As New Button()
End Class
