Option Explicit On

''' <summary>
''' Answers the remote's polls on the local TCP port. A poll is text that ends in EOM or EOMLUA;
''' the answer is "status|seconds left" followed by the same terminator. A connection stays open
''' for the next poll until the remote closes it or CloseOWC ends it.
''' </summary>
Module GNSAsyncSocketListener

    Private allDone As New System.Threading.ManualResetEvent(False)

    ''' <summary>
    ''' Runs on the thread IC until it is aborted; the socket listens until the process ends. A
    ''' port that cannot be bound throws.
    ''' </summary>
    Public Sub Startup(ByVal port As Object)
        Dim listener As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        listener.Bind(New IPEndPoint(IPAddress.Any, CInt(port)))
        listener.Listen(100)
        Do
            allDone.Reset()
            listener.BeginAccept(AddressOf AcceptCallback, listener)
            allDone.WaitOne()
        Loop
    End Sub

    Private Sub AcceptCallback(ByVal ar As IAsyncResult)
        Dim state As New StateObject
        allDone.Set()
        state.workSocket = CType(ar.AsyncState, Socket).EndAccept(ar)
        LoadRemote(state, True)
        Receive(state)
    End Sub

    Private Sub Receive(ByVal state As StateObject)
        state.workSocket.BeginReceive(state.buffer, 0, StateObject.BufferSize, SocketFlags.None, AddressOf ReadCallback, state)
    End Sub

    Private Sub ReadCallback(ByVal ar As IAsyncResult)
        Dim state As StateObject = ar.AsyncState
        Dim bytesRead As Integer
        Dim content As String
        Dim terminator As String

        SyncLock g_remotes
            ' CloseOWC may already have closed this connection.
            If Not state.sockLoaded Then Return
            Try
                bytesRead = state.workSocket.EndReceive(ar)
            Catch ex As SocketException
                ' the remote reset the connection: bytesRead stays 0
            End Try
        End SyncLock
        If bytesRead = 0 Then
            ' the remote closed the connection
            LoadRemote(state, False)
            Return
        End If

        state.sb.Append(System.Text.Encoding.ASCII.GetString(state.buffer, 0, bytesRead))
        content = state.sb.ToString()
        terminator = ""
        If content.EndsWith(EOM) Then
            terminator = EOM
        ElseIf content.EndsWith(EOMLUA) Then
            terminator = EOMLUA
        End If
        If terminator <> "" Then
            g_secsSinceLastPoll = 0
            g_packNum += 1
            state.sb.Length = 0
            state.workSocket.Send(System.Text.Encoding.ASCII.GetBytes(g_lastStatus & "|" & CStr(g_currTimeout) & terminator))
        End If
        Receive(state)
    End Sub

End Module
