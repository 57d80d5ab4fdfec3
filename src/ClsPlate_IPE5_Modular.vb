' Computes, for one plate unit, the supply and exhaust pressure drops, sensible and latent
' effectivenesses, leaving air states, OACF, EATR and a frost flag, and writes them into class
' fields. An outer loop alternates two steps: port pressure differences set the plate deflection,
' which narrows the flute heights, and two inner fixed-point loops then find the flute velocities
' and pressure drops for each stream. Port pressures are recomputed from those drops, and the
' outer loop repeats until both drops move by less than 1 between passes. The last pass's NTU
' values go through curve fits, are blended by outdoor temperature, and are converted to
' effectivenesses with NTU_INV and NTU. Option Compare Text makes the string tests on methode_ref
' and limite_AHRI case-insensitive.
Option Compare Text
Option Strict Off
Option Explicit On

Partial Public Class ClsPlate

#Region "Results and output parameters"
#End Region

    ''' <summary>
    ''' Reads sides, spacing, scfms, scfme, section, splitheight, SP1, SP3, T1C, T3C, W1, W3, E1,
    ''' E3, rho1, rho3, P and RH3 from the class, so all of them must be set before the call. It
    ''' fills T2C, T4C, W2, W4, E2, E4, APDs, APDe, OACF, EATR and TFrost, and can set FlagFrost.
    ''' </summary>
    Public Sub IPE5_for_single_modular()

        ' Rounding to one decimal lets the exact Select Case matches on ncht further down succeed
        ' when sides carries float noise, for example 431.80000001 becomes 431.8.
        sides = Math.Round(sides, 1)
        sidee = Math.Round(sidee, 1)
        ' spacing is compared for exact equality, so any other value, including 0, falls to the
        ' widest gap. spacings and spacinge always end up equal.
        If spacing = 2.54 Then
            spacings = 0.0027178
            spacinge = 0.0027178
        ElseIf spacing = 3.556 Then
            spacings = 0.003429
            spacinge = 0.003429
        Else
            spacings = 0.004064
            spacinge = 0.004064
        End If

        ' The outer loop sets modulaire again using a 637.54 threshold, so for sides between 635
        ' and 637.54 this 4 becomes 1 before it is used.
        If sides > 635 Then
            modulaire = 4
        Else
            modulaire = 1
        End If

        ' P2 and P4 start at zero, so on the first pass the differences come only from P1 and P3.
        ' Example: P1 = 100 and P3 = -50 give dP1 = 0, dP2 = 50, dP3 = 100, dP4 = 150, dPMoy = 75
        ' and dPMax = 150.
        P1 = SP1 * 248.84 / 250
        P3 = SP3 * 248.84 / 250
        P3prem = 0
        P2 = 0
        P4 = 0
        dP1 = P2 - P4
        dP2 = P2 - P3
        dP3 = P1 - P4
        dP4 = P1 - P3
        dPMoy = (dP1 + dP2 + dP3 + dP4) / 4
        dPMax = Math.Max(Math.Max(Math.Abs(dP1), Math.Abs(dP2)), Math.Max(Math.Abs(dP3), Math.Abs(dP4)))

        ' 251 * 2.54 = 637.54. At or above it, each module carries half of the flow. That half is
        ' doubled back where modulaire = 4 when the mass flows are formed.
        If sides < 251 * 2.54 Then
            DebitMoys = scfms * 0.0004719474 / section
            DebitMoye = scfme * 0.0004719474 / section
        Else
            DebitMoys = scfms / 2 * 0.0004719474 / section
            DebitMoye = scfme / 2 * 0.0004719474 / section
        End If

        ' htrefdp is the x value of the four linear fits below. Which fit is used depends on
        ' whether spacings is one of the two smaller gaps (<= 0.003429) or the widest one.
        htrefdp = spacings

        ' With dps and dpe at zero, the first convergence test compares against zero, so a second
        ' pass always runs unless both first-pass drops are below 1.
        Dim drapeau As Boolean = False
        dps = 0
        dpe = 0

        Dim anciendps As Double
        Dim anciendpe As Double
        Dim coef As Double

        ' There is no cap on the number of passes. The loop ends only when both dps and dpe change
        ' by less than 1 from the previous pass.
        Do Until drapeau = True

            anciendps = dps
            anciendpe = dpe

            ' Worked case at spacings = 0.0027178: A5s ≈ 1.300, A1s ≈ 0.500, A3s ≈ 1.000 and A2s =
            ' -0.05.
            If spacings <= 0.003429 Then
                coef = 506.18672665916716
                b = -0.0757142857
            Else
                coef = -409.448818897638
                b = 3.064
            End If
            Dim A5s As Double = coef * htrefdp + b

            If spacings <= 0.003429 Then
                coef = 182.7896512935882
                b = 0.0032142857
            Else
                coef = -204.724409448819
                b = 1.332
            End If
            Dim A1s As Double = coef * htrefdp + b

            If spacings <= 0.003429 Then
                coef = 590.5511811023617
                b = -0.605
            Else
                coef = -31.496062992126028
                b = 1.528
            End If
            Dim A3s As Double = coef * htrefdp + b

            If spacings <= 0.003429 Then
                coef = 0
                b = -0.05
            Else
                coef = 78.740157480315
                b = -0.32
            End If
            Dim A2s As Double = coef * htrefdp + b

            ' Each deflection rises toward its coefficient as |dPMoy| grows, following 1 - exp(-k
            ' * dPMoy / 249.088908333), and is divided by 1000.
            Dim hmins = A1s * (1 - Math.Exp(-A5s * dPMoy / 249.088908333)) / 1000
            Dim hmaxs = A2s * (1 - Math.Exp(-A3s * dPMoy / 249.088908333)) / 1000

            Dim hmaxe As Double
            Dim hmine As Double
            ' The sign of dPMoy decides which exhaust deflection takes the A1s/A5s curve. The Abs
            ' in the else branch keeps the exponent argument positive when dPMoy is negative.
            If dPMoy > 0 Then
                hmaxe = A1s * (1 - Math.Exp(-A5s * dPMoy / 249.088908333)) / 1000
                hmine = A2s * (1 - Math.Exp(-A3s * dPMoy / 249.088908333)) / 1000
            Else
                hmine = A1s * (1 - Math.Exp(-A5s * Math.Abs(dPMoy / 249.088908333))) / 1000
                hmaxe = A2s * (1 - Math.Exp(-A3s * Math.Abs(dPMoy / 249.088908333))) / 1000
            End If

            ' These geometry values are assigned again on every outer pass. Only hmine and hmaxe
            ' change from pass to pass.
            extrusion_cote1 = 0.023368
            extrusion_cote2 = 0.019812
            couvercle_H = 0.875 * 0.0254
            couvercle_nb = 2
            galette_Hmax = 14 * 0.0254
            entrecouvercle_e = 0.125 * 0.0254
            espaceur_hts = spacings
            espaceur_hte = spacinge
            papier_e = 0.008 * 0.0254
            flute_largeurcentrecentre = 0.31 * 0.0254
            espaceur_e = 0.01 * 0.0254

            ' Above 637.54, the modular layout uses half the side as the plate width.
            If sides < 251 * 2.54 Then
                ncht = sides
                modulaire = 1
            Else
                ncht = sides / 2
                modulaire = 4
            End If

            nhht = splitheight / 1000

            ' Only these exact values are replaced by fixed widths. Any other ncht passes through
            ' unchanged. Example: sides = 1016 gives ncht = 508, which becomes about 0.4999985.
            Select Case ncht
                Case 431.8
                    ncht = 0.4249987182
                Case 482.6
                    ncht = 0.490998519144
                Case 508
                    ncht = 19.68498 * 0.0254
                Case 609.6
                    ncht = 0.5999981904
                Case 635
                    ncht = 0.637998075792
            End Select

            ' Example: nhht = 1.0 gives h_nette = 1 - 2 * 0.022225 = 0.95555. Dividing by 0.358775
            ' gives 2.66, rounded up to 3 packs with 2 separators, so h_nette becomes 0.9492.
            face_brute_A = ncht * nhht
            c_galette = ncht - 2 * extrusion_cote2
            c_entre = c_galette - 2 * extrusion_cote1
            h_nette = nhht - couvercle_H * couvercle_nb
            galette_nb = Math.Ceiling(h_nette / (galette_Hmax + entrecouvercle_e))
            entrecouvercle_nb = galette_nb - 1
            h_nette = h_nette - entrecouvercle_nb * entrecouvercle_e
            espaceur_moyen_ht = (espaceur_hts + espaceur_hte) / 2
            ' espaceur_nb is not rounded. Example: 0.9492 / 0.0027178 / 2 ≈ 174.6 plates.
            espaceur_nb = h_nette / espaceur_moyen_ht / 2
            c_galetteint = c_galette - 2 * papier_e
            flute_etabli_nbx = c_galetteint / flute_largeurcentrecentre
            flute_entre_nbx = c_entre / flute_largeurcentrecentre
            flute_etabli_nb = flute_etabli_nbx * espaceur_nb
            flute_entre_nb = flute_entre_nbx * espaceur_nb
            face_entre_A = c_entre * h_nette
            face_etabli_A = c_galetteint * h_nette
            flute_largeurint = flute_largeurcentrecentre - espaceur_e
            ' The supply height subtracts hmine and the exhaust height subtracts hmaxe. Both
            ' heights must stay positive, otherwise the flute areas below become zero or negative
            ' and the velocities divide by them.
            flute_hauteur_ints = espaceur_hts - espaceur_e - papier_e - hmine
            flute_hauteur_inte = espaceur_hte - espaceur_e - papier_e - hmaxe
            flute_As = flute_hauteur_ints * flute_largeurint
            flute_Ae = flute_hauteur_inte * flute_largeurint
            flute_longueur = c_galette
            ' Each media area is the square of the plate width, times the plate count, times 2.
            media_A_brute = c_galetteint ^ 2 * espaceur_nb * 2
            media_A_entre = c_entre ^ 2 * espaceur_nb * 2
            debit_flute_entres = DebitMoys / flute_entre_nb
            debit_flute_entree = DebitMoye / flute_entre_nb
            debit_flute_etablis = DebitMoys / flute_etabli_nb
            debit_flute_etablie = DebitMoye / flute_etabli_nb
            vitesse_face_brutes = DebitMoys / face_brute_A
            vitesse_face_brutee = DebitMoye / face_brute_A
            vitesse_face_entres = DebitMoys / face_entre_A
            vitesse_face_entree = DebitMoye / face_entre_A
            vitesse_face_etablis = DebitMoys / face_etabli_A
            vitesse_face_etablie = DebitMoye / face_etabli_A
            vitesse_flute_etablis = debit_flute_etablis / flute_As
            vitesse_flute_etablie = debit_flute_etablie / flute_Ae
            vitesse_flute_entres = debit_flute_entres / flute_As
            vitesse_flute_entree = debit_flute_entree / flute_Ae
            ' ums and ume average the velocities in the core region and the full region. They are
            ' the starting values of the fixed-point loops.
            Tmoy = (T1C + T3C) / 2
            ums = (vitesse_flute_entres + vitesse_flute_etablis) / 2
            ume = (vitesse_flute_entree + vitesse_flute_etablie) / 2
            ' Starting uerreur above the 0.001 tolerance makes each inner loop run at least once.
            ' nboucle counts its passes.
            uerreur = 0.002
            nboucle = 0

            us = ums

            ' Each pass recomputes heat transfer from us, picks a new us from the
            ' turbulent-to-laminar ratio, and stops when the relative change in us falls below
            ' 0.1%.
            Do While Math.Abs(uerreur) > 0.001
                nboucle = nboucle + 1
                uprec = us
                vair = 5.14E-10 * (Tmoy + 273) ^ 1.8118
                Asup = flute_hauteur_ints * flute_largeurint
                Psup = 2 * flute_hauteur_ints + 2 * flute_largeurint
                ' Dhs = 4A/P. Example with hmine = 0: height 0.0022606, width 0.00762, A =
                ' 1.7226e-5, P = 0.0197612, Dhs ≈ 0.003487.
                Dhs = 4 * Asup / Psup
                res = us * Dhs / vair
                fsup = 64 / res
                If Tmoy < 20 Then
                    n = 0.4
                Else
                    n = 0.3
                End If
                ' The exponent n is 0.4 below 20 °C and 0.3 otherwise.
                Nuturbs = 0.023 * res ^ 0.8 * 0.707 ^ n
                kair = (0.0794 * Tmoy + 24.016) / 1000
                hturbs = Nuturbs * kair / Dhs * 1.2
                ' L005s is the developing length 0.05 * res * Dhs. Its share of flute_longueur
                ' weights the inlet and developed coefficients in the averages below.
                L005s = 0.05 * res * Dhs
                Nulams = 2.9 + 5.34 * (1 - Math.Exp(-(flute_largeurint / flute_hauteur_ints) / 6.9))
                hlams = Nulams * kair / Dhs * 1.02
                hlaminlets = hlams * 1.42
                hinlets = Math.Max(hlaminlets, hturbs)
                hlam_moys = hlaminlets * L005s / flute_longueur + hlams * (flute_longueur - L005s) / flute_longueur
                hlam_moy2s = (hlaminlets + hlams) / 2
                ' When the turbulent coefficient reaches the laminar inlet value, the full
                ' turbulent value is used over the whole length with no inlet weighting.
                If hturbs < hlaminlets Then
                    hturb_moyens = hlaminlets * L005s / flute_longueur + hturbs * (flute_longueur - L005s) / flute_longueur
                Else
                    hturb_moyens = hturbs
                End If
                If hturbs < hlams Then
                    hfinal_senss = hlam_moys
                Else
                    hfinal_senss = hturb_moyens
                End If
                hfinal_lats = hlam_moys
                Surfacemin = (media_A_brute + media_A_entre) / 2
                ' ratios above 1 take the full-region velocity and area, below 0.5 take the means,
                ' and values in between are interpolated linearly. Example: full 2, core 1, ratios
                ' 0.75 give us = 1.5 + 0.5 * 0.5 = 1.75.
                ratios = hturb_moyens / hlam_moys
                pente = (media_A_brute - media_A_entre) / 2
                pente_us = (vitesse_flute_etablis - vitesse_flute_entres) / 2
                If ratios > 1 Then
                    us = vitesse_flute_etablis
                    Surfacefinales = media_A_brute
                ElseIf ratios < 0.5 Then
                    us = ums
                    Surfacefinales = Surfacemin
                Else
                    us = ums + ((pente_us) * ((ratios - 0.5) / 0.5))
                    Surfacefinales = Surfacemin + ((pente) * ((ratios - 0.5) / 0.5))
                End If
                uerreur = (us - uprec) / uprec
                C1s = 1 * us / vitesse_face_entres
                ' The drop is a friction term plus an entry term whose coefficient C1s is the
                ' flute velocity over the core face velocity.
                dps = rho1 * fsup * flute_longueur * us ^ 2 / 2 / Dhs + C1s * rho1 * us ^ 2 / 2
                media_A_echanges = Surfacefinales
                ecoulement_ms = DebitMoys * rho1
                ' The mass-flow doubling undoes the halving of DebitMoys done for large sides. The
                ' area is taken four times and the drop is doubled.
                If modulaire = 4 Then
                    dps = dps * 2
                    media_A_echanges = media_A_echanges * 4
                    ecoulement_ms = ecoulement_ms * 2
                End If
            Loop

            ' Resetting uerreur and nboucle is needed, because the supply loop leaves uerreur
            ' below the tolerance.
            uerreur = 0.002
            nboucle = 0
            ue = ume

            ' Same as the supply loop, but it uses the exhaust flute height, ume, rho3 and the
            ' exhaust velocities.
            Do While Math.Abs(uerreur) > 0.001
                nboucle = nboucle + 1
                uprec = ue
                vair = 5.14E-10 * (Tmoy + 273) ^ 1.8118
                Aexh = flute_hauteur_inte * flute_largeurint
                Pexh = 2 * flute_hauteur_inte + 2 * flute_largeurint
                Dhe = 4 * Aexh / Pexh
                ree = ue * Dhe / vair
                fexh = 64 / ree
                If Tmoy < 20 Then
                    n = 0.4
                Else
                    n = 0.3
                End If
                Nuturbe = 0.023 * ree ^ 0.8 * 0.707 ^ n
                kair = (0.0794 * Tmoy + 24.016) / 1000
                hturbe = Nuturbe * kair / Dhe * 1.2
                L005e = 0.05 * ree * Dhe
                Nulame = 2.9 + 5.34 * (1 - Math.Exp(-(flute_largeurint / flute_hauteur_inte) / 6.9))
                hlame = Nulame * kair / Dhe * 1.02
                hlaminlete = hlame * 1.42
                hinlete = Math.Max(hlaminlete, hturbe)
                hlam_moye = hlaminlete * L005e / flute_longueur + hlame * (flute_longueur - L005e) / flute_longueur
                hlam_moy2e = (hlaminlete + hlame) / 2
                If hturbe < hlaminlete Then
                    hturb_moyene = hlaminlete * L005e / flute_longueur + hturbe * (flute_longueur - L005e) / flute_longueur
                Else
                    hturb_moyene = hturbe
                End If
                If hturbe < hlame Then
                    hfinal_sense = hlam_moye
                Else
                    hfinal_sense = hturb_moyene
                End If
                hfinal_late = hlam_moye
                Surfacemin = (media_A_brute + media_A_entre) / 2
                ratioe = hturb_moyene / hlam_moye
                pente = (media_A_brute - media_A_entre) / 2
                pente_ue = (vitesse_flute_etablie - vitesse_flute_entree) / 2
                If ratioe > 1 Then
                    ue = vitesse_flute_etablie
                    Surfacefinalee = media_A_brute
                ElseIf ratioe < 0.5 Then
                    ue = ume
                    Surfacefinalee = Surfacemin
                Else
                    ue = ume + ((pente_ue) * ((ratioe - 0.5) / 0.5))
                    Surfacefinalee = Surfacemin + ((pente) * ((ratioe - 0.5) / 0.5))
                End If
                uerreur = (ue - uprec) / uprec
                C1e = 1 * ue / vitesse_face_entree
                dpe = rho3 * fexh * flute_longueur * ue ^ 2 / 2 / Dhe + C1e * rho3 * ue ^ 2 / 2
                media_A_echangee = Surfacefinalee
                ecoulement_me = DebitMoye * rho3
                If modulaire = 4 Then
                    dpe = dpe * 2
                    media_A_echangee = media_A_echangee * 4
                    ecoulement_me = ecoulement_me * 2
                End If
            Loop

            Dim ecart_dps As Double = dps - anciendps
            Dim ecart_dpe As Double = dpe - anciendpe

            ' Convergence requires both streams. If either drop moves by 1 or more, another
            ' deflection pass runs with the new dPMoy.
            If Math.Abs(ecart_dps) < 1 And Math.Abs(ecart_dpe) < 1 Then
                drapeau = True
            Else
                drapeau = False
            End If

            ' The two sides combine in series. Example: 40 and 60 give 1 / (1/40 + 1/60) = 24.
            Dim Req_sens As Double = 1 / (1 / hfinal_senss + 1 / hfinal_sense)
            Dim Req_lat As Double = 1 / (1 / hfinal_lats + 1 / hfinal_late)
            Dim Cp As Double = 1004
            ' Both NTU pairs use the smaller exchange area and Cp = 1004, with NTU = h * A / (m *
            ' Cp).
            A = Math.Min(media_A_echanges, media_A_echangee)
            Dim NTUs_sens As Double = Req_sens * A / ecoulement_ms / Cp
            Dim NTUe_sens As Double = Req_sens * A / ecoulement_me / Cp
            Dim NTUs_lat As Double = Req_lat * A / ecoulement_ms / Cp
            Dim NTUe_lat As Double = Req_lat * A / ecoulement_me / Cp

            Dim conv_lat As Double
            Dim U_lat As Double
            Dim Ueff_lat As Double

            Dim coefs(4, 1) As Double
            Dim Tmoy_refK, Tmoy_ref, Rmem, Wmoy_ref As Double
            Dim Pws_ref, Ws_ref, phi, NTUe_lat_h, NTUs_lat_h, NTUe_lat_c, NTUs_lat_c As Double
            Dim T_ref As Double
            Dim W_ref As Double
            Dim methode_ref As String

            ' Tmoy_ref and Wmoy_ref average the outdoor state with these reference values, because
            ' methode_ref is set to "standard_AHRI" just below.
            If T1C > T3C Then
                ' The reference state depends only on which stream is warmer, T1C or T3C.
                T_ref = 24
                W_ref = 0.0093317
            Else
                T_ref = 21.1
                W_ref = 0.0075017
            End If

            methode_ref = "standard_AHRI"

            If methode_ref = "vrai" Then
                Tmoy_ref = (T1C + T3C) / 2
                Wmoy_ref = (W1 + W3) / 2
            Else
                If methode_ref = "standard_AHRI" Then
                    Tmoy_ref = (T1C + T_ref) / 2
                    Wmoy_ref = (W1 + W_ref) / 2
                End If
            End If

            ' Ps is called with the temperature in kelvin.
            Tmoy_refK = Tmoy_ref + 273.15
            Pws_ref = Ps(Tmoy_refK)
            ' 0.621945 times Pws_ref / (P - Pws_ref) is the saturation humidity ratio at Tmoy_ref, so
            ' phi is Wmoy_ref relative to saturation. This requires P > Pws_ref.
            Ws_ref = 0.621945 * Pws_ref / (P - Pws_ref)
            phi = Wmoy_ref / Ws_ref

            Dim phi_min As Double = 0.348
            Dim phi_lim As Double = 0.4914
            Dim phi_max As Double = 0.6517
            Dim limite_AHRI As String = "ne_depasse_pas_AHRI_std"
            If limite_AHRI = "plus_que_AHRI_std" Then phi_lim = phi_max

            ' Below 0.348, phi is left as it is. At or above 0.348 it is capped at 0.4914 when T1C
            ' > 20, otherwise at 0.6517.
            If phi >= phi_min Then
                If phi > phi_lim And T1C > 20 Then
                    phi = phi_lim
                Else
                    If phi > phi_max Then phi = phi_max
                End If
            End If

            coefs(1, 1) = -4452.9
            coefs(2, 1) = 9102
            coefs(3, 1) = -6299.6
            coefs(4, 1) = 1472.3

            ' Rmem is this cubic value. Example: phi = 0.4 gives 123.79 with these coefficients, and
            ' 38.82 with the second set below.
            Rmem = coefs(1, 1) * phi ^ 3 + coefs(2, 1) * phi ^ 2 + coefs(3, 1) * phi ^ 1 + coefs(4, 1)
            conv_lat = 0.00085502

            U_lat = Req_lat * conv_lat
            ' This equals Req_lat / (1 + Rmem * Req_lat * conv_lat), so each NTU*_lat_h and _c value
            ' is the air-side latent NTU divided by 1 + Rmem*h*k. Example: Req_lat = 15 and Rmem =
            ' 123.79 give h*k = 0.012825 and a factor of 1/2.588, about 0.386.
            Ueff_lat = 1 / (Rmem + 1 / U_lat) / conv_lat
            NTUs_lat_h = (NTUs_lat * Ueff_lat / Req_lat)
            NTUe_lat_h = (NTUe_lat * Ueff_lat / Req_lat)


            ' The second fit feeds NTUs_lat_c and NTUe_lat_c, which drive n_c_l_s and n_c_l_e.
            ' The first fit feeds n_h_l_s and n_h_l_e.
            coefs(1, 1) = -2206.3
            coefs(2, 1) = 4514.64
            coefs(3, 1) = -3129.55
            coefs(4, 1) = 709.5
            Rmem = coefs(1, 1) * phi ^ 3 + coefs(2, 1) * phi ^ 2 + coefs(3, 1) * phi ^ 1 + coefs(4, 1)
            conv_lat = 0.00085502

            U_lat = Req_lat * conv_lat
            Ueff_lat = 1 / (Rmem + 1 / U_lat) / conv_lat
            NTUs_lat_c = (NTUs_lat * Ueff_lat / Req_lat)
            NTUe_lat_c = (NTUe_lat * Ueff_lat / Req_lat)

            ' With K3lS = 0, n = 0.62 * (1 - exp(-0.47 * NTU)), which never exceeds 0.62. Example:
            ' NTU = 2 gives about 0.378.
            K1lS = 0.62
            K2lS = 0.47
            K3lS = 0

            n_c_l_s = K1lS * (1 - Math.Exp(-(NTUs_lat_c + K3lS) * K2lS))
            n_c_l_e = K1lS * (1 - Math.Exp(-(NTUe_lat_c + K3lS) * K2lS))

            ' Each stream picks its own set by its own NTU. At NTU = 2.25, the low set gives about
            ' 0.6839 and the high set about 0.6838, so the switch is nearly continuous.
            pivot = 2.25
            Dim k1s As Double
            Dim k2s As Double
            Dim k3s As Double
            If NTUs_sens > pivot Then
                k1s = 0.76
                k2s = 0.438
                k3s = 3
            Else
                k1s = 0.759
                k2s = 1.028
                k3s = 0

            End If

            n_c_s_s = k1s * (1 - Math.Exp(-(NTUs_sens + k3s) * k2s))

            If NTUe_sens > pivot Then
                k1s = 0.76
                k2s = 0.438
                k3s = 3

            Else
                k1s = 0.759
                k2s = 1.028
                k3s = 0

            End If
            n_c_s_e = k1s * (1 - Math.Exp(-(NTUe_sens + k3s) * k2s))


            ' The heating latent fit has no pivot. It is capped at 0.65.
            Dim k1lh As Double = 0.65
            Dim k2lh As Double = 0.9
            Dim k3lh As Double = 0
            n_h_l_s = k1lh * (1 - Math.Exp(-(NTUs_lat_h + k3lh) * k2lh))
            n_h_l_e = k1lh * (1 - Math.Exp(-(NTUe_lat_h + k3lh) * k2lh))


            ' The heating sensible fit switches at 3.5. There, the low set gives about 0.7100 and
            ' the high set about 0.7102.
            pivot = 3.5
            Dim k1sh As Double
            Dim k2sh As Double
            Dim k3sh As Double

            If NTUs_sens > pivot Then

                k1sh = 0.742
                k2sh = 0.7
                k3sh = 1

            Else
                k1sh = 0.718
                k2sh = 1.285
                k3sh = 0

            End If

            n_h_s_s = k1sh * (1 - Math.Exp(-(NTUs_sens + k3sh) * k2sh))
            If NTUe_sens > pivot Then
                k1sh = 0.742
                k2sh = 0.7
                k3sh = 1
            Else
                k1sh = 0.718
                k2sh = 1.285
                k3sh = 0
            End If
            n_h_s_e = k1sh * (1 - Math.Exp(-(NTUe_sens + k3sh) * k2sh))


            ' P3prem is always 0 here, so whenever P1 is 0, P3 is set to -dps. The new port
            ' differences feed dPMoy and the convergence test of the next pass.
            If P1 = 0 And P3prem = 0 Then
                P3 = -dps
            End If
            P2 = P1 - dps

            P4 = P3 - dpe
            dP1 = P2 - P4
            dP2 = P2 - P3
            dP3 = P1 - P4
            dP4 = P1 - P3
            dPMoy = (dP1 + dP2 + dP3 + dP4) / 4
            dPMax = Math.Max(Math.Max(Math.Abs(dP1), Math.Abs(dP2)), Math.Max(Math.Abs(dP3), Math.Abs(dP4)))

        Loop

        Dim Enthalpy_ref As Double
        Dim fraction_E1 As Double
        Dim fraction_E3 As Double

        ' fraction_E1 and fraction_E3 always add up to 1, and they require E3 ≠ E1.
        Enthalpy_ref = Enthalpy(T3C, W1)
        fraction_E1 = (Enthalpy_ref - E1) / (E3 - E1)
        fraction_E3 = (E3 - Enthalpy_ref) / (E3 - E1)

        Dim n_lat_s As Double
        Dim n_lat_e As Double
        Dim n_sens_s As Double
        Dim n_sens_e As Double

        ' Below 2.2 °C the heating fits apply, above 34.4 °C the cooling fits, and in between a
        ' linear blend. Example: T1C = 18.3 gives x = 0.5, an even mix.
        If T1C < 2.2 Then
            n_lat_s = n_h_l_s
            n_lat_e = n_h_l_e
            n_sens_s = n_h_s_s
            n_sens_e = n_h_s_e
        ElseIf T1C > 34.4 Then
            n_lat_s = n_c_l_s
            n_lat_e = n_c_l_e
            n_sens_s = n_c_s_s
            n_sens_e = n_c_s_e
        Else
            x = (T1C - 2.2) / 32.2
            n_lat_s = n_h_l_s * (1 - x) + n_c_l_s * x
            n_lat_e = n_h_l_e * (1 - x) + n_c_l_e * x
            n_sens_s = n_h_s_s * (1 - x) + n_c_s_s * x
            n_sens_e = n_h_s_e * (1 - x) + n_c_s_e * x
        End If

        ' The stream with the smaller mass flow has its blended effectiveness passed through
        ' NTU_INV with ratio 1, then through NTU with the real ratio. The other stream's value is
        ' scaled by that ratio. Example: 1.0 and 1.25 give C_mini = 0.8, so eff_lat_e = 0.8 *
        ' eff_lat_s.
        Dim C_mini As Double = ecoulement_ms / ecoulement_me

        Dim NTUeq_lat_s As Double
        Dim eff_lat_s As Double
        Dim eff_lat_e As Double
        Dim NTUeq_sens_s As Double
        Dim NTUeq_lat_e As Double
        Dim eff_sens_s As Double
        Dim eff_sens_e As Double
        Dim NTUeq_sens_e As Double

        If C_mini <= 1 Then
            NTUeq_lat_s = NTU_INV(n_lat_s, 1)
            eff_lat_s = NTU(NTUeq_lat_s, C_mini)
            eff_lat_e = eff_lat_s * C_mini
            NTUeq_sens_s = NTU_INV(n_sens_s, 1)
            eff_sens_s = NTU(NTUeq_sens_s, C_mini)
            eff_sens_e = eff_sens_s * C_mini
        Else
            ' After inversion, NTU always receives a ratio of at most 1.
            C_mini = 1 / C_mini
            NTUeq_lat_e = NTU_INV(n_lat_e, 1)
            eff_lat_e = NTU(NTUeq_lat_e, C_mini)
            eff_lat_s = eff_lat_e * C_mini
            NTUeq_sens_e = NTU_INV(n_sens_e, 1)
            eff_sens_e = NTU(NTUeq_sens_e, C_mini)
            eff_sens_s = eff_sens_e * C_mini
        End If

        ' eff_sens_s comes from the sensible fits and eff_lat_s from the latent ones, so
        ' temperatures use eff_sens_s and humidity ratios use eff_lat_s. Each leaving value moves
        ' from the entering value toward the other stream by that fraction.
        T2C = eff_sens_s * T3C + (1 - eff_sens_s) * T1C
        T4C = (1 - eff_sens_e) * T3C + eff_sens_e * T1C

        W2 = eff_lat_s * W3 + (1 - eff_lat_s) * W1
        W4 = (1 - eff_lat_e) * W3 + eff_lat_e * W1

        ' Leaving enthalpies come from the leaving temperature and humidity ratio that were just
        ' computed.
        E2 = Enthalpy(T2C, W2)
        E4 = Enthalpy(T4C, W4)

        'Affectation nouvelle des pertes de charges
        APDs = dps
        APDe = dpe
        ' Equal flows give both streams the larger drop. Otherwise the higher-flow stream keeps
        ' the larger drop and the other is reduced. Example: dps 150, dpe 100, scfms 1000, scfme
        ' 800 give APDs = 150 and APDe = 150 - 50 * 200 / 1000 = 140.
        If scfms = scfme Then
            APDs = Math.Max(dps, dpe)
            APDe = Math.Max(dps, dpe)
        Else
            If scfms = Math.Max(scfms, scfme) Then
                APDs = Math.Max(dps, dpe)
                APDe = Math.Max(dps, dpe) - Math.Abs((dps - dpe) * (scfms - scfme) / Math.Max(scfms, scfme))
            Else
                APDs = Math.Max(dps, dpe) - Math.Abs((dps - dpe) * (scfms - scfme) / Math.Max(scfms, scfme))
                APDe = Math.Max(dps, dpe)
            End If
        End If

        '*************************************************************************
        '* NEW OACF CALCULATIONS
        '*************************************************************************

        Dim debit_raccord_s_1_avant As Double
        Dim debit_raccord_s_1 As Double
        Dim debit_raccord_s_2_avant As Double
        Dim debit_raccord_s_2 As Double
        Dim debit_raccord_e_1_avant As Double
        Dim debit_raccord_e_1 As Double
        Dim debit_raccord_e_2_avant As Double
        Dim debit_raccord_e_2 As Double

        ' Each port's leak flow is linear in |dP| below 1241 and constant at or above it, with the
        ' sign of -dP, for 2 * espaceur_nb plates. Negative differences of any size take the
        ' linear branch. The two branches nearly meet at 1241.
        If dP1 < 1241 Then
            debit_raccord_s_1_avant = Math.Sign(-dP1) * 0.000000053686 * Math.Abs(-dP1) * espaceur_nb * 2
        Else
            debit_raccord_s_1_avant = Math.Sign(-dP1) * 0.0000665705622165804 * espaceur_nb * 2
        End If
        ' modulaire / 4 keeps a quarter of the flow for a single unit and all of it when modulaire
        ' = 4.
        debit_raccord_s_1 = debit_raccord_s_1_avant * modulaire / 4

        If dP2 < 1241 Then
            debit_raccord_s_2_avant = Math.Sign(-dP2) * 0.000000053686 * Math.Abs(-dP2) * espaceur_nb * 2
        Else
            debit_raccord_s_2_avant = Math.Sign(-dP2) * 0.0000665705622165804 * espaceur_nb * 2
        End If
        debit_raccord_s_2 = debit_raccord_s_2_avant * modulaire / 4

        If dP3 < 1241 Then
            debit_raccord_e_1_avant = Math.Sign(-dP3) * 0.000000053686 * Math.Abs(-dP3) * espaceur_nb * 2
        Else
            debit_raccord_e_1_avant = Math.Sign(-dP3) * 0.0000665705622165804 * espaceur_nb * 2
        End If
        debit_raccord_e_1 = debit_raccord_e_1_avant * modulaire / 4

        If dP4 < 1241 Then
            debit_raccord_e_2_avant = Math.Sign(-dP4) * 0.000000053686 * Math.Abs(-dP4) * espaceur_nb * 2
        Else
            debit_raccord_e_2_avant = Math.Sign(-dP4) * 0.0000665705622165804 * espaceur_nb * 2
        End If
        debit_raccord_e_2 = debit_raccord_e_2_avant * modulaire / 4

        ' perm_coef evaluates to about 1.7007e-7. Each of the four leakage terms uses a quarter of
        ' the exchange area A and the negated port difference.
        Dim perm_coef As Double = 15 / 0.001 / 1470 / 60 * 0.000001
        Dim pertelong_face1_s_1 = perm_coef * (A / 4) * -dP1
        Dim pertelong_face1_s_2 = perm_coef * (A / 4) * -dP2
        Dim pertelong_face3_s_1 = perm_coef * (A / 4) * -dP3
        Dim pertelong_face3_s_2 = perm_coef * (A / 4) * -dP4

        Dim qm_total As Double = debit_raccord_s_1 + pertelong_face1_s_1 + debit_raccord_s_2 + pertelong_face1_s_2 + debit_raccord_e_1 + pertelong_face3_s_1 + debit_raccord_e_2 + pertelong_face3_s_2

        ' OACF is (Q - total leakage) / Q, with Q doubled for modular units. Example: Q = 0.5 and
        ' leakage 0.02 give 0.96.
        OACF = (-qm_total + IIf(modulaire = 4, DebitMoys * 2, DebitMoys)) / IIf(modulaire = 4, DebitMoys * 2, DebitMoys)

        '*************************************************************************
        '* end NEW OACF CALCULATIONS
        '*************************************************************************

        'DEF EATR
        Dim kgeneric As Double = 0.000195 - 0.0000000833 * dPMoy
        ' kgeneric uses dPMoy from the last outer pass. Example: dPMoy = 100 gives 0.00018667.
        Dim NTU_eatr_s As Double = kgeneric * A * rho1 / ecoulement_ms
        Dim NTU_eatr_e As Double = kgeneric * A * rho3 / ecoulement_me
        Dim C_min As Double = ecoulement_ms / ecoulement_me
        Dim eff_eatr_s As Double
        Dim eff_eatr_e As Double

        ' Unlike the thermal effectivenesses, these NTUs go straight to NTU with no NTU_INV step.
        ' The same rule on the smaller flow applies.
        If C_min <= 1 Then
            eff_eatr_s = NTU(NTU_eatr_s, C_min)
            eff_eatr_e = eff_eatr_s * C_min

        Else
            C_min = 1 / C_min
            eff_eatr_e = NTU(NTU_eatr_e, C_min)
            eff_eatr_s = eff_eatr_e * C_min
        End If

#Region " EATR "
        ' eatr0 takes both effectivenesses, the four port leak flows and the total supply and
        ' exhaust flows, and its result is multiplied by 100.
        EATR = eatr0(eff_eatr_s, eff_eatr_e, debit_raccord_s_1, debit_raccord_s_2, debit_raccord_e_1, debit_raccord_e_2, IIf(modulaire = 4, DebitMoys * 2, DebitMoys), IIf(modulaire = 4, DebitMoye * 2, DebitMoye)) * 100
#End Region

        'Fin

        'DEF Calculs for Frost*****************************************
        'Calculs pré-requis

        TFrost20 = 0.8 * T3C - 35.9
        ' Frost thresholds are linear in T3C at 20, 30 and 40% humidity. Example: T3C = 21 gives
        ' -19.1, -10.05 and -4.55.
        TFrost30 = 0.65 * T3C - 23.7
        TFrost40 = 0.65 * T3C - 18.2


        'HR air entrant R123 et T air inlet<TFrost


        If RH3 <= 20 Then
            ' Between these humidity points, TFrost is interpolated linearly and held flat outside
            ' 20 to 40. Example: RH3 = 25 gives Z = 0.5 and TFrost = -14.575 for T3C = 21.
            TFrost = TFrost20
        ElseIf RH3 > 20 And RH3 <= 30 Then
            Z = (RH3 - 20) / 10
            TFrost = TFrost20 * (1 - Z) + TFrost30 * Z
        ElseIf RH3 > 30 And RH3 <= 40 Then
            Z = (RH3 - 30) / 10
            TFrost = TFrost30 * (1 - Z) + TFrost40 * Z
        Else
            TFrost = TFrost40
        End If

        ' FlagFrost is only ever set to True here. When T1C ≥ TFrost, it keeps its earlier value.
        If T1C < TFrost Then FlagFrost = True

    End Sub


End Class
