' Shows a message dialog whose label text and round colored icon depend on a MessageType. A caller
' passes the text and type to SetMessage, which picks a color and symbol and draws them into a new
' bitmap for the picture box. The Load handler applies the app icon and shared theme, and the OK
' button closes the form with an OK result.
Imports System.Drawing.Drawing2D

Public Class frmWELLEDEXMessageBox
    Private currentMessageType As MessageType
    ''' <summary>
    ''' Success uses the theme accent so it follows the current theme; the other types use fixed RGB
    ''' colors, and any other value falls back to gray.
    ''' </summary>
    Private Function GetMessageIconColor(messageType As MessageType) As Color
        Select Case messageType
            Case MessageType.Success
                Return ThemeManager.AccentColor
            Case MessageType.Error
                Return Color.FromArgb(220, 53, 69)
            Case MessageType.Warning
                Return Color.FromArgb(255, 193, 7)
            Case MessageType.Information
                Return Color.FromArgb(0, 123, 255)
            Case Else
                Return Color.Gray
        End Select
    End Function

    Private Sub DrawMessageIcon(messageType As MessageType)
        Dim iconColor As Color = GetMessageIconColor(messageType)

        ' A 48x48 canvas fits the circle inset by 2 pixels on each side (2 + 44 + 2 = 48), and the
        ' text rectangle covers the whole bitmap, so the centered symbol lands at the circle's
        ' center.
        Dim iconBitmap As New Bitmap(48, 48)
        Using g As Graphics = Graphics.FromImage(iconBitmap)
            g.SmoothingMode = SmoothingMode.AntiAlias
            Using brush As New SolidBrush(iconColor)
                g.FillEllipse(brush, 2, 2, 44, 44)
            End Using

            Using font As New Font("Segoe UI Symbol", 25, FontStyle.Bold)
                Using textBrush As New SolidBrush(Color.White)
                    ' Determine the symbol based on the message type
                    Dim symbol As String = ""
                    ' A type outside these four leaves the symbol empty, so only the gray circle
                    ' is drawn.
                    Select Case messageType
                        Case MessageType.Success
                            symbol = "✓"
                        Case MessageType.Error
                            symbol = "×"
                        Case MessageType.Warning
                            symbol = "!"
                        Case MessageType.Information
                            symbol = "i"
                    End Select
                    ' Draw the symbol
                    Using sf As New StringFormat()
                        sf.Alignment = StringAlignment.Center
                        sf.LineAlignment = StringAlignment.Center
                        g.DrawString(symbol, font, textBrush, New RectangleF(0, 0, 48, 48), sf)
                    End Using
                End Using
            End Using
        End Using

        picMessageIcon.Image = iconBitmap
        ' CenterImage shows the bitmap at its own size instead of stretching it to the control.
        picMessageIcon.SizeMode = PictureBoxSizeMode.CenterImage
    End Sub

    Public Sub SetMessage(message As String, messageType As MessageType)
        currentMessageType = messageType
        lblMessage.Text = message

        DrawMessageIcon(messageType)
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        ' Setting DialogResult lets a caller of ShowDialog read OK as the result.
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Private Sub frmWELLEDEXMessageBox_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        AppBranding.ApplyFormIcon(Me)

        ' Apply centralized theme
        ThemeManager.ApplyTheme(Me)
    End Sub
End Class
