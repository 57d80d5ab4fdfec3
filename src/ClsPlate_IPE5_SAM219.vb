' Computes the performance of a plate exchanger for one operating point, reading inlet state,
' flows, pressures and size from ClsPlate fields and writing outlet temperatures, humidities,
' enthalpies, pressure drops, leakage, OACF, EATR and a frost temperature back to fields. An outer
' loop starts from the current P1–P4 differences and derives flute deflections from the mean
' difference, then the flute geometry. Two inner loops solve the supply and exhaust flute
' velocities and pressure drops. It then computes NTU values and effectiveness correlations and
' updates P2 and P4, repeating until dps and dpe each move by less than 1 between passes. The
' correlations are then blended by T1C, turned into effectiveness with the flow capacity ratio,
' derated, and used for the outlet states.
Option Compare Text
Imports System.Math
Partial Public Class ClsPlate


    Public Sub IPE5_core_forSAM_219()

        ' Spacing is compared exactly, so any value other than 2.54 or 3.556 takes the last
        ' branch; spacings and spacinge always end up equal.
        If spacing = 2.54 Then
            spacings = 0.0027178
            spacinge = 0.0027178
        Else
            If spacing = 3.556 Then

                spacings = 0.003429
                spacinge = 0.003429
            Else
                spacings = 0.004064
                spacinge = 0.004064
            End If
        End If

        ' The outer loop reassigns modulaire from a 637.54 threshold on every pass, and that value
        ' is the one every later step reads.
        If sidesIPE5 > 635 Then
            modulaire = 4
        Else
            modulaire = 1
        End If

        ' These are the starting pressure differences between the four P fields; dPMoy is their
        ' signed mean and dPMax the largest magnitude, and both are recomputed from updated P2 and
        ' P4 at the end of each outer pass.
        dP1 = P2 - P4
        dP2 = P2 - P3
        dP3 = P1 - P4
        dP4 = P1 - P3
        dPMoy = (dP1 + dP2 + dP3 + dP4) / 4
        dPMax = Math.Max(Math.Max(Math.Abs(dP1), Math.Abs(dP2)), Math.Max(Math.Abs(dP3), Math.Abs(dP4)))

        ' The flow is split over 2 or 4 and scaled by a fixed factor and section; e.g. scfms =
        ' 1000 with sidesIPE5 = 600 gives 1000 / 2 * 0.0004719474 / section = 0.2359737 / section.
        If sidesIPE5 < 637.54 Then
            DebitMoys = scfms / 2 * 0.0004719474 / section
            DebitMoye = scfme / 2 * 0.0004719474 / section
        Else
            DebitMoys = scfms / 4 * 0.0004719474 / section
            DebitMoye = scfme / 4 * 0.0004719474 / section

        End If

        'convert flows in MKS
        htrefdp = spacings

        'Deltap solution
        Dim tres_neg As Boolean

        ' dps and dpe start at zero, so the first convergence test compares against zero and needs
        ' at least a second pass unless both drops are under 1.
        tres_neg = False
        dps = 0
        dpe = 0
        Dim dps_old As Double
        Dim dpe_old As Double
        Dim dps_new As Double
        Dim dpe_new As Double
        Dim v1Vars As Double
        Dim hetofp As Double
        Dim hetsfp As Double
        Dim facinp As Double
        Dim facsij As Double
        Dim dpsv_old As Double
        Dim dpev_old As Double
        Dim dpsv, dpev As Double

        Dim Req_sens As Double
        Dim Req_lat As Double
        Dim Cpair As Double
        Dim NTUs_sens, NTUe_sens, NTUs_lat, NTUe_lat As Double
        Dim Tmoy_ref As Double
        Dim Tmoy_refK As Double
        Dim Wmoy_ref As Double
        Dim Pws_ref, Ws_ref, phi, phi_min, phi_lim, phi_max As Double
        Dim Rmem, U_lat, conv_lat, Ueff_lat As Double
        Dim NTUs_lat_h, NTUe_lat_h, NTUs_lat_c, NTUe_lat_c As Double
        Dim methode_ref As String
        Dim T_ref, W_ref As Double
        Dim k1s, k2s, k3s As Double
        Dim k1lh, k2lh, k3lh As Double
        Dim k1sh, k2sh, k3sh As Double
        ' Only the comparison at the phi clamp reads this constant; with this value phi_lim keeps
        ' its lower setting.
        Const limite_AHRI As String = "ne_depasse_pas_AHRI_std"

        Do While tres_neg = False
            dps_old = dps
            dpe_old = dpe

            ' Four linear fits in htrefdp (slope v1Vars, intercept b) follow; spacings of 2.54 or
            ' 3.556 take the first branch. For spacings = 0.0027178, hetofp = 506.1867 * 0.0027178
            ' - 0.0757 ≈ 1.30 and hetsfp ≈ 0.4968 + 0.0032 ≈ 0.50.
            If spacings <= 0.003429 Then
                v1Vars = 506.18672665916716
                b = -0.0757142857
            Else
                v1Vars = -409.448818897638
                b = 3.064
            End If

            hetofp = v1Vars * htrefdp + b

            If spacings <= 0.003429 Then
                v1Vars = 182.7896512935882
                b = 0.0032142857
            Else
                v1Vars = -204.724409448819
                b = 1.332
            End If

            hetsfp = v1Vars * htrefdp + b

            If spacings <= 0.003429 Then
                v1Vars = 590.5511811023617
                b = -0.605
            Else
                v1Vars = -31.496062992126028
                b = 1.528
            End If

            facinp = v1Vars * htrefdp + b

            If spacings <= 0.003429 Then
                v1Vars = 0
                b = -0.05
            Else
                v1Vars = 78.740157480315
                b = -0.32
            End If

            facsij = v1Vars * htrefdp + b


            dpsv_old = hetsfp * (1 - Exp(-hetofp * dPMoy / 249.088908333)) / 1000
            dpev_old = facsij * (1 - Exp(-facinp * dPMoy / 249.088908333)) / 1000

            ' Each deflection rises toward its coefficient / 1000 as |dPMoy| grows, and it is zero
            ' at dPMoy = 0. The sign of dPMoy decides which coefficient pair feeds dpsv and which
            ' feeds dpev. With spacing 2.54 the hetsfp pair caps near 0.0005.
            If dPMoy > 0 Then
                dpev = hetsfp * (1 - Exp(-hetofp * dPMoy / 249.088908333)) / 1000
                dpsv = facsij * (1 - Exp(-facinp * dPMoy / 249.088908333)) / 1000
            Else
                dpsv = hetsfp * (1 - Exp(-hetofp * Abs(dPMoy / 249.088908333))) / 1000
                dpev = facsij * (1 - Exp(-facinp * Abs(dPMoy / 249.088908333))) / 1000

            End If

            'Dims
            extrusion_cote1 = 0.023368
            ' These dimensions are reset on every outer pass; only the spacer heights depend on
            ' the inputs.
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

            ' Above 637.54 the side is halved per module and modulaire becomes 4, which later
            ' doubles drops and flows and quadruples areas.
            If sidesIPE5 < 637.54 Then
                ncht = sidesIPE5
                modulaire = 1
            Else
                ncht = sidesIPE5 / 2
                modulaire = 4
            End If


            nhht = splitheight / 1000

            ' Only exact matches are replaced by fixed widths; e.g. sidesIPE5 = 1270 gives ncht =
            ' 635, then 0.637998075792. Any other value is left as computed.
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

            face_brute_A = ncht * nhht

            c_galette = ncht - 2 * extrusion_cote2

            c_entre = c_galette - 2 * extrusion_cote1

            h_nette = nhht - couvercle_H * couvercle_nb

            ' The stack count is the ceiling of net height over stack pitch. For nhht = 1.0,
            ' h_nette = 1.0 - 0.04445 = 0.95555, which over 0.358775 is 2.66, so there are 3
            ' stacks and 2 gaps, and h_nette drops to 0.9492.
            galette_nb = CInt(Ceiling(h_nette / (galette_Hmax + entrecouvercle_e)))

            entrecouvercle_nb = galette_nb - 1
            h_nette = h_nette - entrecouvercle_nb * entrecouvercle_e

            espaceur_moyen_ht = (espaceur_hts + espaceur_hte) / 2
            ' The channel-pair count is not rounded; 0.9492 / 0.0027178 / 2 ≈ 174.6 for the 2.54
            ' spacing.
            espaceur_nb = h_nette / espaceur_moyen_ht / 2

            c_galetteint = c_galette - 2 * papier_e

            flute_etabli_nbx = c_galetteint / flute_largeurcentrecentre
            flute_entre_nbx = c_entre / flute_largeurcentrecentre

            flute_etabli_nb = flute_etabli_nbx * espaceur_nb
            flute_entre_nb = flute_entre_nbx * espaceur_nb

            face_entre_A = c_entre * h_nette
            face_etabli_A = c_galetteint * h_nette

            flute_largeurint = flute_largeurcentrecentre - espaceur_e

            ' The deflection found above reduces the open flute height, so a larger pressure
            ' difference narrows one side's flutes and changes every velocity that follows.
            flute_hauteur_ints = espaceur_hts - espaceur_e - papier_e - dpsv
            flute_hauteur_inte = espaceur_hte - espaceur_e - papier_e - dpev
            flute_As = flute_hauteur_ints * flute_largeurint
            flute_Ae = flute_hauteur_inte * flute_largeurint

            flute_longueur = c_galette

            ' Each channel pair contributes two square sheets of the given width.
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

            Tmoy = (T1C + T3C) / 2

            ' The flute velocity starts at the mean of the entrance and established-flow values;
            ' the inner loop then moves it between them.
            ums = (vitesse_flute_entres + vitesse_flute_etablis) / 2
            ume = (vitesse_flute_entree + vitesse_flute_etablie) / 2

            uerreur = 0.002
            nboucle = 0
            us = ums

            ' uerreur starts at 0.002, above the 0.001 tolerance, so the loop runs at least once
            ' and stops when the relative change in us falls to 0.1% or less.
            Do While Abs(uerreur) > 0.001
                nboucle = nboucle + 1
                uprec = us
                ' A viscosity power law in Tmoy feeds the hydraulic diameter 4A/P and the Reynolds
                ' number res, and res gives the laminar friction factor 64/res.
                vair = 0.000000000514 * (Tmoy + 273) ^ 1.8118
                Asup = flute_hauteur_ints * flute_largeurint
                Psup = 2 * flute_hauteur_ints + 2 * flute_largeurint
                Dhs = 4 * Asup / Psup
                res = us * Dhs / vair
                fsup = 64 / res
                If Tmoy < 20 Then n = 0.4 Else n = 0.3

                ' The turbulent Nusselt number has the Dittus–Boelter form, with the exponent
                ' switching at Tmoy = 20.
                Nuturbs = 0.023 * res ^ 0.8 * 0.707 ^ n
                kair = (0.0794 * Tmoy + 24.016) / 1000
                hturbs = Nuturbs * kair / Dhs * 1.2
                ' L005s is an entry length of 0.05·Re·Dh. It weights the inlet coefficient against
                ' the developed one over the flute length.
                L005s = 0.05 * res * Dhs

                ' The laminar Nusselt number rises with the width-to-height ratio of the flute.
                Nulams = 2.9 + 5.34 * (1 - Exp(-flute_largeurint / flute_hauteur_ints / 6.9))
                hlams = Nulams * kair / Dhs * 1.02
                hlaminlets = hlams * 1.42
                hinlets = Math.Max(hlaminlets, hturbs)
                hlam_moys = hlaminlets * L005s / flute_longueur + hlams * (flute_longueur - L005s) / flute_longueur
                hlam_moy2s = (hlaminlets + hlams) / 2

                'Calculating the hturb_moyens
                If hturbs < hlaminlets Then
                    hturb_moyens = hlaminlets * L005s / flute_longueur + hturbs * (flute_longueur - L005s) / flute_longueur
                Else
                    hturb_moyens = hturbs
                End If

                ' The sensible coefficient takes the laminar average when turbulence is weaker
                ' than developed laminar flow; the latent coefficient always uses the laminar
                ' average.
                If hturbs < hlams Then
                    hfinal_senss = hlam_moys
                Else
                    hfinal_senss = hturb_moyens
                End If
                hfinal_lats = hlam_moys

                'Calculate Surfaces_finales:
                Surfacemin = (media_A_brute + media_A_entre) / 2
                ratios = hturb_moyens / hlam_moys

                pente = (media_A_brute - media_A_entre) / 2


                pente_us = (vitesse_flute_etablis - vitesse_flute_entres) / 2
                ' The ratio blends linearly between the two regimes, matching both ends. A ratio
                ' of 0.75 gives us = ums + pente_us / 2 and area (3·media_A_brute + media_A_entre)
                ' / 4. Ratio 1 gives the established velocity and the full area, and ratio 0.5
                ' gives the mean.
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


                'check
                uerreur = (us - uprec) / uprec

                ' The pressure drop is flute friction plus an entry term whose coefficient is
                ' flute velocity over face velocity.
                C1s = 1 * us / vitesse_face_entres
                dps = rho1 * fsup * flute_longueur * us ^ 2 / 2 / Dhs + C1s * rho1 * us ^ 2 / 2

                media_A_echanges = Surfacefinales

                ecoulement_ms = DebitMoys * rho1

                ' dps, area and mass flow are recomputed from scratch on each inner pass, so this
                ' scaling never compounds.
                If modulaire = 4 Then
                    dps = dps * 2
                    media_A_echanges = media_A_echanges * 4
                    ecoulement_ms = ecoulement_ms * 2

                End If

            Loop

            'entree()-------------------------------------------------------------------------------
            uerreur = 0.002
            nboucle = 0
            ue = ume

            ' The exhaust side repeats the supply solution with the exhaust flute height, rho3 and
            ' the exhaust face velocity.
            Do While Abs(uerreur) > 0.001
                nboucle = nboucle + 1
                uprec = ue
                vair = 0.000000000514 * (Tmoy + 273) ^ 1.8118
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


                'Calculating the Nulam
                Nulame = 2.9 + 5.34 * (1 - Exp(-flute_largeurint / flute_hauteur_inte / 6.9))

                'Calculating the hlam
                hlame = Nulame * kair / Dhe * 1.02
                hlaminlete = hlame * 1.42
                hinlete = Math.Max(hlaminlete, hturbe)
                hlam_moye = hlaminlete * L005e / flute_longueur + hlame * (flute_longueur - L005e) / flute_longueur
                hlam_moy2e = (hlaminlete + hlame) / 2

                'Calculating the hturb_moyene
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

                'Calculate Surfaces_finales:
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

                'check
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


            ' The outer loop ends only when both drops differ from the previous pass by less than
            ' 1.
            dps_new = dps - dps_old
            dpe_new = dpe - dpe_old
            If Abs(dps_new) < 1 And Abs(dpe_new) < 1 Then
                tres_neg = True
            Else
                tres_neg = False
            End If

            ' The two film coefficients combine in series; e.g. 40 and 40 give 20.
            Req_sens = 1 / (1 / hfinal_senss + 1 / hfinal_sense)
            Req_lat = 1 / (1 / hfinal_lats + 1 / hfinal_late)

            Cpair = 1004

            ' The smaller exchange area is used for every NTU and later for permeation and EATR.
            A = Min(media_A_echanges, media_A_echangee)

            ' Each NTU is UA over mass flow times Cpair.
            NTUs_sens = Req_sens * A / ecoulement_ms / Cpair
            NTUe_sens = Req_sens * A / ecoulement_me / Cpair
            NTUs_lat = Req_lat * A / ecoulement_ms / Cpair
            NTUe_lat = Req_lat * A / ecoulement_me / Cpair

            Dim coefs(4, 1) As Double
            ' The reference state depends on which inlet is warmer.
            If T1C > T3C Then
                T_ref = 24
                W_ref = 0.0093317
            Else
                T_ref = 21.1
                W_ref = 0.0075017
            End If

            ' methode_ref is fixed here, so the reference mean always pairs T1C and W1 with T_ref
            ' and W_ref.
            methode_ref = "standard_AHRI"
            If methode_ref = "vrai" Then
                Tmoy_ref = (T1C + T3C) / 2
                Wmoy_ref = (W1 + W3) / 2
            ElseIf methode_ref = "standard_AHRI" Then
                Tmoy_ref = (T1C + T_ref) / 2
                Wmoy_ref = (W1 + W_ref) / 2
            End If

            ' phi is the mean humidity ratio divided by the saturation humidity ratio from Ps at
            ' the mean temperature, using the standard 0.621945 relation.
            Tmoy_refK = Tmoy_ref + 273.15
            Pws_ref = Ps(Tmoy_refK)
            Ws_ref = 0.621945 * Pws_ref / (P - Pws_ref)
            phi = Wmoy_ref / Ws_ref
            phi_min = 0.348
            phi_lim = 0.4914
            phi_max = 0.6517
            If limite_AHRI = "plus_que_AHRI_std" Then
                phi_lim = phi_max
            End If
            ' Values below phi_min are not clamped. Otherwise phi above phi_lim with T1C > 20
            ' becomes phi_lim, and other values above phi_max become phi_max. For example, 0.55 at
            ' T1C = 25 becomes 0.4914 but stays 0.55 at T1C = 10.
            If Not (phi < phi_min) Then
                If phi > phi_lim And T1C > 20 Then
                    phi = phi_lim
                ElseIf phi > phi_max Then
                    phi = phi_max
                End If
            End If

            ' A cubic in phi gives a resistance added in series to 1/U_lat, and the latent NTUs
            ' are scaled by Ueff/Req. At phi = 0.5 this first set gives Rmem ≈ 41.39. The first
            ' set feeds the _h values and the second the _c values.
            coefs(1, 1) = -4452.9
            coefs(2, 1) = 9102
            coefs(3, 1) = -6299.6
            coefs(4, 1) = 1472.3
            Rmem = coefs(1, 1) * phi ^ 3 + coefs(2, 1) * phi ^ 2 + coefs(3, 1) * phi ^ 1 + coefs(4, 1)
            conv_lat = 0.00085502
            U_lat = Req_lat * conv_lat
            Ueff_lat = 1 / (Rmem + 1 / U_lat) / conv_lat
            NTUs_lat_h = NTUs_lat * Ueff_lat / Req_lat
            NTUe_lat_h = NTUe_lat * Ueff_lat / Req_lat

            coefs(1, 1) = -2206.3
            coefs(2, 1) = 4514.64
            coefs(3, 1) = -3129.55
            coefs(4, 1) = 709.5
            Rmem = coefs(1, 1) * phi ^ 3 + coefs(2, 1) * phi ^ 2 + coefs(3, 1) * phi ^ 1 + coefs(4, 1)
            conv_lat = 0.00085502
            U_lat = Req_lat * conv_lat
            Ueff_lat = 1 / (Rmem + 1 / U_lat) / conv_lat
            NTUs_lat_c = NTUs_lat * Ueff_lat / Req_lat
            NTUe_lat_c = NTUe_lat * Ueff_lat / Req_lat

            K1lS = 0.62
            K2lS = 0.47
            K3lS = 0
            ' Every effectiveness here has the form k1(1 - exp(-(NTU + k3)k2)). A pivot on NTU
            ' switches coefficient sets; e.g. NTU = 1 below the pivot gives 0.759 * 0.642 ≈ 0.487.
            n_c_l_s = K1lS * (1 - Exp(-(NTUs_lat_c + K3lS) * K2lS))
            n_c_l_e = K1lS * (1 - Exp(-(NTUe_lat_c + K3lS) * K2lS))

            pivot = 2.25
            If NTUs_sens > pivot Then
                k1s = 0.76
                k2s = 0.438
                k3s = 3
            Else
                k1s = 0.759
                k2s = 1.028
                k3s = 0
            End If
            n_c_s_s = k1s * (1 - Exp(-(NTUs_sens + k3s) * k2s))
            If NTUe_sens > pivot Then
                k1s = 0.76
                k2s = 0.438
                k3s = 3
            Else
                k1s = 0.759
                k2s = 1.028
                k3s = 0
            End If
            n_c_s_e = k1s * (1 - Exp(-(NTUe_sens + k3s) * k2s))

            k1lh = 0.65
            k2lh = 0.9
            k3lh = 0
            n_h_l_s = k1lh * (1 - Exp(-(NTUs_lat_h + k3lh) * k2lh))
            n_h_l_e = k1lh * (1 - Exp(-(NTUe_lat_h + k3lh) * k2lh))

            pivot = 3.5
            If NTUs_sens > pivot Then
                k1sh = 0.742
                k2sh = 0.7
                k3sh = 1
            Else
                k1sh = 0.718
                k2sh = 1.285
                k3sh = 0
            End If
            n_h_s_s = k1sh * (1 - Exp(-(NTUs_sens + k3sh) * k2sh))
            If NTUe_sens > pivot Then
                k1sh = 0.742
                k2sh = 0.7
                k3sh = 1
            Else
                k1sh = 0.718
                k2sh = 1.285
                k3sh = 0
            End If
            n_h_s_e = k1sh * (1 - Exp(-(NTUe_sens + k3sh) * k2sh))

            ' P3 is reset from dps only when both P1 and P3prem are zero. With dps = 100 and dpe =
            ' 80, P2 = -100 and P4 = -180, giving dP1..dP4 = 80, 0, 180, 100 and dPMoy = 90 for
            ' the next pass.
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
        Dim n_lat_s, n_lat_e, n_sens_s, n_sens_e As Double
        Dim Cr As Double
        Dim NTUeq_lat_s, NTUeq_sens_s, NTUeq_lat_e, NTUeq_sens_e As Double
        Dim eff_lat_s, eff_lat_e, eff_sens_s, eff_sens_e As Double
        Dim leak1, leak2, leak3, leak4 As Double
        Dim perm1, perm2, perm3, perm4 As Double
        Dim leak_tot As Double
        Dim NTU_eatr_s, NTU_eatr_e, eff_eatr_s, eff_eatr_e As Double

        Enthalpy_ref = Enthalpy(T3C, W1)
        fraction_E1 = (Enthalpy_ref - E1) / (E3 - E1)
        fraction_E3 = (E3 - Enthalpy_ref) / (E3 - E1)

        ' Between 2.2 and 34.4 the heating and cooling correlations blend linearly; T1C = 18.3
        ' gives x = 0.5, an equal mix.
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

        ' The smaller-flow side (Cr ≤ 1) is inverted at Cr = 1 and re-evaluated at the actual Cr;
        ' the other side's effectiveness is that value times Cr.
        Cr = ecoulement_ms / ecoulement_me
        If Cr <= 1 Then
            NTUeq_lat_s = NTU_INV(n_lat_s, 1)
            eff_lat_s = NTU(NTUeq_lat_s, Cr)
            eff_lat_e = eff_lat_s * Cr
            NTUeq_sens_s = NTU_INV(n_sens_s, 1)
            eff_sens_s = NTU(NTUeq_sens_s, Cr)
            eff_sens_e = eff_sens_s * Cr
        Else
            Cr = 1 / Cr
            NTUeq_lat_e = NTU_INV(n_lat_e, 1)
            eff_lat_e = NTU(NTUeq_lat_e, Cr)
            eff_lat_s = eff_lat_e * Cr
            NTUeq_sens_e = NTU_INV(n_sens_e, 1)
            eff_sens_e = NTU(NTUeq_sens_e, Cr)
            eff_sens_s = eff_sens_e * Cr
        End If

        ' The derates depend on season. The RH slope is clamped at 0, so it vanishes for RH1 ≥
        ' 33.85 in summer and above about 59.7 in winter. RH1 = 20 in summer adds 0.009 to the
        ' latent derate.
        If T1C > 21.1 Then
            eff_sens_s = eff_sens_s - 0.047
            eff_sens_e = eff_sens_e - 0.047
            RHSlopeSummer = -0.065 * RH1 + 5.2 - 3
            If RHSlopeSummer < 0 Then
                RHSlopeSummer = 0
            End If
            eff_lat_s = eff_lat_s - 0.048 - RHSlopeSummer / 100
            eff_lat_e = eff_lat_e - 0.048 - RHSlopeSummer / 100
        Else
            eff_sens_s = eff_sens_s - 0.061
            eff_sens_e = eff_sens_e - 0.061
            RHSlopeWinter = -0.1973 * RH1 + 15.787 - 4
            If RHSlopeWinter < 0 Then
                RHSlopeWinter = 0
            End If
            eff_lat_s = eff_lat_s - 0.067 - RHSlopeWinter / 100
            eff_lat_e = eff_lat_e - 0.067 - RHSlopeWinter / 100
        End If

        ' Each outlet mixes the two inlets by effectiveness; eff_sens_s = 1 makes T2C equal T3C.
        T2C = eff_sens_s * T3C + (1 - eff_sens_s) * T1C
        T4C = (1 - eff_sens_e) * T3C + eff_sens_e * T1C
        W2 = eff_lat_s * W3 + (1 - eff_lat_s) * W1
        W4 = (1 - eff_lat_e) * W3 + eff_lat_e * W1

        ' Temperatures are shifted to kelvin before Ps and f are evaluated for relative humidity.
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
        ' With equal flows both sides report the larger drop. Otherwise the higher-flow side gets
        ' it and the other is reduced. For dps = 100, dpe = 80, 1000 vs 800, APDe = 100 - 20 * 200
        ' / 1000 = 96.
        If scfms = scfme Then
            APDs = Math.Max(dps, dpe)
            APDe = Math.Max(dps, dpe)
        ElseIf scfms = Math.Max(scfms, scfme) Then
            APDs = Math.Max(dps, dpe)
            APDe = Math.Max(dps, dpe) - Math.Abs((dps - dpe) * (scfms - scfme) / Math.Max(scfms, scfme))
        Else
            APDs = Math.Max(dps, dpe) - Math.Abs((dps - dpe) * (scfms - scfme) / Math.Max(scfms, scfme))
            APDe = Math.Max(dps, dpe)
        End If

        ' Leakage is linear in |dP| below 1241 and a fixed magnitude otherwise, with sign opposite
        ' to dP. The test is signed, so large negative differences stay linear.
        If dP1 < 1241 Then
            leak1 = Sign(-dP1) * 5.3686E-08 * Abs(-dP1) * espaceur_nb * 2 * modulaire / 4
        Else
            leak1 = Sign(-dP1) * 6.65705622165804E-05 * espaceur_nb * 2 * modulaire / 4
        End If
        If dP2 < 1241 Then
            leak2 = Sign(-dP2) * 5.3686E-08 * Abs(-dP2) * espaceur_nb * 2 * modulaire / 4
        Else
            leak2 = Sign(-dP2) * 6.65705622165804E-05 * espaceur_nb * 2 * modulaire / 4
        End If
        If dP3 < 1241 Then
            leak3 = Sign(-dP3) * 5.3686E-08 * Abs(-dP3) * espaceur_nb * 2 * modulaire / 4
        Else
            leak3 = Sign(-dP3) * 6.65705622165804E-05 * espaceur_nb * 2 * modulaire / 4
        End If
        If dP4 < 1241 Then
            leak4 = Sign(-dP4) * 5.3686E-08 * Abs(-dP4) * espaceur_nb * 2 * modulaire / 4
        Else
            leak4 = Sign(-dP4) * 6.65705622165804E-05 * espaceur_nb * 2 * modulaire / 4
        End If

        ' Permeation is linear in each pressure difference over a quarter of the exchange area.
        Dim perm_coef As Double = 15 / 0.001 / 1470 / 60 * 0.000001
        perm1 = perm_coef * (A / 4) * -dP1
        perm2 = perm_coef * (A / 4) * -dP2
        perm3 = perm_coef * (A / 4) * -dP3
        perm4 = perm_coef * (A / 4) * -dP4
        leak_tot = leak1 + perm1 + leak2 + perm2 + leak3 + perm3 + leak4 + perm4

        ' Q is the supply flow, doubled when modulaire is 4, and OACF is (Q - leak_tot) / Q. For
        ' leak_tot = 0.01 and Q = 0.5 this gives 0.98.
        OACF = (-leak_tot + IIf(modulaire = 4, DebitMoys * 2, DebitMoys)) / IIf(modulaire = 4, DebitMoys * 2, DebitMoys)

        ' The coefficient grows as dPMoy becomes more negative. The resulting NTUs go through the
        ' same capacity-ratio handling before eatr0, whose result is scaled by 100.
        Dim eatr_coef As Double = 0.0000000833 * -dPMoy + 0.000195
        NTU_eatr_s = eatr_coef * A * rho1 / ecoulement_ms
        NTU_eatr_e = eatr_coef * A * rho3 / ecoulement_me
        Cr = ecoulement_ms / ecoulement_me
        If Cr <= 1 Then
            eff_eatr_s = NTU(NTU_eatr_s, Cr)
            eff_eatr_e = eff_eatr_s * Cr
        Else
            Cr = 1 / Cr
            eff_eatr_e = NTU(NTU_eatr_e, Cr)
            eff_eatr_s = eff_eatr_e * Cr
        End If

        EATR = eatr0(eff_eatr_s, eff_eatr_e, leak1, leak2, leak3, leak4, IIf(modulaire = 4, DebitMoys * 2, DebitMoys), IIf(modulaire = 4, DebitMoye * 2, DebitMoye)) * 100

        ' The frost temperature interpolates linearly between three lines in T3C across RH3 20–40;
        ' RH3 = 25 averages TFrost20 and TFrost30.
        TFrost20 = 0.8 * T3C - 35.9
        TFrost30 = 0.65 * T3C - 23.7
        TFrost40 = 0.65 * T3C - 18.2
        If RH3 <= 20 Then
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

    End Sub
End Class
