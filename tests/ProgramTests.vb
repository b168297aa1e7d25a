''' <summary>
''' The program as a user runs it: Main with its handbox, its Setup dialog and its shutdown.
''' </summary>
Public Class ProgramTests

    ''' <summary>
    ''' Each test starts with its own state folder, so settings, the log and the presence mark from
    ''' other tests cannot leak in.
    ''' </summary>
    Public Sub New()
        FreshState()
    End Sub

    <Fact>
    Public Sub SettingsComeBackThroughTheLibraryOrTheirDefaults()
        ' Values are stored as strings; "70000" does not fit LunCInt's Short, so it returns the
        ' default, while LunCLng reads the value as it is.
        LunSaveValue("GNS", "IPData", "LocalPort", "10123")
        LunSaveValue("GNS", "", "Left", "70000")
        Assert.Equal(10123, LunCInt(LunGetValue("GNS", "IPData", "LocalPort", "10099"), 10099))
        ' A key that was never saved comes back as the given default.
        Assert.Equal("10099", LunGetValue("GNS", "IPData", "Missing", "10099"))
        Assert.Equal(10099, LunCInt(LunGetValue("GNS", "", "Left", ""), 10099))
        Assert.Equal(70000, LunCLng(LunGetValue("GNS", "", "Left", ""), 100))
    End Sub

    <Fact>
    Public Sub StartShowsTheHandboxAndShutdownSavesAndClears()
        ' Main reads the port, the window position and the log settings when it starts, so they
        ' are written first.
        Dim port As Integer = FreePort()
        LunSaveValue("GNS", "IPData", "LocalPort", CStr(port))
        LunSaveValue("GNS", "", "Left", "200")
        LunSaveValue("GNS", "", "Top", "150")
        LunSaveValue("GNS", "", "LogEnabled", "1")
        LunSaveValue("GNS", "", "LogFolder", Dir)
        Dim main As Thread = StartMain()
        ' Main runs its own message loop on the STA thread, so the test polls for the shown
        ' handbox.
        WaitFor(Function() g_handBox IsNot Nothing AndAlso g_handBox.Visible)
        ' While the program runs, the presence mark is nonzero.
        Assert.NotEqual(0, CSIpcs.GetClientPresence())
        Assert.Equal(200, g_handBox.Left)
        Assert.Equal(port, gLocalPort)
        Assert.True(g_timer.Enabled)
        ' A remote connected during shutdown lets the test check that the program ends open
        ' connections.
        Using remote As New TcpClient("127.0.0.1", port)
            ' Close must run on the handbox's own thread, hence Invoke; the close runs DoShutdown
            ' and lets Main return.
            g_handBox.Invoke(New MethodInvoker(AddressOf g_handBox.Close))
            Assert.True(main.Join(15000))
            ' the program ended the remote's connection
            Assert.Equal(0, remote.GetStream().Read(New Byte(9) {}, 0, 10))
        End Using
        ' After shutdown the presence mark is 0 again and the window's Left has been saved back.
        Assert.Equal(0, CSIpcs.GetClientPresence())
        Assert.Equal("200", LunGetValue("GNS", "", "Left"))
        Assert.Contains("Starting new session", LogText())
        Assert.Contains("Session closed", LogText())
    End Sub

    <Fact>
    Public Sub SecondInstanceAnsweredNoExitsAndKeepsTheMark()
        ' A mark of -1 makes Main ask for confirmation; answering No ends Main before any handbox
        ' exists and leaves the mark at -1.
        CSIpcs.SetClientPresence(-1)
        Dim main As Thread = StartMain()
        Dim box As Form = OpenForm("GNS: Please confirm!")
        box.Invoke(New MethodInvoker(Sub() box.Controls.OfType(Of Button)().First(Function(b) b.Text = "No").PerformClick()))
        Assert.True(main.Join(15000))
        Assert.Null(g_handBox)
        Assert.Equal(-1, CSIpcs.GetClientPresence())
    End Sub

    <Fact>
    Public Sub SetupSavesAfterOkAndNothingAfterCancel()
        LunSaveValue("GNS", "IPData", "LocalPort", CStr(FreePort()))
        Dim main As Thread = StartMain()
        WaitFor(Function() g_handBox IsNot Nothing AndAlso g_handBox.Visible)

        ' RunMinimized starts unchecked, so after the flip OK stores "1".
        ChangeInSetup("chkRunMinimized", "cmdOK")
        Assert.Equal("1", LunGetValue("GNS", "", "RunMinimized"))

        ' Cancel stores nothing, so LogEnabled stays "0" and logging stays off.
        ChangeInSetup("chkEnableLog", "cmdCancel")
        Assert.Equal("0", LunGetValue("GNS", "", "LogEnabled"))
        Assert.Equal(0, g_iLogEnabled)

        g_handBox.Invoke(New MethodInvoker(AddressOf g_handBox.Close))
        Assert.True(main.Join(15000))
    End Sub

    ''' <summary>
    ''' Opens Setup from the handbox, flips one check box and leaves through the given button.
    ''' </summary>
    Private Sub ChangeInSetup(ByVal checkBox As String, ByVal button As String)
        ' BeginInvoke returns at once while DoSetup waits inside ShowDialog, which leaves this
        ' thread free to find and drive the dialog.
        g_handBox.BeginInvoke(New MethodInvoker(AddressOf DoSetup))
        Dim setup As Form = OpenForm("GNS Setup")
        setup.Invoke(New MethodInvoker(Sub()
                                           Dim box As CheckBox = setup.Controls(checkBox)
                                           box.Checked = Not box.Checked
                                           CType(setup.Controls(button), Button).PerformClick()
                                       End Sub))
        ' Waits until inConfig is cleared and the handbox is visible again, so the next step
        ' starts from the handbox.
        WaitFor(Function() g_handBox.Visible And Not inConfig)
    End Sub

End Class
