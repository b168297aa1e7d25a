' State object for reading client data asynchronously
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class StateObject
    ' Client  socket.
    Public workSocket As System.Net.Sockets.Socket = Nothing
    ''' <summary>
    ''' Starts False alongside a Nothing workSocket; this class never changes either field.
    ''' </summary>
    Public sockLoaded As Boolean = False
    ' Size of receive buffer.
    Public Const BufferSize As Integer = 1024
    ' Receive buffer.
    Public buffer(BufferSize) As Byte
    ' Received data string.
    Public sb As New System.Text.StringBuilder
End Class
