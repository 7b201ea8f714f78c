Imports System.Runtime.Serialization

''' <summary>
''' Rules of the direct-peer windows that only show on screen; DirectPeerTests covers the channel.
''' </summary>
Public Class DirectPeerUiTests

    <Fact>
    Public Sub TransferWindowKeepsItsButtonsAndStatusInFrontOfTheCard()
        UiThread.Run(Sub(host)
                         ' The window only subscribes to the manager's events, so a manager without a session will do.
                         Dim manager = CType(FormatterServices.GetUninitializedObject(GetType(FileTransferManager)), FileTransferManager)
                         Using window As New frmFileTransfer(manager)
                             ' The last child is the back of the z-order; every button and label is in front of it.
                             Assert.Equal(window.Controls.Count - 1, window.Controls.GetChildIndex(window.Controls("pnlTransferCard")))
                         End Using
                         host.Close()
                     End Sub)
    End Sub

End Class
