Option Explicit On

''' <summary>
''' The Setup dialog. DoSetup fills it, shows it and reads result, which is True only after OK.
''' </summary>
Public Class frmConfig
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Set each time the dialog closes: True only when DialogResult is OK, which cmdOK sets;
    ''' Cancel, Esc or the title-bar close leave it False, and callers read it after ShowDialog
    ''' returns.
    ''' </summary>
    Public result As Boolean
    ''' <summary>
    ''' False while DoSetup runs. A dialog that ShowDialog showed is only hidden when it closes;
    ''' DoShutdown's Close() then disposes it.
    ''' </summary>
    Public AllowUnload As Boolean = True

    ''' <summary>
    ''' ProgramTests find these check boxes and buttons by their Name strings, so a rename here
    ''' breaks those tests.
    ''' </summary>
    Friend WithEvents chkAutoStart As System.Windows.Forms.CheckBox
    Friend WithEvents chkRunMinimized As System.Windows.Forms.CheckBox
    Friend WithEvents chkEnableLog As System.Windows.Forms.CheckBox
    Friend WithEvents lblLocalPort As System.Windows.Forms.Label
    Friend WithEvents txtLocalPort As System.Windows.Forms.TextBox
    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents cmdCancel As System.Windows.Forms.Button

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    Private Sub InitializeComponent()
        Me.chkAutoStart = New System.Windows.Forms.CheckBox
        Me.chkRunMinimized = New System.Windows.Forms.CheckBox
        Me.chkEnableLog = New System.Windows.Forms.CheckBox
        Me.lblLocalPort = New System.Windows.Forms.Label
        Me.txtLocalPort = New System.Windows.Forms.TextBox
        Me.cmdOK = New System.Windows.Forms.Button
        Me.cmdCancel = New System.Windows.Forms.Button
        Me.SuspendLayout()
        Me.chkAutoStart.Location = New System.Drawing.Point(12, 12)
        Me.chkAutoStart.Size = New System.Drawing.Size(220, 20)
        Me.chkAutoStart.Name = "chkAutoStart"
        Me.chkRunMinimized.Location = New System.Drawing.Point(12, 36)
        Me.chkRunMinimized.Size = New System.Drawing.Size(220, 20)
        Me.chkRunMinimized.Name = "chkRunMinimized"
        Me.chkEnableLog.Location = New System.Drawing.Point(12, 60)
        Me.chkEnableLog.Size = New System.Drawing.Size(220, 20)
        Me.chkEnableLog.Name = "chkEnableLog"
        Me.lblLocalPort.Location = New System.Drawing.Point(12, 90)
        Me.lblLocalPort.Size = New System.Drawing.Size(120, 20)
        Me.lblLocalPort.Name = "lblLocalPort"
        Me.txtLocalPort.Location = New System.Drawing.Point(136, 88)
        Me.txtLocalPort.Size = New System.Drawing.Size(96, 20)
        Me.txtLocalPort.Name = "txtLocalPort"
        Me.cmdOK.Location = New System.Drawing.Point(76, 120)
        Me.cmdOK.Size = New System.Drawing.Size(75, 24)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.cmdCancel.Location = New System.Drawing.Point(157, 120)
        Me.cmdCancel.Size = New System.Drawing.Size(75, 24)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.AcceptButton = Me.cmdOK
        Me.CancelButton = Me.cmdCancel
        Me.ClientSize = New System.Drawing.Size(244, 156)
        Me.Controls.Add(Me.chkAutoStart)
        Me.Controls.Add(Me.chkRunMinimized)
        Me.Controls.Add(Me.chkEnableLog)
        Me.Controls.Add(Me.lblLocalPort)
        Me.Controls.Add(Me.txtLocalPort)
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.cmdCancel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmConfig"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.ResumeLayout(False)
    End Sub

    ''' <summary>
    ''' Captions are set here and not in InitializeComponent; the tests find the open dialog by the
    ''' title "GNS Setup".
    ''' </summary>
    Public Sub LabelForm()
        Me.Text = "GNS Setup"
        chkAutoStart.Text = "Start with Windows"
        chkRunMinimized.Text = "Run minimized"
        chkEnableLog.Text = "Enable log (GNS.log)"
        lblLocalPort.Text = "Local TCP port:"
        cmdOK.Text = "OK"
        cmdCancel.Text = "Cancel"
    End Sub

    ''' <summary>
    ''' FormClosing runs before the dialog hides, so result is already set when ShowDialog returns.
    ''' </summary>
    Private Sub frmConfig_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles MyBase.FormClosing
        result = (Me.DialogResult = DialogResult.OK)
    End Sub

End Class
