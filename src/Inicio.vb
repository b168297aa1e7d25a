Option Explicit On 

Imports System.Windows.Forms
Imports System.Threading
Imports Microsoft.VisualBasic.Compatibility.VB6

' ===== Puntos de entrada para UnHandled Exceptions =====
'
Public Module Inicio

    Public Const EOM = "OPing"
    Public Const EOMLUA = "LPing"

    Public Const TIMER_INTERVAL As Short = 1
    Const ID = "GNS"
    Dim timer_count As Short
    Public g_iConnections As Short

    Public g_bRunExecutable As Boolean
    Public gLocalPort As Integer

    Public g_bSystemLoading As Boolean
    Public g_bAlwaysTop As Boolean

    Dim slpDLL As Integer

    Public inConfig As Boolean

    Public g_iLogEnabled As Integer
    Public g_sLogFolder As String

    Public IC As Thread

    Public g_handBox As frmHandBox
    Private frmLog As frmLog
    Private frmConfig As frmConfig


    ' A few variables that should _always reflect_ what is on the interface
    Public g_timer As System.Windows.Forms.Timer
    Public g_lastStatus As String
    Public g_lastTimeout As Integer
    Public g_currTimeout As Integer
    Public g_packNum As Integer
    Public g_secsSinceLastPoll As Integer

    ''' <summary>
    ''' A message appears only when IsTerminating is set, and the process still ends after the box
    ''' is closed.
    ''' </summary>
    Public Sub UnhandledExceptionEventRaised(ByVal sender As Object, ByVal e As UnhandledExceptionEventArgs)
        If e.IsTerminating Then
            MsgBox(e.ExceptionObject.ToString, Microsoft.VisualBasic.MsgBoxStyle.Critical, "Error - please contact Cyderia Astronomía")
        End If
    End Sub

    ''' <summary>
    ''' Windows Forms and MsgBox need a single-threaded apartment on the thread that calls
    ''' Application.Run.
    ''' </summary>
    <STAThread()> _
    Public Sub Main()

        '   Add an UnhandledException handler, set an Application.ErrorHandler, whatever...
        AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf UnhandledExceptionEventRaised

        ' first thing is to change dir: vb will 
        ' launch in the ... System32 dir !!!!!
        ChDir(My.Application.Info.DirectoryPath)

        ' first of all, we need to define some functions
        ' instantiate an object of type GNSData
        '
        ' We should load some data files here -- if they
        ' exist -- and deal with the potential errors
        '
        ' This code should go to GNSHandbox_load, but it is in vb. I will opt
        ' for loading this code here, in VB

        SOSTraza("Arrancamos")
        ' A negative handle means the library did not load. Main then stops before the presence
        ' flag, the forms or the listener exist.
        slpDLL = WindowsAPI.LoadDLL("minslp.dll")

        If slpDLL < 0 Then
            ProceedWithCriticalError(-2147220475, _
            "Component or DLL missing", _
            "Failed to load minslp.dll")
            Exit Sub
        Else
            trazaFromVB("a por los ipcs")
            ' to begin with, we should nail down GSPB ownership
            If (CSIpcs.GetClientPresence() <> 0) Then
                ' Answering No frees the library and exits without touching the presence flag, so
                ' the instance already running keeps its mark.
                If (MsgBox("There seems to be another instance of the application running" & vbLf & _
                    "Are you sure you want to continue launching this one?" & vbLf & _
                    "(only ONE should be running at a given time)" _
                    , MsgBoxStyle.Critical + MsgBoxStyle.YesNo, "GNS: Please confirm!") = MsgBoxResult.No) Then
                    '
                    ' we are handling a double instance here
                    WindowsAPI.FreeDLL(slpDLL)
                    Exit Sub
                End If
            End If
            ' The check above reads any nonzero value as present, and DoShutdown writes 0 to clear
            ' it.
            CSIpcs.SetClientPresence(-1)
        End If
        trazaFromVB("marcado cliente presente")
        ' so far, so good.

        g_bSystemLoading = True

        g_bAlwaysTop = True
        ' -1 means no value yet. timer_tick counts g_currTimeout down only while it is positive,
        ' and counts g_secsSinceLastPoll only from 0 upward.
        g_currTimeout = -1
        g_lastTimeout = -1
        g_lastStatus = "Waiting..."
        g_secsSinceLastPoll = -1
        g_packNum = -1
        g_handBox = New frmHandBox
        trazaFromVB("handbox creados")
        ' The timer belongs to the handbox form, so the form has to be created first.
        g_timer = g_handBox.timer

        trazaFromVB("g_timer creados")
        timer_count = 0

        ' LunCInt yields a Short, so a stored port above 32767, a blank value or non-numeric text
        ' falls back to 10099.
        gLocalPort = LunCInt(LunGetValue(ID, "IPData", "LocalPort", "10099"), 10099)
        g_sLogFolder = _
            LunGetValue(ID, "", "LogFolder", Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments))
        ' Any nonzero value turns on file logging in AddToLog.
        g_iLogEnabled = LunCInt(LunGetValue(ID, "", "LogEnabled", "0"), 0)

        trazaFromVB("a crear los frmlog y config")
        frmConfig = New frmConfig
        frmLog = New frmLog

        ' Position is stored in pixels and round-trips through twips. With 15 twips per pixel, 200
        ' becomes 3000 twips and then 200 again. Missing entries place the window at 100, 100.
        g_handBox.Left = TwipsToPixelsX(LunCLng(LunGetValue(ID, "", "Left", ""), 100) * TwipsPerPixelX)
        g_handBox.Top = TwipsToPixelsY(LunCLng(LunGetValue(ID, "", "Top", ""), 100) * TwipsPerPixelY)
        g_handBox.AdjustScreenPosition()

        If LunCInt(LunGetValue(ID, "", "RunMinimized", ""), 0) = 1 Then
            g_handBox.WindowState = FormWindowState.Minimized
        Else
            g_handBox.WindowState = FormWindowState.Normal
        End If

        ' The lines below should go into the handbox Load event
        ' but they are here because they have to be implemented in 
        ' Visual Basic.
        trazaFromVB("a open owc")
        ' This is opened before the timer is enabled, so no tick runs ahead of it.
        GNSOuterWorldControl.OpenOWC()
        '
        ' now, how are we going to sync with our hypothetical client??
        g_timer.Interval = 1000
        inConfig = False
        g_timer.Enabled = True
        g_bSystemLoading = False

        trazaFromVB("a crear la thread")
        ' The listener gets the port once, as its start argument. A port changed later in DoSetup
        ' is only used after a restart.
        IC = New Thread(AddressOf GNSAsyncSocketListener.Startup)

        trazaFromVB("creada")
        IC.Start(gLocalPort)
        trazaFromVB("starteada")

        AddToLog("")
        AddToLog("")
        AddToLog("")
        AddToLog("Starting new session")
        AddToLog("")
        ' Blocks on the message loop until the handbox form closes.
        Application.Run(g_handBox)

    End Sub

    ''' <summary>
    ''' Order matters: the listener thread and the timer stop first, the presence flag is cleared
    ''' near the end, and the library is freed last, after its final call. IC must already have been
    ''' created by Main.
    ''' </summary>
    Public Sub DoShutdown()
        ' ensure we halt comms with GSPB

        IC.Abort()
        ' Stopped here so no further tick runs while the rest of shutdown proceeds.
        g_timer.Enabled = False

        GNSOuterWorldControl.CloseOWC()

        ' Integer division stores whole pixels, the unit Main reads back.
        LunSaveValue(ID, "", "Left", CStr(PixelsToTwipsX(g_handBox.Left) \ TwipsPerPixelX))
        LunSaveValue(ID, "", "Top", CStr(PixelsToTwipsY(g_handBox.Top) \ TwipsPerPixelY))

        frmLog.Close()
        frmConfig.Close()

        AddToLog("Session closed")
        AddToLog("")

        SOSTraza("Adios")

        CSIpcs.SetClientPresence(0)
        WindowsAPI.FreeDLL(slpDLL)

    End Sub

    Public Sub DoSetup()
        ' load & unload allow us to proceed with
        ' form dependant initialization.
        '
        ' Most cases we will use them here, when loading
        ' or unloading the GUIs
        '
        '
        ' Also, we will use them to init values for
        ' form dependant variables, talvez

        Dim prevPort As Integer

        inConfig = True
        With frmConfig
            .AllowUnload = False

            .LabelForm()
            .chkAutoStart.CheckState = LunCInt(LunGetValue(ID, "", "AutoStart", ""), 0)
            .chkRunMinimized.CheckState = LunCInt(LunGetValue(ID, "", "RunMinimized", ""), 0)
            .chkEnableLog.CheckState = g_iLogEnabled
            .txtLocalPort.Text = CStr(gLocalPort)

            prevPort = gLocalPort

            ' The handbox is hidden during the dialog and shown again at the end, whether the
            ' dialog was accepted or not.
            g_handBox.Visible = False

            FloatWindow(frmConfig.Handle.ToInt32(), True)

            frmConfig.ShowDialog()

            If .result Then
                If (.chkAutoStart.CheckState <> 0) Then
                    AddToStartup(ID, My.Application.Info.DirectoryPath + "\" + My.Application.Info.AssemblyName)
                Else
                    RemoveFromStartup(ID)
                End If
                LunSaveValue(ID, "", "AutoStart", LunCStr(CStr(.chkAutoStart.CheckState), "0"))
                LunSaveValue(ID, "", "RunMinimized", LunCStr(CStr(.chkRunMinimized.CheckState), "0"))
                g_iLogEnabled = .chkEnableLog.CheckState
                LunSaveValue(ID, "", "LogEnabled", LunCStr(g_iLogEnabled, "0"))
                LunSaveValue(ID, "", "LogFolder", g_sLogFolder)

                ' Bad text resets the port to 10099 rather than to prevPort, and that default is
                ' then saved.
                gLocalPort = LunCInt(.txtLocalPort.Text, 10099)
                LunSaveValue(ID, "IPData", "LocalPort", CStr(gLocalPort))

                ' The listener keeps the port it started with, so only a notice is shown here.
                If (prevPort <> gLocalPort) Then
                    MsgBox("Changes in the communication settings" & vbLf & _
                           "will take place next time you open" & vbLf & _
                           "the application", MsgBoxStyle.Information, "Please note!")
                End If

            End If
            .AllowUnload = True

        End With

        inConfig = False

        FloatWindow(g_handBox.Handle.ToInt32(), g_bAlwaysTop)
        frmLog.Visible = False
        g_handBox.Visible = True
        ' Enabled even when the dialog was cancelled, so ticks resume either way.
        g_timer.Enabled = True
    End Sub


    ''' <summary>
    ''' Each call counts as one second for both the timeout counter and the no-contact counter.
    ''' </summary>
    Public Sub timer_tick()

        Dim newMsg As String
        Dim newTimeout As Integer

        ' any new message?
        ' Let's be consistent with the way we deal with messages
        ' I think the "valid" checklist does not necessarily apply
        ' to this module

        '
        ' there is a new message to put on screen
        newMsg = ""
        ' -1 means no message is waiting.
        If (-1 <> CSIpcs.IsTxtMessage(newMsg, SharedTXTMsgSize)) Then
            AddToLog("New status message: " + newMsg)
            g_handBox.SetMessage(newMsg)
        End If
        '
        ' Now, let's look for a new timeout.
        If (-1 <> CSIpcs.IsIntMessage(newTimeout)) Then
            AddToLog("New timeout: " + CStr(newTimeout))
            g_handBox.SetTimeOut(newTimeout)
        End If

        ' Only positive values count down, so -1 (none) and 0 (expired) stay put. The log line
        ' fires once, on the step from 1 to 0.
        If (g_currTimeout > 0) Then
            g_currTimeout -= 1
            If (g_currTimeout = 0) Then
                AddToLog("Local timeout counter reached 0!")
            End If
        End If

        ' This logging timer IS kind of controversial: so will
        ' be its treatment
        If (g_secsSinceLastPoll >= 0) Then
            '
            ' we do have a counter that is counting
            g_secsSinceLastPoll += 1

            ' We keep logging every 30 seconds of non contact
            If ((g_secsSinceLastPoll Mod 30) = 0) Then
                ' Logs at 30, 60 and so on up to 180 seconds, six lines in all, then only the
                ' closing notice. The counter keeps running silently after that.
                If (g_secsSinceLastPoll <= 180) Then
                    AddToLog(CStr(g_secsSinceLastPoll) + " seconds with no communication with remote")
                End If
                If (g_secsSinceLastPoll = 180) Then
                    AddToLog("No further messages until communication is reestablished")
                End If
            End If
        End If

        g_handBox.UpdateMe()
    End Sub

    ''' <summary>
    ''' Returns at once, so every SOSTraza call writes nothing.
    ''' </summary>
    Public Sub SOSTraza(ByRef msg As String)
        Return
    End Sub

    ''' <summary>
    ''' Each call opens GNS.log, appends one timestamped line and closes it again. The folder must
    ''' already exist, and open or write errors are not caught here, so they reach the caller.
    ''' </summary>
    Public Sub AddToLog(ByRef msg As String)
        If g_iLogEnabled Then
            Dim fn As Integer
            fn = FreeFile()
            FileOpen(fn, g_sLogFolder & "\" & "GNS.log", OpenMode.Append)
            PrintLine(fn, Date.Now.ToString + ": " + msg)
            FileClose(fn)
        End If
    End Sub

End Module
