' Declares the native entry points of minslp.dll: a client presence flag, paired integer and text
' FIFOs named CTS and STC, startup registration and HKCU registry access. Each Alias is a
' stdcall-decorated export name whose @ suffix is the byte size of the arguments, so it must stay
' in step with the parameter list.
Option Explicit On 

Module minSLP

    ''' <summary>
    ''' Maximum length of one status text read; timer_tick passes it.
    ''' </summary>
    Public Const SharedTXTMsgSize = 80

Declare Function SetClientPresent Lib "minslp.dll" Alias "_SetClientPresent@4" (ByVal yesorno As Integer) As Integer
Declare Function IsClientPresent Lib "minslp.dll" Alias "_IsClientPresent@0" () As Integer

Declare Function CTSIntFifoWrite Lib "minslp.dll" Alias "_CTSIntFifoWrite@4" (ByVal data As Integer) As Integer
Declare Function STCIntFifoWrite Lib "minslp.dll" Alias "_STCIntFifoWrite@4" (ByVal data As Integer) As Integer
Declare Function CTSIntFifoRead Lib "minslp.dll" Alias "_CTSIntFifoRead@4" (ByRef data As Integer) As Integer
Declare Function STCIntFifoRead Lib "minslp.dll" Alias "_STCIntFifoRead@4" (ByRef data As Integer) As Integer

Declare Function CTSTxtFifoWrite Lib "minslp.dll" Alias "_CTSTxtFifoWrite@4" (ByVal data As String) As Integer
Declare Function STCTxtFifoWrite Lib "minslp.dll" Alias "_STCTxtFifoWrite@4" (ByVal data As String) As Integer
''' <summary>
''' The data string goes ByVal as a buffer the native side may write into, with maxlen bounding how
''' much of it may be used.
''' </summary>
Declare Function CTSTxtFifoRead Lib "minslp.dll" Alias "_CTSTxtFifoRead@8" (ByVal data As String, ByVal maxlen As Integer) As Integer
Declare Function STCTxtFifoRead Lib "minslp.dll" Alias "_STCTxtFifoRead@8" (ByVal data As String, ByVal maxlen As Integer) As Integer

Declare Function AddToStartup Lib "minslp.dll" Alias "_AddToStartup@8" (ByVal what As String, ByVal Path As String) As Integer
Declare Function RemoveFromStartup Lib "minslp.dll" Alias "_RemoveFromStartup@4" (ByVal what As String) As Integer

Declare Function SaveToRegHKCU Lib "minslp.dll" Alias "_SaveToRegHKCU@12" (ByVal key As String, ByVal entry As String, ByVal data As String) As Integer
''' <summary>
''' uselen is by reference, so the DLL can report back the length that LunGetValue then uses to cut
''' its buffer.
''' </summary>
Declare Function ReadFromRegHKCU Lib "minslp.dll" Alias "_ReadFromRegHKCU@16" (ByVal key As String, ByVal entry As String, ByVal data As String, ByRef uselen As Integer) As Integer

    Public Function trazaFromVB(ByVal msg As String) As Integer
    End Function

End Module
