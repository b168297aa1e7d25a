Option Explicit On

''' <summary>
''' It only sets its caption and adds no controls of its own.
''' </summary>
Public Class frmLog
    Inherits System.Windows.Forms.Form

    Public Sub New()
        MyBase.New()
        Me.Text = "GNS Log"
    End Sub

End Class
