Imports System.Net.Sockets

''' <summary>
''' State of one client connection while its message is read: the socket and the receive buffer.
''' </summary>
Public Class SocketStateObject
    Public workSocket As Socket = Nothing
    Public Const BufferSize As Integer = 1024
    Public buffer(BufferSize - 1) As Byte
End Class
