Option Explicit On

''' <summary>
''' Holds the remote connections that the listener keeps open, so that CloseOWC can end them
''' and the remote sees the program go. g_iConnections counts them.
''' </summary>
Module GNSOuterWorldControl

    Public g_remotes As New List(Of StateObject)

    Public Sub OpenOWC()
        SyncLock g_remotes
            g_remotes.Clear()
            g_iConnections = 0
        End SyncLock
    End Sub

    ''' <summary>
    ''' Adds (loaded True) or drops (loaded False) a connection of the listener's.
    ''' </summary>
    Public Sub LoadRemote(ByVal state As StateObject, ByVal loaded As Boolean)
        SyncLock g_remotes
            If state.sockLoaded = loaded Then Return
            state.sockLoaded = loaded
            If loaded Then
                g_remotes.Add(state)
            Else
                g_remotes.Remove(state)
                state.workSocket.Close()
            End If
            g_iConnections = g_remotes.Count
        End SyncLock
    End Sub

    Public Sub CloseOWC()
        SyncLock g_remotes
            For Each state As StateObject In g_remotes.ToArray()
                LoadRemote(state, False)
            Next
        End SyncLock
    End Sub

End Module
