Imports System.Net.Sockets
Imports System.Text
' State object for reading client data asynchronously 
Public Class StateObject
    ' Size of receive buffer.  
    Public Const BufferSize As Integer = 1024
    ' Receive buffer.  
    Public buffer(BufferSize - 1) As Byte
    ' Received data string. 
    Public sb As New StringBuilder
    ' Client socket. 
    Public workSocket As Socket = Nothing

End Class
