' Stand-in for the members of the VB6 compatibility library (Microsoft.VisualBasic.Compatibility)
' that Inicio calls, which this machine lacks. A twip is 1/1440 inch; the screen's real
' resolution gives the twips in one pixel.
Namespace Global.Microsoft.VisualBasic.Compatibility.VB6

    Public Module Support

        Public Function TwipsPerPixelX() As Single
            Using g As Graphics = Graphics.FromHwnd(IntPtr.Zero)
                Return 1440 / g.DpiX
            End Using
        End Function

        Public Function TwipsPerPixelY() As Single
            Using g As Graphics = Graphics.FromHwnd(IntPtr.Zero)
                Return 1440 / g.DpiY
            End Using
        End Function

        Public Function TwipsToPixelsX(ByVal X As Double) As Double
            Return X / TwipsPerPixelX()
        End Function

        Public Function TwipsToPixelsY(ByVal Y As Double) As Double
            Return Y / TwipsPerPixelY()
        End Function

        Public Function PixelsToTwipsX(ByVal X As Double) As Double
            Return X * TwipsPerPixelX()
        End Function

        Public Function PixelsToTwipsY(ByVal Y As Double) As Double
            Return Y * TwipsPerPixelY()
        End Function

    End Module

End Namespace
