' Calculates heat-exchanger core performance and core weight, with every routine reading its
' inputs from and writing its results to class-level members rather than parameters.
' Hoval_core_227 first picks empirical effectiveness, condensation and pressure-drop correlations
' depending on whether T1C is above 21.1. It then derives frost temperature, the Z factor with
' OACF and EATR, outlet temperatures and humidity ratios, and finally caps outlet relative
' humidity at saturation. The three IPE6 weight routines each halve sides and sidee when modulaire
' is 4, reject out-of-range sizes through Err and ErrMsg, and restore both sides values on every
' exit path so callers see them unchanged.
Imports prjClsPlate.clsConvertion

Partial Public Class ClsPlate
    Dim GotError As Boolean
    Dim Cls As New clsConvertion
    Const eplast As Double = 0.2 : Const ealum As Double = 0.089
    Const kplast As Double = 0.216 : Const kalum As Integer = 216
    Const ctem As Integer = 1506 : Const nail As Double = 0.6 'Bezian P146
    Const CPAIR As Integer = 1000 : Const cpeau As Double = 4.187 : Const cpvap As Double = 1872.3 : Const mu As Double = 0.00001684
    Dim Perimeter As Double
    Dim scfms As Double
    Dim scfme As Double
    Dim rho1, rho3, rho4 As Double
    Dim sfvels, sfvele As Double
    Dim cmin, cmax As Double
    ''' <summary>
    ''' In VB.NET the trailing As Double applies to every name in the list, so all twelve of these
    ''' are Double.
    ''' </summary>
    Dim T1K, T2K, T3K, T4K, Ps1, Ps2, Ps3, Ps4, f1, f2, f3, f4 As Double
    Dim W4cond As Double, mf1, mf3, mf4 As Double
    ''' <summary>
    ''' VB array bounds are inclusive, so each of these two-dimensional arrays holds 32 by 32
    ''' values, indices 0 through 31.
    ''' </summary>
    Dim Te(31, 31) As Double
    Dim Ts(31, 31) As Double
    Dim Dewe(31, 31) As Double
    Dim We(31, 31) As Double
    Dim spacings, spacinge, sfvelmin, sfvelmax As Double
    Dim splitheight, section, Area, sqftscfm As Double
    Dim nbstack, hsWinter, heWinter, hsSummer, heSummer As Double
    Dim hs As Double, he As Double
    Dim mf1mesh As Double, mf3mesh As Double
    Dim widthhole As Double
    Dim Areas As Double, Areae As Double, Areabase As Double, Areawall As Double
    Dim No As Double, varu As Double, ntus, ntue As Double
    Dim Dew3 As Double
    ''' <summary>
    ''' Upper bound 31 gives 32 elements, indices 0 through 31.
    ''' </summary>
    Dim NOTE(31) As Integer
    Dim mf3air As Double
    Dim Ts1 As Double
    Dim Te1 As Double
    Dim ntue1 As Double
    Dim A1, X1, X2 As Double
    Dim PsX1, fX1, WX1 As Double
    Dim fx As Double
    Dim tmphfg As Double
    Dim f_new As Double
    Dim fmid As Double, rtb As Double, dx As Double, xmid As Double
    Dim Psxmid As Double, fxmid As Double
    Dim PsTe, Cover As Double
    Dim Airflows, Airflowe, Sloths, Slothe, Slotws, Slotwe, SLayers, SLayere, Densitys As Double
    Dim Densitye, QLayer, ums, ume, Dhs, Dhe, res, ree, fts, fte, PsX2, fX2 As Double
    ''' <summary>
    ''' x is reused by Hoval_core_227 as the linear interpolation weight between two condensation
    ''' anchor curves.
    ''' </summary>
    Dim x, T2Cprime, A, rho2, mf2, W2cond, qSMax, K1lS, K2lS, K3lS, b As Double
    ''' <summary>
    ''' modulaire multiplies most weight terms, and the value 4 makes each IPE6 weight routine halve
    ''' sides and sidee for the duration of the call.
    ''' </summary>
    Dim kair, vair, n, Tmoy, modulaire, pivot, P1, P2, P3, P4 As Double
    Dim C1s, C1e As Double
    Dim WeightPaper, WeightAlu, WeightSep, LenghtAlu, WeightCov, NbrSep, NbrSheet, dps, dpe As Double
    Dim qtylayer, qtyslote As Integer, Wallthick As Double
    Dim dP1, dP2, dP3, dP4, ncht, nhht As Double
    Dim extrusion_cote2, c_galette, c_entre, extrusion_cote1 As Double
    Dim couvercle_H, couvercle_nb, h_nette As Double
    Dim galette_nb As Integer, galette_Hmax As Double
    Dim entrecouvercle_e As Double, entrecouvercle_nb As Integer
    Dim espaceur_moyen_ht, espaceur_hts, espaceur_hte, espaceur_nb, c_galetteint As Double
    Dim papier_e, flute_etabli_nbx, flute_largeurcentrecentre, flute_entre_nbx, espaceur_e, flute_largeurint, flute_hauteur_ints, flute_hauteur_inte, flute_longueur As Double
    Dim media_A_brute, media_A_entre, dPMoy, dPMax, DebitMoys, DebitMoye, face_brute_A, face_entre_A, face_etabli_A, flute_entre_nb, flute_etabli_nb As Double
    Dim flute_As, flute_Ae, debit_flute_entres, debit_flute_entree, debit_flute_etablis, debit_flute_etablie, vitesse_face_brutes, vitesse_face_brutee, vitesse_face_etablis, vitesse_face_etablie As Double
    Dim vitesse_face_entres, vitesse_face_entree, vitesse_flute_etablis, vitesse_flute_etablie, vitesse_flute_entres, vitesse_flute_entree As Double
    Dim n_h_l_s, n_h_l_e, n_c_l_s, n_c_l_e, n_h_s_s, n_h_s_e, n_c_s_s, n_c_s_e, ecoulement_ms, ecoulement_me As Double
    Dim uerreur As Double, nboucle As Integer, uprec As Double
    Dim Asup, Aexh, Psup, Pexh, fsup, fexh, Nuturbs, Nuturbe As Double
    Dim L005s, L005e As Double, Nulams, Nulame As Double
    Dim hlams, hlame, hturbs, hturbe, hlaminlets, hlaminlete, hinlets, hinlete, hlam_moys, hlam_moye, hlam_moy2s, hlam_moy2e, hturb_moyens, hturb_moyene As Double
    Dim hfinal_senss, hfinal_sense, hfinal_lats, hfinal_late, Surfacemin, pente, us, ue, pente_us, pente_ue As Double
    Dim Surfacefinales, Surfacefinalee, ratios, ratioe, media_A_echanges, media_A_echangee As Double
    ''' <summary>
    ''' TFrost and Z are assigned by Hoval_core_227, with Z depending on the pressure drop that
    ''' routine computes just before.
    ''' </summary>
    Dim htrefdp, P3prem As Double, TFrost20, TFrost30, TFrost40, TFrost, Z, sidesIPE5, sideeIPE5, WeightIPE, WeightHoval As Double, C As Double
    Dim Membrane_name As String, IPE6_membrane_abreviation As String, T1CO, RH1O, W1O, P1O, T3CO, RH3O, W3O, P3O, T21C, T41C, RH21, RH41, W21, W41, APDs1, APDe1, P21, P41, EATR1, OACF1 As Double
    Dim T22C, T42C, RH22, RH42, W22, W42, APDs2, APDe2, P22, P42, EATR2, OACF2 As Double
    Dim T23C, T43C, RH23, RH43, W23, W43, APDs3, APDe3, P23, P43, EATR3, OACF3 As Double
    Dim T24C, T44C, RH24, RH44, W24, W44, APDs4, APDe4, P24, P44, EATR4, OACF4 As Double
    Dim mfm1, mfm3, Cond35, Cond40, Cond45, Cond50, Cond55, Cond60, Cond0, Cond5, Cond10, Cond20, Cond30, HeatCond, DeltaTCond As Double
    ''' <summary>
    ''' g2 and g4 hold the result of f for the supply and exhaust outlet states and are passed on to
    ''' RelativeHumidity and WfromRH.
    ''' </summary>
    Dim g2, g4 As Double
    Dim Flagfrost1, Flagfrost2, Flagfrost3, Flagfrost4 As Boolean
    Dim RHSlopeSummer, RHSlopeWinter As Double, Y As Double
#Region "Internal Variables"
    Dim varFlagStd As Boolean
    Dim varElevation As Double
    Dim varcfms As Double
    Dim varcfme As Double
    Dim varT1C As Double
    Dim varT3C As Double
    Dim varRH1 As Double
    Dim varRH3 As Double
    Dim varSP1 As Double
    Dim varSP3 As Double
    Dim varPlateType As Integer
    Dim varspacing As Double
    Dim varsides As Double
    Dim varsidee As Double
    Dim varheight As Double
    Dim varBypassWidth As Double
    Dim varPlateTypeString As String
    Public varUL As Boolean
    Public varPLHorizontal As Boolean
    ''' <summary>
    ''' Starts as "IPE6" until something assigns another value.
    ''' </summary>
    Dim SAM_ERV_Core As String = "IPE6" ' default value
    Dim SAM_HRV_Core As String
    Dim varfvels As Double
    Dim varfvele As Double
    Dim varSEffec As Double
    Dim varLEffec As Double
    Dim varTEffec As Double
    Dim varT2C As Double
    Dim varT4C As Double
    Dim varRH2 As Double
    Dim varRH4 As Double
    Dim varE1 As Double
    Dim varE2 As Double
    Dim varE3 As Double
    Dim varE4 As Double
    Dim varCond As Double
    Dim varAPDs As Double
    Dim varAPDe As Double
    Dim varqS As Double
    Dim varqL As Double
    Dim varqT As Double
    Dim varWeight As Double
    Dim varW1 As Double
    Dim varW2 As Double
    Dim varW3 As Double
    Dim varW4 As Double
    ''' <summary>
    ''' Explicit initial values mean the frost flag and the error state start cleared for a new
    ''' instance.
    ''' </summary>
    Dim varFlagFrost As Boolean = False
    Dim varEATR As Double
    Dim varOACF As Double
    Dim varErr As Boolean = False
    Dim varErrMsg As String = ""
    Dim varModel As String = ""
    ''' <summary>
    ''' Filled once by the constructor and not changed by any routine shown.
    ''' </summary>
    Dim VarDLLVersion As String
#End Region
#Region "Field Properties"
#Region "Inputs"
#End Region
#End Region
#Region "Constructors"
    ''' <summary>
    ''' Formats the assembly version as major.minor with the minor part zero-padded to two digits,
    ''' so version 3.7 gives "3.07".
    ''' </summary>
    Public Sub New()
        'DLL Version
        VarDLLVersion = String.Format("{0}.{1:00}", My.Application.Info.Version.Major, My.Application.Info.Version.Minor)
    End Sub
#End Region
#Region "Private Methods"

    ''' <summary>
    ''' Expects T1C, T3C, RH1, RH3, W1, W3, mf1, mf3, mfm1, mfm3, SP1, SP3 and P to be set
    ''' beforehand. mf1, mf3 and T3C - T1C must be nonzero because they are used as divisors. Cond
    ''' is produced in per-hour units and must stay that way through the humidity and temperature
    ''' steps, which divide it by hourly flow; it is converted to per-second only afterwards.
    ''' </summary>
    Public Sub Hoval_core_227()

        ' ***********************************************************************************************
        ' *  Function: The frosting occurs when the outlet temperature is less than 0°C and conductance on
        ' *            that side is greater than null (there is too much condensate).
        ' ***********************************************************************************************

        If T1C > 21.1 Then 'Coil cooling
            'Empirical coil effectiveness - (Poly grade 4)
            SEffec = 0.000000085 * (Math.Min(mfm1, mfm3) * 0.8644) ^ 2 - 0.001893444 * (Math.Min(mfm1, mfm3) * 0.8644) + 58.818828097 + (0.0247 * T1C - 0.8645) + -1.8

            'Empirical condensation formula at 35, 40, 45, 50, 55 & 60 db
            Cond35 = (0.00000209 * RH1 ^ 2 - 0.00015747 * RH1 + 0.00217517) * mfm1 * 0.8644 + (-0.00000072 * RH1 ^ 4 + 0.00015792 * RH1 ^ 3 - 0.01079143 * RH1 ^ 2 + 0.26566644 * RH1 ^ 1 - 1.86396792)
            ' All six anchor curves are evaluated on every call, and the branch below only chooses
            ' which pair to blend. Each curve adds a flow-dependent term, scaled by the same
            ' 0.8644 factor, to a polynomial in RH1.
            Cond40 = (0.00000334 * RH1 ^ 2 - 0.00022842 * RH1 + 0.00291312) * mfm1 * 0.8644 + (-0.000000398 * RH1 ^ 4 + 0.000058896 * RH1 ^ 3 - 0.00126763 * RH1 ^ 2 - 0.028416378 * RH1 ^ 1 + 0.485951083)
            Cond45 = (-0.00000000156 * RH1 ^ 4 + 0.000000297360 * RH1 ^ 3 - 0.00001657563 * RH1 ^ 2 + 0.00032472764 * RH1 + -0.00185558333) * mfm1 * 0.8644 + (0.00000277 * RH1 ^ 4 + -0.00067099 * RH1 ^ 3 + 0.0531049 * RH1 ^ 2 - 1.4280181 * RH1 ^ 1 + 10.42287475)
            Cond50 = (0.000000000253 * RH1 ^ 4 + -0.000000107845 * RH1 ^ 3 + 0.0000125235780 * RH1 ^ 2 - 0.000407259596 * RH1 ^ 1 + 0.003276666667) * mfm1 * 0.8644 + (0.0000009 * RH1 ^ 4 + -0.00025172 * RH1 ^ 3 + 0.02275261 * RH1 ^ 2 - 0.63805109 * RH1 ^ 1 + 4.70347183)
            Cond55 = (0.0000063 * RH1 ^ 2 - 0.0000062 * RH1 + 0) * mfm1 * 0.8644 + (0.00000154 * RH1 ^ 4 + -0.00034563 * RH1 ^ 3 + 0.02465591 * RH1 ^ 2 - 0.51996555 * RH1 ^ 1 + 2.93598317)
            Cond60 = (0.0000000787 * RH1 ^ 2 + -0.0000117303 * RH1 ^ 1 + 0.000117855) * mfm1 * 0.8644 + (0.00000017 * RH1 ^ 4 + -0.0000235100 * RH1 ^ 3 + -0.0005831 * RH1 ^ 2 + 0.17823138 * RH1 ^ 1 - 2.05386222)

            ' Condensation - interpolate on T1C
            If T1C <= 35 Then
                ' At or below 35 the 35 curve is used as is, with no interpolation, and only above
                ' 60 percent RH1.
                If RH1 <= 60 Then
                    Cond = 0
                Else
                    Cond = Cond35
                End If
            ElseIf T1C <= 40 Then
                If RH1 <= 50 Then
                    Cond = 0
                Else
                    ' x runs from 1 at 35 down to 0 at 40, so the blend meets the next band's
                    ' curve at the shared edge. Example: T1C = 37 gives x = 0.6, so Cond =
                    ' 0.6·Cond35 + 0.4·Cond40.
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
                    ' Above 55 the 55–60 pair is still used, so past 60 x goes negative and the
                    ' formula extrapolates. Example: T1C = 65 gives x = -1, so Cond = 2·Cond60 -
                    ' Cond55.
                    x = (60 - T1C) / 5
                    Cond = Cond55 * x + Cond60 * (1 - x)
                End If
            End If

            ' APD. Main air only affected by condensation
            APDs = (0.0000015 * (mfm1 * 0.8644) ^ 2 + 0.0072741 * (mfm1 * 0.8644) + -12.1299333) + 15 + IIf(Cond > 0, 25, 0)
            ' Same quadratic in scaled flow as the main side, but with no condensation term.
            APDe = (0.0000015 * (mfm3 * 0.8644) ^ 2 + 0.0072741 * (mfm3 * 0.8644) + -12.1299333) + 15

        Else 'Free-cooling (T1C <= 21.1)
            'Empirical coil effectiveness - (Poly grade 4)
            SEffec = 0.000000098 * (Math.Min(mfm1, mfm3) * 0.8644) ^ 2 - 0.002020435 * (Math.Min(mfm1, mfm3) * 0.8644) + 58.168226029 + (0.0283 * T1C + -0.04811) + -0.8

            'Empirical condensation formula at 0, -5, -10, -20, -30 & -40°C db
            Cond0 = (0.000001 * RH3 ^ 2 - 0.0000562 * RH3 + 0.000575) * mfm3 * 0.8644 + (0.000103 * RH3 ^ 2 + 0.012346 * RH3 ^ 1 - 0.291309)
            ' Anchors are written without the minus sign, so Cond5 is the -5 curve. In this branch
            ' Cond40 is overwritten with the -40 curve, built from RH3 and mfm3.
            Cond5 = (0.00000098 * RH3 ^ 2 - 0.0000291100 * RH3 + 0.00007413) * mfm3 * 0.8644 + (-0.000302 * RH3 ^ 2 + 0.058412 * RH3 ^ 1 - 0.896899)
            Cond10 = (0.00000084 * RH3 ^ 2 + 0.0000007 * RH3 - 0.0003944) * mfm3 * 0.8644 + (-0.0003276 * RH3 ^ 2 + 0.0604617 * RH3 ^ 1 - 0.689928)
            Cond20 = (0.0000005 * RH3 ^ 2 + 0.00005812 * RH3 - 0.0010994) * mfm3 * 0.8644 + (-0.0003337 * RH3 ^ 2 + 0.0586769 * RH3 ^ 1 + -0.2257283)
            Cond30 = (0.00013 * RH3 ^ 1 - 0.00192 + 0) * mfm3 * 0.8644 + (-0.000362 * RH3 ^ 2 + 0.057859 * RH3 ^ 1 + -0.028159)
            Cond40 = (0.000136 * RH3 ^ 1 - 0.001417 + 0) * mfm3 * 0.8644 + (-0.000289 * RH3 ^ 2 + 0.051625 * RH3 ^ 1 + -0.110538)

            ' Condensation - interpolate vs T1C anchored at 0,-5,...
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
                    ' Example: T1C = -2 gives x = 0.4, so Cond = 0.4·Cond5 + 0.6·Cond0.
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
                    ' The anchors are now 10 degrees apart, so the divisor changes to 10. Example:
                    ' T1C = -15 gives x = 0.5, an even blend of Cond20 and Cond10.
                    x = (-10 - T1C) / 10
                    Cond = Cond20 * x + Cond10 * (1 - x)
                End If
            ElseIf T1C >= -30 Then
                ' Below -20 there is no RH3 threshold, so the curves apply at any humidity.
                x = (-20 - T1C) / 10
                Cond = Cond30 * x + Cond20 * (1 - x)
            Else
                ' Below -40 x exceeds 1 and the formula extrapolates past the -40 curve.
                x = (-30 - T1C) / 10
                Cond = Cond40 * x + Cond30 * (1 - x)
            End If

            'APD
            APDs = Math.Max(0.0000015 * (mfm1 * 0.8644) ^ 2 + 0.0072741 * (mfm1 * 0.8644) + -12.1299333, 24) + 22.5
            APDe = Math.Max(0.0000015 * (mfm3 * 0.8644) ^ 2 + 0.0072741 * (mfm3 * 0.8644) + -12.1299333, 24) + 22.5
        End If

        ' Frost temperature
        If RH3 <= 10 Then
            ' Frost temperature is a straight line in T3C whose slope and offset are chosen by the
            ' RH3 band. Example: RH3 = 35 and T3C = 20 give -0.7853·20 - 15.831 ≈ -31.54.
            TFrost = -0.4941176 * T3C - 16.3823529
        ElseIf RH3 <= 20 Then
            TFrost = -0.586765 * T3C - 15.985294
        ElseIf RH3 <= 30 Then
            TFrost = -0.72 * T3C - 14.94
        ElseIf RH3 <= 40 Then
            TFrost = -0.7853 * T3C - 15.831
        ElseIf RH3 <= 50 Then
            TFrost = -0.8662 * T3C - 15.574
        ElseIf RH3 <= 60 Then
            TFrost = -0.9809 * T3C - 14.618
        ElseIf RH3 <= 70 Then
            TFrost = -1.0779 * T3C - 14.059
        ElseIf RH3 <= 80 Then
            TFrost = -1.1294 * T3C - 14.588
        ElseIf RH3 <= 90 Then
            TFrost = -1.2103 * T3C - 14.206
        Else
            TFrost = -1.2529 * T3C + -14.684
        End If

        'Z Factor
        Z = (SP1 - APDs - SP3) / 250

        ' OACF & Empirical EATR
        If Z < -3 Then
            ' Example: Z = -4 gives OACF = 0.9289 and EATR = -1.6 + 6 - 3.2 = 1.2.
            OACF = 0.0086 * Z + 0.9633
            EATR = -0.1 * Z ^ 2 - 1.5 * Z - 3.2
        ElseIf Z > 3 Then
            OACF = 0.0122 * Z + 1.0342
            EATR = 0
        Else
            ' Between -3 and 3 inclusive, both values are held at their neutral settings.
            OACF = 1
            EATR = 0
        End If
        ' ***********************************************************************************************
        ' *  Function: To calculate the air flows into the plate and leaving the plate according to the 
        ' *            condensate mass flow.
        ' ***********************************************************************************************

        ' Ensure non-negative condensation (kg/h) and convert to kg/s later
        If Cond < 0 Then Cond = 0
        'Cond electrical power
        HeatCond = 2468 * Cond / 4

        'Humidity ratios [kg/kg]
        If T1C > 21.1 Then
            'Humidity Ratios [kg/kg]
            W4 = W3
            ' In cooling mode the moisture is removed from the supply stream. Example: mf1 = 1 and
            ' Cond = 9 lower W2 by 9 / 1800 = 0.005.
            W2 = W1 - Cond / (mf1 * 3600 / 2)

            'Feq
            DeltaTCond = HeatCond / (mf1 * 3600 / 2 * 1.006)

            ' The effectiveness is applied to the smaller of the two half hourly flows, relative
            ' to the supply flow. Example: SEffec = 60, mf1 = mf3 = 1, T1C = 30 and T3C = 20 give
            ' T2C = 30 + 0.6·(-10) = 24.
            T2C = SEffec / 100 * IIf((mf1 * 3600 / 2 < mf3 * 3600 / 2), (mf1 * 3600 / 2), (mf3 * 3600 / 2)) / (mf1 * 3600 / 2) * (T3C - T1C) + T1C

            ' Energy balance across the core: with equal flows, the 6-degree drop on supply raises
            ' the exhaust from 20 to 26 in the example.
            T4C = T3C - (mf1 * 3600 / 2) * (T2C - T1C) / (mf3 * 3600 / 2)

            'FEQ
            T2C = T2C + DeltaTCond * (100 - SEffec) / 100
            ' In cooling mode the supply outlet gets the (100 - SEffec) share of the condensation
            ' temperature rise and the exhaust gets the SEffec share. The free-cooling branch
            ' below reverses this split.
            T4C = T4C + DeltaTCond * SEffec / 100

            ' Either outlet that ends above both inlet temperatures is reset to T1C.
            If (T2C > Math.Max(T1C, T3C)) Then
                T2C = T1C
            End If
            If (T4C > Math.Max(T1C, T3C)) Then
                T4C = T1C
            End If

            ' Effectiveness is recomputed from the final T2C, so the reported value includes the
            ' condensation heat and the clamps above.
            SEffec = (mf1 * 3600 / 2) / IIf((mf1 * 3600 / 2 < mf3 * 3600 / 2), (mf1 * 3600 / 2), (mf3 * 3600 / 2)) * (T2C - T1C) / (T3C - T1C) * 100

        Else ' T1C <= 21.1
            ' In free-cooling mode the supply humidity ratio is unchanged, and the condensate is
            ' taken from the exhaust stream instead.
            W2 = W1

            ' Condensation
            W4 = W3 - Cond / (mf3 * 3600 / 2)

            'Feq
            DeltaTCond = HeatCond / (mf3 * 3600 / 2 * 1.006)

            T2C = SEffec / 100 * IIf((mf1 * 3600 / 2 < mf3 * 3600 / 2), (mf1 * 3600 / 2), (mf3 * 3600 / 2)) / (mf1 * 3600 / 2) * (T3C - T1C) + T1C

            ' Outlet Temperature [°C]
            T4C = T3C - (mf1 * 3600 / 2) * (T2C - T1C) / (mf3 * 3600 / 2)

            'Feq
            T2C = T2C + DeltaTCond * SEffec / 100
            T4C = T4C + DeltaTCond * (100 - SEffec) / 100

            SEffec = (mf1 * 3600 / 2) / IIf((mf1 * 3600 / 2 < mf3 * 3600 / 2), (mf1 * 3600 / 2), (mf3 * 3600 / 2)) * (T2C - T1C) / (T3C - T1C) * 100

        End If
        ' Convert condensation to kg/s
        Cond = Cond / 3600
        ' ***********************************************************************************************
        ' *  Calculation of humid air parameters
        ' ***********************************************************************************************

        T2K = T2C + 273.15
        ' Ps receives Kelvin, while f receives both the Celsius and Kelvin temperatures plus
        ' pressure P.
        Ps2 = Ps(T2K)
        g2 = f(T2C, P, T2K, Ps2)
        ' RelativeHumidity works on a 0–1 scale, which is consistent with the *100 here and with
        ' the 1 passed to WfromRH below.
        RH2 = RelativeHumidity(W2, g2, Ps2, P) * 100
        If RH2 > 100 Then
            ' A supersaturated result resets W2 to the saturated ratio and RH2 to 100. Cond is not
            ' adjusted for the moisture removed this way.
            W2 = WfromRH(1, g2, Ps2, P)
            RH2 = 100
        End If
        T4K = T4C + 273.15
        Ps4 = Ps(T4K)
        g4 = f(T4C, P, T4K, Ps4)
        RH4 = RelativeHumidity(W4, g4, Ps4, P) * 100
        If RH4 > 100 Then
            W4 = WfromRH(1, g4, Ps4, P)
            RH4 = 100
        End If

    End Sub

    ''' <summary>
    ''' Reads spacing, sides, splitheight, modulaire and section, and writes either Weight or Err
    ''' and ErrMsg. It is the only IPE6 variant that accepts sides from 480 up to 600.
    ''' </summary>
    Public Sub IPE6_new_weight_v2()
        ' IPE6 weight: material, angles, side sheets and hardware (v2 formula).

        If modulaire = 4 Then
            sides /= 2
            sidee /= 2
        End If
        'Param Section per Meter
        Const vbWeightDensity As Double = 0.053
        'Sides of Hump
        Const vbSideHump As Double = 2

        ' Convert to inches
        Dim vbSideSpacing As Double = spacing / 25.4
        ' Converted to inches after any halving, so each module is sized on half the side when
        ' modulaire is 4.
        Dim vbSideSplitCore As Double = sides / 25.4

        Math.Pow(modulaire, 0.5)
        Dim vbheight5 As Double

        ' Uses splitheight, not height, for every height-dependent term.
        vbheight5 = splitheight / 25.4

        Dim NbrLim, NbrAngles, HgtCuttedHump As Double
        ' Bands test the possibly halved sides in millimetres. Example: modulaire = 4 with sides =
        ' 2000 is checked as 1000 and falls in the 1000 band.
        If sides >= 1250 Then
            Err = True
            ErrMsg = "No Single core IPE6 that big"
            ' sides and sidee are restored before the early return. Without this, the halving
            ' would leak to later calls and to the caller.
            If modulaire = 4 Then sides *= 2 : sidee *= 2
            Return
        ElseIf sides >= 1200 Then
            NbrLim = 31.449 'Getting value for number of angle
            NbrAngles = 44.684 'Getting value for number of angle
            HgtCuttedHump = 60.0
        ElseIf sides >= 1000 Then
            NbrLim = 21.673 'Getting value for number of angle
            NbrAngles = 31.6 'Getting value for number of angle
            If modulaire = 4 Then NbrAngles = 31.666
            HgtCuttedHump = 66
        ElseIf sides >= 850 Then
            NbrLim = 15.531 'Getting value for number of angle
            NbrAngles = 23.25 'Getting value for number of angle
            If modulaire = 4 Then NbrAngles = 23.315
            HgtCuttedHump = 72
        ElseIf sides >= 700 Then
            NbrLim = 10.41 'Getting value for number of angle
            NbrAngles = 16.158 'Getting value for number of angle
            If modulaire = 4 Then NbrAngles = 16.223
            HgtCuttedHump = 78
        ElseIf sides >= 600 Then
            NbrLim = 7.563 'Getting value for number of angle
            NbrAngles = 12.127 'Getting value for number of angle
            HgtCuttedHump = 84
        ElseIf sides >= 480 Then
            NbrLim = 4.892898816333334 'Getting value for number of angle
            NbrAngles = 7.845588251444445 'Getting value for number of angle
            HgtCuttedHump = 90
        Else
            Err = True
            ErrMsg = "No Single core IPE6 that small"
            If modulaire = 4 Then sides *= 2 : sidee *= 2
            Return
        End If

        ' Material
        Dim vbSpacing As Double = 0.0030109 * Math.Exp(-6.5845 * vbSideSpacing)
        Dim vbLenght As Double = System.Math.Pow((vbSideSplitCore - 1.56), 2)
        Dim vbMaterialWeight As Double = vbSpacing * vbLenght * (vbheight5 - 1.75) * modulaire

        'Nbr of Angles Linked to Hump
        Dim NbrOfAngle As Double
        ' Whole multiples of the cut-hump height each add NbrLim. Example: vbheight5 = 100 in the
        ' 78 band gives Floor(1.28) = 1, so NbrLim·modulaire.
        NbrOfAngle = Math.Floor(vbheight5 / HgtCuttedHump) * NbrLim * modulaire
        Dim vbAngleHump As Double
        vbAngleHump = NbrAngles * vbSideHump * modulaire

        Dim vbSheetWeigth As Double
        vbSheetWeigth = (vbheight5 - 1.75) * vbWeightDensity * 4 * modulaire
        Dim nbSuspentions As Double
        ' Example: vbheight5 = 100 gives Floor(6.45)·0.8 = 4.8 intermediate suspensions and
        ' Floor(1.18) = 1 at the top.
        nbSuspentions = Math.Floor(vbheight5 / 15.5) * 0.8
        Dim nbSuspentionsTop As Double
        nbSuspentionsTop = Math.Floor(vbheight5 / 85.0) * 1.0

        Dim nbBands As Double
        Dim poidsSups As Double

        ' Band coefficients switch when modulaire is 4, and they apply to the already halved
        ' sides.
        Dim bandSlope As Double = If(modulaire = 4, 0.000718, 0.001225)
        Dim bandOffset As Double = If(modulaire = 4, 0.39, -0.041)
        Dim supSlope As Double = 0.0594
        Dim supOffset As Double = 1.44

        ' Handling weight per module
        nbBands = bandSlope * sides + bandOffset
        poidsSups = modulaire * (supSlope * vbheight5 + supOffset)

        'Hardware per module: suspentions, rails and bands
        Dim Weightfinal As Double = poidsSups * nbBands + nbSuspentions + nbSuspentionsTop
        '-----------------------------------------------

        'Total Weight of Module or Unit
        Weight = vbMaterialWeight + vbAngleHump + NbrOfAngle + vbSheetWeigth + Weightfinal

        ' Everything above is summed first, then divided by 2.205 and multiplied by section.
        Weight = Weight / 2.205 * section

        'restore globals
        If modulaire = 4 Then
            sides *= 2
            sidee *= 2
        End If

    End Sub

    ''' <summary>
    ''' Unlike the other two variants, this one uses height rather than splitheight, accepts sides
    ''' only from 600 up to 1250, has no section factor, and divides by 2.2 at the end.
    ''' </summary>
    Public Sub IPE6_old_weight()

        If modulaire = 4 Then
            sides /= 2
            sidee /= 2
        End If
        'Param Section per Meter
        Const vbWeightDensity As Double = 22.05 'lbs
        'Sides of Hump
        Const vbSideHump As Double = 2
        'Constant for Powder coating and hole making for Aluminium core so far constant
        Const FactorPoudre As Double = 23.62
        'Aluminium Core Machining and Coating
        Const vbMachiningPoudre As Double = 0.0984 : Dim vbMachiningAL As Double = 7.7
        Const vbSheetDensity As Double = 0.078
        Const vbPoudreSection As Double = 0.00253

        Dim vbSideSpacing As Double = spacing / 25.4
        Dim vbSideSplitCore As Double = sides / 25.4
        Math.Pow(modulaire, 0.5)
        Dim vbheight5 As Double = height / 25.4

        ' The upper limit is checked before the band lookup, and the restore keeps sides and sidee
        ' unchanged for the caller.
        If sides >= 1250 Then
            Err = True
            ErrMsg = "No Single core IPE6 that big"
            If modulaire = 4 Then sides *= 2 : sidee *= 2
            Return
        End If

        'Hump per module
        Dim vbNbrHump As Double, VbCutheight5 As Double
        If sides >= 1200 Then
            vbNbrHump = 34.8
            VbCutheight5 = 26.4
        ElseIf sides >= 1000 Then
            vbNbrHump = 29D
            VbCutheight5 = 22D
        ElseIf sides >= 850 Then
            vbNbrHump = 17.7
            VbCutheight5 = 16D
        ElseIf sides >= 700 Then
            vbNbrHump = 12.5
            VbCutheight5 = 11D
        ElseIf sides >= 600 Then
            vbNbrHump = 7.2
            VbCutheight5 = 6.2
        Else
            Err = True
            ErrMsg = "No Single core IPE6 that small"
            If modulaire = 4 Then sides *= 2 : sidee *= 2
            Return
        End If

        'Number of Humps and Sides sheet welded for the unit length
        Dim vbFinalMaterialWeight As Double = vbheight5 / FactorPoudre * vbMachiningAL * vbMachiningPoudre / vbSideSpacing * vbSideSplitCore / vbWeightDensity * modulaire * 2.205
        Dim vbFinalhumpWeight As Double = vbNbrHump * modulaire
        Dim vbFinalSideHumpWeight As Double = vbSideHump * VbCutheight5 * modulaire
        Dim vbFinalSheettWeight As Double = (vbheight5 - 2) * vbSheetDensity * 4 * modulaire
        ' Scales linearly with height: each of the four sides contributes
        ' vbheight5·2.54·3.04·vbPoudreSection.
        Dim vbFinalPoudreWeight As Double = vbheight5 * 2.54 * 3.04 * vbPoudreSection * 4 * modulaire

        Weight = vbFinalMaterialWeight + vbFinalhumpWeight + vbFinalSideHumpWeight + vbFinalSheettWeight + vbFinalPoudreWeight
        ' The sum is divided here with no section multiplier.
        Weight /= 2.2

        If modulaire = 4 Then
            sides *= 2
            sidee *= 2
        End If
    End Sub

    ''' <summary>
    ''' Reads spacing, sides, splitheight, modulaire and section, and writes Weight or Err and
    ''' ErrMsg. It accepts sides from 600 up to 1250.
    ''' </summary>
    Public Sub IPE6_new_weight()

        If modulaire = 4 Then
            sides /= 2
            sidee /= 2
        End If
        'Param Section per Meter
        Const vbWeightDensity As Double = 0.053

        Dim vbSideSpacing, vbSideSplitCore As Double
        vbSideSpacing = spacing / 25.4
        vbSideSplitCore = sides / 25.4
        ' Per-module modifications
        vbSideSplitCore *= Math.Pow(modulaire, 0.5)
        Dim vbheight5 As Double
        vbheight5 = splitheight / 25.4

        If sides >= 1250 Then
            Err = True
            ErrMsg = "No Single core IPE6 that big"
            If modulaire = 4 Then sides *= 2 : sidee *= 2
            Return
        End If


        'Param Section per Meter
        Dim vbWeightSection As Double, vbNbrLim As Double, vbSideHump As Double, vbNbrAngles As Double
        'Getting values according to height
        If sides >= 1200 Then
            vbWeightSection = 44.684 'Getting the Value for Weight Density according to height
            vbNbrLim = 31.449 'Getting value for number of angle
            vbSideHump = 2.9
            vbNbrAngles = 60
        ElseIf sides >= 1000 Then
            vbWeightSection = 31.6 'Getting the Value for Weight Density according to height
            vbNbrLim = 21.673 'Getting value for number of angle
            vbSideHump = 1.87
            vbNbrAngles = 66
            If modulaire = 4 Then
                vbWeightSection = 31.666
                vbSideHump = 1.35
            End If
        ElseIf sides >= 850 Then
            vbWeightSection = 23.25 'Getting the Value for Weight Density according to height
            vbNbrLim = 15.531 'Getting value for number of angle
            vbSideHump = 1.35
            vbNbrAngles = 72
            If modulaire = 4 Then
                vbWeightSection = 23.315
                vbSideHump = 1.03
            End If
        ElseIf sides >= 700 Then
            vbWeightSection = 16.158 'Getting the Value for Weight Density according to height
            vbNbrLim = 10.41 'Getting value for number of angle
            vbSideHump = 1.1
            vbNbrAngles = 78
            If modulaire = 4 Then vbWeightSection = 16.223
            If modulaire = 4 Then vbSideHump = 0.65
        ElseIf sides >= 600 Then
            vbWeightSection = 12.127 'Getting the Value for Weight Density according to height
            vbNbrLim = 7.563 'Getting value for number of angle
            vbSideHump = 0.77
            vbNbrAngles = 84D
        Else
            Err = True
            ErrMsg = "No Single core IPE6 that small"
            If modulaire = 4 Then sides *= 2 : sidee *= 2
            Return
        End If
        Dim vbFinalhumpWeight As Double = vbSideHump * (vbheight5 - 1.75) * modulaire
        ' Example: vbheight5 = 150 in the 72 band gives Floor(2.08) = 2, so 2·15.531·modulaire.
        Dim vbFinalAngleWeight As Double = Math.Floor(vbheight5 / vbNbrAngles) * vbNbrLim * modulaire

        ' Independent of height: twice the band's section value per module.
        Dim vbFinalSheettWeight As Double = vbWeightSection * 2 * modulaire
        Dim vbFinalSplitbarWeight As Double = (vbheight5 - 1.75) * vbWeightDensity * 4 * modulaire
        Dim vbFinalUpperSideWeight As Double = 0.0
        ' Any modulaire other than 1 takes the larger formula. Example: vbheight5 = 100 gives
        ' 17.73 for one module and 38.75 otherwise.
        If modulaire = 1 Then
            vbFinalUpperSideWeight = 0.142 * vbheight5 + 3.53
        Else
            vbFinalUpperSideWeight = 0.2923 * vbheight5 + 9.52
        End If

        Weight = vbFinalhumpWeight + vbFinalSheettWeight + vbFinalAngleWeight + vbFinalSplitbarWeight + vbFinalUpperSideWeight
        ' Same final scaling as the v2 routine: the sum is divided by 2.205 and multiplied by
        ' section.
        Weight = Weight / 2.205 * section

        If modulaire = 4 Then
            sides *= 2
            sidee *= 2
        End If
    End Sub

#End Region
End Class
