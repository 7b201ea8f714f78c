''' <summary>
''' Holds shared constants, a protocol version number and six command strings, usable without
''' creating an instance.
''' </summary>
Public Class Protocol
    Public Const ProtocolVersion As Integer = 1

    Public Const RegisterCommand As String = "REGISTER"
    Public Const ConnectCommand As String = "CONNECT"
    Public Const IncomingCommand As String = "INCOMING"
    Public Const AcceptCommand As String = "ACCEPT"
    Public Const DeclineCommand As String = "DECLINE"
    ''' <summary>
    ''' Unlike the other commands, this value's text differs from its constant's name.
    ''' </summary>
    Public Const NotFoundCommand As String = "REMOTE_NOT_FOUND"
End Class
