Option Explicit On

Module WindowsAPI

    Declare Function LoadLibrary Lib "kernel32" Alias "LoadLibraryA" (ByVal lpLibFileName As String) As Integer
    Declare Function FreeLibrary Lib "kernel32" (ByVal hLibModule As Integer) As Integer

    ''' <summary>
    ''' Returns the library's handle, or -1 when it did not load.
    ''' </summary>
    Public Function LoadDLL(ByVal name As String) As Integer
        Dim handle As Integer
        handle = LoadLibrary(name)
        If handle = 0 Then
            Return -1
        End If
        Return handle
    End Function

    Public Sub FreeDLL(ByVal handle As Integer)
        FreeLibrary(handle)
    End Sub

    ''' <summary>
    ''' Keeps the window above all others, or lets it go.
    ''' </summary>
    Public Sub FloatWindow(ByVal hwnd As Integer, ByVal onTop As Boolean)
        CType(Control.FromHandle(New IntPtr(hwnd)), Form).TopMost = onTop
    End Sub

    Public Sub ProceedWithCriticalError(ByVal code As Integer, ByVal title As String, ByVal text As String)
        MsgBox(text & vbLf & "Error " & Hex(code), MsgBoxStyle.Critical, title)
    End Sub

End Module
