Option Explicit On

''' <summary>
''' The handbox: shows the status text, the seconds left and the remote's polls, and owns the
''' timer whose ticks run timer_tick.
''' </summary>
Public Class frmHandBox
    Inherits System.Windows.Forms.Form

    Private components As System.ComponentModel.IContainer
    ''' <summary>
    ''' Each Tick arrives on the UI thread and is handed to Inicio.timer_tick.
    ''' </summary>
    Public WithEvents timer As System.Windows.Forms.Timer
    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents lblTimeout As System.Windows.Forms.Label
    Friend WithEvents lblRemote As System.Windows.Forms.Label
    Friend WithEvents cmdSetup As System.Windows.Forms.Button

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.timer = New System.Windows.Forms.Timer(Me.components)
        Me.lblStatus = New System.Windows.Forms.Label
        Me.lblTimeout = New System.Windows.Forms.Label
        Me.lblRemote = New System.Windows.Forms.Label
        Me.cmdSetup = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'lblStatus
        '
        Me.lblStatus.Font = New System.Drawing.Font("Arial", 11.0!, System.Drawing.FontStyle.Bold)
        Me.lblStatus.Location = New System.Drawing.Point(8, 8)
        Me.lblStatus.Size = New System.Drawing.Size(224, 40)
        Me.lblStatus.Name = "lblStatus"
        '
        'lblTimeout
        '
        Me.lblTimeout.Font = New System.Drawing.Font("Arial", 16.0!, System.Drawing.FontStyle.Bold)
        Me.lblTimeout.Location = New System.Drawing.Point(8, 52)
        Me.lblTimeout.Size = New System.Drawing.Size(136, 28)
        Me.lblTimeout.Name = "lblTimeout"
        '
        'lblRemote
        '
        Me.lblRemote.Location = New System.Drawing.Point(8, 86)
        Me.lblRemote.Size = New System.Drawing.Size(224, 16)
        Me.lblRemote.Name = "lblRemote"
        '
        'cmdSetup
        '
        Me.cmdSetup.Location = New System.Drawing.Point(160, 54)
        Me.cmdSetup.Size = New System.Drawing.Size(72, 24)
        Me.cmdSetup.Name = "cmdSetup"
        Me.cmdSetup.Text = "Setup"
        '
        'frmHandBox
        '
        Me.ClientSize = New System.Drawing.Size(240, 108)
        Me.Controls.Add(Me.lblStatus)
        Me.Controls.Add(Me.lblTimeout)
        Me.Controls.Add(Me.lblRemote)
        Me.Controls.Add(Me.cmdSetup)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.MaximizeBox = False
        Me.Name = "frmHandBox"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "GNS"
        Me.TopMost = True
        Me.ResumeLayout(False)
    End Sub

    ''' <summary>
    ''' The text also goes into g_lastStatus, which the listener sends in each answer and UpdateMe
    ''' redraws.
    ''' </summary>
    Public Sub SetMessage(ByVal text As String)
        g_lastStatus = text
        lblStatus.Text = text
    End Sub

    ''' <summary>
    ''' g_lastTimeout keeps the starting value while g_currTimeout counts down; the listener reports
    ''' g_currTimeout after the "|".
    ''' </summary>
    Public Sub SetTimeOut(ByVal seconds As Integer)
        g_lastTimeout = seconds
        g_currTimeout = seconds
    End Sub

    ''' <summary>
    ''' -1 in a counter means it has no value yet, and shows as "-".
    ''' </summary>
    Public Sub UpdateMe()
        lblStatus.Text = g_lastStatus
        ' IIf evaluates both branches and returns Object, which & joins into the text;
        ' g_currTimeout 5 shows "5 s" and -1 shows "- s".
        lblTimeout.Text = IIf(g_currTimeout < 0, "-", g_currTimeout) & " s"
        lblRemote.Text = "Polls: " & IIf(g_packNum < 0, "-", g_packNum) & _
            "   Last: " & IIf(g_secsSinceLastPoll < 0, "-", g_secsSinceLastPoll) & " s ago"
    End Sub

    ''' <summary>
    ''' Brings the window back inside the working area of the screen nearest to it.
    ''' </summary>
    Public Sub AdjustScreenPosition()
        Dim area As System.Drawing.Rectangle
        area = Screen.GetWorkingArea(Me.Location)
        ' Min pulls the window in from the right or bottom edge and Max from the left or top: in a
        ' 1920-wide area, a 240-wide window at Left 5000 moves to 1680.
        Me.Left = Math.Max(area.Left, Math.Min(Me.Left, area.Right - Me.Width))
        Me.Top = Math.Max(area.Top, Math.Min(Me.Top, area.Bottom - Me.Height))
    End Sub

    ''' <summary>
    ''' The tests call Inicio.timer_tick directly; this handler only forwards the tick.
    ''' </summary>
    Private Sub timer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles timer.Tick
        Inicio.timer_tick()
    End Sub

    Private Sub cmdSetup_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdSetup.Click
        DoSetup()
    End Sub

    ''' <summary>
    ''' Closing the handbox runs DoShutdown; ProgramTests show that this saves the settings and ends
    ''' Main.
    ''' </summary>
    Private Sub frmHandBox_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs) Handles MyBase.FormClosed
        DoShutdown()
    End Sub

End Class
