Option Compare Text
Option Strict Off
Option Explicit On

Partial Public Class ClsPlate

#Region "Variables Private internes pour routines de calculs"

    'Entrees
    '-------


    '
    '

#End Region


#Region "Variables Publiques internes pour routines de calculs"
    'Entrees
    '-------
    ' Parametres de protection antigel :
#End Region


    ' Routine pour calcul de l'echangeur à plaques.
    ' On connait les cotes, conditions d'entrée et surfaces d'ouverture  et debits en entree.
    ' On determine les performances, hauteur internes des fluets et perte de charge en consequence
    Sub ICE2()

        ' Rounding to one decimal lets the Double Select Case blocks below match the listed sizes
        ' exactly. Only 276.9, 304.8 and 342.9 set the geometry. Any other value leaves these
        ' fields as they were and leaves ncht equal to sides.
        sides = System.Math.Round(sides, 1)
        sidee = System.Math.Round(sidee, 1)

        P1 = SP1 * 248.84 / 250
        P3 = SP3 * 248.84 / 250
        P3prem = 0
        P2 = 0
        P4 = 0

        ' P2 and P4 start at 0, so the differences come only from P1 and P3. For P1 = -100 and P3
        ' = 0, dPMoy = (0+0-100-100)/4 = -50.
        dP1 = P2 - P4
        dP2 = P2 - P3
        dP3 = P1 - P4
        dP4 = P1 - P3

        dPMoy = (dP1 + dP2 + dP3 + dP4) / 4
        dPMax = System.Math.Max(System.Math.Max(System.Math.Abs(dP1), System.Math.Abs(dP2)), System.Math.Max(System.Math.Abs(dP3), System.Math.Abs(dP4)))

        'calcul du debit d'air
        DebitMoys = scfms * 0.0004719474 / section 'm3 / s
        DebitMoye = scfme * 0.0004719474 / section 'm3 / s
        'remarque pour scfm de AHRI tu peux t'appuyer sur conditions normales de fonctionnement en ventilation hygiénique de logements neufs ( décret RT 2012 de 150 m3/h soit 88.38 scfm )

        htrefdp = 2.7178 / 1000

        Dim dpconverge As Boolean = False

        'dP vitesse nulle pour ajouter au dP en fct du débit d'air
        dps = 0
        ' Seeding dps and dpe with 0 makes the first convergence test compare against zero. The
        ' loop therefore repeats unless both drops come out below 1 on the first pass.
        dpe = 0

        'Nouvelle façon de calculer (sept 2022)
        'Il faut passer par la formule dP=A.(1-exp(-B.V/C)
        'V en m3/s
        'B=1000/(ht/0,1016)
        'C=Vref/0,0061
        'Donc A, B et C dépendent de ht
        'Cas des fluets ATT ECO :
        '(optimisé le 13 septembre 2022)
        'A=182.789651293588*ht+0.0032142856999
        'B=506.186726659167*ht-0.0757142857
        'Cas des fluets REF :
        'A=590.551181102362*ht-0.605
        'B=0
        'Ou Ht est la hauteur interne des fluets

        'calcul couvercles
        'prendre ht=allongement du flute

        Do Until dpconverge = True

            Dim prec_dps = dps
            Dim prec_dpe = dpe

            Dim As2 As Double
            Dim Ae As Double

            ' Cas des fluets ATT_ECO
            Dim coefB_att_eco As Double = 506.18672665916716
            b = -0.0757142857
            Dim B_att_eco As Double = coefB_att_eco * htrefdp + b
            Dim coefA_att_eco As Double = 182.7896512935882
            b = 0.0032142857
            Dim A_att_eco As Double = coefA_att_eco * htrefdp + b

            ' Cas des fluets REF
            Dim coefB_ref As Double = 590.5511811023617
            b = -0.605
            Dim B_ref As Double = coefB_ref * htrefdp + b
            Dim coefA_ref As Double = 0
            b = -0.05
            Dim A_ref As Double = coefA_ref * htrefdp + b

            ' The sign of dPMoy decides which side gets which curve. For example, dPMoy = -249.09
            ' gives |dPMoy/249.09| = 1, so As2 = 0.5*(1-e^-1.3)/1000 = 0.000364 m and Ae =
            ' -0.05*(1-e^-1)/1000 = -0.0000316 m. A negative value makes the flute taller below.
            If dPMoy > 0 Then
                Ae = A_att_eco * (1 - Math.Exp(-B_att_eco * dPMoy / 249.088908333)) / 1000
                As2 = A_ref * (1 - Math.Exp(-B_ref * dPMoy / 249.088908333)) / 1000
            Else
                As2 = A_att_eco * (1 - Math.Exp(-B_att_eco * Math.Abs(dPMoy / 249.088908333))) / 1000
                Ae = A_ref * (1 - Math.Exp(-B_ref * Math.Abs(dPMoy / 249.088908333))) / 1000
            End If

            '
            ' 05/02/2013 on va tout déterminer par rapport aux cotés (sides)
            '

            Dim v1 As Double

            v1 = sides
            Select Case v1

                Case 276.9
                    extrusion_cote1 = 5.51688 / 1000
                    extrusion_cote2 = 15.875 / 1000
                    couvercle_H = 0.33375 * 0.0254
                    couvercle_nb = 2
                    galette_Hmax = 457.2 / 1000
                    entrecouvercle_e = 6.35 / 1000

                    espaceur_hts = spacings / 1000
                    espaceur_hte = spacinge / 1000

                    papier_e = 0.2032 / 1000
                    flute_largeurcentrecentre = 0.31 * 0.0254
                    espaceur_e = 0.000254

                Case 304.8
                    extrusion_cote1 = 5.51688 / 1000
                    extrusion_cote2 = 0.75 * 0.0254

                    couvercle_H = 3.175 / 1000
                    couvercle_nb = 2
                    galette_Hmax = 457.2 / 1000
                    entrecouvercle_e = 6.35 / 1000

                    espaceur_hts = spacings / 1000
                    espaceur_hte = spacinge / 1000

                    papier_e = 0.2032 / 1000
                    flute_largeurcentrecentre = 0.31 * 0.0254
                    espaceur_e = 0.000254

                Case 342.9
                    extrusion_cote1 = 5.51688 / 1000
                    extrusion_cote2 = 0.75 * 0.0254

                    couvercle_H = 12.7 / 1000
                    couvercle_nb = 2
                    galette_Hmax = 457.2 / 1000

                    entrecouvercle_e = 25.4 / 1000

                    espaceur_hts = spacings / 1000
                    espaceur_hte = spacinge / 1000

                    papier_e = 0.2032 / 1000
                    flute_largeurcentrecentre = 0.31 * 0.0254
                    espaceur_e = 0.000254

            End Select

            ncht = sides
            modulaire = 1
            nhht = splitheight / 1000

            '
            Dim v2 As Double

            v2 = ncht
            Select Case v2

                Case 276.9
                    ncht = 10.7 * 0.0254
                Case 304.8
                    ncht = 0.301625
                Case 342.9
                    ncht = 0.339725
            End Select

            '
            ' calcul
            face_brute_A = ncht * nhht 'm2
            '
            c_galette = ncht - extrusion_cote2 * 2

            c_entre = c_galette - extrusion_cote1 * 2
            '
            h_nette = nhht - couvercle_H * couvercle_nb

            'nb Galette
            galette_nb = CInt(Math.Ceiling(h_nette / (galette_Hmax + entrecouvercle_e)))
            entrecouvercle_nb = galette_nb - 1

            h_nette = h_nette - entrecouvercle_nb * entrecouvercle_e

            espaceur_moyen_ht = (espaceur_hts + espaceur_hte) / 2
            ' espaceur_nb is fractional and not rounded. The flute counts derived from it are
            ' fractional too.
            espaceur_nb = h_nette / espaceur_moyen_ht / 2

            '
            c_galetteint = c_galette - papier_e * 2
            flute_etabli_nbx = c_galetteint / flute_largeurcentrecentre
            flute_entre_nbx = c_entre / flute_largeurcentrecentre
            flute_etabli_nb = flute_etabli_nbx * espaceur_nb
            flute_entre_nb = flute_entre_nbx * espaceur_nb

            '
            face_entre_A = c_entre * h_nette 'm2
            face_etabli_A = c_galetteint * h_nette 'm2

            '
            flute_largeurint = flute_largeurcentrecentre - espaceur_e
            ' Internal height is the spacer pitch minus spacer thickness, paper thickness and the
            ' pressure-driven deformation. For spacings = 2.032 and no deformation, the height is
            ' 0.002032-0.000254-0.0002032 = 0.0015748 m.
            flute_hauteur_ints = espaceur_hts - espaceur_e - papier_e - As2 'm
            flute_hauteur_inte = espaceur_hte - espaceur_e - papier_e - Ae 'm
            flute_As = flute_hauteur_ints * flute_largeurint
            flute_Ae = flute_hauteur_inte * flute_largeurint
            flute_longueur = c_galette 'm
            media_A_brute = c_galetteint ^ 2 * espaceur_nb * 2 'm2
            media_A_entre = c_entre ^ 2 * espaceur_nb * 2 'm2

            debit_flute_entres = DebitMoys / flute_entre_nb 'm3/s
            debit_flute_entree = DebitMoye / flute_entre_nb 'm3/s
            debit_flute_etablis = DebitMoys / flute_etabli_nb 'm3/s
            debit_flute_etablie = DebitMoye / flute_etabli_nb 'm3/s

            '
            vitesse_face_brutes = DebitMoys / face_brute_A 'm/s
            vitesse_face_brutee = DebitMoye / face_brute_A 'm/s
            vitesse_face_entres = DebitMoys / face_entre_A 'm/s
            vitesse_face_entree = DebitMoye / face_entre_A 'm/s
            vitesse_face_etablis = DebitMoys / face_etabli_A 'm/s
            vitesse_face_etablie = DebitMoye / face_etabli_A 'm/s
            vitesse_flute_etablis = debit_flute_etablis / flute_As 'm/s
            vitesse_flute_etablie = debit_flute_etablie / flute_Ae 'm/s
            vitesse_flute_entres = debit_flute_entres / flute_As 'm/s
            vitesse_flute_entree = debit_flute_entree / flute_Ae 'm/s

            '
            Tmoy = (T1C + T3C) / 2
            ums = (vitesse_flute_entres + vitesse_flute_etablis) / 2
            ume = (vitesse_flute_entree + vitesse_flute_etablie) / 2

            uerreur = 0.002
            nboucle = 0
            us = ums
            ' uerreur is seeded at 0.002 so the loop runs at least once. It stops when us changes
            ' by less than 0.1% relative. If uprec is 0, uerreur becomes NaN, the comparison is
            ' False and the loop exits.
            Do While (System.Math.Abs(uerreur) > 0.001)
                nboucle = nboucle + 1
                uprec = us

                vair = 0.000000000514 * (Tmoy + 273) ^ 1.8118

                Asup = flute_hauteur_ints * flute_largeurint
                Psup = 2 * flute_hauteur_ints + 2 * flute_largeurint
                ' With width 0.00762 m and height 0.0015748 m, Dh = 4*1.2e-5/0.01839 = 0.00261 m.
                Dhs = 4 * Asup / Psup
                res = us * Dhs / vair
                fsup = 64 / res
                '
                ' calcul du flux premier coté
                If Tmoy < 20 Then
                    n = 0.4
                Else
                    n = 0.3
                End If
                Nuturbs = 0.023 * res ^ 0.8 * 0.707 ^ n
                kair = (0.0794 * Tmoy + 24.016) / 1000
                hturbs = Nuturbs * kair / Dhs * 1.2
                '
                L005s = 0.05 * res * Dhs
                Nulams = 2.9 + 5.34 * (1 - Math.Exp(-flute_largeurint / flute_hauteur_ints / 6.9))
                hlams = Nulams * kair / Dhs * 1.02

                hlaminlets = hlams * 1.42
                hinlets = System.Math.Max(hlaminlets, hturbs)
                hlam_moys = hlaminlets * L005s / flute_longueur + hlams * (flute_longueur - L005s) / flute_longueur
                hlam_moy2s = (hlaminlets + hlams) / 2

                If hturbs < hlaminlets Then
                    hturb_moyens = hlaminlets * L005s / flute_longueur + hturbs * (flute_longueur - L005s) / flute_longueur
                Else
                    hturb_moyens = hturbs
                End If

                'le choix de la formule de prise en compte.
                If hturbs < hlams Then
                    hfinal_senss = hlam_moys
                Else
                    hfinal_senss = hturb_moyens
                End If

                hfinal_lats = hlam_moys

                ' Calcul de la surface d'échange
                Surfacemin = (media_A_brute + media_A_entre) / 2

                ratios = hturb_moyens / hlam_moys

                pente = (media_A_brute - media_A_entre) / 2
                pente_us = (vitesse_flute_etablis - vitesse_flute_entres) / 2

                'new formula based on data (juillet 2021)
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

                '
                ' 18/02/2014 - Coefficients de pertes de charge a l'entree des flutes
                C1s = 1 * us / vitesse_face_entres
                dps = rho1 * fsup * flute_longueur * us ^ 2 / 2 / Dhs + C1s * rho1 * us ^ 2 / 2

                media_A_echanges = Surfacefinales
                '
                ecoulement_ms = DebitMoys * rho1

            Loop

            uerreur = 0.002
            nboucle = 0
            ue = ume
            Do While (System.Math.Abs(uerreur) > 0.001)
                nboucle = nboucle + 1
                uprec = ue

                vair = 0.000000000514 * (Tmoy + 273) ^ 1.8118
                '
                Aexh = flute_hauteur_inte * flute_largeurint
                Pexh = 2 * flute_hauteur_inte + 2 * flute_largeurint
                Dhe = 4 * Aexh / Pexh
                ree = ue * Dhe / vair
                fexh = 64 / ree
                '
                If Tmoy < 20 Then
                    n = 0.4
                Else
                    n = 0.3
                End If
                Nuturbe = 0.023 * ree ^ 0.8 * 0.707 ^ n
                kair = (0.0794 * Tmoy + 24.016) / 1000
                hturbe = Nuturbe * kair / Dhe * 1.2
                '
                L005e = 0.05 * ree * Dhe
                '
                Nulame = 2.9 + 5.34 * (1 - Math.Exp(-flute_largeurint / flute_hauteur_inte / 6.9))
                hlame = Nulame * kair / Dhe * 1.02
                '1.02= pour tenir compte du vrai coefficient d'echange

                'En vérité j'ai encore un hYbride classique
                '
                hlaminlete = hlame * 1.42
                hinlete = System.Math.Max(hlaminlete, hturbe)
                hlam_moye = hlaminlete * L005e / flute_longueur + hlame * (flute_longueur - L005e) / flute_longueur
                hlam_moy2e = (hlaminlete + hlame) / 2
                '
                If hturbe < hlaminlete Then
                    hturb_moyene = hlaminlete * L005e / flute_longueur + hturbe * (flute_longueur - L005e) / flute_longueur
                Else
                    hturb_moyene = hturbe
                End If

                ' ****************************************
                ' ****************************************
                ' Remarque sur le choix de laminaire ou turbulent, c'est fait par rapport à la cote avec le plus petit coef d'echange
                ' ****************************************
                ' ****************************************
                'le choix de la formule de prise en compte.
                If hturbe < hlame Then
                    hfinal_sense = hlam_moye
                Else
                    hfinal_sense = hturb_moyene
                End If
                hfinal_late = hlam_moye

                ' Calcul de la surface d'échange

                Surfacemin = (media_A_brute + media_A_entre) / 2

                ratioe = hturb_moyene / hlam_moye

                pente = (media_A_brute - media_A_entre) / 2
                pente_ue = (vitesse_flute_etablie - vitesse_flute_entree) / 2

                'new formula based on data (juillet 2021)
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

                '
                ' 18/02/2014 - Coefficients de pertes de charge a l'entree des flutes
                C1e = 1 * ue / vitesse_face_entree
                dpe = rho3 * fexh * flute_longueur * ue ^ 2 / 2 / Dhe + C1e * rho3 * ue ^ 2 / 2

                media_A_echangee = Surfacefinalee

                '
                ecoulement_me = DebitMoye * rho3

            Loop

            Dim prec_dps_ecart = dps - prec_dps
            Dim prec_dpe_ecart = dpe - prec_dpe

            If System.Math.Abs(prec_dps_ecart) < 1 And System.Math.Abs(prec_dpe_ecart) < 1 Then
                dpconverge = True
            Else
                dpconverge = False
            End If

            'coefficient global d'échange =
            Dim heglobal = (1 / (1 / hfinal_senss + 1 / hfinal_sense))
            Dim helocal = (1 / (1 / hfinal_lats + 1 / hfinal_late))

            'Bejan
            Dim cp As Double = 1004

            ' A is the smaller of the two exchange areas. It is used by the NTUs and by
            ' sound_ducteds*_mod. It is overwritten with 3.64 before the wall terms further down.
            A = System.Math.Min(media_A_echanges, media_A_echangee)
            ' NTU = h*A/(m*cp), with cp = 1004 in J/(kg K).
            Dim NUTs = heglobal * A / ecoulement_ms / cp
            Dim NUTe = heglobal * A / ecoulement_me / cp
            Dim NUTsl = helocal * A / ecoulement_ms / cp
            Dim NUTel = helocal * A / ecoulement_me / cp

            ' Efficacite
            ' detection du cas ss
            Dim eff(4, 1) As Double
            Dim Tref As Double
            Dim Wref As Double
            Dim tempref As String
            Dim Tint3 As Double
            Dim Wint3 As Double

            ' The reference indoor state depends on which stream is warmer: 24 / 0.0093317 when
            ' T1C > T3C, otherwise 21.1 / 0.0075017.
            If T1C > T3C Then
                Tint3 = 24
                Wint3 = 0.0093317
            Else
                Tint3 = 21.1
                Wint3 = 0.0075017
            End If

            tempref = "standard_AHRI"

            If tempref = "vrai" Then
                Tref = (T1C + T3C) / 2
                Wref = (W1 + W3) / 2
            ElseIf tempref = "standard_AHRI" Then
                Tref = (T1C + Tint3) / 2
                Wref = (W1 + Wint3) / 2
            End If

            Dim Tkref = Tref + 273.15
            Dim Pvaporsat = Ps(Tkref)
            ' Ws is the saturation humidity ratio. P must be in the same pressure unit as the
            ' value Ps returns.
            Dim Ws = 0.621945 * Pvaporsat / (P - Pvaporsat)
            Dim HRref = Wref / Ws

            Dim HR_mini = 0.348
            Dim HR_maxi = 0.4914
            Dim HR_maxi2 = 0.6517

            Dim maximum = "ne_depasse_pas_AHRI_std"

            If maximum = "plus_que_AHRI_std" Then
                HR_maxi = HR_maxi2
            End If

            'aucune borne basse sur l'hypothese HRref
            If HRref < HR_mini Then
                'ne rien faire
            ElseIf HRref > HR_maxi And T1C > 20 Then
                HRref = HR_maxi
            ElseIf HRref > HR_maxi2 Then
                HRref = HR_maxi2
            End If

            eff(1, 1) = -4452.9
            eff(2, 1) = 9102.0
            eff(3, 1) = -6299.6
            eff(4, 1) = 1472.3
            ' At HRref = 0.4, poly = -284.99 + 1456.32 - 2519.84 + 1472.3 = 123.79.
            Dim poly = eff(1, 1) * HRref ^ 3 + eff(2, 1) * HRref ^ 2 + eff(3, 1) * HRref ^ 1 + eff(4, 1)

            'Cas 2 sens passant dans A
            Dim D = 855.02 / 1000000
            Dim G = helocal * D
            ' F combines poly and 1/(helocal*D) in series. EFF*_cptleg is the latent NTU scaled by
            ' F/helocal.
            Dim F = 1 / (poly + 1 / G) / D

            Dim EFFs_cptleg = NUTsl * F / helocal
            Dim EFFe_cptleg = NUTel * F / helocal

            eff(1, 1) = -2206.3
            eff(2, 1) = 4514.64
            eff(3, 1) = -3129.55
            eff(4, 1) = 709.5
            poly = eff(1, 1) * HRref ^ 3 + eff(2, 1) * HRref ^ 2 + eff(3, 1) * HRref ^ 1 + eff(4, 1)

            'Cas 2 sens passant dans A
            D = 855.02 / 1000000
            G = helocal * D
            F = 1 / (poly + 1 / G) / D

            Dim EFFh_cptleg = NUTsl * F / helocal
            Dim EFFhe_cptleg = NUTel * F / helocal

            'les rendements de l'échangeur
            'black box sur configuration croisée ( assez proche selon Smart course 4.10 du CTC )

            K1lS = 0.62
            K2lS = 0.47
            K3lS = 0

            n_c_l_s = K1lS * (1 - Math.Exp(-(EFFh_cptleg + K3lS) * K2lS))
            n_c_l_e = K1lS * (1 - Math.Exp(-(EFFhe_cptleg + K3lS) * K2lS))

            pivot = 2.25

            Dim k1 As Double
            Dim k2 As Double
            Dim k3 As Double

            If NUTs > pivot Then
                k1 = 0.76
                k2 = 0.438
                k3 = 3
            Else
                k1 = 0.759
                k2 = 1.028
                k3 = 0
            End If


            ' The two branches nearly meet at the pivot. At NTUs = 2.25, 0.759*(1-e^-2.313) =
            ' 0.6839 and 0.76*(1-e^-2.2995) = 0.6838.
            n_c_s_s = k1 * (1 - Math.Exp(-(NUTs + k3) * k2))

            If NUTe > pivot Then
                k1 = 0.76
                k2 = 0.438
                k3 = 3
            Else
                k1 = 0.759
                k2 = 1.028
                k3 = 0
            End If

            n_c_s_e = k1 * (1 - Math.Exp(-(NUTe + k3) * k2))

            Dim KhK1 = 0.65
            Dim KhK2 = 0.9
            Dim KhK3 As Double = 0

            n_h_l_s = KhK1 * (1 - Math.Exp(-(EFFs_cptleg + KhK3) * KhK2))
            n_h_l_e = KhK1 * (1 - Math.Exp(-(EFFe_cptleg + KhK3) * KhK2))

            pivot = 3.5

            Dim kh1 As Double
            Dim kh2 As Double
            Dim kh3 As Double

            If NUTs > pivot Then
                kh1 = 0.742
                kh2 = 0.7
                kh3 = 1
            Else
                kh1 = 0.718
                kh2 = 1.285
                kh3 = 0
            End If

            ' At the 3.5 pivot the branches give 0.7100 and 0.7102, so switching is almost
            ' seamless.
            n_h_s_s = kh1 * (1 - Math.Exp(-(NUTs + kh3) * kh2))

            If NUTe > pivot Then
                kh1 = 0.742
                kh2 = 0.7
                kh3 = 1
            Else
                kh1 = 0.718
                kh2 = 1.285
                kh3 = 0
            End If

            n_h_s_e = kh1 * (1 - Math.Exp(-(NUTe + kh3) * kh2))

            ' solution beta version 001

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
            dPMax = System.Math.Max(System.Math.Max(System.Math.Abs(dP1), System.Math.Abs(dP2)), System.Math.Max(System.Math.Abs(dP3), System.Math.Abs(dP4)))

        Loop

        Dim HoutAint = Enthalpy(T3C, W1)

        Dim bal_s_echgee = (HoutAint - E1) / (E3 - E1)
        Dim bal_s_echgee2 = (E3 - HoutAint) / (E3 - E1)


        Dim ERh As Double
        Dim ERs As Double
        Dim ERl As Double
        Dim ERc As Double

        ' Below 2.2 °C the heating set applies and above 20 °C the cooling set. In between the two
        ' sets are blended linearly. At T1C = 11.1, x = 0.5 and each value is the mean of both
        ' sets.
        If T1C < 2.2 Then
            ERc = n_h_l_s
            ERs = n_h_l_e
            ERl = n_h_s_s
            ERh = n_h_s_e
        ElseIf T1C > 20 Then
            ERc = n_c_l_s
            ERs = n_c_l_e
            ERl = n_c_s_s
            ERh = n_c_s_e
        Else
            x = (T1C - 2.2) / (20 - 2.2)
            ERc = n_h_l_s * (1 - x) + n_c_l_s * x
            ERs = n_h_l_e * (1 - x) + n_c_l_e * x
            ERl = n_h_s_s * (1 - x) + n_c_s_s * x
            ERh = n_h_s_e * (1 - x) + n_c_s_e * x

        End If

        'Debit minimum avec rapport ET

        Dim RV = ecoulement_ms / ecoulement_me
        Dim ntu_ERc As Double
        Dim ntu_ERl As Double
        Dim ntu_ERs As Double
        Dim ntu_ERh As Double
        Dim TotcE As Double
        Dim TotcE2 As Double
        Dim TotlE As Double
        Dim TotlE2 As Double

        ' The weaker side is computed first so RV stays at or below 1. The other side then follows
        ' by multiplying by RV. For example, with a mass ratio of 0.8, TotlE2 = 0.8*TotlE.
        If RV <= 1 Then
            ntu_ERc = NTU_INV(ERc, 1)
            TotlE = NTU(ntu_ERc, RV)
            TotlE2 = TotlE * RV

            ntu_ERl = NTU_INV(ERl, 1)
            TotcE = NTU(ntu_ERl, RV)
            TotcE2 = TotcE * RV
        Else
            RV = 1 / RV

            ntu_ERs = NTU_INV(ERs, 1)
            TotlE2 = NTU(ntu_ERs, RV)
            TotlE = TotlE2 * RV

            ntu_ERh = NTU_INV(ERh, 1)
            TotcE2 = NTU(ntu_ERh, RV)
            TotcE = TotcE2 * RV
        End If


        'TotlE est le E10 entre 2°C et 24°C

        If T1C > 24 Then
            'dans le defrost
            Dim RH_def2 As Double
            ' RH1 and RH3 are in percent, so the product is divided by 10000 and capped at 0.295.
            ' At the cap f_def_mod = 15.052*(1-e^-0.0781) = 1.130. At 50%/50%, 0.25 gives 0.964.
            If RH1 * RH3 / 10000 < 0.295 Then
                RH_def2 = RH1 * RH3 / 10000
            Else
                RH_def2 = 0.295
            End If

            Dim f_def_mod As Double
            f_def_mod = 15.052 - 15.052 * Math.Exp(-0.26462 * RH_def2)

            TotlE = TotlE * f_def_mod

        End If


        ' Size-specific offsets are applied after the seasonal blend. Size 304.8 gets none.
        ' spacing is compared to 2.032 exactly.
        Select Case sides
            Case 276.9
                If T1C > 24 Then
                    TotcE = TotcE - 0.006
                Else
                    TotcE = TotcE - 0.005
                    TotlE = TotlE - 0.006
                End If
                If spacing = 2.032 Then

                    If T1C > 24 Then
                        TotcE = TotcE - 0.01
                        TotlE = TotlE - 0.01
                    Else
                        TotcE = TotcE - 0.01
                        TotlE = TotlE - 0.01
                    End If
                End If

            Case 304.8

            Case 342.9

                If T1C > 24 Then
                    TotcE = TotcE - 0.008
                Else
                    TotcE = TotcE - 0.009
                    TotlE = TotlE - 0.013
                End If

        End Select

        ' T2C = T1C + TotcE*(T3C - T1C). For T1C = 0, T3C = 20 and TotcE = 0.7, T2C = 14.
        T2C = TotcE * T3C + (1 - TotcE) * T1C
        T4C = (1 - TotcE2) * T3C + TotcE2 * T1C

        W2 = TotlE * W3 + (1 - TotlE) * W1
        W4 = (1 - TotlE2) * W3 + TotlE2 * W1

        E2 = Enthalpy(T2C, W2)
        E4 = Enthalpy(T4C, W4)

        APDs = dps
        APDe = dpe

        ' The side with more flow gets the larger drop. The other side loses |dps-dpe| times the
        ' relative flow difference. For scfms = 100, scfme = 80, dps = 60 and dpe = 40: APDs = 60
        ' and APDe = 60 - 20*20/100 = 56.
        If scfms = scfme Then '** on aurait pu utiliser scfm s et e en entree
            APDs = System.Math.Max(dps, dpe)
            APDe = System.Math.Max(dps, dpe)
        ElseIf scfms = System.Math.Max(scfms, scfme) Then
            APDs = System.Math.Max(dps, dpe)
            APDe = System.Math.Max(dps, dpe) - System.Math.Abs((dps - dpe) * (scfms - scfme) / System.Math.Max(scfms, scfme))
        Else
            APDs = System.Math.Max(dps, dpe) - System.Math.Abs((dps - dpe) * (scfms - scfme) / System.Math.Max(scfms, scfme))
            APDe = System.Math.Max(dps, dpe)
        End If

        'Fonte de parasite et perte de charge
        'J'ai selon debit
        Dim v_module_90 As Double      ' Puissance spécifique W/module
        Dim v_module_11 As Double       ' Puissance spécifique W/module
        Dim v_debit_a As Double
        Dim v_debit_b As Double
        Dim v_debit As Double
        Dim v_mod_spec As Double
        Dim v_puissance_totale As Double
        Dim v_fmod_spec As Double 'Fraction DP sur sound-ducted
        '
        v_module_90 = 0.0907
        v_module_11 = 0.13279
        v_debit = -dPMoy
        v_debit_a = -200
        v_debit_b = 200
        '
        If v_debit < v_debit_a Then
            v_mod_spec = v_module_90
        ElseIf v_debit > v_debit_b Then
            v_mod_spec = v_module_90 + v_module_11
        Else
            v_mod_spec = v_module_90 + (v_debit - v_debit_a) * v_module_11 / (v_debit_b - v_debit_a)
        End If

        'fraction du dP par rapport au sound-ducted pour calcul OACF
        v_fmod_spec = v_mod_spec * 0.00032 / 248

        'puissance specifique 5 fois celle du sound-ducted(*1) en W/(m3/s)
        v_puissance_totale = v_fmod_spec * 5 * 248

        Dim DP1_mod_prov As Double
        Dim DP2_mod_prov As Double
        Dim DP3_mod_prov As Double
        Dim DP4_mod_prov As Double

        ' v_puissance_totale equals v_fmod_spec*1240, so both branches agree at |dP| = 1240.
        ' Sign(-dP1) keeps the leak direction, and a zero difference contributes 0.
        If dP1 < 1241 Then
            DP1_mod_prov = System.Math.Sign(-dP1) * v_fmod_spec * System.Math.Abs(-dP1) * espaceur_nb * 2 * modulaire / 4
        Else
            DP1_mod_prov = System.Math.Sign(-dP1) * v_puissance_totale * espaceur_nb * 2 * modulaire / 4
        End If
        If dP2 < 1241 Then
            DP2_mod_prov = System.Math.Sign(-dP2) * v_fmod_spec * System.Math.Abs(-dP2) * espaceur_nb * 2 * modulaire / 4
        Else
            DP2_mod_prov = System.Math.Sign(-dP2) * v_puissance_totale * espaceur_nb * 2 * modulaire / 4
        End If

        If dP3 < 1241 Then
            DP3_mod_prov = System.Math.Sign(-dP3) * v_fmod_spec * System.Math.Abs(-dP3) * espaceur_nb * 2 * modulaire / 4
        Else
            DP3_mod_prov = System.Math.Sign(-dP3) * v_puissance_totale * espaceur_nb * 2 * modulaire / 4
        End If

        If dP4 < 1241 Then
            DP4_mod_prov = System.Math.Sign(-dP4) * v_fmod_spec * System.Math.Abs(-dP4) * espaceur_nb * 2 * modulaire / 4
        Else
            DP4_mod_prov = System.Math.Sign(-dP4) * v_puissance_totale * espaceur_nb * 2 * modulaire / 4
        End If

        '
        Dim Debit30 As Double 'm3/s
        Dim sound_ducteds1_mod As Double
        Dim sound_ducteds2_mod As Double
        Dim sound_ducteds3_mod As Double
        Dim sound_ducteds4_mod As Double

        ' This evaluates to 15000/1470/60*1e-6 = 1.7007e-7.
        Debit30 = 15 / 0.001 / 1470 / 60 * 0.000001 'm3/s

        sound_ducteds1_mod = Debit30 * (A / 4) * -dP1
        sound_ducteds2_mod = Debit30 * (A / 4) * -dP2
        sound_ducteds3_mod = Debit30 * (A / 4) * -dP3
        sound_ducteds4_mod = Debit30 * (A / 4) * -dP4


        Dim DH_module As Double
        '
        DH_module = DP1_mod_prov + sound_ducteds1_mod + DP2_mod_prov + sound_ducteds2_mod + DP3_mod_prov + sound_ducteds3_mod + DP4_mod_prov + sound_ducteds4_mod

        ' 1 module = 26.1 kg soit 57.4794 Lbs  ( 24 ancien niveauDH et 6 Lbs pour 2 ventilo )
        ' pas de poids de cadre
        ' nb de module =2 avec rotation
        ' 4 pour un pure flutec
        ' divisé par ext cote 1
        A = 3.64

        ' modulaire is set to 1 on every pass, so these IIf calls take DebitMoys. OACF = 1 -
        ' DH_module/DebitMoys - 0.01.
        OACF = (-DH_module + IIf(modulaire = 4, DebitMoys * 2, DebitMoys)) / IIf(modulaire = 4, DebitMoys * 2, DebitMoys) - 0.01

        'Parasitics de la paroi
        Dim v_paroi_min As Double
        Dim v_paroi_spec As Double

        v_paroi_min = 0.00018370000000000002

        If v_debit < v_debit_a Then
            v_paroi_spec = v_paroi_min
        ElseIf v_debit > v_debit_b Then
            v_paroi_spec = 0
        Else
            ' The wall term falls linearly from v_paroi_min at v_debit = -200 to 0 at 200.
            v_paroi_spec = v_paroi_min + (v_debit - v_debit_a) * (0 - v_paroi_min) / (v_debit_b - v_debit_a)
        End If

        Dim quatre_ns1ntu_Tmoy As Double
        Dim quatre_ns2ntu_Tmoy As Double
        Dim quatre_nentho2 As Double
        Dim quatre_ns2ntu As Double

        quatre_ns1ntu_Tmoy = v_paroi_spec * A * rho1 / ecoulement_ms
        quatre_ns2ntu_Tmoy = v_paroi_spec * A * rho3 / ecoulement_me

        RV = ecoulement_ms / ecoulement_me

        If RV <= 1 Then
            quatre_ns2ntu = NTU(quatre_ns1ntu_Tmoy, RV)
            quatre_nentho2 = quatre_ns2ntu * RV
        Else
            RV = 1 / RV
            quatre_nentho2 = NTU(quatre_ns2ntu_Tmoy, RV)
            quatre_ns2ntu = quatre_nentho2 * RV
        End If

        EATR = eatr0(quatre_ns2ntu, quatre_nentho2, DP1_mod_prov, DP2_mod_prov, DP3_mod_prov, DP4_mod_prov, IIf(modulaire = 4, DebitMoys * 2, DebitMoys), IIf(modulaire = 4, DebitMoye * 2, DebitMoye)) * 100

        'recalage fonction VRF AT11 leg
        P2 = P1 - APDs
        ' The pressure difference is converted back by 250/248.84 and rounded. It then falls into
        ' four bands: below -375, -375 to -250, -250 to 0, and above 0. P2 is rebuilt from APDs
        ' here. In the first band C runs from 0 at -375 to 1 at -500. Both terms agree at -375,
        ' giving -0.00835.
        If Math.Round(P2 * 250 / 248.84 - P3 * 250 / 248.84) < -375 Then
            C = ((Math.Round(P2 * 250 / 248.84 - P3 * 250 / 248.84)) - (-375)) / (-125)
            EATR += ((-0.003 * Math.Round(P2 * 250 / 248.84 - P3 * 250 / 248.84) / 250 - 0.0424) * C + (-0.0227 * Math.Round(P2 * 250 / 248.84 - P3 * 250 / 248.84) / 250 - 0.0424) * (1 - C)) * 100
        ElseIf Math.Round(P2 * 250 / 248.84 - P3 * 250 / 248.84) <= -250 Then
            ' zone limite gauche, entre -375 et -250
            C = ((Math.Round(P2 * 250 / 248.84 - P3 * 250 / 248.84)) - (-250)) / (-125)
            EATR += ((-0.0227 * Math.Round(P2 * 250 / 248.84 - P3 * 250 / 248.84) / 250 - 0.0424) * C + -(0.0212 * (((Math.Round(P2 * 250 / 248.84 - P3 * 250 / 248.84)) / 250) ^ 2 + 0.0323 * Math.Round(P2 * 250 / 248.84 - P3 * 250 / 248.84) / 250 - 0.0085)) * (1 - C)) * 100
        ElseIf Math.Round(P2 * 250 / 248.84 - P3 * 250 / 248.84) <= 0 Then
            EATR -= (0.0212 * ((Math.Round(P2 * 250 / 248.84 - P3 * 250 / 248.84)) / 250) ^ 2 + 0.0323 * Math.Round(P2 * 250 / 248.84 - P3 * 250 / 248.84) / 250 - 0.0085) * 100
        Else
            EATR += 0.007 * 100
        End If

        'Ajout protection Frosting (19/01/2024) LOCK-93
        ' Calcul de la température de frosting à partir de la relation issue du fit barchart :
        ' Frosting = f(HR pour Tout,a=-2°C), soit HRout,a = 20%, 30% et 40%
        ' TFrost,20 = 0,8 * Tinint,a - 35,9
        ' TFrost,30 = 0,65 * Tinint,a - 23,7
        ' TFrost,40 = 0,65 * Tinint,a - 18,2
        ' Pour déterminer l'intervalle de température, TFrost est linéairement interpollée par rapport au
        ' Avec HRinext,a = 20% comme limite inférieur et HRinext,a = 40% comme limite supérieure :
        ' Si HRinext,a <= 20% : TFrost = TFrost,20
        ' Si HRinext,a > 20% et HRinext,a <= 30% : TFrost = Z * TFrost,30 + (1-Z) * TFrost,20
        ' Si HRinext,a > 30% et HRinext,a <= 40% : TFrost = Z * TFrost,40 + (1-Z) * TFrost,30
        ' Avec Z = (HRinext,a-20%)/10% si HRinext,a > 20% et HRinext,a <= 30%, Z = (HRinext,a-30%)/10% si HRinext,a > 30% et HRinext,a <= 40%
        ' Si HRinext,a > 40% : TFrost = TFrost,40
        '
        TFrost20 = 0.8 * T3C - 35.9
        TFrost30 = 0.65 * T3C - 23.7
        TFrost40 = 0.65 * T3C - 18.2
        '
        'Calcul pour chaque intervalle de temperature de frosting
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
        'Test
        If T1C < TFrost Then
            FlagFrost = True
        End If

    End Sub

End Class
