''' <summary>
''' What each tick of the handbox's timer does with the FIFOs, the counters and the log.
''' </summary>
Public Class HandBoxTests

    ''' <summary>
    ''' Each test gets a new state folder and log, a new handbox, and counters at -1, which UpdateMe
    ''' shows as "-".
    ''' </summary>
    Public Sub New()
        FreshState()
        g_handBox = New frmHandBox
        g_lastStatus = "Waiting..."
        g_currTimeout = -1
        g_secsSinceLastPoll = -1
    End Sub

    <Fact>
    Public Sub PostedStatusTextReachesTheHandboxAndTheLog()
        Post("stc_txt", "Slewing to M42")
        timer_tick()
        Assert.Equal("Slewing to M42", g_lastStatus)
        Assert.Equal("Slewing to M42", g_handBox.Controls("lblStatus").Text)
        Assert.Contains("New status message: Slewing to M42", LogText())
        ' Nothing is posted for this tick, so the status keeps its earlier text.
        timer_tick()
        Assert.Equal("Slewing to M42", g_lastStatus)
    End Sub

    <Fact>
    Public Sub PostedTimeoutCountsDownToZeroOnce()
        Post("stc_int", "2")
        timer_tick()
        Assert.Equal(2, g_lastTimeout)
        Assert.Equal(1, g_currTimeout)
        ' Three ticks take the posted 2 down to 0; the log line for reaching 0 must appear exactly
        ' once.
        timer_tick()
        timer_tick()
        Assert.Equal(0, g_currTimeout)
        Assert.Equal("0 s", g_handBox.Controls("lblTimeout").Text)
        Assert.Single(LogText().Split(vbLf).Where(Function(l) l.Contains("Local timeout counter reached 0!")))
    End Sub

    <Fact>
    Public Sub PositionOffTheScreenIsBroughtBack()
        ' The window is placed past the right edge and above the top, so both coordinates need
        ' clamping.
        g_handBox.Left = 5000
        g_handBox.Top = -300
        g_handBox.AdjustScreenPosition()
        Assert.True(Screen.PrimaryScreen.WorkingArea.Contains(g_handBox.Bounds))
    End Sub

    <Fact>
    Public Sub ThirtySecondsWithoutPollIsLogged()
        ' Starting from 0, thirty ticks take the counter to 30, the number the log message names.
        g_secsSinceLastPoll = 0
        For i As Integer = 1 To 30
            timer_tick()
        Next
        Assert.Contains("30 seconds with no communication with remote", LogText())
    End Sub

End Class
