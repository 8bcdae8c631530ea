Namespace Global.LibLorbeto.cColours
    Public Module modColours
        ''' <summary>
        ''' A light colour is dimmed and a dark one brightened by Amount on each channel, kept
        ''' within 0..255.
        ''' </summary>
        Public Function DimOrBrighten(ByVal Colour As Color, ByVal Amount As Integer) As Color
            If IsLight(Colour) Then Amount = -Amount
            Return Color.FromArgb(Colour.A, Clamp(Colour.R + Amount), Clamp(Colour.G + Amount), Clamp(Colour.B + Amount))
        End Function

        ''' <summary>
        ''' Black for a light colour, white for a dark one.
        ''' </summary>
        Public Function MakeContrast(ByVal Colour As Color) As Color
            If IsLight(Colour) Then Return Color.Black Else Return Color.White
        End Function

        Private Function IsLight(ByVal Colour As Color) As Boolean
            Return (CInt(Colour.R) + Colour.G + Colour.B) / 3 >= 128
        End Function

        Private Function Clamp(ByVal Value As Integer) As Integer
            Return Math.Max(0, Math.Min(255, Value))
        End Function
    End Module
End Namespace
