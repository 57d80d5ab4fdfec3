' Estimates the outlet states of two moist-air streams that exchange heat, using two sets of
' fitted curves, one in each Sub of this partial class. Both Subs read their inputs from class
' fields (T1C, T3C, RH1, RH3, W1, W3, mf1, mf3, mfm1, mfm3, SP1, SP3, P) and write their results
' back to fields, so those inputs must be set before a call. Each Sub first chooses a regime by
' testing T1C > 21.1. The regime decides which effectiveness fit applies, which stream condenses
' and which pressure-drop fit is used. Each Sub then derives TFrost, OACF and EATR, computes T2C
' and T4C with the condensation heat shared between the streams, and finally recomputes RH2 and
' RH4, capping each at 100 by lowering W2 or W4.
Option Strict Off
Option Explicit On

Imports System.Math

Partial Public Class ClsPlate

    ''' <summary>
    ''' Uses the first coefficient set; the second Sub below follows the same sequence of steps, and
    ''' only its fitted constants and pressure-drop offsets differ.
    ''' </summary>
    Public Sub Hoval_core_224()
        If T1C > 21.1 Then
            ' SEffec is a percentage, divided by 100 wherever it is used. It is a quadratic in the
            ' smaller of mfm1 and mfm3 (scaled by 0.8644), plus a linear correction in T1C.
            SEffec = 0.000000110 * (Min(mfm1, mfm3) * 0.8644) ^ 2 - 0.00211852 * (Min(mfm1, mfm3) * 0.8644) + 57.37014597 +
                     (0.048 * T1C - 1.68)

            ' Cond35 to Cond60 are condensate curves at fixed T1C band edges. Each is an RH1
            ' polynomial multiplied by the scaled mfm1, plus an RH1 polynomial offset. All six are
            ' evaluated before the band is chosen.
            Cond35 = (0.00000211 * RH1 ^ 2 - 0.00016106 * RH1 + 0.002245) * mfm1 * 0.8644 +
                     (-0.00000054 * RH1 ^ 4 + 0.00010626 * RH1 ^ 3 + -0.00623242 * RH1 ^ 2 + 0.12990535 * RH1 +
                      -0.79021917)
            Cond40 = (0.00000332 * RH1 ^ 2 - 0.00022796 * RH1 + 0.00291067) * mfm1 * 0.8644 +
                     (-0.000000031 * RH1 ^ 4 + -0.000015606 * RH1 ^ 3 + 0.003508288 * RH1 ^ 2 + -0.140335781 * RH1 +
                      1.246444333)
            Cond45 = (-0.0000000016 * RH1 ^ 4 + 0.00000030598 * RH1 ^ 3 + -0.00001730798 * RH1 ^ 2 + 0.00034539965 * RH1 +
                      -0.00201108333) * mfm1 * 0.8644 +
                     (0.00000238 * RH1 ^ 4 - 0.00058111 * RH1 ^ 3 + 0.0463692 * RH1 ^ 2 - 1.25655465 * RH1 + 9.22466817)

            Cond50 = (0.000000000643 * RH1 ^ 4 + -0.000000189937 * RH1 ^ 3 + 0.000017996705 * RH1 ^ 2 -
                      0.000530866162 * RH1 + 0.0040525) * mfm1 * 0.8644 +
                     (-0.00000063 * RH1 ^ 4 + 0.00008302 * RH1 ^ 3 + -0.00079597 * RH1 ^ 2 + -0.07626267 * RH1 +
                      1.0004905)
            Cond55 = (0.0000033 * RH1 ^ 2 - 0.0000117 * RH1 + 0.0) * mfm1 * 0.8644 +
                     (0.00000155 * RH1 ^ 4 + -0.00034869 * RH1 ^ 3 + 0.02482619 * RH1 ^ 2 + -0.52257596 * RH1 +
                      2.9452285)
            Cond60 = (0.00000010130 * RH1 ^ 2 + -0.0000149294 * RH1 + 0.0001471083) * mfm1 * 0.8644 +
                     (0.00000031 * RH1 ^ 4 + -0.00005117 * RH1 ^ 3 + 0.00128209 * RH1 ^ 2 + 0.13096174 * RH1 +
                      -1.71634918)
            ' Each T1C band has an RH1 threshold at or below which Cond is zero. The threshold
            ' falls from 60 in the coolest band to 20 above 50.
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
                    ' x is the weight on the lower band edge. For T1C = 42 in the next band, x =
                    ' (45 - 42) / 5 = 0.6, giving Cond = 0.6 * Cond40 + 0.4 * Cond45.
                    x = (40 - T1C) / 5
                    Cond = Cond35 * x + Cond40 * (1 - x)
                End If
            ElseIf T1C <= 45 Then
                If RH1 <= 40 Then
                    Cond = 0
                Else
                    x = (45 - T1C) / 5
                    Cond = Cond40 * x + Cond45 * (1 - x)
                End If
            ElseIf T1C <= 50 Then
                If RH1 <= 30 Then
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
                    ' Above T1C = 60, x turns negative, so the blend extrapolates past Cond60
                    ' rather than clamping to it.
                    x = (60 - T1C) / 5
                    Cond = Cond55 * x + Cond60 * (1 - x)
                End If
            End If

            ' APDs is the flow fit plus 25, with another 25 only when Cond is positive. Cond has
            ' not been clamped yet, so a negative Cond adds nothing here.
            APDs = (0.0000021 * (mfm1 * 0.8644) ^ 2 + 0.0097901 * (mfm1 * 0.8644) + -15.577196 + 25) +
                         (IIf(Cond > 0, 25, 0))

            ' APDe applies the same fit to mfm3 and never receives the condensation surcharge.
            APDe = 0.0000021 * (mfm3 * 0.8644) ^ 2 + 0.0097901 * (mfm3 * 0.8644) + -15.577196 + 25


        Else
            ' In the cold regime the same form is used with different constants, a different T1C
            ' slope and a fixed -4 offset.
            SEffec = 0.00000012 * (Min(mfm1, mfm3) * 0.8644) ^ 2 - 0.00225134 * (Min(mfm1, mfm3) * 0.8644) +
                     56.6769654 +
                     (0.0284 * T1C - 0.04828) + -4

            ' In this regime condensation is fitted against RH3 and the scaled mfm3, at band edges
            ' of 0, -5, -10, -20, -30 and -40.
            Cond0 = (0.0000011 * RH3 ^ 2 - 0.0000588 * RH3 + 0.0006175) * mfm3 * 0.8644 +
                    (-0.000068 * RH3 ^ 2 + 0.027193 * RH3 + -0.495425)
            Cond5 = (0.00000096 * RH3 ^ 2 - 0.00002799 * RH3 + 0.00007298) * mfm3 * 0.8644 +
                    (-0.000151 * RH3 ^ 2 + 0.040232 * RH3 - 0.699438)

            Cond10 = (0.00000085 * RH3 ^ 2 + -0.0000015 * RH3 + -0.00036727) * mfm3 * 0.8644 +
                     (-0.000356 * RH3 ^ 2 + 0.0597342 * RH3 + -0.6458765)
            Cond20 = (0.00000053 * RH3 ^ 2 + 0.0000553 * RH3 - 0.00105802) * mfm3 * 0.8644 +
                     (-0.000372 * RH3 ^ 2 + 0.0576274 * RH3 + -0.264331)
            Cond30 = (0.00013 * RH3 - 0.00188 + 0) * mfm3 * 0.8644 + (-0.000277 * RH3 ^ 2 + 0.051016 * RH3 + -0.093422)
            Cond40 = (0.000136 * RH3 - 0.001492 + 0) * mfm3 * 0.8644 +
                     (-0.000216 * RH3 ^ 2 + 0.037928 * RH3 + 0.276475)

            ' This first branch covers 0 <= T1C <= 21.1 and uses Cond0 alone, which is only
            ' nonzero when RH3 exceeds 40.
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
                    ' For T1C = -3, x = 3 / 5 = 0.6, giving Cond = 0.6 * Cond5 + 0.4 * Cond0.
                    x = (0 - T1C) / 5
                    Cond = Cond5 * x + Cond0 * (1 - x)
                End If
            ElseIf T1C >= -10 Then
                If RH3 <= 20 Then
                    Cond = 0
                Else
                    x = (-5 - T1C) / 5
                    Cond = Cond10 * x + Cond5 * (1 - x)
                End If
            ElseIf T1C >= -20 Then
                If RH3 <= 10 Then
                    Cond = 0
                Else
                    x = (-10 - T1C) / 10
                    Cond = Cond20 * x + Cond10 * (1 - x)
                End If
            ElseIf T1C >= -30 Then
                ' Below -20 there is no RH3 threshold, so the blended curve is used at any
                ' humidity.
                x = (-20 - T1C) / 10
                Cond = Cond30 * x + Cond20 * (1 - x)
            Else
                ' Below -40, x exceeds 1, so the blend extrapolates beyond Cond40.
                x = (-30 - T1C) / 10
                Cond = Cond40 * x + Cond30 * (1 - x)
            End If
            ' In the cold regime each pressure drop is floored at 22 before 25 is added, and no
            ' condensation surcharge applies.
            APDs = Max(0.0000021 * (mfm1 * 0.8644) ^ 2 + 0.0097901 * (mfm1 * 0.8644) + -15.577196, 22) + 25
            APDe = Max(0.0000021 * (mfm3 * 0.8644) ^ 2 + 0.0097901 * (mfm3 * 0.8644) + -15.577196, 22) + 25

        End If
        ' TFrost is linear in T3C, with the slope and intercept chosen by the RH3 band. For
        ' example, RH3 = 45 and T3C = 20 give -0.9294 * 20 - 14.838 = -33.426.
        If RH3 <= 10 Then
            TFrost = -0.4941176 * T3C - 17.3823529
        ElseIf RH3 <= 20 Then
            TFrost = -0.6 * T3C - 16.625
        ElseIf RH3 <= 30 Then
            TFrost = -0.71 * T3C - 15.86
        ElseIf RH3 <= 40 Then
            TFrost = -0.8088 * T3C - 15.801
        ElseIf RH3 <= 50 Then
            TFrost = -0.9294 * T3C - 14.838
        ElseIf RH3 <= 60 Then
            TFrost = -0.9956 * T3C - 14.912
        ElseIf RH3 <= 70 Then
            TFrost = -1.0926 * T3C - 14.228
        ElseIf RH3 <= 80 Then
            TFrost = -1.1868 * T3C - 13.61
        ElseIf RH3 <= 90 Then
            TFrost = -1.2853 * T3C - 13.081
        Else
            TFrost = -1.2632 * T3C - 14.89
        End If
        ' Z scales the pressure imbalance SP1 - APDs - SP3. For example, SP1 = 1000, APDs = 100
        ' and SP3 = 200 give Z = 2.8, which falls in the middle band where OACF = 1 and EATR = 0.
        Z = (SP1 - APDs - SP3) / 250
        If Z < -3 Then
            OACF = 0.0086 * Z + 0.9633
            ' For Z = -4, OACF = 0.9289 and EATR = -1.6 + 6 - 3.2 = 1.2.
            EATR = -0.1 * Z ^ 2 - 1.5 * Z - 3.2
        ElseIf Z > 3 Then
            OACF = 0.0122 * Z + 1.0342
            EATR = 0
        Else
            OACF = 1
            EATR = 0
        End If

        ' The clamp comes after APDs but before HeatCond and the moisture updates, so a negative
        ' fitted Cond can never raise W2 or W4 or cool a stream.
        If Cond < 0 Then Cond = 0

        ' HeatCond is derived from the clamped Cond and then spread over a stream's flow, mf *
        ' 3600 / 2, to give the temperature rise DeltaTCond.
        HeatCond = 2468 * Cond / 4
        If T1C > 21.1 Then
            W4 = W3
            ' In the warm regime, condensate is removed from stream 1, so only W2 drops and W4
            ' keeps W3.
            W2 = W1 - Cond / (mf1 * 3600 / 2)
            DeltaTCond = HeatCond / (mf1 * 3600 / 2 * 1.006)
            ' T2C starts from the fitted effectiveness, and T4C follows from the energy balance
            ' between the two flows. With SEffec = 70, equal flows, T1C = 30 and T3C = 22, this
            ' gives T2C = 24.4 and T4C = 27.6.
            T2C = SEffec / 100 * IIf(mf1 * 3600 / 2 < mf3 * 3600 / 2, mf1 * 3600 / 2, mf3 * 3600 / 2) / (mf1 * 3600 / 2) * (T3C - T1C) + T1C
            T4C = T3C - mf1 * 3600 / 2 * (T2C - T1C) / (mf3 * 3600 / 2)
            ' The condensation heat is split between the streams: T2C takes the (100 - SEffec)
            ' share and T4C takes the SEffec share.
            T2C = T2C + DeltaTCond * (100 - SEffec) / 100
            T4C = T4C + DeltaTCond * SEffec / 100

            ' A result above both inlet temperatures is reset to T1C. This reset happens only in
            ' the warm regime.
            If T2C > Max(T1C, T3C) Then T2C = T1C
            If T4C > Max(T1C, T3C) Then T4C = T1C


            ' SEffec is overwritten with the effectiveness implied by the final T2C, so the stored
            ' value includes the condensation heat rather than the fitted curve.
            SEffec = mf1 * 3600 / 2 / IIf(mf1 * 3600 / 2 < mf3 * 3600 / 2, mf1 * 3600 / 2, mf3 * 3600 / 2) * (T2C - T1C) / (T3C - T1C) * 100
        Else
            ' In the cold regime, condensate comes out of stream 3, so W2 keeps W1.
            W2 = W1
            W4 = W3 - Cond / (mf3 * 3600 / 2)
            DeltaTCond = HeatCond / (mf3 * 3600 / 2 * 1.006)
            T2C = SEffec / 100 * IIf(mf1 * 3600 / 2 < mf3 * 3600 / 2, mf1 * 3600 / 2, mf3 * 3600 / 2) / (mf1 * 3600 / 2) * (T3C - T1C) + T1C
            T4C = T3C - mf1 * 3600 / 2 * (T2C - T1C) / (mf3 * 3600 / 2)
            ' The condensation heat split is reversed here: T2C takes the SEffec share and T4C
            ' takes the rest.
            T2C = T2C + DeltaTCond * SEffec / 100
            T4C = T4C + DeltaTCond * (100 - SEffec) / 100

            SEffec = mf1 * 3600 / 2 / IIf(mf1 * 3600 / 2 < mf3 * 3600 / 2, mf1 * 3600 / 2, mf3 * 3600 / 2) * (T2C - T1C) / (T3C - T1C) * 100

        End If
        ' Cond is divided only after W2, W4 and HeatCond have used the undivided value; moving
        ' this line earlier would change all three.
        Cond = Cond / 3600

        T2K = T2C + 273.15
        ' Each call in this chain consumes the previous result, so the order T2K, Ps2, g2, RH2
        ' must be kept.
        Ps2 = Ps(T2K)
        g2 = f(T2C, P, T2K, Ps2)
        RH2 = RelativeHumidity(W2, g2, Ps2, P) * 100
        ' Supersaturation is not kept: W2 is reset to the value WfromRH gives for 1, and RH2 is
        ' pinned at 100.
        If RH2 > 100 Then
            W2 = WfromRH(1, g2, Ps2, P)
            RH2 = 100
        End If

        T4K = T4C + 273.15
        Ps4 = Ps(T4K)
        g4 = f(T4C, P, T4K, Ps4)

        ' RH4 is capped in the same way, lowering W4 when it exceeds 100.
        RH4 = RelativeHumidity(W4, g4, Ps4, P) * 100
        If RH4 > 100 Then
            W4 = WfromRH(1, g4, Ps4, P)
            RH4 = 100
        End If

    End Sub

    ''' <summary>
    ''' Uses the second coefficient set in the same sequence as the Sub above, with different
    ''' effectiveness, condensate, pressure-drop and TFrost constants.
    ''' </summary>
    Public Sub Hoval_core_234()
        If T1C > 21.1 Then
            ' The warm-regime effectiveness has its own quadratic and T1C slope, plus a fixed -3.4
            ' offset.
            SEffec = 0.000000073 * (Min(mfm1, mfm3) * 0.8644) ^ 2 - 0.001637013 * (Min(mfm1, mfm3) * 0.8644) +
                     62.497598358 +
                     (0.0234 * T1C + -0.819) + -3.4

            Cond35 = (0.00000224 * RH1 ^ 2 - 0.0001688 * RH1 + 0.00232333) * mfm1 * 0.8644 +
                     (-0.00000053 * RH1 ^ 4 + 0.00010544 * RH1 ^ 3 + -0.00625315 * RH1 ^ 2 + 0.13198572 * RH1 +
                      -0.81212667)
            Cond40 = (0.00000335 * RH1 ^ 2 - 0.00021831 * RH1 + 0.00268537) * mfm1 * 0.8644 +
                     (-0.000001192 * RH1 ^ 4 + 0.000243783 * RH1 ^ 3 + -0.015301543 * RH1 ^ 2 + 0.342421884 * RH1 +
                      -2.207101333)
            Cond45 = (-0.000000001 * RH1 ^ 4 + 0.00000016094 * RH1 ^ 3 + -0.00000578232 * RH1 ^ 2 + 0.0000336076 * RH1 +
                      0.00027666667) * mfm1 * 0.8644 +
                     (0.00000077 * RH1 ^ 4 + -0.00020833 * RH1 ^ 3 + 0.01840683 * RH1 ^ 2 + -0.51710219 * RH1 +
                      3.82489192)

            Cond50 = (0.000000000913 * RH1 ^ 4 + -0.000000258065 * RH1 ^ 3 + 0.00002358808 * RH1 ^ 2 -
                      0.000674878866 * RH1 + 0.0050485) * mfm1 * 0.8644 +
                     (0.00000057 * RH1 ^ 4 + -0.00017115 * RH1 ^ 3 + 0.01622653 * RH1 ^ 2 + -0.45143551 * RH1 +
                      3.287761)
            ' The RH1 polynomials for the 55 and 60 band edges differ in sign pattern from the
            ' first Sub's, so their curves are not interchangeable.
            Cond55 = (0.0000359 * RH1 ^ 2 + -0.0000325 * RH1 + 0.0) * mfm1 * 0.8644 +
                     (-0.00000238 * RH1 ^ 4 + 0.0005465 * RH1 ^ 3 + -0.04041164 * RH1 ^ 2 + 0.96351498 * RH1 +
                      -6.14114425)
            Cond60 = (-0.000000067 * RH1 ^ 2 + 0.0000082998 * RH1 + -0.0000505733) * mfm1 * 0.8644 +
                     (0.00000036 * RH1 ^ 4 + -0.000060760 * RH1 ^ 3 + 0.00132444 * RH1 ^ 2 + 0.18811752 * RH1 +
                      -2.41061892)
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
                    x = (40 - T1C) / 5
                    Cond = Cond35 * x + Cond40 * (1 - x)
                End If
            ElseIf T1C <= 45 Then
                If RH1 <= 40 Then
                    Cond = 0
                Else
                    x = (45 - T1C) / 5
                    Cond = Cond40 * x + Cond45 * (1 - x)
                End If
            ElseIf T1C <= 50 Then
                If RH1 <= 30 Then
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
                    x = (60 - T1C) / 5
                    Cond = Cond55 * x + Cond60 * (1 - x)
                End If
            End If

            ' Here the warm-regime pressure drops add 40, rather than 25, to the flow fit; the
            ' condensation surcharge is still 25.
            APDs = (0.0000012 * (mfm1 * 0.8644) ^ 2 + 0.0064225 * (mfm1 * 0.8644) + -13.1088534 + 40) +
                   (IIf(Cond > 0, 25, 0))


            APDe = 0.0000012 * (mfm3 * 0.8644) ^ 2 + 0.0064225 * (mfm3 * 0.8644) + -13.1088534 + 40


        Else
            ' The cold-regime effectiveness ends with a fixed -1.7 offset.
            SEffec = 0.000000071 * (Min(mfm1, mfm3) * 0.8644) ^ 2 - 0.001630556 * (Min(mfm1, mfm3) * 0.8644) +
                     61.582138907 +
                     (0.0271 * T1C + -0.04607) + -1.7

            ' The cold condensate curves again use RH3 and the scaled mfm3 at the same band edges
            ' as before.
            Cond0 = (0.000001 * RH3 ^ 2 - 0.0000524 * RH3 + 0.0004905) * mfm3 * 0.8644 +
                    (0.00015 * RH3 ^ 2 + -0.000872 * RH3 + 0.000627)
            Cond5 = (0.00000088 * RH3 ^ 2 - 0.00001307 * RH3 + -0.00017368) * mfm3 * 0.8644 +
                    (0.000251 * RH3 ^ 2 + -0.008788 * RH3 + 0.29001)

            Cond10 = (0.00000069 * RH3 ^ 2 + 0.00002118 * RH3 - 0.00063215) * mfm3 * 0.8644 +
                     (0.0003583 * RH3 ^ 2 + -0.0150398 * RH3 + 0.1471441)
            Cond20 = (0.00000079 * RH3 ^ 2 + 0.00003218 * RH3 - 0.00068433) * mfm3 * 0.8644 +
                     (-0.0009226 * RH3 ^ 2 + 0.1193451 * RH3 + -1.1261707)
            Cond30 = (0.00013 * RH3 - 0.00172 + 0) * mfm3 * 0.8644 +
                     (-0.00003 * RH3 ^ 2 + 0.022344 * RH3 + 0.259018)
            Cond40 = (0.000141 * RH3 - 0.001399 + 0) * mfm3 * 0.8644 +
                     (-0.000069 * RH3 ^ 2 + 0.013646 * RH3 + 0.972695)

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
                    Cond = Cond5 * x + Cond0 * (1 - x)
                End If
            ElseIf T1C >= -10 Then
                If RH3 <= 20 Then
                    Cond = 0
                Else
                    x = (-5 - T1C) / 5
                    Cond = Cond10 * x + Cond5 * (1 - x)
                End If
            ElseIf T1C >= -20 Then
                If RH3 <= 10 Then
                    Cond = 0
                Else
                    x = (-10 - T1C) / 10
                    Cond = Cond20 * x + Cond10 * (1 - x)
                End If
            ElseIf T1C >= -30 Then
                x = (-20 - T1C) / 10
                Cond = Cond30 * x + Cond20 * (1 - x)
            Else
                x = (-30 - T1C) / 10
                Cond = Cond40 * x + Cond30 * (1 - x)
            End If


            ' Both pressure drops are still floored at 22, but here 67.5 is added instead of 25.
            APDs = Max(0.0000012 * (mfm1 * 0.8644) ^ 2 + 0.0064225 * (mfm1 * 0.8644) + -13.1088534, 22) + 67.5
            APDe = Max(0.0000012 * (mfm3 * 0.8644) ^ 2 + 0.0064225 * (mfm3 * 0.8644) + -13.1088534, 22) + 67.5

        End If
        ' TFrost uses the same RH3 bands with shallower slopes. For example, RH3 = 45 and T3C = 20
        ' give -0.8 * 20 - 13.69 = -29.69.
        If RH3 <= 10 Then
            TFrost = -0.4544118 * T3C - 14.0882353
        ElseIf RH3 <= 20 Then
            TFrost = -0.505882 * T3C - 14.617647
        ElseIf RH3 <= 30 Then
            TFrost = -0.63 * T3C - 14.4
        ElseIf RH3 <= 40 Then
            TFrost = -0.7132 * T3C - 14.14
        ElseIf RH3 <= 50 Then
            TFrost = -0.8 * T3C - 13.69
        ElseIf RH3 <= 60 Then
            TFrost = -0.8882 * T3C - 13.14
        ElseIf RH3 <= 70 Then
            TFrost = -1 * T3C - 12.25
        ElseIf RH3 <= 80 Then
            TFrost = -1.0926 * T3C - 11.603
        ElseIf RH3 <= 90 Then
            TFrost = -1.1809 * T3C - 11.118
        Else
            TFrost = -1.2088 * T3C + -11.801
        End If
        ' The Z bands and the OACF and EATR formulas match the first Sub; only APDs feeding Z
        ' differs.
        Z = (SP1 - APDs - SP3) / 250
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

        If Cond < 0 Then Cond = 0

        HeatCond = 2468 * Cond / 4
        ' The warm and cold branches from here on mirror the first Sub exactly: condensate is
        ' removed from stream 1 or stream 3, and the condensation heat split is reversed between
        ' the regimes.
        If T1C > 21.1 Then
            W4 = W3
            W2 = W1 - Cond / (mf1 * 3600 / 2)
            DeltaTCond = HeatCond / (mf1 * 3600 / 2 * 1.006)
            T2C = SEffec / 100 * IIf(mf1 * 3600 / 2 < mf3 * 3600 / 2, mf1 * 3600 / 2, mf3 * 3600 / 2) / (mf1 * 3600 / 2) * (T3C - T1C) + T1C
            T4C = T3C - mf1 * 3600 / 2 * (T2C - T1C) / (mf3 * 3600 / 2)
            T2C = T2C + DeltaTCond * (100 - SEffec) / 100
            T4C = T4C + DeltaTCond * SEffec / 100

            If T2C > Max(T1C, T3C) Then T2C = T1C
            If T4C > Max(T1C, T3C) Then T4C = T1C


            ' As before, SEffec is rewritten from the final temperatures.
            SEffec = mf1 * 3600 / 2 / IIf(mf1 * 3600 / 2 < mf3 * 3600 / 2, mf1 * 3600 / 2, mf3 * 3600 / 2) * (T2C - T1C) / (T3C - T1C) * 100
        Else
            W2 = W1
            W4 = W3 - Cond / (mf3 * 3600 / 2)
            DeltaTCond = HeatCond / (mf3 * 3600 / 2 * 1.006)
            T2C = SEffec / 100 * IIf(mf1 * 3600 / 2 < mf3 * 3600 / 2, mf1 * 3600 / 2, mf3 * 3600 / 2) / (mf1 * 3600 / 2) * (T3C - T1C) + T1C
            T4C = T3C - mf1 * 3600 / 2 * (T2C - T1C) / (mf3 * 3600 / 2)
            T2C = T2C + DeltaTCond * SEffec / 100
            T4C = T4C + DeltaTCond * (100 - SEffec) / 100

            SEffec = mf1 * 3600 / 2 / IIf(mf1 * 3600 / 2 < mf3 * 3600 / 2, mf1 * 3600 / 2, mf3 * 3600 / 2) * (T2C - T1C) / (T3C - T1C) * 100

        End If
        ' Cond is scaled down only after every use above.
        Cond = Cond / 3600

        T2K = T2C + 273.15
        Ps2 = Ps(T2K)
        g2 = f(T2C, P, T2K, Ps2)
        RH2 = RelativeHumidity(W2, g2, Ps2, P) * 100
        ' RH2 is capped at 100 and W2 lowered to match.
        If RH2 > 100 Then
            W2 = WfromRH(1, g2, Ps2, P)
            RH2 = 100
        End If

        T4K = T4C + 273.15
        Ps4 = Ps(T4K)
        g4 = f(T4C, P, T4K, Ps4)

        ' RH4 is capped at 100 in the same way, with W4 lowered to match.
        RH4 = RelativeHumidity(W4, g4, Ps4, P) * 100
        If RH4 > 100 Then
            W4 = WfromRH(1, g4, Ps4, P)
            RH4 = 100
        End If

    End Sub

End Class
