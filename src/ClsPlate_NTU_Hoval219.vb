Imports System.Math

Partial Public Class ClsPlate

    Private Function subdeltapr(ByVal IsImperial As Boolean,
                                ByVal PlateType As Integer,
                                ByVal sides As Double,
                                ByVal sidee As Double,
                                ByVal spacing As Double,
                                ByVal PlateHeight As Double,
                                ByVal scfms As Double,
                                ByVal scfme As Double,
                                ByVal T1C As Double,
                                ByVal T2C As Double,
                                ByVal T3C As Double,
                                ByVal T4C As Double,
                                ByVal PatmKPG As Double) As Double
        On Error GoTo ErrHandler

        Dim l, m As Double
        ' A spacing that rounds to 2.8 uses the fixed pair l = 3 and m = 2.5. Any other spacing is
        ' used as is for both.
        If System.Math.Round(spacing, 1) = 2.8 Then
            l = 3
            m = 2.5
        Else
            l = spacing
            m = spacing
        End If
        Dim Ah_s = sides * PlateHeight * 0.000001
        Dim Ah_e = sidee * PlateHeight * 0.000001
        Dim at_s = sides * sidee * PlateHeight / spacing
        Dim VOPTS = sidee / 38.1
        Dim VOPTE = sides / 38.1

        Dim Acc_s, Acc_e, U0Q_s, U0Q_e, ax, ay, U0max_s, U0max_e, dh As Double
        Dim ADens, ADens_e, Vsfs, Vsfe, De, Dh_e, rhos, rhos_e, rhoe, rhoe_e, rhom, rhom_e As Double
        ' This local P shadows the class field P inside this function, so the densities always use
        ' 99600 and not the field's value.
        Const P As Double = 99600.000
        Const MuAir As Double = 0.00001684

        Select Case PlateType
            Case 0
                ' With l = 3 and eplast = 0.2, Acc_s = 2.6 / 6.4 = 0.40625.
                Acc_s = (l - 0.4) / (2 * (l + eplast))
                U0Q_s = 0.1
                dh = l / 1000
                ' With m = 2.5, De = 4 * 2.5 * 178 / 361 / 1000 ≈ 0.00493.
                De = 4 * m * 178 / (2 * m + 356) / 1000
            Case 4
                Acc_s = (l - 0.4) / (2 * (l + eplast))
                U0Q_s = 0.1
                dh = l / 1000
                De = 4 * m * 178 / (2 * m + 356) / 1000
        End Select
        '**************************************

        Acc_e = Acc_s * Ah_s
        ax = U0Q_s * Ah_e
        Select Case PlateType
            Case 0
                ' The divisor 60 * 35.315 turns a per-minute flow in cubic feet into per-second
                ' cubic metres, since 1 m³ is 35.315 ft³.
                ADens = scfms / (60 * 35.315 * Acc_e)
                ADens_e = scfme / (60 * 35.315 * ax)
            Case 4
                ADens = scfms / (60 * 35.315 * Acc_e)
                ADens_e = scfme / (60 * 35.315 * ax)
        End Select
        'THE ABOVE NUMBERS DON'T MATTER AS MUCH AS THE INTERMS OF INTEREST: ACC_S AND AX
        Vsfs = ADens * dh / MuAir
        Vsfe = ADens_e * De / MuAir

        ' 0.62198 is the molar-mass ratio of water vapour to dry air. Both supply ends use W1 and
        ' both exhaust ends use W3, so humidity is held constant through the core here.
        rhos = 0.287 * (T1C + 273) / P * (1 + W1 / 0.62198)
        rhos_e = 0.287 * (T2C + 273) / P * (1 + W1 / 0.62198)
        rhoe = 0.287 * (T3C + 273) / P * (1 + W3 / 0.62198)
        rhoe_e = 0.287 * (T4C + 273) / P * (1 + W3 / 0.62198)
        rhom = (rhos + rhos_e) / 2
        rhom_e = (rhoe + rhoe_e) / 2
        Select Case PlateType
            Case 0
                ' The first test is on ADens and the second on Vsfs. The ADens < 1.8 branch
                ' therefore wins even when Vsfs is above 1500.
                If ADens < 1.8 Then 'INTERPOLATE CONSTANTS FOR CDRAG AS A FUNCTION OF VELOCITY 
                    U0max_s = 57.000000# / Vsfs ' LINEAR INTERPOLATION BY MATCHING U0Q
                ElseIf Vsfs < 1500 Then
                    U0max_s = (ADens * 29.000000#) / Vsfs
                Else
                    U0max_s = 114.000000# / Vsfs
                End If

                U0max_e = 104.000000# / Vsfe
            Case 4
                If ADens < 1.8 Then 'INTERPOLATE CONSTANTS FOR CDRAG AS A FUNCTION OF VELOCITY 
                    U0max_s = 57.000000# / Vsfs ' LINEAR INTERPOLATION BY MATCHING U0Q
                ElseIf Vsfs < 1500 Then
                    U0max_s = (ADens * 29.000000#) / Vsfs
                Else
                    U0max_s = 114.000000# / Vsfs
                End If

                U0max_e = 104.000000# / Vsfe
        End Select

        Select Case PlateType
            Case 0

                ' Only the supply-side terms feed the result, and the exhaust drop is copied from
                ' it.
                APDs = ((ADens ^ 2) / (rhom * 2 * dh)) * U0max_s * sidee / 1000
                APDe = APDs
            Case 4

                APDs = ((ADens ^ 2) / (rhom * 2 * dh)) * U0max_s * sidee / 1000
                APDe = APDs
        End Select

        Exit Function
' Any runtime error above lands here. It sets GotError and leaves APDs and APDe as they were.
ErrHandler:
        'Return an error code
        GotError = True
        Exit Function
    End Function

    Public Function NTU_INV(ByVal Courbe As Double, ByVal R1 As Double) As Double
        'THIS FUNCTION CALCULATES THE NTU BASED ON THE VALUE OF EATR (CONVERGENCE UNNECESSARY, INITIAL GUESS WORKS FINE)

        NTU_INV = 17.603 * (Courbe ^ 3) - 10.172 * (Courbe ^ 2) + 2.941 * Courbe
        ' The cubic above is the starting guess. For Courbe = 0.5 it gives 1.127875.
        Dim DELTA As Double = 1
        Dim A As Double, COUNTER As Integer
        COUNTER = 1
        ' This is a fixed-point update: the effectiveness residual is added to NTU until it is
        ' within 5e-6.
        While Abs(DELTA) > 0.000005
            COUNTER = COUNTER + 1
            ' This is the same expression as NTU below. R1 must be nonzero, and NTU_INV must stay
            ' positive for the powers.
            A = 1 - (Exp(((Exp(-R1 * NTU_INV ^ 0.78)) - 1) / (R1 * NTU_INV ^ -0.22)))
            DELTA = Courbe - A
            NTU_INV = NTU_INV + DELTA
        End While
    End Function

    ''' <summary>
    ''' Despite the name, this takes an NTU value and returns effectiveness, using the crossflow
    ''' both-unmixed correlation.
    ''' </summary>
    Public Function NTU(ByVal Courbe As Double, ByVal R1 As Double) As Double
        NTU = 1 - (Exp(((Exp(-R1 * Courbe ^ 0.78)) - 1) / (R1 * Courbe ^ -0.22)))
    End Function

    Public Function eatr0(ByVal eatr1_s As Double,
                          ByVal eatr1_e As Double,
                          ByVal F42 As Double,
                          ByVal F32 As Double,
                          ByVal F41 As Double,
                          ByVal F31 As Double,
                          ByVal DS As Double,
                          ByVal DE As Double) As Double

        Dim Temp_s_out, Temp_x, Temp_e_out, Temp_xe As Double
        Dim Temp_FR21e As Double
        Dim fe2 As Double, fs3 As Double

        'Since the temperatures don't converge, I will cheat and use the values output by NFFC for everything 
        'except for the outlet temperatures, in which I will use my knowledge of wieghting and scaling functions
        'to solve for the outlet temperatures 
        'Param is the outlet to scroll EATR as a function of inlet flowrate
        'Param_e is the outlet to scroll EATR as a function of inlet flowrate
        Const Param As Double = 0.00073949
        Const Param_e As Double = 0.00578
        ' m = 0.00578 − 0.00073949 = 0.00504051.
        Const m As Double = Param_e - Param
        ' Supply output rises linearly from Param at eatr1_s = 0 to Param_e at 1. Exhaust output
        ' runs the other way.
        Temp_s_out = eatr1_s * m + Param
        Temp_e_out = Param_e - eatr1_e * m
        'The final solution for temp_s and temp_e
        If F42 < 0 Then
            F42 = 0
        End If
        ' Negative F42 and F41 are simply dropped. Negative F32 and F31 are moved into fs3 and fe2
        ' so they reach the denominator term.
        If F32 < 0 Then
            fs3 = F32
            F32 = 0
        Else
            fs3 = 0
        End If
        If F41 < 0 Then
            F41 = 0
        End If
        If F31 < 0 Then
            fe2 = F31
            F31 = 0
        Else
            fe2 = 0
        End If

        ' DS must be nonzero here, and DE must be nonzero on the next line.
        Temp_x = (Temp_e_out - Temp_s_out) * (F42) / DS + (Param_e - Temp_s_out) * (F32) / DS + (Temp_e_out - Param) * (F41) / DS + (Param_e - Param) * (F31) / DS
        Temp_xe = (Param_e - Param) * (fe2) / DE + (Param_e - Temp_s_out) * (fs3) / DE
        Temp_FR21e = (Temp_e_out - Param) * (F41) / DS + (Param_e - Param) * (F31) / DS
        eatr0 = (eatr1_s * m + Temp_x) / (m + Temp_xe + Temp_FR21e)
    End Function
    Public Sub Hoval_core_219()
        'Here we will consider 2 cases
        'Case 1: the specimen is tested under normal temperature conditions
        'Case 2: the specimen is tested in freezing conditions

        If T1C > 21.1 Then
            ' The branch is chosen on T1C above 21.1. Effectiveness comes from a fit on the
            ' smaller of mfm1 and mfm3, scaled by 0.8644, plus a T1C correction.
            SEffec = (1.6 * 10 ^ -7) * (min(mfm1, mfm3) * 0.8644) ^ 2 - 0.00259475 * (min(mfm1, mfm3) * 0.8644) + 55.817958 + (0.0253 * T1C - 0.8855) - 2.7
            Cond35 = ((2.02 * 10 ^ -6) * RH1 ^ 2 - 0.00015581 * RH1 + 0.0021835) * mfm1 * 0.8644 + (-0.00000038 * RH1 ^ 4 + 0.00007905 * RH1 ^ 3 - 0.0048455 * RH1 ^ 2 + 0.10558539 * RH1 - 0.66722167)
            Cond40 = (0.00000324 * RH1 ^ 2 - 0.00022694 * RH1 + 0.00294675) * mfm1 * 0.8644 + (-0.00000055 * RH1 ^ 4 + 0.00010034 * RH1 ^ 3 - 0.00493393 * RH1 ^ 2 + 0.0795169 * RH1 + -0.35329008)
            Cond45 = (-0.00000000123 * RH1 ^ 4 + 0.00000022839 * RH1 ^ 3 + -0.00001210638 * RH1 ^ 2 + 0.00022087801 * RH1 + -0.00116366667) * mfm1 * 0.8644 + (0.00000016 * RH1 ^ 4 - 0.00007346 * RH1 ^ 3 + 0.00869522 * RH1 ^ 2 - 0.28287147 * RH1 + 2.26920167)
            Cond50 = (0.000000000334 * RH1 ^ 4 - 0.000000115462 * RH1 ^ 3 + 0.000012104744 * RH1 ^ 2 - 0.000375502448 * RH1 + 0.002947333333) * mfm1 * 0.8644 + (0.00000028 * RH1 ^ 4 - 0.00011132 * RH1 ^ 3 + 0.01264807 * RH1 ^ 2 - 0.40788928 * RH1 + 3.26880533)
            Cond55 = (-0.00000041 * RH1 ^ 2 - 0.0000082 * RH1 + 0) * mfm1 * 0.8644 + (0.00000115 * RH1 ^ 4 - 0.00025882 * RH1 ^ 3 + 0.0183975 * RH1 ^ 2 - 0.38619177 * RH1 + 2.16927375)
            Cond60 = (0.0000000504 * RH1 ^ 2 - 0.000007416 * RH1 + 0.0000700317) * mfm1 * 0.8644 + (0.00000004 * RH1 ^ 4 - 0.00000347 * RH1 ^ 3 + -0.00049816 * RH1 ^ 2 + 0.0646154 * RH1 - 0.70746633)
            'Here is where we interpolate for the capacity of the HRV 
            If T1C <= 35 Then
                If RH1 <= 60 Then
                    Cond = 0
                Else
                    Cond = Cond35
                End If
            ElseIf T1C <= 40 Then
                If RH1 <= 50 Then
                    Cond = 0
                Else
                    ' For T1C = 37, x = 0.6, so Cond = 0.6 * Cond35 + 0.4 * Cond40.
                    x = (40 - T1C) / 5
                    Cond = x * Cond35 + (1 - x) * Cond40
                End If
            ElseIf T1C <= 45 Then
                If RH1 <= 40 Then
                    Cond = 0
                Else
                    x = (45 - T1C) / 5
                    Cond = x * Cond40 + (1 - x) * Cond45
                End If
            ElseIf T1C <= 50 Then
                If RH1 <= 30 Then
                    Cond = 0
                Else
                    x = (50 - T1C) / 5
                    Cond = x * Cond45 + (1 - x) * Cond50
                End If
            ElseIf T1C <= 55 Then
                If RH1 <= 20 Then
                    Cond = 0
                Else
                    x = (55 - T1C) / 5
                    Cond = x * Cond50 + (1 - x) * Cond55
                End If
            Else
                If RH1 <= 20 Then
                    Cond = 0
                Else
                    ' Above 60, x goes negative and the 55–60 line is extrapolated.
                    x = (60 - T1C) / 5
                    Cond = x * Cond55 + (1 - x) * Cond60
                End If
            End If
            'The pressure drop passage is determined based on the flow of the pairing parameter
            APDs = 0.0000035 * ((mfm1 * 0.8644) ^ 2) + 0.012141 * (mfm1 * 0.8644) + -15.0588848 + 0 + IIf(Cond > 0, 25, 0)
            APDe = 0.0000035 * ((mfm3 * 0.8644) ^ 2) + 0.012141 * (mfm3 * 0.8644) + -15.0588848 + 0
        Else
            SEffec = 0.00000015 * (min(mfm1, mfm3) * 0.8644) ^ 2 - 0.00257505 * (min(mfm1, mfm3) * 0.8644) + 54.79577255 + (0.0295 * T1C - 0.05015) + -6.1
            Cond0 = (0.000001 * RH3 ^ 2 - 0.000058 * RH3 + 0.0006252) * mfm3 * 0.8644 + (0.000038 * RH3 ^ 2 + 0.014582 * RH3 + -0.302115)
            Cond5 = (0.000001 * RH3 ^ 2 - 0.00003497 * RH3 + 0.00016468) * mfm3 * 0.8644 + (-0.000203 * RH3 ^ 2 + 0.043335 * RH3 - 0.644584)
            Cond10 = (0.00000082 * RH3 ^ 2 + -0.00000384 * RH3 - 0.0002069) * mfm3 * 0.8644 + (-0.0002624 * RH3 ^ 2 + 0.0491516 * RH3 - 0.5161615)
            Cond20 = (0.00000056 * RH3 ^ 2 + 0.00004682 * RH3 - 0.00098137) * mfm3 * 0.8644 + (-0.0003274 * RH3 ^ 2 + 0.0593752 * RH3 + -0.6004785)
            Cond30 = (0.00012 * RH3 - 0.00199 + 0) * mfm3 * 0.8644 + (-0.000303 * RH3 ^ 2 + 0.050414 * RH3 + -0.040364)
            Cond40 = (0.00013 * RH3 - 0.001523 + 0) * mfm3 * 0.8644 + (0.000012 * RH3 ^ 2 + 0.011664 * RH3 + 0.907162)

            'Here is where we interpolate for the capacity of the HRV 
            If T1C >= 0 Then
                If RH3 <= 40 Then
                    Cond = 0
                Else
                    Cond = Cond0
                End If
            ElseIf T1C >= -5 Then
                If RH3 <= 30 Then
                    Cond = 0
                Else
                    x = (0 - T1C) / 5
                    Cond = x * Cond5 + (1 - x) * Cond0
                End If
            ElseIf T1C >= -10 Then
                If RH3 <= 20 Then
                    Cond = 0
                Else
                    x = (-5 - T1C) / 5
                    Cond = x * Cond10 + (1 - x) * Cond5
                End If
            ElseIf T1C >= -20 Then
                If RH3 <= 10 Then
                    Cond = 0
                Else
                    x = (-10 - T1C) / 10
                    Cond = x * Cond20 + (1 - x) * Cond10
                End If
            ElseIf T1C >= -30 Then
                ' Below −20 there is no RH3 cut-off. Below −40, x exceeds 1 and the −30 to −40
                ' line is extrapolated.
                x = (-20 - T1C) / 10
                Cond = x * Cond30 + (1 - x) * Cond20
            Else
                x = (-30 - T1C) / 10
                Cond = x * Cond40 + (1 - x) * Cond30
            End If
            APDs = Max(0.0000035 * ((mfm1 * 0.8644) ^ 2) + 0.012141 * (mfm1 * 0.8644) + -15.0588848, 0) + 0
            APDe = Max(0.0000035 * ((mfm3 * 0.8644) ^ 2) + 0.012141 * (mfm3 * 0.8644) + -15.0588848, 0) + 0
        End If

        'Frost temperature is determined based on RH3
        If RH3 <= 10 Then
            ' TFrost is linear in T3C within each 10% RH3 band. For example, RH3 = 55 and T3C = 21
            ' give −36.
            TFrost = -0.5058824 * T3C - 16.6176471
        ElseIf RH3 <= 20 Then
            TFrost = -0.588235 * T3C - 16.514706
        ElseIf RH3 <= 30 Then
            TFrost = -0.7 * T3C - 15.81
        ElseIf RH3 <= 40 Then
            TFrost = -0.8132 * T3C - 15.89
        ElseIf RH3 <= 50 Then
            TFrost = -0.9191 * T3C - 15.132
        ElseIf RH3 <= 60 Then
            TFrost = -1 * T3C - 15
        ElseIf RH3 <= 70 Then
            TFrost = -1.1029 * T3C - 14.059
        ElseIf RH3 <= 80 Then
            TFrost = -1.2147 * T3C - 13.169
        ElseIf RH3 <= 90 Then
            TFrost = -1.275 * T3C - 13.375
        Else
            TFrost = -1.1882 * T3C - 16.515
        End If

        'The pairing parameter is determined by assuming a blower door pressure of 250 PA
        Z = ((SP1 - APDs) - SP3) / 250
        If Z < -3 Then
            OACF = 0.0086 * Z + 0.9633
            EATR = -0.1 * Z ^ 2 - 1.5 * Z - 3.2
        ElseIf Z > 3 Then
            OACF = 0.0122 * Z + 1.0342
            EATR = 0
        Else
            OACF = 1
            EATR = 0
        End If

        'The Suppl.htg isn't 100% correcting for the incorrect direction of heat recovery, but should help
        If Cond < 0 Then
            Cond = 0
        End If
        'Heating capacity is set to the heat capcaity measured at 21.1C and 50% RH from Hoval
        HeatCond = 2.468 * 1000 * Cond / 4
        'We calculate the theoretical Conditioning based on the mass flow rate and the Sensible effectiveness
        'outputs from the HRV 
        'PErhaps the way to calculate the theoretical conditioning is from the mass flow rate buut also the
        'corrected side of the heat recovery core. Based on the rotation of the disks, one should be primary
        'and the other should be secondary. One will be corrected and the other will not. At 35C we can calculate
        'the uncorected values
        'Here let us calculate what we expect while considering what actually happens. We will calculate the
        'temperatures that would happen contrary to reality. In reality, we calculate the temperatures closer.
        If T1C > 21.1 Then
            W4 = W3
            W2 = W1 - Cond / (mf1 * 3600 / 2)
            DeltaTCond = HeatCond / ((mf1 * 3600 / 2) * 1.006)
            ' Supply outlet is effectiveness times Cmin over supply flow, applied to the inlet
            ' difference. With equal flows, SEffec 70, T1C 30 and T3C 24, T2C = 25.8. T4C then
            ' balances energy to 28.2. T3C must differ from T1C for the recompute below.
            T2C = (SEffec / 100) * IIf((mf1 * 3600 / 2) < (mf3 * 3600 / 2), (mf1 * 3600 / 2), (mf3 * 3600 / 2)) / (mf1 * 3600 / 2) * (T3C - T1C) + T1C
            T4C = T3C - ((mf1 * 3600 / 2) * (T2C - T1C) / (mf3 * 3600 / 2))
            ' In this branch condensation heat goes (100 − SEffec)% to supply and SEffec% to
            ' exhaust. The freezing branch reverses the split.
            T2C = T2C + DeltaTCond * (100 - SEffec) / 100
            T4C = T4C + DeltaTCond * (SEffec) / 100
            If T2C > Max(T1C, T3C) Then
                T2C = T1C
            End If
            If T4C > Max(T1C, T3C) Then
                T4C = T1C
            End If
            ' SEffec is recomputed from the adjusted T2C, so the reported value includes
            ' condensation heat.
            SEffec = ((mf1 * 3600 / 2) / IIf((mf1 * 3600 / 2) < (mf3 * 3600 / 2), (mf1 * 3600 / 2), (mf3 * 3600 / 2))) * (T2C - T1C) / (T3C - T1C) * 100
        Else
            W2 = W1
            W4 = W3 - Cond / (mf3 * 3600 / 2)
            DeltaTCond = HeatCond / ((mf3 * 3600 / 2) * 1.006)
            T2C = (SEffec / 100) * IIf((mf1 * 3600 / 2) < (mf3 * 3600 / 2), (mf1 * 3600 / 2), (mf3 * 3600 / 2)) / (mf1 * 3600 / 2) * (T3C - T1C) + T1C
            T4C = T3C - ((mf1 * 3600 / 2) * (T2C - T1C) / (mf3 * 3600 / 2))
            T2C = T2C + DeltaTCond * SEffec / 100
            T4C = T4C + DeltaTCond * (100 - SEffec) / 100
            SEffec = ((mf1 * 3600 / 2) / IIf((mf1 * 3600 / 2) < (mf3 * 3600 / 2), (mf1 * 3600 / 2), (mf3 * 3600 / 2))) * (T2C - T1C) / (T3C - T1C) * 100
        End If
        ' This conversion must stay after the W and HeatCond steps, which use Cond per hour.
        Cond = Cond / 3600 'We convert Cond to kg/s

        'The outdoor conditions (room conditions) are converted from RH and temp to humidity ratio 
        'ouside to room
        T2K = T2C + 273.15
        Ps2 = Ps(T2K)
        g2 = f(T2C, P, T2K, Ps2)
        RH2 = RelativeHumidity(W2, g2, Ps2, P) * 100
        ' If the new humidity exceeds saturation, W2 is reset from RH = 1 and RH2 is capped at
        ' 100.
        If RH2 > 100 Then
            W2 = WfromRH(1, g2, Ps2, P)
            RH2 = 100
        End If

        'room to outside
        T4K = T4C + 273.15
        Ps4 = Ps(T4K)
        g4 = f(T4C, P, T4K, Ps4)
        RH4 = RelativeHumidity(W4, g4, Ps4, P) * 100
        If RH4 > 100 Then
            W4 = WfromRH(1, g4, Ps4, P)
            RH4 = 100
        End If
    End Sub

End Class
