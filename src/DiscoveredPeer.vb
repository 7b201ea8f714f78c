Imports System.Net

''' <summary>
''' A LAN agent that answered a discovery probe: its reported machine name, the address the reply
''' came from and the discovery port.
''' </summary>
Public Class DiscoveredPeer
    Public Property MachineName As String
    Public Property Address As IPAddress
    Public Property Port As Integer
End Class
