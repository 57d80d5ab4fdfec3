' Models one plate heat-recovery core with fitted correlations. Hoval_core_240 reads inlet
' temperatures, humidities, mass flows and static pressures from class fields, and writes back
' efficiency, condensate, pressure drops, a frost temperature, OACF/EATR and both outlet states. A
' T1C threshold of 21.1 picks one of two correlation sets, and that choice also decides whether
' condensate leaves stream 1 or stream 3. Efficiency and condensate are computed first and then
' used to place the outlet temperatures and humidity ratios. Efficiency is then recomputed from
' those temperatures, and outlet relative humidity is capped at 100.
Partial Public Class ClsPlate
    '#Region " declaración de constantes "

    ' Condensation
    'Maximum temperatures for condensation depending on RH (YORK model)
    'Maximum temperatures for condensation depending on RH (FOCA model)
    'Condensation and Heat Losses

    'Specific Humidities 
    '#End Region

    '#Region " declaración de funciones "
#Region " Tool: Public Sub Hoval_core_240() "
    Public Sub Hoval_core_240()
        '#Region "declaración temporales locales "
        Dim min_entre_mfm1_y_mfm3 As Double
        'Efficiency
        Dim OABase As Double
        Dim AE As Double
        '#End Region  'declaración temporales locales 
        If T1C > 21.1 Then
            'Efficiency
            min_entre_mfm1_y_mfm3 = Math.Min(mfm1, mfm3)
            ' Base efficiency is a quadratic in the smaller of the two mass flows scaled by
            ' 0.8644, so the limiting stream sets it. The temperature term adds a linear
            ' correction. For example, T1C = 30 gives AE = 0.654 - 0.763 = -0.109.
            OABase = 5.6E-08 * Math.Pow((min_entre_mfm1_y_mfm3 * 0.8644), 2) - 0.001397288 * (min_entre_mfm1_y_mfm3 * 0.8644) + 65.979394264
            AE = 0.0218 * T1C - 0.763
            SEffec = OABase + AE - 2
            'Condensation YORK
            Cond35 = (2.31E-06 * Math.Pow(RH1, 2) - 0.00017092 * RH1 + 0.0023205) * mfm1 * 0.8644 + (-5.1E-07 * Math.Pow(RH1, 4) + 0.00010506 * Math.Pow(RH1, 3) - 0.00648303 * Math.Pow(RH1, 2) + 0.14348404 * RH1 - 0.92275458)
            Cond40 = (3.53E-06 * Math.Pow(RH1, 2) - 0.00022936 * RH1 + 0.00279813) * mfm1 * 0.8644 + (-3.85E-07 * Math.Pow(RH1, 4) + 0.000054872 * Math.Pow(RH1, 3) - 0.001103691 * Math.Pow(RH1, 2) - 0.02818974 * RH1 + 0.457196167)
            Cond45 = (-0.00000000064 * Math.Pow(RH1, 4) + 0.00000007704 * Math.Pow(RH1, 3) + 0.0000005625 * Math.Pow(RH1, 2) - 0.00012543846 * RH1 + 0.0013635) * mfm1 * 0.8644 + (-0.00000116 * Math.Pow(RH1, 4) + 0.00019882 * Math.Pow(RH1, 3) - 0.00883022 * Math.Pow(RH1, 2) + 0.08975693 * RH1 + 0.0795705)
            Cond50 = (0.000000000886 * Math.Pow(RH1, 4) - 0.000000261166 * Math.Pow(RH1, 3) + 0.000024629883 * Math.Pow(RH1, 2) - 0.000714577428 * RH1 + 0.005386666667) * mfm1 * 0.8644 + (0.00000171 * Math.Pow(RH1, 4) - 0.00040208 * Math.Pow(RH1, 3) + 0.03056579 * Math.Pow(RH1, 2) - 0.726544 * RH1 + 4.69365942)
            Cond55 = (0.000018 * Math.Pow(RH1, 2) - 0.0000734 * RH1 + 0) * mfm1 * 0.8644 + (0.00000023 * Math.Pow(RH1, 4) - 0.00003613 * Math.Pow(RH1, 3) + 0.00036155 * Math.Pow(RH1, 2) + 0.14416574 * RH1 - 1.7701135)
            Cond60 = (-0.0000002468 * Math.Pow(RH1, 2) + 0.0000352508 * RH1 - 0.0003306617) * mfm1 * 0.8644 + (0.00000034 * Math.Pow(RH1, 4) - 0.00004251 * Math.Pow(RH1, 3) - 0.00173779 * Math.Pow(RH1, 2) + 0.35643458 * RH1 - 4.02222118)
            ' Each temperature band has its own RH1 cutoff at or below which Cond is forced to 0.
            ' The band fits are evaluated only above that cutoff.
            If T1C <= 35 Then
                If RH1 <= 50 Then
                    Cond = 0
                Else
                    Cond = Cond35
                End If
            ElseIf T1C <= 40 Then
                If RH1 <= 50 Then
                    Cond = 0
                Else
                    ' Linear blend between the two neighbouring reference fits. For T1C = 38, x =
                    ' 0.4, so Cond = 0.4·Cond35 + 0.6·Cond40. At the band edges x is 1 or 0, so
                    ' the result meets the adjacent band.
                    x = (40 - T1C) / 5
                    Cond = Cond35 * x + Cond40 * (1 - x)
                End If
            ElseIf T1C <= 45 Then
                If RH1 <= 30 Then
                    Cond = 0
                Else
                    x = (45 - T1C) / 5
                    Cond = Cond40 * x + Cond45 * (1 - x)
                End If
            ElseIf T1C <= 50 Then
                If RH1 <= 20 Then
                    Cond = 0
                Else
                    x = (50 - T1C) / 5
                    Cond = Cond45 * x + Cond50 * (1 - x)
                End If
            ElseIf T1C <= 55 Then
                If RH1 <= 20 Then
                    Cond = 0
                Else
                    x = (55 - T1C) / 5
                    Cond = Cond50 * x + Cond55 * (1 - x)
                End If
            Else
                If RH1 <= 20 Then
                    Cond = 0
                Else
                    ' Above 60, x becomes negative, so the blend extrapolates past Cond60 rather
                    ' than clamping to it.
                    x = (60 - T1C) / 5
                    Cond = Cond55 * x + Cond60 * (1 - x)
                End If
            End If
            'Pressure Drops
            APDs = 0.0000009 * Math.Pow((mfm1 * 0.8644), 2) + 0.0057292 * (mfm1 * 0.8644) - 12.0713219 + 30 + IIf(Cond > 0, 25, 0)
            APDe = 0.0000009 * Math.Pow((mfm3 * 0.8644), 2) + 0.0057292 * (mfm3 * 0.8644) - 12.0713219 + 30
        Else
            'Efficiency
            min_entre_mfm1_y_mfm3 = Math.Min(mfm1, mfm3)
            OABase = 0.000000067 * Math.Pow((min_entre_mfm1_y_mfm3 * 0.8644), 2) - 0.001542659 * (min_entre_mfm1_y_mfm3 * 0.8644) + 65.582651434
            AE = 0.025 * T1C - 0.0425
            SEffec = OABase + AE - 1
            'Condensation FOCA
            Cond0 = (0.0000011 * Math.Pow(RH3, 2) - 0.0000583 * RH3 + 0.0005877) * mfm3 * 0.8644 + (-0.000183 * Math.Pow(RH3, 2) + 0.037184 * RH3 - 0.648302)
            Cond5 = (0.00000109 * Math.Pow(RH3, 2) - 0.00003191 * RH3 + 0.00010943) * mfm3 * 0.8644 + (-0.001076 * Math.Pow(RH3, 2) + 0.133047 * RH3 - 1.81169)
            Cond10 = (0.0000008 * Math.Pow(RH3, 2) + 0.00001344 * RH3 - 0.00056568) * mfm3 * 0.8644 + (-0.0004767 * Math.Pow(RH3, 2) + 0.0681466 * RH3 - 0.6975933)
            Cond20 = (0.00000048 * Math.Pow(RH3, 2) + 0.00007053 * RH3 - 0.00116898) * mfm3 * 0.8644 + (-0.0007278 * Math.Pow(RH3, 2) + 0.0859527 * RH3 - 0.3235512)
            Cond30 = (0.00013 * RH3 - 0.00164 + 0) * mfm3 * 0.8644 + (-0.000159 * Math.Pow(RH3, 2) + 0.028752 * RH3 + 0.290007)
            Cond40 = (0.00015 * RH3 - 0.001234 + 0) * mfm3 * 0.8644 + (0.000912 * Math.Pow(RH3, 2) - 0.148695 * RH3 + 3.01206)
            If T1C >= 0 Then
                If RH3 <= 30 Then
                    Cond = 0
                Else
                    Cond = Cond0
                End If
            ElseIf T1C >= -5 Then
                If RH3 <= 20 Then
                    Cond = 0
                Else
                    ' Same blending, but going colder. For T1C = -2, x = 0.4, so Cond = 0.4·Cond5
                    ' + 0.6·Cond0.
                    x = (0 - T1C) / 5
                    Cond = Cond5 * x + Cond0 * (1 - x)
                End If
            ElseIf T1C >= -10 Then
                If RH3 <= 10 Then
                    Cond = 0
                Else
                    x = (-5 - T1C) / 5
                    Cond = Cond10 * x + Cond5 * (1 - x)
                End If
            ElseIf T1C >= -20 Then
                If RH3 <= 0 Then
                    Cond = 0
                Else
                    ' Bands below -10 are 10 wide, hence the divisor 10. For example, T1C = -15
                    ' gives x = 0.5.
                    x = (-10 - T1C) / 10
                    Cond = Cond20 * x + Cond10 * (1 - x)
                End If
            ElseIf T1C >= -30 Then
                ' No RH3 cutoff applies below -20, so the blended fit is used as is. Negative
                ' results are zeroed later.
                x = (-20 - T1C) / 10
                Cond = Cond30 * x + Cond20 * (1 - x)
            Else
                x = (-30 - T1C) / 10
                Cond = Cond40 * x + Cond30 * (1 - x)
            End If
            'Pressure Drops
            APDs = Math.Max(0.0000009 * Math.Pow((mfm1 * 0.8644), 2) + 0.0057292 * (mfm1 * 0.8644) - 12.0713219, 23) + 57.5
            APDe = Math.Max(0.0000009 * Math.Pow((mfm3 * 0.8644), 2) + 0.0057292 * (mfm3 * 0.8644) - 12.0713219, 23) + 57.5
        End If
        'Frost
        If RH3 <= 10 Then
            TFrost = -0.4 * T3C - 12.375 '< 10
        ElseIf RH3 <= 20 Then
            TFrost = -0.502941 * T3C - 11.808824 '< 20
        ElseIf RH3 <= 30 Then
            TFrost = -0.59 * T3C - 12.21
        ElseIf RH3 <= 40 Then
            TFrost = -0.675 * T3C - 11.75
        ElseIf RH3 <= 50 Then
            TFrost = -0.79 * T3C - 10.83
        ElseIf RH3 <= 60 Then
            TFrost = -0.8706 * T3C - 10.412
        ElseIf RH3 <= 70 Then
            TFrost = -0.9221 * T3C - 10.566
        ElseIf RH3 <= 80 Then
            TFrost = -1.0191 * T3C - 9.7574
        ElseIf RH3 <= 90 Then
            TFrost = -1.1515 * T3C - 8.2794
        Else
            TFrost = -1.2147 * T3C - 8.1691
        End If
        'OACF & EATR
        Z = (SP1 - APDs - SP3) / 250
        If Z < -3 Then
            OACF = 0.0086 * Z + 0.9633 'OACF mean part-load heating
            EATR = -0.1 * Math.Pow(Z, 2) - 1.5 * Z - 3.2
        ElseIf Z > 3 Then
            OACF = 0.0122 * Z + 1.0342 'OACF mean part-load heating
            EATR = 0
        Else
            OACF = 1
            EATR = 0
        End If
        ' The polynomial fits can go below zero. Clamping here keeps negative condensate out of
        ' HeatCond and the humidity ratios.
        If Cond < 0 Then
            Cond = 0
        End If
        'Condensation and Heat Losses
        HeatCond = 2468 * Cond / 4
        If T1C > 21.1 Then
            W4 = W3
            W2 = W1 - (Cond / ((mf1 * 3600 / 2)))    'kg/s
            DeltaTCond = (HeatCond / ((mf1 * 3600 / 2) * 1.006)) '3600/2 Formule DI+OA /1000
            T2C = (((SEffec / 100) * (IIf((mf1 * 3600 / 2) < (mf3 * 3600 / 2), (mf1 * 3600 / 2), (mf3 * 3600 / 2))) / (mf1 * 3600 / 2)) * (T3C - T1C)) + T1C
            T4C = T3C - (((mf1 * 3600 / 2 * (T2C - T1C)) / (mf3 * 3600 / 2)))
            'Correccio Temperatures
            T2C = T2C + ((DeltaTCond * (100 - SEffec)) / 100)
            T4C = T4C + ((DeltaTCond * SEffec) / 100)
            ' An outlet above both inlets is reset to T1C.
            If T2C > Math.Max(T1C, T3C) Then T2C = T1C
            If T4C > Math.Max(T1C, T3C) Then T4C = T1C
            'Correcció Efficiency
            SEffec = ((mf1 * 3600 / 2) / IIf((mf1 * 3600 / 2) < (mf3 * 3600 / 2), (mf1 * 3600 / 2), (mf3 * 3600 / 2))) * (T2C - T1C) / (T3C - T1C) * 100
        Else
            W2 = W1
            W4 = W3 - (Cond / ((mf3 * 3600 / 2)))    'kg/s
            DeltaTCond = (HeatCond / ((mf3 * 3600 / 2) * 1.006)) '3600/2 Formule DI+OA /1000
            T2C = (((SEffec / 100) * (IIf((mf1 * 3600 / 2) < (mf3 * 3600 / 2), (mf1 * 3600 / 2), (mf3 * 3600 / 2))) / (mf1 * 3600 / 2)) * (T3C - T1C)) + T1C
            T4C = T3C - ((mf1 * 3600 / 2 * (T2C - T1C)) / (mf3 * 3600 / 2))
            'Correccio Temperatures
            T2C = T2C + ((DeltaTCond * SEffec) / 100)
            T4C = T4C + ((DeltaTCond * (100 - SEffec)) / 100)
            'Correcció Efficiency
            SEffec = ((mf1 * 3600 / 2) / IIf((mf1 * 3600 / 2) < (mf3 * 3600 / 2), (mf1 * 3600 / 2), (mf3 * 3600 / 2))) * (T2C - T1C) / (T3C - T1C) * 100
        End If
        ' Converted only after HeatCond, W2/W4 and DeltaTCond have used the undivided value.
        ' Moving this line earlier would scale all of them down by 3600.
        Cond = Cond / 3600
        T2K = T2C + 273.15
        Ps2 = Ps(T2K)
        g2 = f(T2C, P, T2K, Ps2)
        ' W2 at the new outlet temperature is turned into a percentage. Above 100, W2 is replaced
        ' by WfromRH at 1 and RH2 is pinned to 100.
        RH2 = RelativeHumidity(W2, g2, Ps2, P) * 100
        If RH2 > 100 Then
            W2 = WfromRH(1, g2, Ps2, P)
            RH2 = 100
        End If
        T4K = T4C + 273.15
        Ps4 = Ps(T4K)
        g4 = f(T4C, P, T4K, Ps4)
        ' Same saturation check for the stream-4 outlet.
        RH4 = RelativeHumidity(W4, g4, Ps4, P) * 100
        If RH4 > 100 Then
            W4 = WfromRH(1, g4, Ps4, P)
            RH4 = 100
        End If
    End Sub
#End Region   'Tool: Public Sub Hoval_core_240

    '#End Region

End Class
