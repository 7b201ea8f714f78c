Imports System.Windows.Forms

Public Class frmIncomingRequest

    ' Property to store requester's Remote ID
    Public Property RequesterRemoteID As String

    ' Property to access the main form
    Public Property MainForm As frmMain

    ' Flag to prevent double-clicking the response buttons
    Private responseSent As Boolean = False
    ' Flag to track if response is in progress
    Private responseInProgress As Boolean = False
    ' Flag to allow closing without canceling
    Private allowClose As Boolean = False

    Private Sub frmIncomingRequest_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Set dialog content dynamically based on requester ID
        lblRequestID.Text = "Remote Computer ID: " & RequesterRemoteID

        ' Apply brand icon and theme
        AppBranding.ApplyFormIcon(Me)
        ThemeManager.ApplyTheme(Me)
    End Sub

    ' Send response to main form
    Private Async Function SendResponseAsync(response As String, result As DialogResult) As Task
        ' Only proceed if response hasn't been sent and not in progress
        If responseSent OrElse responseInProgress Then Exit Function

        ' Check if MainForm is available
        If MainForm Is Nothing Then
            WELLEDEXMessageManager.ShowWELLEDEXMessage("Main Form Not Available", MessageType.Error, Me, "WELLEDEX Remote")
            Exit Function
        End If

        ' Mark as in progress and disable buttons
        responseInProgress = True
        btnAccept.Enabled = False
        btnDecline.Enabled = False

        Try
            ' Send response via main form method asynchronously
            Await MainForm.SendConnectionResponseAsync(response & "|" & RequesterRemoteID)
            ' Mark as sent after successful send
            responseSent = True
            allowClose = True
            ' Only close after the async operation completes successfully
            Me.DialogResult = result
            Me.Close()
        Catch ex As Exception
            ' On error, reset flags and show error message
            responseInProgress = False
            btnAccept.Enabled = True
            btnDecline.Enabled = True
            WELLEDEXMessageManager.ShowWELLEDEXMessage("Connection Response Error: " & ex.Message, MessageType.Error, Me, "WELLEDEX Remote")
        End Try
    End Function

    ' Accept button - end-to-end session initiation handled by main form
    ' Wait for acceptance to complete before closing dialog
    Public Async Function AcceptForE2EAsync() As Task
        Await SendResponseAsync("ACCEPT", DialogResult.OK)
    End Function

    Private Async Sub btnAccept_Click(sender As Object, e As EventArgs) Handles btnAccept.Click
        Await SendResponseAsync("ACCEPT", DialogResult.OK)
    End Sub

    ' Decline button
    Private Async Sub btnDecline_Click(sender As Object, e As EventArgs) Handles btnDecline.Click
        Await SendResponseAsync("DECLINE", DialogResult.Cancel)
    End Sub

    ' Handle form closing to check if response was sent
    Private Async Sub frmIncomingRequest_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' Allow close only if response was sent or allowClose flag is set
        If allowClose OrElse responseSent Then
            ' Response sent, allow closing
            Exit Sub
        End If

        ' If response is in progress, prevent closing
        If responseInProgress Then
            e.Cancel = True
            Exit Sub
        End If

        ' Cancel close and automatically decline if user tries to close without responding
        e.Cancel = True
        Await SendResponseAsync("DECLINE", DialogResult.Cancel)
    End Sub

End Class
