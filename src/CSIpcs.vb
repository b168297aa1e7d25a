Option Explicit On

' Client/server IPCs through minslp.dll: the presence mark and the server-to-client FIFOs.
Module CSIpcs

    Public Function GetClientPresence() As Integer
        Return IsClientPresent()
    End Function

    Public Sub SetClientPresence(ByVal yesorno As Integer)
        SetClientPresent(yesorno)
    End Sub

    ''' <summary>
    ''' Takes the oldest status text, at most maxlen characters, into msg. -1 when none waits.
    ''' </summary>
    Public Function IsTxtMessage(ByRef msg As String, ByVal maxlen As Integer) As Integer
        Dim data As String
        data = New String(vbNullChar, maxlen + 1)
        IsTxtMessage = STCTxtFifoRead(data, maxlen)
        If IsTxtMessage <> -1 Then
            msg = Left(data, InStr(data, vbNullChar) - 1)
        End If
    End Function

    ''' <summary>
    ''' Takes the oldest timeout into value. -1 when none waits.
    ''' </summary>
    Public Function IsIntMessage(ByRef value As Integer) As Integer
        Return STCIntFifoRead(value)
    End Function

End Module
