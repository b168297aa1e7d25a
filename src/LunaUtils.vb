' Conversion and registry helpers. The LunC* functions turn strings into typed values and return
' the caller's default when the text is blank or will not convert. LunGetValue and LunSaveValue
' read and write string settings under an HKCU key through the minslp.dll registry calls, so
' Inicio passes settings read back straight into a LunC* converter.
Option Explicit On 

Module LunaUtils
    ' Generaldata

    Private lStack(30) As Integer
    Private dStack(30) As Double
    Private lStackP As Short
    Private dStackP As Short

    ' Exec VBS
    '
    '
    Function ExecVBS(ByRef script As String) As Integer
        ' The script runs only when Dir finds it; otherwise the function returns 0 instead of
        ' Shell's process id.
        If Dir(script) <> "" Then
            ExecVBS = Shell("wscript.exe """ & script & """", AppWinStyle.MinimizedFocus)
        End If
    End Function

    Sub LPushL(ByRef topush As Integer)
        lStack(lStackP) = topush
        lStackP = lStackP + 1
    End Sub

    Function LPopL() As Integer
        lStackP = lStackP - 1
        Return lStack(lStackP)
    End Function

    Sub LPushD(ByRef topush As Double)
        dStack(dStackP) = topush
        dStackP = dStackP + 1
    End Sub

    Function LPopD() As Double
        dStackP = dStackP - 1
        Return dStack(dStackP)
    End Function

    Function LunCBool(ByVal what As String, ByRef defval As Boolean) As Boolean
        On Error GoTo DEFV
        If Trim(what) = "" Then
            Return defval
        Else
            ' The comparison is exact and case-sensitive: only these three strings give False, and
            ' any other non-blank text, such as "no", gives True.
            If (what = "Falso") Or (what = "False") Or (what = "0") Then
                Return False
            Else
                Return True
            End If
        End If

DEFV:
        Return defval

    End Function

    Function LunCInt(ByRef value As String, ByRef defval As Short) As Short
        On Error GoTo DEFV
        If Trim(value) = "" Then
            Return defval
        Else
            ' Text CShort cannot convert, or a number outside the Short range such as 40000,
            ' raises an error that the handler turns into defval.
            Return CShort(value)
        End If

DEFV:
        Return defval

    End Function

    Function LunCLng(ByRef value As String, ByRef defval As Integer) As Integer
        On Error GoTo DEFV
        If Trim(value) = "" Then
            Return defval
        Else
            Return CInt(value)
        End If

DEFV:
        Return defval

    End Function

    Function LunCDbl(ByRef value As String, ByRef defval As Double) As Double
        On Error GoTo DEFV
        Dim digval As String
        Dim retval As Double
        Dim i As Short
        Dim decp As Short


        ' Trimming writes back through ByRef, so the caller's string loses its spaces too.
        value = Trim(value)
        If Trim(value) = "" Then
            Return defval
        Else
            retval = 0
            decp = 0
            ' Digits build an integer while the last separator's position is kept. For "12,5",
            ' retval is 125 and decp is 3; after the loop i is 5, so 125 / 10^(5-3-1) = 12.5. A
            ' sign or any other non-digit fails CShort and yields defval.
            For i = 1 To Len(value)
                digval = Mid(value, i, 1)
                If (digval = ".") Or (digval = ",") Then
                    decp = i
                Else
                    retval = CShort(digval) + (retval * 10)
                End If
            Next
            If decp Then
                retval = retval / (10 ^ ((i - decp) - 1))
            End If

            Return retval
        End If

DEFV:
        Return defval

    End Function

    Function LunCStr(ByRef value As String, ByRef defval As String) As String
        On Error GoTo DEFV
        If Trim(value) = "" Then
            Return defval
        Else
            Return value
        End If

DEFV:
        Return defval

    End Function

    Function LunGetValue(ByRef app As String, ByRef section As String, ByRef key As String, Optional ByRef defval As String = "") As String
        Dim rav As String
        Dim lon As Integer
        Dim retval As Integer
        Dim l As String

        lon = 80

        ' lon is passed by reference along with the 80-character null buffer, and its value after
        ' the call sets how much of the buffer is kept. A non-zero return or a blank value falls
        ' back to defval.
        rav = New String(vbNullChar, lon)
        If section = "" Then
            l = "Software\Cyderia\GNS\" & app
            retval = ReadFromRegHKCU(l, key, rav, lon)
        Else
            l = "Software\Cyderia\GNS\" & app & "\" & section
            retval = ReadFromRegHKCU(l, key, rav, lon)
        End If
        If retval <> 0 Then
            rav = ""
        Else
            rav = Left(rav, lon)
            rav = Trim(rav)
        End If
        If rav = "" Then
            rav = defval
        End If
        Return rav

    End Function

    Sub LunSaveValue(ByRef app As String, ByRef section As String, ByRef key As String, ByRef value As String)

        Dim l As String
        If section = "" Then
            l = "Software\Cyderia\GNS\" & app
            SaveToRegHKCU(l, key, value)
        Else
            l = "Software\Cyderia\GNS\" & app & "\" & section
            SaveToRegHKCU(l, key, value)
        End If

    End Sub

    Function LunStrToIp(ByRef text As String, ByRef a As Integer, ByRef b As Integer, ByRef c As Integer, ByRef d As Integer) As Integer
        Dim tok(3) As String
        Dim i As Short
        Dim ttok As Short
        Dim itt As Short

        ttok = 0
        itt = 1
        For i = 1 To Len(text)
            If (Mid(text, i, 1) = ".") Then
                If (ttok = 3) Then Return -1
                tok(ttok) = Mid(text, itt, i - itt)
                If (Len(tok(ttok)) < 1) Then Return -1
                ttok = ttok + 1
                itt = i + 1
            End If
        Next i
        tok(ttok) = Mid(text, itt, i - itt)

        If (Not (ttok = 3)) Then Return -1

        On Error GoTo err_hdl
        a = CInt(tok(0))
        b = CInt(tok(1))
        c = CInt(tok(2))
        d = CInt(tok(3))
        Return 0

err_hdl:

        Return -1


    End Function

End Module
