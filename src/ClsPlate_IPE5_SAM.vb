' Computes the operating point of an air-to-air plate core from the class's inlet state. Results
' are both air-side pressure drops, sensible and latent effectivenesses, outlet temperatures,
' humidities and enthalpies, a leakage-based flow factor, a transfer ratio and a frost
' temperature. IPE5_core_forSAM runs an outer loop: the pressure drops set the differentials
' between sides, these shrink the flute heights, and two inner loops settle the flute velocities
' before the drops are recomputed. After the loop, NTU-based effectiveness curves are blended by
' T1C, scaled by the mass-flow ratio and corrected for RH1. All inputs and outputs are shared
' class fields, so P, the inlet temperatures, humidities, densities, flows, spacing and sizes must
' be set before the call.
Option Compare Text

Imports System.Math

Partial Public Class ClsPlate
    ''' <summary>
    ''' Barometric pressure in Pa, which Calculs sets from FlagStd or Elevation.
    ''' </summary>
    Private P As Double


    ''' <summary>
    ''' Runs the whole calculation in one call and leaves every result in class fields; it reads no
    ''' arguments and returns nothing.
    ''' </summary>
    Public Sub IPE5_core_forSAM()
        ' Spacing is compared exactly, so only 2.54 and 3.556 select their own flute height; any
        ' other value falls to 4.064. Heights are stored in metres, for example 2.54 gives
        ' 0.0027178.
        If spacing = 2.54 Then
            spacings = 1 / 1000 * 2.7178
            spacinge = 1 / 1000 * 2.7178
        ElseIf spacing = 3.556 Then
            spacings = 1 / 1000 * 3.429
            spacinge = 1 / 1000 * 3.429
        Else
            spacings = 1 / 1000 * 4.064
            spacinge = 1 / 1000 * 4.064
        End If

        'modulaire
        If sidesIPE5 > 635 Then
            ' The outer loop assigns modulaire again using a 637.54 threshold, and that later
            ' value is the one the rest of the method sees.
            modulaire = 4
        Else
            modulaire = 1
        End If


        ' Scales the supplied SP1 and SP3, so 250 becomes 248.84. P2 and P4 start at zero, which
        ' means the first pass sees only the P1 and P3 difference.
        P1 = SP1 * 248.84 / 250
        P3 = SP3 * 248.84 / 250
        P1O = P1
        P3O = P3
        P3prem = 0
        P2 = 0
        P4 = 0

        ' Four cross-side differentials, with dPMoy as their signed mean and dPMax as the largest
        ' magnitude. For example, P1 248.84 and P3 0 give dP1 0, dP2 0, dP3 248.84, dP4 248.84 and
        ' dPMoy 124.42.
        dP1 = P2 - P4
        dP2 = P2 - P3
        dP3 = P1 - P4
        dP4 = P1 - P3

        dPMoy = (dP1 + dP2 + dP3 + dP4) / 4
        dPMax = Max(Max(Abs(dP1), Abs(dP2)), Max(Abs(dP3), Abs(dP4)))

        ' Converts cfm to m³/s and splits the flow over 2 or 4 passages before dividing by
        ' section. For example, 1000 scfm on the smaller size gives 0.2359737 / section.
        If sidesIPE5 < 637.54 Then
            DebitMoys = scfms / 2 * 0.0004719474 / section
            DebitMoye = scfme / 2 * 0.0004719474 / section
        Else
            DebitMoys = scfms / 4 * 0.0004719474 / section
            DebitMoye = scfme / 4 * 0.0004719474 / section
        End If


        'Loss through splitter and remove---------------------------------------------------------------------------------------------
        htrefdp = spacings
        ' Fixed-point loop on dps and dpe. It stops only when both change by less than 1 from the
        ' previous pass, because each new pair of drops alters dPMoy and hence the flute
        ' deformation.
        Dim ifin As Boolean = False
        dps = 0
        dpe = 0

        While ifin = False
            Dim dpsprec, dpeprec As Double
            dpsprec = dps
            dpeprec = dpe

            ' Each alpha is linear in htrefdp, which equals spacings, with slope and intercept
            ' picked by whether spacings is at most 3.429 mm. b is a class field reused as
            ' scratch.
            Dim coef As Double
            If spacings <= 3.429 / 1000 Then
                coef = 506.18672665916716
                b = -0.0757142857
            Else
                coef = -409.448818897638
                b = 3.064
            End If
            Dim alphas = coef * htrefdp + b

            If spacings <= 3.429 / 1000 Then
                coef = 182.7896512935882
                b = 0.0032142857
            Else
                coef = -204.724409448819
                b = 1.332
            End If
            Dim alphae = coef * htrefdp + b

            If spacings <= 3.429 / 1000 Then
                coef = 590.5511811023617
                b = -0.605
            Else
                coef = -31.496062992126028
                b = 1.528
            End If
            Dim alphase = coef * htrefdp + b

            If spacings <= 3.429 / 1000 Then
                coef = 0
                b = -0.05
            Else
                coef = 78.740157480315
                b = -0.32
            End If
            Dim alphaee = coef * htrefdp + b


            ' Deformation saturates exponentially with the mean differential. For positive dPMoy
            ' the alphae/alphas pair goes to exhaust and alphaee/alphase to supply; otherwise the
            ' pairs swap sides. A zero dPMoy gives no reduction.
            Dim dpsturb, dpeturb As Double
            If dPMoy > 0 Then
                dpeturb = alphae * (1 - Exp(-alphas * dPMoy / 249.088908333)) / 1000
                dpsturb = alphaee * (1 - Exp(-alphase * dPMoy / 249.088908333)) / 1000
            Else
                dpsturb = alphae * (1 - Exp(-alphas * Abs(dPMoy / 249.088908333))) / 1000
                dpeturb = alphaee * (1 - Exp(-alphase * Abs(dPMoy / 249.088908333))) / 1000
            End If
            '---------------------------------------------------------------------------------------------

            extrusion_cote1 = 0.023368
            extrusion_cote2 = 0.019812
            couvercle_H = 0.875 * 0.0254
            couvercle_nb = 2
            galette_Hmax = 14 * 0.0254
            entrecouvercle_e = 0.003175
            espaceur_hts = spacings
            espaceur_hte = spacinge
            papier_e = 0.0002032
            flute_largeurcentrecentre = 0.31 * 0.0254
            espaceur_e = 0.000254

            ' Large units are handled as two half-width halves, which is why the later pressure
            ' and area steps scale by modulaire.
            If sidesIPE5 < 637.54 Then
                ncht = sidesIPE5
                modulaire = 1
            Else
                ncht = sidesIPE5 / 2
                modulaire = 4
            End If
            nhht = splitheight / 1000

            ' Select Case compares Doubles exactly, so only the listed nominal widths are replaced
            ' by their metre values. For example, sidesIPE5 1270 halves to 635 and becomes
            ' 0.637998075792.
            Select Case ncht
                Case 431.8, 425
                    ncht = 0.4249987182
                Case 482.6
                    ncht = 0.490998519144
                Case 508, 500
                    ncht = 19.68498 * 0.0254
                Case 609.6, 600
                    ncht = 0.5999981904
                Case 635
                    ncht = 0.637998075792
            End Select


            ' Net height removes two covers, then the number of stacks is rounded up. For example,
            ' nhht 1 gives 0.95555 / 0.358775 ≈ 2.66, so 3 stacks and 2 separators, leaving
            ' 0.9492.
            face_brute_A = ncht * nhht
            c_galette = ncht - 2 * extrusion_cote2
            c_entre = c_galette - 2 * extrusion_cote1
            h_nette = nhht - couvercle_H * couvercle_nb
            galette_nb = Ceiling(h_nette / (galette_Hmax + entrecouvercle_e))
            entrecouvercle_nb = galette_nb - 1
            h_nette = h_nette - entrecouvercle_nb * entrecouvercle_e

            espaceur_moyen_ht = (espaceur_hts + espaceur_hte) / 2
            ' Layer pairs come from net height over mean spacing, halved for the two sides. The
            ' result is not rounded, so flute counts below can be fractional.
            espaceur_nb = h_nette / espaceur_moyen_ht / 2

            c_galetteint = c_galette - 2 * papier_e
            flute_etabli_nbx = c_galetteint / flute_largeurcentrecentre
            flute_entre_nbx = c_entre / flute_largeurcentrecentre

            flute_etabli_nb = flute_etabli_nbx * espaceur_nb
            flute_entre_nb = flute_entre_nbx * espaceur_nb


            face_entre_A = c_entre * h_nette
            face_etabli_A = c_galetteint * h_nette

            ' Open flute section loses the spacer and paper thickness and the pressure deformation
            ' from above, so higher differentials raise velocities and drops.
            flute_largeurint = flute_largeurcentrecentre - espaceur_e
            flute_hauteur_ints = espaceur_hts - espaceur_e - papier_e - dpsturb
            flute_hauteur_inte = espaceur_hte - espaceur_e - papier_e - dpeturb

            flute_As = flute_hauteur_ints * flute_largeurint
            flute_Ae = flute_hauteur_inte * flute_largeurint

            flute_longueur = c_galette
            ' Exchange area per layer is the square of the core width, counted for both sides of
            ' each pair.
            media_A_brute = (c_galetteint ^ 2) * espaceur_nb * 2
            media_A_entre = (c_entre ^ 2) * espaceur_nb * 2

            ' Per-flute flow divides the side flow by the flute count; velocities follow from the
            ' face and flute areas.
            debit_flute_entres = DebitMoys / flute_entre_nb
            debit_flute_entree = DebitMoye / flute_entre_nb
            debit_flute_etablis = DebitMoys / flute_etabli_nb
            debit_flute_etablie = DebitMoye / flute_etabli_nb

            vitesse_face_brutes = DebitMoys / face_brute_A
            vitesse_face_brutee = DebitMoye / face_brute_A
            vitesse_face_etablis = DebitMoys / face_etabli_A
            vitesse_face_etablie = DebitMoye / face_etabli_A
            vitesse_face_entres = DebitMoys / face_entre_A
            vitesse_face_entree = DebitMoye / face_entre_A
            vitesse_flute_etablis = debit_flute_etablis / flute_As
            vitesse_flute_etablie = debit_flute_etablie / flute_Ae
            vitesse_flute_entres = debit_flute_entres / flute_As
            vitesse_flute_entree = debit_flute_entree / flute_Ae

            Tmoy = (T1C + T3C) / 2
            'Velocity supply
            ums = (vitesse_flute_entres + vitesse_flute_etablis) / 2
            'Velocity exhaust
            ume = (vitesse_flute_entree + vitesse_flute_etablie) / 2


            '------------------------------------supply----------------------
            uerreur = 0.002
            nboucle = 0
            us = ums
            ' Iterates supply velocity until its relative change is at most 0.1%; the starting
            ' error of 0.002 forces at least one pass. It uses hydraulic diameter 4A/P, laminar
            ' friction 64/Re, a Dittus-Boelter turbulent Nusselt with Pr 0.707, and entry length
            ' 0.05·Re·Dh.
            While Abs(uerreur) > 0.001
                nboucle = nboucle + 1
                uprec = us
                vair = 0.000000000514 * (Tmoy + 273) ^ (1.8118)

                Asup = flute_hauteur_ints * flute_largeurint
                Psup = 2 * flute_hauteur_ints + 2 * flute_largeurint
                Dhs = 4 * Asup / Psup
                res = us * Dhs / vair

                fsup = 64 / res

                If Tmoy < 20 Then n = 0.4 Else n = 0.3
                Nuturbs = 0.023 * res ^ 0.8 * 0.707 ^ n
                kair = (0.0794 * Tmoy + 24.016) / 1000
                hturbs = Nuturbs * kair / Dhs * 1.2
                L005s = 0.05 * res * Dhs

                Nulams = 2.9 + 5.34 * (1 - Exp(-flute_largeurint / flute_hauteur_ints / 6.9))
                hlams = Nulams * kair / Dhs * 1.02
                hlaminlets = hlams * 1.42
                hinlets = Max(hlaminlets, hturbs)
                hlam_moys = hlaminlets * L005s / flute_longueur + hlams * (flute_longueur - L005s) / flute_longueur
                hlam_moy2s = (hlaminlets + hlams) / 2
                If hturbs < hlaminlets Then hturb_moyens = hlaminlets * L005s / flute_longueur + hturbs * (flute_longueur - L005s) / flute_longueur Else hturb_moyens = hturbs
                If hturbs < hlams Then hfinal_senss = hlam_moys Else hfinal_senss = hturb_moyens
                hfinal_lats = hlam_moys

                Surfacemin = (media_A_brute + media_A_entre) / 2
                ratios = hturb_moyens / hlam_moys
                pente = (media_A_brute - media_A_entre) / 2
                pente_us = (vitesse_flute_etablis - vitesse_flute_entres) / 2

                ' The ratio of turbulent to laminar coefficient picks velocity and area. Above 1
                ' it takes the flute-field values, below 0.5 the means, and between it
                ' interpolates linearly. For example, ratio 0.75 adds half of pente_us and pente.
                If ratios > 1 Then
                    us = vitesse_flute_etablis
                    Surfacefinales = media_A_brute
                ElseIf ratios < 0.5 Then
                    us = ums
                    Surfacefinales = Surfacemin
                Else
                    us = ums + pente_us * (ratios - 0.5) / 0.5
                    Surfacefinales = Surfacemin + pente * (ratios - 0.5) / 0.5
                End If

                uerreur = (us - uprec) / uprec

                C1s = 1 * us / vitesse_face_entres

                ' Drop is friction over the flute length plus an entry loss whose coefficient is
                ' flute velocity over face velocity.
                dps = rho1 * fsup * flute_longueur * us ^ 2 / 2 / Dhs + C1s * rho1 * us ^ 2 / 2

                media_A_echanges = Surfacefinales

                ecoulement_ms = DebitMoys * rho1

                ' Doubling is applied to values recomputed in the same pass, so it does not
                ' accumulate across iterations.
                If modulaire = 4 Then
                    dps = dps * 2
                    media_A_echanges = media_A_echanges * 4
                    ecoulement_ms = ecoulement_ms * 2
                End If
            End While
            '---------------------------------------------------------------------------------------------

            '------------------------------------exhaust-----------------------
            uerreur = 0.002
            nboucle = 0
            ue = ume
            ' Mirrors the supply loop for exhaust using ume, flute_hauteur_inte and rho3.
            While Abs(uerreur) > 0.001
                nboucle = nboucle + 1
                uprec = ue
                vair = 0.000000000514 * (Tmoy + 273) ^ (1.8118)

                Aexh = flute_hauteur_inte * flute_largeurint
                Pexh = 2 * flute_hauteur_inte + 2 * flute_largeurint
                Dhe = 4 * Aexh / Pexh
                ree = ue * Dhe / vair

                fexh = 64 / ree

                If Tmoy < 20 Then n = 0.4 Else n = 0.3
                Nuturbe = 0.023 * ree ^ 0.8 * 0.707 ^ n
                kair = (0.0794 * Tmoy + 24.016) / 1000
                hturbe = Nuturbe * kair / Dhe * 1.2
                L005e = 0.05 * ree * Dhe

                Nulame = 2.9 + 5.34 * (1 - Exp(-flute_largeurint / flute_hauteur_inte / 6.9))
                hlame = Nulame * kair / Dhe * 1.02
                hlaminlete = hlame * 1.42
                hinlete = Max(hlaminlete, hturbe)
                hlam_moye = hlaminlete * L005e / flute_longueur + hlame * (flute_longueur - L005e) / flute_longueur
                hlam_moy2e = (hlaminlete + hlame) / 2
                If hturbe < hlaminlete Then hturb_moyene = hlaminlete * L005e / flute_longueur + hturbe * (flute_longueur - L005e) / flute_longueur Else hturb_moyene = hturbe
                If hturbe < hlame Then hfinal_sense = hlam_moye Else hfinal_sense = hturb_moyene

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
                    ue = ume + pente_ue * (ratioe - 0.5) / 0.5
                    Surfacefinalee = Surfacemin + pente * (ratioe - 0.5) / 0.5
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

            End While
            '---------------------------------------------------------------------------------------------
            Dim dif = dps - dpsprec
            Dim dife = dpe - dpeprec
            If Abs(dif) < 1 And Abs(dife) < 1 Then ifin = True Else ifin = False

            'heat transfer coefficient is limited by the most conductive media within the air. Here, it is the air.
            Dim hs = 1 / (1 / hfinal_senss + 1 / hfinal_sense)
            Dim hl = 1 / (1 / hfinal_lats + 1 / hfinal_late)


            Dim CPmean As Double = 1004
            ' The smaller side area is used. NTU is h·A over mass flow times cp 1004, computed per
            ' side for sensible and latent.
            A = Min(media_A_echanges, media_A_echangee)
            Dim NTUs = hs * A / ecoulement_ms / CPmean
            Dim NTUe = hs * A / ecoulement_me / CPmean
            Dim NTUsl = hl * A / ecoulement_ms / CPmean
            Dim NTUel = hl * A / ecoulement_me / CPmean


            '---------------------------------------------------------------------------------------------
            'calcul éffectiveness paper moisture

            Dim coefs As Double(,) = New Double(4, 1) {}

            Dim T_ref As Double
            Dim W_ref As Double

            'estimation temperature entrée AHRI standard ou réelle
            Dim Tmoy_ref As Double
            Dim Wmoy_ref As Double

            ' The reference inlet is chosen by which side is warmer.
            If T1C > T3C Then
                T_ref = 24.0
                W_ref = 0.0093317

            Else
                T_ref = 21.1
                W_ref = 0.0075017

            End If


            ' The selector is fixed, so Tmoy_ref and Wmoy_ref always average the inlet with the
            ' reference values.
            Dim methode_ref As String = "standard_AHRI"
            Select Case methode_ref
                Case "vrai"
                    Tmoy_ref = (T1C + T3C) / 2
                    Wmoy_ref = (W1 + W3) / 2
                Case "standard_AHRI"
                    Tmoy_ref = (T1C + T_ref) / 2
                    Wmoy_ref = (W1 + W_ref) / 2
            End Select


            Dim Tmoy_refK As Double = Tmoy_ref + 273.15
            Dim Pws_ref As Double = Ps(Tmoy_refK)
            ' Saturation humidity ratio, so phi is W over Wsat rather than relative
            ' humidity.
            Dim Ws_ref As Double = 0.621945 * Pws_ref / (P - Pws_ref)

            Dim phi = Wmoy_ref / Ws_ref

            Dim phi_min = 0.348
            Dim phi_lim = 0.4914
            Dim phi_max = 0.6517


            ' The selector is a constant that matches no case, so phi_lim keeps 0.4914.
            Select Case "ne_depasse_pas_AHRI_std"
                Case "plus_que_AHRI_std"
                    phi_lim = phi_max
            End Select

            ' Below phi_min the value is kept as is. Above phi_lim it is clamped only when T1C >
            ' 20; otherwise the cap is phi_max. Example: 0.7 becomes 0.4914 at T1C 25, and 0.6517
            ' at T1C 15.
            If phi < phi_min Then

            ElseIf phi > phi_lim And T1C > 20 Then
                phi = phi_lim
            ElseIf phi > phi_max Then
                phi = phi_max
            End If


            'airflow
            coefs(1, 1) = -4452.9
            coefs(2, 1) = 9102
            coefs(3, 1) = -6299.6
            coefs(4, 1) = 1472.3
            ' Membrane resistance is a cubic in phi; for example, phi 0.5 gives about 41.39.
            Dim Rmem As Double = coefs(1, 1) * phi ^ 3 + coefs(2, 1) * phi ^ 2 + coefs(3, 1) * phi ^ 1 + coefs(4, 1)

            Dim conv_lat = 0.00085502
            Dim U_lat As Double = hl * conv_lat

            ' Algebraically this is hl / (1 + Rmem * hl * 0.00085502). NTUs_lat_h and NTUe_lat_h
            ' below are therefore NTUsl and NTUel reduced by that same factor.
            Dim Ueff_lat_h As Double = 1 / (Rmem + 1 / U_lat) / conv_lat
            Dim NTUs_lat_h As Double = NTUsl * Ueff_lat_h / hl
            Dim NTUe_lat_h As Double = NTUel * Ueff_lat_h / hl


            'humidity
            coefs(1, 1) = -2206.3
            coefs(2, 1) = 4514.64
            coefs(3, 1) = -3129.55
            coefs(4, 1) = 709.5
            Rmem = coefs(1, 1) * phi ^ 3 + coefs(2, 1) * phi ^ 2 + coefs(3, 1) * phi ^ 1 + coefs(4, 1)
            Dim Ueff_lat_c As Double = 1 / (Rmem + 1 / U_lat) / conv_lat

            Dim NTUs_lat_c = NTUsl * Ueff_lat_c / hl
            Dim NTUe_lat_c = NTUel * Ueff_lat_c / hl


            '---------------
            K1lS = 0.62
            K2lS = 0.47
            K3lS = 0


            Dim k1s, k2s, k3s, k1lh, k2lh, k3lh As Double

            ' Each effectiveness is k1·(1 − exp(−(NTU + k3)·k2)). For sensible values the NTU
            ' compared with pivot selects which coefficient set applies.
            n_c_l_s = K1lS * (1 - Exp(-(NTUs_lat_c + K3lS) * K2lS))
            n_c_l_e = K1lS * (1 - Exp(-(NTUe_lat_c + K3lS) * K2lS))

            pivot = 2.25
            If NTUs > pivot Then
                k1s = 0.76
                k2s = 0.438
                k3s = 3
            Else
                k1s = 0.759
                k2s = 1.028
                k3s = 0
            End If
            n_c_s_s = k1s * (1 - Exp(-(NTUs + k3s) * k2s))
            If NTUe > pivot Then
                k1s = 0.76
                k2s = 0.438
                k3s = 3
            Else
                k1s = 0.759
                k2s = 1.028
                k3s = 0
            End If
            n_c_s_e = k1s * (1 - Exp(-(NTUe + k3s) * k2s))

            k1lh = 0.65
            k2lh = 0.9
            k3lh = 0

            n_h_l_s = k1lh * (1 - Exp(-(NTUs_lat_h + k3lh) * k2lh))
            n_h_l_e = k1lh * (1 - Exp(-(NTUe_lat_h + k3lh) * k2lh))
            pivot = 3.5
            If NTUs > pivot Then
                k1s = 0.742
                k2s = 0.7
                k3s = 1
            Else
                k1s = 0.718
                k2s = 1.285
                k3s = 0
            End If
            n_h_s_s = k1s * (1 - Exp(-(NTUs + k3s) * k2s))
            If NTUe > pivot Then
                k1s = 0.742
                k2s = 0.7
                k3s = 1
            Else
                k1s = 0.718
                k2s = 1.285
                k3s = 0
            End If
            n_h_s_e = k1s * (1 - Exp(-(NTUe + k3s) * k2s))
            '---------------------------------------------------------------------------------------------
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
            dPMax = Max(Max(Abs(dP1), Abs(dP2)), Max(Abs(dP3), Abs(dP4)))
        End While

        Dim Enthalpy_ref = Enthalpy(T3C, W1)
        Dim fraction_E1 = (Enthalpy_ref - E1) / (E3 - E1)
        Dim fraction_E3 = (E3 - Enthalpy_ref) / (E3 - E1)
        '---------------------------------------------------------------------------------------------
        Dim n_lat_s, n_lat_e, n_sens_s, n_sens_e As Double
        ' Between 2.2 and 34.4 the two curve sets are blended linearly; for example, T1C 18.3
        ' gives x 0.5, an even mix.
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


        ' The side with the smaller mass flow is evaluated first, supply when CR is at most 1, and
        ' the other side is that value times CR. For example, CR 0.8 with epsls 0.7 gives epsle
        ' 0.56.
        Dim CR = ecoulement_ms / ecoulement_me

        Dim NTU1 As Double
        Dim epsls, epsle, epsss, epsse As Double

        If CR <= 1 Then
            NTU1 = NTU_INV(n_lat_s, 1)
            epsls = NTU(NTU1, CR)
            epsle = epsls * CR
            NTU1 = NTU_INV(n_sens_s, 1)
            epsss = NTU(NTU1, CR)
            epsse = epsss * CR
        Else
            CR = 1 / CR
            NTU1 = NTU_INV(n_lat_e, 1)
            epsle = NTU(NTU1, CR)
            epsls = epsle * CR
            NTU1 = NTU_INV(n_sens_e, 1)
            epsse = NTU(NTU1, CR)
            epsss = epsse * CR

        End If


        ' Latent effectiveness drops by a fixed amount plus an RH1 slope floored at zero. For
        ' example, summer RH1 20 gives slope 0.9, a total cut of 0.057, and the summer slope is
        ' zero above RH1 about 33.8.
        If T1C > 21.1 Then
            RHSlopeSummer = -0.065 * RH1 + 5.2 - 3
            If RHSlopeSummer < 0 Then RHSlopeSummer = 0
            epsls = epsls - 0.048 - RHSlopeSummer / 100
            epsle = epsle - 0.048 - RHSlopeSummer / 100
        Else
            RHSlopeWinter = -0.1973 * RH1 + 15.787 - 4
            If RHSlopeWinter < 0 Then RHSlopeWinter = 0
            epsls = epsls - 0.037 - RHSlopeWinter / 100
            epsle = epsle - 0.037 - RHSlopeWinter / 100
        End If

        ' Outlets are weighted mixes of the inlets. For example, T1C 35, T3C 24 and epsss 0.7 give
        ' T2C 27.3.
        T2C = epsss * T3C + (1 - epsss) * T1C
        T4C = (1 - epsse) * T3C + epsse * T1C
        W2 = epsls * W3 + (1 - epsls) * W1
        W4 = (1 - epsle) * W3 + epsle * W1

        T2K = T2C + 273.15
        Ps2 = Ps(T2K)
        f2 = f(T2C, P, T2K, Ps2)
        RH2 = RelativeHumidity(W2, f2, Ps2, P)

        T4K = T4C + 273.15
        Ps4 = Ps(T4K)
        f4 = f(T4C, P, T4K, Ps4)

        RH4 = RelativeHumidity(W4, f4, Ps4, P)

        E2 = Enthalpy(T2C, W2)
        E4 = Enthalpy(T4C, W4)

        APDs = dps
        APDe = dpe

        ' The larger-flow side keeps the larger drop, and the other is lowered in proportion to
        ' the flow difference. For example, dps 100, dpe 80, scfms 1000 and scfme 800 give APDs
        ' 100 and APDe 96.
        If scfms = scfme Then
            'not possible to do airflow rebalencing with equal airflow (division by zero possible) so we keep the same aoverall APD for supply and exhaust
            APDs = Max(dps, dpe)
            APDe = Max(dps, dpe)
        ElseIf scfms = Max(scfms, scfme) Then
            APDs = Max(dps, dpe)
            APDe = Max(dps, dpe) - Abs((dps - dpe) * (scfms - scfme) / Max(scfms, scfme))
        Else
            APDs = Max(dps, dpe) - Abs((dps - dpe) * (scfms - scfme) / Max(scfms, scfme))
            APDe = Max(dps, dpe)

        End If


        Dim leak1, leak2, leak3, leak4 As Double
        ' Leakage is linear in the differential below 1241 and a constant magnitude at or above
        ' it, with its sign opposite to the differential. The test is on the signed value, so
        ' large negative differentials stay in the linear branch.
        If dP1 < 1241 Then
            leak1 = Sign(-dP1) * 0.000000053686 * Abs(-dP1) * espaceur_nb * 2 * modulaire / (4)
        Else
            leak1 = Sign(-dP1) * 0.0000665705622165804 * espaceur_nb * 2 * modulaire / (4)
        End If

        If dP2 < 1241 Then
            leak2 = Sign(-dP2) * 0.000000053686 * Abs(-dP2) * espaceur_nb * 2 * modulaire / (4)
        Else
            leak2 = Sign(-dP2) * 0.0000665705622165804 * espaceur_nb * 2 * modulaire / (4)
        End If

        If dP3 < 1241 Then
            leak3 = Sign(-dP3) * 0.000000053686 * Abs(-dP3) * espaceur_nb * 2 * modulaire / (4)
        Else
            leak3 = Sign(-dP3) * 0.0000665705622165804 * espaceur_nb * 2 * modulaire / (4)
        End If

        If dP4 < 1241 Then
            leak4 = Sign(-dP4) * 0.000000053686 * Abs(-dP4) * espaceur_nb * 2 * modulaire / (4)
        Else
            leak4 = Sign(-dP4) * 0.0000665705622165804 * espaceur_nb * 2 * modulaire / (4)
        End If


        'venturi effects
        Dim intercept = 15 / 0.001 / 1470 / 60 * 0.000001

        ' Intercept evaluates to about 1.70068e-7, applied to a quarter of the exchange area per
        ' differential.
        Dim Pvenuri1 = intercept * (A / 4) * -dP1
        Dim Pvenuri2 = intercept * (A / 4) * -dP2
        Dim Pvenuri3 = intercept * (A / 4) * -dP3
        Dim Pvenuri4 = intercept * (A / 4) * -dP4

        'cumulative losses
        Dim leak_tot = leak1 + Pvenuri1 + leak2 + Pvenuri2 + leak3 + Pvenuri3 + leak4 + Pvenuri4

        ' This is 1 - leak_tot / flow, with flow doubled when modulaire = 4. Example: losses 0.01
        ' over flow 0.5 gives 0.98. Negative losses give a value above 1.
        OACF = (-leak_tot + IIf(modulaire = 4, DebitMoys * 2, DebitMoys)) / IIf(modulaire = 4, DebitMoys * 2, DebitMoys)

        ' Transfer NTU uses a coefficient linear in −dPMoy, then the same smaller-flow-first rule.
        ' The result is scaled to a percentage.
        Dim eatr_coef = 0.0000000833 * -dPMoy + 0.000195
        Dim NTU_eatr_s = eatr_coef * A * rho1 / ecoulement_ms
        Dim NTU_eatr_e = eatr_coef * A * rho3 / ecoulement_me
        CR = ecoulement_ms / ecoulement_me

        Dim eff_eatr_s, eff_eatr_e As Double
        If CR <= 1 Then
            eff_eatr_s = NTU(NTU_eatr_s, CR)
            eff_eatr_e = eff_eatr_s * CR
        Else
            CR = 1 / CR
            eff_eatr_e = NTU(NTU_eatr_e, CR)
            eff_eatr_s = eff_eatr_e * CR
        End If

        EATR = eatr0(eff_eatr_s, eff_eatr_e, leak1, leak2, leak3, leak4, IIf(modulaire = 4, DebitMoys * 2, DebitMoys), IIf(modulaire = 4, DebitMoye * 2, DebitMoye)) * 100

        ' -----------Frost points---------------

        TFrost20 = 0.8 * T3C - 35.9
        TFrost30 = 0.65 * T3C - 23.7
        TFrost40 = 0.65 * T3C - 18.2

        If RH3 <= 20 Then
            TFrost = TFrost20
        ElseIf RH3 > 20 And RH3 <= 30 Then
            Z = (RH3 - 20) / (30 - 20)
            TFrost = TFrost20 * (1 - Z) + TFrost30 * Z
        ElseIf RH3 > 30 And RH3 <= 40 Then
            Z = (RH3 - 30) / (40 - 30)
            TFrost = TFrost30 * (1 - Z) + TFrost40 * Z
        Else
            TFrost = TFrost40
        End If
    End Sub

End Class
