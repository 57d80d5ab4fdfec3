Partial Public Class ClsPlate

    ''' <summary>
    ''' Moist-air properties. Saturation pressure: ASHRAE Handbook Fundamentals (Hyland and Wexler
    ''' correlations, over ice below 273.15 K); enhancement factor: Buck (1981).
    ''' </summary>
    Public Function Ps(ByVal TK As Double) As Double
        If TK < 273.15 Then
            Ps = Math.Exp(-5674.5359 / TK + 6.3925247 - 0.009677843 * TK + 0.00000062215701 * TK ^ 2 + 2.0747825E-09 * TK ^ 3 - 9.484024E-13 * TK ^ 4 + 4.1635019 * Math.Log(TK))
        Else
            Ps = Math.Exp(-5800.2206 / TK + 1.3914993 - 0.048640239 * TK + 0.000041764768 * TK ^ 2 - 0.000000014452093 * TK ^ 3 + 6.5459673 * Math.Log(TK))
        End If
    End Function

    ''' <summary>
    ''' Buck's enhancement factor, with P in hPa; Ps is not needed by this form.
    ''' </summary>
    Public Function f(ByVal TC As Double, ByVal P As Double, ByVal TK As Double, ByVal Ps As Double) As Double
        If TK < 273.15 Then
            f = 1 + 0.0001 * (2.2 + P / 100 * (0.0383 + 0.0000064 * TC ^ 2))
        Else
            f = 1 + 0.0001 * (7.2 + P / 100 * (0.032 + 0.0000059 * TC ^ 2))
        End If
    End Function

    Public Function WfromRH(ByVal RH As Double, ByVal f As Double, ByVal Ps As Double, ByVal P As Double) As Double
        WfromRH = 0.621945 * f * RH * Ps / (P - f * RH * Ps)
    End Function

    Public Function RelativeHumidity(ByVal W As Double, ByVal f As Double, ByVal Ps As Double, ByVal P As Double) As Double
        RelativeHumidity = W * P / (f * Ps * (0.621945 + W))
    End Function

    ''' <summary>
    ''' The temperature whose saturation pressure equals the vapour pressure f * RH * Ps, found by
    ''' bisection on Ps (the enhancement factor is taken equal on both sides, so f cancels).
    ''' </summary>
    Public Function DewPoint(ByVal TK As Double, ByVal Ps As Double, ByVal RH As Double, ByVal f As Double) As Double
        Dim lo As Double = 173.15, hi As Double = TK
        Do While hi - lo > 0.000001
            If Me.Ps((lo + hi) / 2) > RH * Ps Then hi = (lo + hi) / 2 Else lo = (lo + hi) / 2
        Loop
        Return (lo + hi) / 2
    End Function

    Public Function Enthalpy(ByVal TC As Double, ByVal W As Double) As Double
        Enthalpy = 1.006 * TC + W * (2501 + 1.805 * TC)
    End Function

End Class
