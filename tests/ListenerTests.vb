''' <summary>
''' The remote's polls through the real listener on a free loopback port.
''' </summary>
Public Class ListenerTests

    ''' <summary>
    ''' g_packNum starts at -1, so the first answered poll makes it 0; OpenOWC empties the
    ''' connection list and the count left by an earlier test.
    ''' </summary>
    Public Sub New()
        g_lastStatus = "Slewing"
        g_currTimeout = 42
        g_packNum = -1
        GNSOuterWorldControl.OpenOWC()
    End Sub

    ''' <summary>
    ''' Reads until the text ends in the terminator, because one answer can arrive in several reads;
    ''' ReadTimeout turns a missing answer into an exception rather than a hang.
    ''' </summary>
    Private Function Answer(ByVal stream As NetworkStream, ByVal terminator As String) As String
        Dim buffer(1023) As Byte
        Answer = ""
        Do Until Answer.EndsWith(terminator)
            Answer &= System.Text.Encoding.ASCII.GetString(buffer, 0, stream.Read(buffer, 0, buffer.Length))
        Loop
    End Function

    <Fact>
    Public Sub PollsAreAnsweredWithStatusAndTheirTerminator()
        Dim port As Integer = FreePort()
        Dim listener As New Thread(AddressOf GNSAsyncSocketListener.Startup)
        listener.IsBackground = True
        ' Startup never returns, so it runs on a background thread that the test aborts at the
        ' end.
        listener.Start(port)
        Dim remote As New TcpClient
        ' Connection attempts repeat until the listener has bound its port.
        WaitFor(Function()
                    Try
                        remote.Connect("127.0.0.1", port)
                    Catch ex As SocketException
                    End Try
                    Return remote.Connected
                End Function)
        Dim stream As NetworkStream = remote.GetStream()
        stream.ReadTimeout = 5000

        ' a poll in two pieces is answered once
        stream.Write(System.Text.Encoding.ASCII.GetBytes("hel"), 0, 3)
        ' The pause lets "hel" arrive on its own; with no terminator, ReadCallback keeps it and
        ' sends nothing until the rest completes the poll.
        Thread.Sleep(300)
        stream.Write(System.Text.Encoding.ASCII.GetBytes("loOPing"), 0, 7)
        Assert.Equal("Slewing|42OPing", Answer(stream, EOM))
        Assert.Equal(0, g_packNum)
        Assert.Equal(0, g_secsSinceLastPoll)

        ' This poll ends in EOMLUA, so the answer carries that terminator instead of EOM.
        stream.Write(System.Text.Encoding.ASCII.GetBytes("xLPing"), 0, 6)
        Assert.Equal("Slewing|42LPing", Answer(stream, EOMLUA))
        Assert.Equal(1, g_packNum)
        Assert.Equal(1, g_iConnections)

        GNSOuterWorldControl.CloseOWC()
        ' CloseOWC closed the server side, so a read returns 0 bytes, the end of the stream.
        Assert.Equal(0, stream.Read(New Byte(9) {}, 0, 10))
        Assert.Equal(0, g_iConnections)
        listener.Abort()
    End Sub

    <Fact>
    Public Sub TakenPortReachesTheCaller()
        ' Port 0 lets the system choose a free port; holding it open makes Startup's Bind fail.
        Dim other As New TcpListener(Net.IPAddress.Any, 0)
        other.Start()
        Assert.Throws(Of SocketException)(Sub() GNSAsyncSocketListener.Startup(CType(other.LocalEndpoint, Net.IPEndPoint).Port))
        other.Stop()
    End Sub

End Class
