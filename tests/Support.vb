''' <summary>
''' Gives each test its own minslp.dll state folder, which is also the log folder, and waits on
''' the program's threads.
''' </summary>
Public Module Support

    Public Dir As String

    Public Sub FreshState()
        Dir = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(Dir)
        Environment.SetEnvironmentVariable("MINSLP_DIR", Dir)
        g_sLogFolder = Dir
        g_iLogEnabled = 1
    End Sub

    Public Sub Post(ByVal fifo As String, ByVal line As String)
        File.AppendAllText(Path.Combine(Dir, fifo), line & vbLf)
    End Sub

    Public Function LogText() As String
        Return File.ReadAllText(Path.Combine(Dir, "GNS.log"))
    End Function

    ''' <summary>
    ''' A free port that LunCInt can hold (a Short), below the system's own range.
    ''' </summary>
    Public Function FreePort() As Integer
        Dim random As New Random
        Do
            Dim probe As New TcpListener(Net.IPAddress.Any, random.Next(20000, 32000))
            Try
                probe.Start()
                probe.Stop()
                Return CType(probe.LocalEndpoint, Net.IPEndPoint).Port
            Catch ex As SocketException
            End Try
        Loop
    End Function

    Public Sub WaitFor(ByVal condition As Func(Of Boolean))
        Dim until As Date = Date.Now.AddSeconds(15)
        Do Until condition()
            If Date.Now > until Then Throw New TimeoutException()
            Thread.Sleep(50)
        Loop
    End Sub

    ''' <summary>
    ''' Runs Inicio.Main as the program does, on its own STA thread.
    ''' </summary>
    Public Function StartMain() As Thread
        g_handBox = Nothing
        StartMain = New Thread(AddressOf Inicio.Main)
        StartMain.SetApartmentState(ApartmentState.STA)
        StartMain.Start()
    End Function

    Public Function OpenForm(ByVal title As String) As Form
        Dim found As Form = Nothing
        WaitFor(Function()
                    found = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.Visible AndAlso f.Text = title)
                    Return found IsNot Nothing
                End Function)
        Return found
    End Function

End Module
