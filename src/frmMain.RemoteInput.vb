' Declares the user32 mouse_event import and its button flags used to inject relayed clicks, and
' the gate that decides whether relayed input may act here.
Imports System.Runtime.InteropServices

Partial Public Class frmMain


    Private Const MOUSEEVENTF_LEFTDOWN As UInteger = &H2

    Private Const MOUSEEVENTF_LEFTUP As UInteger = &H4
    Private Const MOUSEEVENTF_RIGHTDOWN As UInteger = &H8
    Private Const MOUSEEVENTF_RIGHTUP As UInteger = &H10

    <DllImport("user32.dll")>
    Private Shared Sub mouse_event(ByVal dwFlags As UInteger, ByVal dx As UInteger, ByVal dy As UInteger, ByVal dwData As UInteger, ByVal dwExtraInfo As UIntPtr)
    End Sub

    Private Function CanAcceptRemoteInput() As Boolean

        If isClosing OrElse isEndingSession OrElse Not isRemoteConnected Then Return False

        ' The acceptor accepts input for the whole session. The requester accepts it only while
        ' reverse share shows its screen to the peer.
        Return Not isRequester OrElse isReverseShareActive

    End Function

End Class
