''' <summary>
''' Enum loại thông báo MessageBox
''' </summary>
Public Enum MessageType
    ''' <summary>
    ''' Members number 0 to 3 in order; Error is bracketed as a keyword.
    ''' </summary>
    Success
    [Error]
    Warning
    Information
End Enum
