''' <summary>
''' Names fourteen packet kinds with Byte values 1 to 14, so each kind fits in one byte; zero
''' matches no member.
''' </summary>
Public Enum PacketType As Byte
    Register = 1
    RegisterResult = 2
    ConnectRequest = 3
    IncomingRequest = 4
    AcceptConnection = 5
    DeclineConnection = 6
    ScreenFrame = 7
    MouseInput = 8
    KeyboardInput = 9
    FileTransfer = 10
    Ping = 11
    Pong = 12
    RemoteNotFound = 13
    ConnectionStatus = 14
End Enum
