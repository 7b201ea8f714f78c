''' <summary>
''' Shows a modal message dialog with the given title and message type, parented to owner when one
''' is supplied; if ELLEFEN_E2E_NO_MODAL_MESSAGES equals exactly "1", no dialog is shown and the
''' call returns at once.
''' </summary>
Module WELLEDEXMessageManager

    Public Sub ShowWELLEDEXMessage(message As String, messageType As MessageType, Optional owner As IWin32Window = Nothing, Optional title As String = "WELLEDEX Remote")

        If Environment.GetEnvironmentVariable("ELLEFEN_E2E_NO_MODAL_MESSAGES") = "1" Then
            Return
        End If

        Using messageDialog As New frmWELLEDEXMessageBox()
            messageDialog.Text = title
            messageDialog.SetMessage(message, messageType)

            If owner IsNot Nothing Then
                messageDialog.ShowDialog(owner)
            Else
                messageDialog.ShowDialog()
            End If
        End Using

    End Sub

End Module
