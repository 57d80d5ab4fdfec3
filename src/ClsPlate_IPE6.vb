' Models a plate air-to-air exchanger core and a four-core chain built from it. IPE6_core finds a
' plate length from the nominal side and derives the channel geometry. It then iterates pressure
' drops, transfer coefficients and effectivenesses until both streams' pressure drops settle,
' leaving outlet states, leakage, OACF and EATR in class fields. test_SAM runs four core stages
' and passes one stage's outlet fields in as the next stage's inlet fields; it saves the original
' inlets first and restores them at the end. Option Compare Text makes every string Select Case
' here case-insensitive.
Option Compare Text

Partial Public Class ClsPlate

    ''' <summary>
    ''' Sizes the core from sides, spacing and height, converting them to metres in place and back
    ''' to millimetres at the end. The early exit for an unlisted size happens before that
    ''' conversion, so those fields stay in millimetres. The caller sets the inlet pressures P1
    ''' and P3.
    ''' </summary>
    Public Sub IPE6_core()
        ' cette fonction ne modifie pas les dimensions de la centrale en entrée de sub
        sides = Math.Round(sides, 1)
        sidee = Math.Round(sidee, 1)
        Dim he As Double, ho As Double, hp As Double, ep As Double, alpha As Double
        Dim deltae As Double, deltaP As Double
        Dim Lf As Double
        ' Lf is an inch length times 25.4. A metric side and its inch twin share one length, so
        ' 600 and 609.6 both give 599.948 mm. Any other side leaves Lf at 0, which the next check
        ' catches.
        Select Case sides
            Case 482.6, 500
                Lf = 19.33 * 25.4
            Case 600, 609.6
                Lf = 23.62 * 25.4
            Case 685.8
                Lf = 27.56 * 25.4
            Case 850, 863.6
                Lf = 33.47 * 25.4
            Case 1000, 1016
                Lf = 39.37 * 25.4
            Case 1219.2
                Lf = 47.24 * 25.4
            Case 1397
                Lf = 55.12 * 25.4
            Case 1701.8
                Lf = 66.93 * 25.4
            Case 2006.6
                Lf = 78.74 * 25.4
        End Select
        If Lf = 0 Then
            Err = True
            ErrMsg = "IPE6 called for a square not available"
            Exit Sub
        End If

        ' Each test allows 0.0254 mm around a nominal spacing in millimetres. A match sets the
        ' per-side spacing in metres, so spacing 3.048 (0.12 × 25.4) maps to 0.0031. Both sides
        ' always get the same spacing.
        If Math.Abs(spacing - 2.54) < 0.0254 Then
            spacings = 0.0025
            spacinge = spacings
        ElseIf Math.Abs(spacing - 0.12 * 25.4) < 0.0254 Then
            spacings = 0.0031
            spacinge = spacings
        ElseIf Math.Abs(spacing - 4.064) < 0.0254 Then
            spacings = 0.004
            spacinge = spacings
        ElseIf Math.Abs(spacing - 0.15 * 25.4) < 0.0254 Then
            spacings = 0.0038
            spacinge = spacings
        ElseIf Math.Abs(spacing - 0.18 * 25.4) < 0.0254 Then
            spacings = 0.0045
            spacinge = spacings
        Else
            Err = True
            ErrMsg = "IPE6 called for a spacing not available"
            Exit Sub
        End If
        spacing = spacing / 1000
        sides = sides / 1000
        Lf = Lf / 1000
        sidee = sidee / 1000
        height = height / 1000
        ' Face area Lf × height in m², times 10.76391 gives ft². scfm divided by it later is
        ' therefore feet per minute.
        Dim surfacef As Double = Lf * height * 10.76391

        ' Dividing by 2118.88 turns cfm into m³/s, matching the 2.11888 cfm per L/s used in
        ' clsConvertion.
        Dim Qs As Double = scfms / 2118.88
        Dim Qe As Double = scfme / 2118.88
        Dim nb_modules As Integer ' # centrales plaques dans une maison
        ' Cores wider than 1.2446 m are modelled as four half-size modules. Each flow is divided
        ' by √4 = 2, not 4, and the loop multiplies by √4 again. For example, sides 1.397 becomes
        ' 0.6985 with Qs halved.
        If sides > 1.2446 Then
            sides = sides / 2
            sidee = sidee / 2
            Lf = Lf / 2
            nb_modules = 4
            Qs = Qs / (nb_modules ^ 0.5)
            Qe = Qe / (nb_modules ^ 0.5)
        Else
            nb_modules = 1
        End If
        ' How each value is used below: ho is removed ferme times from the height, hp times the
        ' separator count, ep + hp sets that count, he is trimmed twice from Lf and alpha twice
        ' more from Lp.
        Select Case "IPE5"
            Case "IPE5"
                ho = 0.875 * 0.0254
                hp = 0.003175
                ep = 14 * 0.0254
                alpha = 0.023368
                he = 0.019812
            Case "IPE5_no_separator"
                ho = 0.875 * 0.0254
                hp = 0.875 * 0.0254
                ep = 1.8288
                alpha = 0.023368
                he = 0.019812
            Case "Gaontech"
                ho = 0.020000000004999997
                hp = 0.003175
                ep = 14 * 0.0254
                alpha = 0.014999999997400001
                he = 0.003175
        End Select

        Dim ferme As Integer = 2 ' # spaces sealed
        ' Test for different membrane materials
        Select Case Membrane_name
            Case "Fortuneway"
                deltae = 0.00005
                deltaP = 0.00002
            Case "ERpaper"
                deltae = 0.000055
                deltaP = 0.00004
            Case "Original_value"
                deltae = 0.00008
                deltaP = 0.06 / 1000
        End Select

        Dim Tm As Double = (T1C + T3C) / 2
        Dim Lp As Double = Lf - 2 * he
        Dim gap As Double = spacings - deltaP
        ' Wave pitch comes from an exponential fit in inches: the gap × 39.37 goes in and the
        ' result × 0.0254 comes out in metres. Gap 0.00248 gives (0.09764 − 0.3358) / 0.1654 =
        ' −1.440, e^−1.440 = 0.2369 in, so the pitch is 0.006017 m.
        Dim pitch As Double = Math.Exp((gap * 39.36996 - 0.3358) / 0.1654) * 0.0254
        Dim Hcore As Double = height - ho * ferme
        ' Height 0.6 gives Hcore 0.6 − 2 × 0.022225 = 0.55555. Divided by 0.358775 that is 1.548,
        ' which rounds up to 2, so there is 1 separator and Hcore becomes 0.552375.
        Dim nb_sep As Integer = CInt(Math.Ceiling(Hcore / (ep + hp)) - 1)
        Hcore = Hcore - nb_sep * hp
        Dim Lfin As Double = Lp - 2 * alpha
        Dim shape As String = "sinus"
        Dim Rm As Double = 25
        Dim rho As Double = 1.1614
        Dim kair As Double = 0.0263
        Dim Dva As Double = 25
        Dva = Dva / 1000000
        Dim Cp As Double = 1007
        Dim km As Double = 0.1
        Dim C1 As Double = 1080
        Dim Pvs As Double = 1.2700000000000002E-09
        Dim C2 As Double = 0.62
        Dim Dv As Double = Dva
        Dim nb_waves As Double = Lfin / pitch
        Dim bond_w As Double = 0.002125
        Dim bond_a As Double = 0.0017000000000000001
        Dim A_bond As Double = nb_waves * bond_a * Lp
        ' f_open is the fraction of plate length not covered by the bond strips. It shrinks the
        ' latent area A_lat, while A_sens keeps the full plate.
        Dim f_open As Double = 1 - nb_waves * bond_w / Lp
        Dim A_plate As Double = Lfin ^ 2 - A_bond
        ' One channel per gap plus membrane thickness.
        Dim nb_channels As Double = Hcore / (gap + deltaP)
        Dim A_lat As Double = A_plate * nb_channels * f_open
        Dim A_sens As Double = A_plate * nb_channels
        Dim aspect As Double = pitch / gap
        Dim ratio_m As Double = deltae / pitch
        Dim offset As Double = -0.09 * gap
        ' The crest is lowered by the membrane thickness. This also sets the class fields A and
        ' Perimeter, from which Dh = 4A / P follows.
        Dim dims As (Double, Double, Double) = calculdim_v2(shape, pitch, gap - deltae, offset)
        A = dims.Item1
        Perimeter = dims.Item2
        Dim Dh As Double = 4 * A / Perimeter
        Dim NuSh As (Double, Double, Double) = Nu_Sh_Zhang(shape, aspect, ratio_m)
        Dim Nu_s As Double = NuSh.Item1
        Dim Sh_s As Double = NuSh.Item2
        Dim fRe As Double = NuSh.Item3
        ' Rk and Rd are the membrane's conductive and diffusive resistances relative to the air
        ' gap. Passed as R, they move Nu_m and Sh_m from the uniform-temperature value toward the
        ' uniform-flux value.
        Dim Rk As Double = km * deltaP / kair / gap
        Dim Rd As Double = C1 * deltaP * Pvs * C2 / rho / Dv / gap
        Dim theta As Double = Math.Atan(pitch / 2 / gap) * 360 / 2 / Math.PI
        Dim Nu_m As Double = Nu_Sh_Zhang_chap5(shape, aspect, theta, Rk)
        Dim Sh_m As Double = Nu_Sh_Zhang_chap5(shape, aspect, theta, Rd)
        Dim Lflow As Double = Lp
        ' The profile at mid-membrane gives the perimeter for the membrane volume. Both that
        ' volume and the flow area are halved because each stream uses half the channels.
        dims = calculdim_v2(shape, pitch, gap - deltae / 2, offset)
        Dim Perim_mid As Double = dims.Item2
        nb_waves = Lfin / pitch
        Dim V_mem As Double = nb_waves * Perim_mid * deltae * nb_channels / 2
        Dim A_flow As Double = Lfin * gap * nb_channels / 2 - V_mem
        Dim L_side As Double = (Perimeter - pitch) / 2
        Dim nb_sides As Double = 2
        Dim frac_sens As Double = (pitch + nb_sides * L_side) / Perimeter
        Dim h_conv As Double = kair * (frac_sens * Nu_s + (1 - frac_sens) * Nu_m) / Dh
        Dim h_mass As Double = (frac_sens * Sh_s + (1 - frac_sens) * Sh_m) * Dva / Dh

        ' The seeds are zero pressure drops and outlets equal to inlets, so the first pass
        ' evaluates properties at inlet temperatures.
        APDs = 0
        APDe = 0
        T2C = T1C
        T4C = T3C

        Dim it As Integer
        Dim exitloop As Boolean
        exitloop = False
        it = 0
        Dim dPMoyabs As Double
        Dim delta_dhs As Double, delta_dhe As Double
        Dim Qs_tot As Double, Qe_tot As Double, NTU_l As Double, Cr As Double
        ' The loop repeats until the combined change in the two pressure drops between passes is
        ' below 1.
        Do While exitloop = False
            it = it + 1
            Dim APDs_prev As Double = APDs
            Dim APDe_prev As Double = APDe

            P2 = P1 - APDs
            P4 = P3 - APDe

            ' These are the four cross-stream differences, supply inlet or outlet minus exhaust
            ' inlet or outlet, and dPMoy is their mean.
            dP1 = P2 - P4
            dP2 = P2 - P3
            dP3 = P1 - P4
            dP4 = P1 - P3
            dPMoy = dP1 / 4 + dP2 / 4 + dP3 / 4 + dP4 / 4

            Dim aT As Double = 0.004024468770122344
            Dim bT As Double = -0.00010160030642652419
            Dim aN As Double = 0.004024468770122344
            Dim bN As Double = 0.0001524004596397863

            ' Positive dPMoy means the supply is at higher pressure. The exhaust channels then
            ' narrow by up to bN, and the supply's bT term is negative and clamped to 0. dPMoy =
            ' 100 gives delta_dhe = 0.0001524 × (1 − e^−0.4024) ≈ 5.05e-5 m. A negative mean swaps
            ' the roles.
            dPMoyabs = dPMoy
            If (dPMoy < 0) Then
                dPMoyabs = -dPMoy
                delta_dhe = bT * (1 - Math.Exp(-aT * dPMoyabs))
                delta_dhs = bN * (1 - Math.Exp(-aN * dPMoyabs))
            ElseIf (dPMoy >= 0) Then
                delta_dhs = bT * (1 - Math.Exp(-aT * dPMoy))
                delta_dhe = bN * (1 - Math.Exp(-aN * dPMoy))
            End If

            If delta_dhs < 0 Then delta_dhs = 0
            If delta_dhe < 0 Then delta_dhe = 0

            Dhs = Dh - delta_dhs
            Dhe = Dh - delta_dhe

            ' Flow area shrinks by the same ratio as the hydraulic diameter.
            Dim kDhs As Double = Dhs / Dh
            Dim kDhe As Double = Dhe / Dh
            Dim A_flow_s As Double = A_flow * kDhs
            Dim A_flow_e As Double = A_flow * kDhe
            Dim vs As Double = Qs / A_flow_s
            Dim ve As Double = Qe / A_flow_e
            Dim Tms As Double = (T1C + T2C) / 2
            Dim Tme As Double = (T3C + T4C) / 2
            ' Kinematic viscosity is a power law of absolute temperature at the stream's mean
            ' temperature.
            Dim visc_s As Double = 5.14E-10 * (Tms + 273) ^ 1.8118
            Dim visc_e As Double = 5.14E-10 * (Tme + 273) ^ 1.8118
            res = vs * Dhs / visc_s
            ree = ve * Dhe / visc_e
            Dim face_s As Double = scfms / surfacef
            Dim face_e As Double = scfme / surfacef
            ' 0.00508 turns fpm into m/s. Kc, the channel-to-face velocity ratio, scales a
            ' velocity-head entry loss that is added to the friction term.
            Dim vface_s As Double = 0.00508 * face_s
            Dim vface_e As Double = 0.00508 * face_e
            ' fRe from Nu_Sh_Zhang is already the Darcy product, so dividing by Re gives the Darcy
            ' friction factor used with L / Dh.
            Dim f_s As Double = fRe / res
            Dim Kc As Double = 1 * vs / vface_s
            Dim dPs As Double = rho * f_s * Lflow * vs ^ 2 / 2 / Dhs + Kc * rho * vs ^ 2 / 2
            Dim f_e As Double = fRe / ree
            Kc = 1 * ve / vface_e
            Dim dPe As Double = rho * f_e * Lflow * ve ^ 2 / 2 / Dhe + Kc * rho * ve ^ 2 / 2
            ' The sensible coefficient comes from the length-weighted laminar correlation at the
            ' current Re and mean temperature.
            hfinal_senss = calcul_h_parralel_plate_Michel(res, Dhs, aspect, Tms, Lflow)
            hfinal_sense = calcul_h_parralel_plate_Michel(ree, Dhe, aspect, Tme, Lflow)
            Dim A_sens_tot As Double = A_sens * nb_modules
            Dim A_lat_tot As Double = A_lat * nb_modules
            ' Multiplying by √4 = 2 undoes the split made before the loop, so pressure drops and
            ' flows describe the whole core.
            APDs = dPs * nb_modules ^ 0.5
            APDe = dPe * nb_modules ^ 0.5
            Qs_tot = Qs * nb_modules ^ 0.5
            Qe_tot = Qe * nb_modules ^ 0.5
            Dim Qmin As Double = Math.Min(Qs_tot, Qe_tot)
            Dim Qmax As Double = Math.Max(Qs_tot, Qe_tot)
            cmin = rho * Cp * Qmin
            cmax = rho * Cp * Qmax
            ' Sensible U is the two film coefficients in series. Um adds the membrane resistance
            ' Rm between two mass-transfer films.
            us = (hfinal_senss ^ (-1) + hfinal_sense ^ (-1)) ^ (-1)
            Dim Um As Double = (h_mass ^ (-1) + Rm + h_mass ^ (-1)) ^ (-1)
            Dim Uh As Double = (h_conv ^ (-1) + h_conv ^ (-1)) ^ (-1)
            Dim NTU_s As Double = us * A_sens_tot / cmin
            ' Um is a velocity because h_mass = Sh × D / Dh, so dividing by volumetric Qmin, not
            ' cmin, makes NTU_l dimensionless.
            NTU_l = Um * A_lat_tot / Qmin
            Cr = Qs_tot / Qe_tot
            ' The heating (n_h) and cooling (n_c) fits are balanced-flow effectivenesses and are
            ' shared by both streams. The real flow ratio is applied further down.
            n_h_s_s = eff_IKEA(NTU_s, 6, 2, 0.71, 0.97, 1)
            n_h_s_e = n_h_s_s
            n_c_s_s = eff_IKEA(NTU_s, 6, 2, 0.67, 1, 1)
            n_c_s_e = n_c_s_s
            n_h_l_s = eff_IKEA(NTU_l, 6, 0.83, 0.49, 1, 1)
            n_h_l_e = n_h_l_s
            n_c_l_s = eff_IKEA(NTU_l, 6, 1.1, 0.46, 1, 1)
            n_c_l_e = n_c_l_s
            P2 = P1 - APDs
            P4 = P3 - APDe
            Dim conv As Double = Math.Abs(APDs_prev - APDs) + Math.Abs(APDe_prev - APDe)

            Dim eff_l_s As Double, eff_l_e As Double, eff_s_s As Double, eff_s_e As Double
            ' Heating fits apply below 2.2 °C outdoor and cooling fits above 34.4. In between they
            ' blend linearly; T1C = 18.3 gives x = 0.5. x is a class field and is reused for the
            ' frost index.
            If T1C < 2.2 Then
                eff_l_s = n_h_l_s
                eff_l_e = n_h_l_e
                eff_s_s = n_h_s_s
                eff_s_e = n_h_s_e
            ElseIf T1C > 34.4 Then
                eff_l_s = n_c_l_s
                eff_l_e = n_c_l_e
                eff_s_s = n_c_s_s
                eff_s_e = n_c_s_e
            Else
                x = (T1C - 2.2) / 32.2
                eff_l_s = n_h_l_s * (1 - x) + n_c_l_s * x
                eff_l_e = n_h_l_e * (1 - x) + n_c_l_e * x
                eff_s_s = n_h_s_s * (1 - x) + n_c_s_s * x
                eff_s_e = n_h_s_e * (1 - x) + n_c_s_e * x
            End If

            Dim eff_lat_s As Double, eff_lat_e As Double, eff_sens_s As Double, eff_sens_e As Double
            ' Each balanced effectiveness is turned back into an NTU at Cr = 1, then re-evaluated
            ' at the real ratio. The smaller stream gets that value and the other gets it times
            ' Cr. Cr is inverted when above 1, so it leaves the loop at or below 1.
            If Cr <= 1 Then
                Dim ntu_ls As Double = NTU_INV(eff_l_s, 1)
                eff_lat_s = NTU(ntu_ls, Cr)
                eff_lat_e = eff_lat_s * Cr
                Dim ntu_ss As Double = NTU_INV(eff_s_s, 1)
                eff_sens_s = NTU(ntu_ss, Cr)
                eff_sens_e = eff_sens_s * Cr
            Else
                Cr = 1 / Cr
                Dim ntu_le As Double = NTU_INV(eff_l_e, 1)
                eff_lat_e = NTU(ntu_le, Cr)
                eff_lat_s = eff_lat_e * Cr
                Dim ntu_se As Double = NTU_INV(eff_s_e, 1)
                eff_sens_e = NTU(ntu_se, Cr)
                eff_sens_s = eff_sens_e * Cr
            End If

            ' Each outlet moves from its own inlet toward the other stream's inlet by its
            ' effectiveness. Temperatures use the sensible values and humidity ratios use the
            ' latent ones.
            T2C = eff_sens_s * T3C + (1 - eff_sens_s) * T1C
            T4C = (1 - eff_sens_e) * T3C + eff_sens_e * T1C
            W2 = eff_lat_s * W3 + (1 - eff_lat_s) * W1
            W4 = (1 - eff_lat_e) * W3 + eff_lat_e * W1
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
            ' The test comes after the outlets are updated, so the exit keeps the last pass's
            ' states.
            If conv < 1 Then
                exitloop = True
            End If
        Loop

        ' The frost index grows with colder outdoor air, exhaust humidity and Cr^0.4, using the Cr
        ' of at most 1 left by the loop. FlagFrost is raised when the resulting thickness exceeds
        ' eplast.
        x = -T1C * RH3 / 100 * Cr ^ 0.4
        Dim frost_idx As Double = 0.1381 * x - 0.3081
        Dim c_frost1 As Double = 0.0020897
        Dim c_frost2 As Double = 0.0062062
        Dim frost_thick As Double = frost_idx * c_frost1 / c_frost2 / Dhe * pitch
        Dim frost_lim As Double = eplast
        If frost_thick > frost_lim Then
            FlagFrost = True
        Else
            FlagFrost = False
        End If

        Dim leak_factor As Double
        ' The factor is 1 up to 124.24 and falls linearly to 0 at 372.72 (1.5 × 248.48); 248.48
        ' gives 0.5. It only scales ERpaper's diffusion.
        If dPMoy < 124.24 Then
            leak_factor = 1
        ElseIf dPMoy >= 124.24 And dPMoy < 1.5 * 248.48 Then
            leak_factor = 1 - (dPMoy - 124.24) / 248.48
        ElseIf dPMoy >= 1.5 Then
            leak_factor = 0
        End If

        Dim leak_v As Double, diff_m As Double, diff_ref As Double
        Select Case Membrane_name
            Case "Fortuneway"
                leak_v = 0.076
                diff_m = 0.000001
                diff_ref = 0.5288
            Case "ERpaper"
                leak_v = 0.096
                diff_m = 0.009 * leak_factor
                diff_ref = 0.5288
        End Select
        ' leak_v becomes a leakage flow per unit pressure difference. Each of the four differences
        ' drives a quarter of it, signed by −dP, over all channels and modules.
        Dim leak_coef As Double = leak_v / 2118.88 / 248.48
        Dim leak1 As Double = Math.Sign(-dP1) * leak_coef / 4 * Math.Abs(-dP1) * nb_channels * nb_modules
        Dim leak2 As Double = Math.Sign(-dP2) * leak_coef / 4 * Math.Abs(-dP2) * nb_channels * nb_modules
        Dim leak3 As Double = Math.Sign(-dP3) * leak_coef / 4 * Math.Abs(-dP3) * nb_channels * nb_modules
        Dim leak4 As Double = Math.Sign(-dP4) * leak_coef / 4 * Math.Abs(-dP4) * nb_channels * nb_modules
        Dim perm As Double = 0 / 0.001 / 1470 / 60 * 0.000001
        Dim diff1 As Double = perm * (A / 4) * -dP1
        Dim diff2 As Double = perm * (A / 4) * -dP2
        Dim diff3 As Double = perm * (A / 4) * -dP3
        Dim diff4 As Double = perm * (A / 4) * -dP4
        Dim leak_tot As Double = leak1 + diff1 + leak2 + diff2 + leak3 + diff3 + leak4 + diff4
        ' From here on the class field A holds 3.64 rather than the channel area.
        A = 3.64
        ' OACF is the supply flow net of leakage over the supply flow, so a leak_tot of 0.01 on
        ' 0.5 gives 0.98.
        OACF = (-leak_tot + Qs_tot) / Qs_tot
        ' The transfer NTU scales the latent NTU by diff_m / diff_ref, and the same Cr convention
        ' as in the loop is reused.
        Dim NTU_eatr As Double = diff_m * NTU_l / diff_ref
        Dim eff_eatr_s As Double, eff_eatr_e As Double
        Cr = Qs_tot / Qe_tot
        If Cr <= 1 Then
            eff_eatr_s = NTU(NTU_eatr, Cr)
            eff_eatr_e = eff_eatr_s * Cr
        Else
            Cr = 1 / Cr
            eff_eatr_e = NTU(NTU_eatr, Cr)
            eff_eatr_s = eff_eatr_e * Cr
        End If
        EATR = eatr0(eff_eatr_s, eff_eatr_e, leak1, leak2, leak3, leak4, Qs_tot, Qe_tot) * 100

        If nb_modules = 4 Then
            sides = sides * 2
            sidee = sidee * 2
            Lf = Lf * 2
        End If
        ' sides and sidee were doubled back above when the core was split, so these restore the
        ' caller's millimetre values. modulaire records 1 or 4.
        sides = sides * 1000
        sidee = sidee * 1000
        height = height * 1000
        spacing = spacing * 1000
        modulaire = nb_modules
    End Sub

    Sub test_SAM()

        'Initialisation des vars globales
        mfm1 = mf1 * 3600 / 2 / ((height - 50) / 1000)
        mfm3 = mf3 * 3600 / 2 / ((height - 50) / 1000)

        ' Each core carries half the total flow. The values are doubled back at the end.
        scfme = scfme / 2
        scfms = scfms / 2

        ' These copies let stage 3 reset the exhaust inlet and let the end of the sub restore both
        ' inlets.
        T1CO = T1C
        RH1O = RH1
        W1O = W1

        T3CO = T3C
        RH3O = RH3
        W3O = W3

        T1K = T1C + 273.15
        Ps1 = Ps(T1K)
        P1 = Ps1 * RH1 / 100
        T3K = T3C + 273.15
        Ps3 = Ps(T3K)
        P3 = Ps3 * RH3 / 100
        ' The inlet static pressures used by the cores come from SP1 and SP3.
        P1 = SP1 * 248.84 / 250
        P3 = SP3 * 248.84 / 250
        P1O = P1
        P3O = P3
        P3prem = 0
        P2 = 0
        P4 = 0

        ' With core_type fixed, stages 1 and 4 call IPE6_core.
        Dim core_type As String = "IPE6"
        Select Case core_type
            Case "IPE5"
                sidesIPE5 = Math.Round(sides, 1)
                sideeIPE5 = Math.Round(sides, 1)
                IPE5_core_forSAM()
            Case "IPE6"
                IPE6_core()
        End Select
        If T1C < TFrost Then Flagfrost1 = True Else Flagfrost1 = False
        T21C = T2C
        RH21 = RH2
        W21 = W2
        T41C = T4C
        W41 = W4
        RH41 = RH4
        APDs1 = APDs
        APDe1 = APDe
        P21 = P2
        P41 = P4
        EATR1 = EATR
        OACF1 = OACF

        ' Stage 2 takes stage 1's exhaust outlet as its exhaust inlet with the original supply
        ' inlet. A side matching no Case calls nothing, leaving stage 1's results in the fields.
        T3C = T41C
        RH3 = RH41
        W3 = W41
        P3 = P41
        Select Case sides
            Case 500
                Hoval_core_219()
            Case 600, 609.6
                Hoval_core_224()
            Case 685.8
                Hoval_core_227()
            Case 850, 863.6
                Hoval_core_234()
            Case 1000, 1016
                Hoval_core_240()
        End Select
        If T4C < 3.3 Then
            Flagfrost2 = True
        Else
            Flagfrost2 = False
        End If
        T22C = T2C
        RH22 = RH2
        W22 = W2
        T42C = T4C
        W42 = W4
        RH42 = RH4
        APDs2 = APDs
        APDe2 = APDe
        P22 = P1 - APDs
        P42 = P3 - APDe
        EATR2 = EATR
        OACF2 = OACF

        ' Stage 3 takes stage 1's supply outlet and the original exhaust inlet.
        T1C = T21C
        RH1 = RH21
        W1 = W21
        P1 = P21
        T3C = T3CO
        RH3 = RH3O
        W3 = W3O
        P3 = P3O
        Select Case sides
            Case 500
                Hoval_core_219()
            Case 600, 609.6
                Hoval_core_224()
            Case 685.8
                Hoval_core_227()
            Case 850, 863.6
                Hoval_core_234()
            Case 1000, 1016
                Hoval_core_240()
        End Select
        If T4C < 3.3 Then
            Flagfrost3 = True
        Else
            Flagfrost3 = False
        End If
        T23C = T2C
        RH23 = RH2
        W23 = W2
        T43C = T4C
        W43 = W4
        RH43 = RH4
        APDs3 = APDs
        APDe3 = APDe
        P23 = P21 - APDs
        P43 = SP3 * 248.84 / 250 - APDe
        EATR3 = EATR
        OACF3 = OACF

        ' Stage 4 takes stage 2's supply outlet and stage 3's exhaust outlet.
        T1C = T22C
        RH1 = RH22
        W1 = W22
        P1 = P22
        T3C = T43C
        RH3 = RH43
        W3 = W43
        P3 = P43
        Select Case core_type
            Case "IPE5"
                sidesIPE5 = Math.Round(sides, 1)
                sideeIPE5 = Math.Round(sides, 1)
                IPE5_core_forSAM()
            Case "IPE6"
                IPE6_core()
        End Select
        If T1C < TFrost Then Flagfrost4 = True Else Flagfrost4 = False
        T24C = T2C
        RH24 = RH2
        W24 = W2
        T44C = T4C
        W44 = W4
        RH44 = RH4
        APDs4 = APDs
        APDe4 = APDe
        P24 = P22 - APDs
        P44 = P43 - APDe
        EATR4 = EATR
        OACF4 = OACF

        T1C = T1CO
        RH1 = RH1O
        W1 = W1O
        T3C = T3CO
        RH3 = RH3O
        W3 = W3O

        ' Outlets average the two parallel paths: supply leaves stages 3 and 4, and exhaust leaves
        ' stages 2 and 4.
        T2C = (T23C + T24C) / 2
        W2 = (W23 + W24) / 2
        T4C = (T42C + T44C) / 2
        W4 = (W42 + W44) / 2
        ' Each supply path crosses two cores in series (1 then 3, or 2 then 4), each exhaust path
        ' 1 then 2, or 3 then 4, and the larger sum governs.
        APDs = Math.Max(APDs1 + APDs3, APDs2 + APDs4)
        If sides = 500 Then
            APDe = Math.Max(APDe1 + APDe2, APDe3 + APDe4)
        Else
            APDe = Math.Max(APDe1 + APDe2, APDe3 + APDe4)
        End If
        ' Stage ratios on a path combine as r1 + r2 − 1, so 0.98 and 0.97 give 0.95. EATR adds
        ' along a path, and the larger path governs.
        OACF = Math.Max(OACF1 + OACF3 - 1, OACF2 + OACF4 - 1)
        EATR = Math.Max(EATR1 + EATR3, EATR2 + EATR4)
        ' A frost flag on any stage sets FlagFrost.
        If (Flagfrost1 Or Flagfrost2 Or Flagfrost3 Or Flagfrost4) = True Then
            FlagFrost = True
        Else
            FlagFrost = False
        End If

        scfme = scfme * 2
        scfms = scfms * 2
    End Sub

    ''' <summary>
    ''' Cross-section of one channel: the sine wave y = offset + (height - offset)(1 - cos)/2 over
    ''' one pitch, lying flat on the plate where it would dip below it. Returns the flow area, the
    ''' wetted perimeter (base of width pitch plus the raised wave) and the hydraulic diameter.
    ''' Only the sine shape is modelled.
    ''' </summary>
    Public Function calculdim_v2(ByVal shape As String, ByVal pitch As Double, ByVal height As Double, ByVal offset As Double) As (Double, Double, Double)
        ' The profile is integrated by the trapezoid rule over 400 steps. With a negative offset
        ' the ends are clamped to 0, so they add area only where raised and add no wave length.
        Dim area As Double, wave As Double, y As Double, yprev As Double = 0, i As Integer
        For i = 1 To 400
            y = Math.Max(0, offset + (height - offset) * (1 - Math.Cos(2 * Math.PI * i / 400)) / 2)
            area = area + (y + yprev) / 2 * pitch / 400
            If y > 0 Or yprev > 0 Then wave = wave + Math.Sqrt((pitch / 400) ^ 2 + (y - yprev) ^ 2)
            yprev = y
        Next
        Return (area, pitch + wave, 4 * area / (pitch + wave))
    End Function

    ''' <summary>
    ''' Fully developed laminar flow in sine ducts, linear in crest height over pitch (r) through
    ''' Shah and London's (1978) values at r = 1/2 and 1. Item1: Nu at uniform wall temperature (T),
    ''' Item2: Nu at uniform heat flux (H1), Item3: Fanning f.Re.
    ''' </summary>
    Private Function SineDuct(ByVal r As Double) As (Double, Double, Double)
        Return (2.12 + 0.654 * (r - 0.5), 2.617 + 0.974 * (r - 0.5), 11.207 + 3.632 * (r - 0.5))
    End Function

    ''' <summary>
    ''' Nu and Sh (heat and mass analogy) at uniform wall temperature and the Darcy f.Re of the
    ''' sine channel, whose crest height over pitch is 1 / aspect; the membrane share ratio_m,
    ''' under 1 %, is left out so that Nu_Sh_Zhang_chap5 at R = 0 gives the same Nu.
    ''' </summary>
    Public Function Nu_Sh_Zhang(ByVal shape As String, ByVal aspect As Double, ByVal ratio_m As Double) As (Double, Double, Double)
        Dim duct As (Double, Double, Double) = SineDuct(1 / aspect)
        ' Both Nu and Sh take the uniform-temperature value, and × 4 turns Fanning into Darcy.
        ' Aspect 2 gives r = 0.5 and fRe = 44.83.
        Return (duct.Item1, duct.Item1, 4 * duct.Item3)
    End Function

    ''' <summary>
    ''' Nu or Sh with a resistive membrane wall (Shah and London's T3 condition): the uniform wall
    ''' temperature value at R = 0, tending to the uniform flux value as R grows. theta, the fold
    ''' half-angle, follows from aspect and is not needed again.
    ''' </summary>
    Public Function Nu_Sh_Zhang_chap5(ByVal shape As String, ByVal aspect As Double, ByVal theta As Double, ByVal R As Double) As Double
        Dim duct As (Double, Double, Double) = SineDuct(1 / aspect)
        ' R / (1 + R) runs from 0 to 1, so R = 1 lands halfway between the two Nu values.
        Return duct.Item1 + (duct.Item2 - duct.Item1) * R / (1 + R)
    End Function

    ''' <summary>
    ''' Laminar heat-transfer coefficient of the channel, as the IPE5 routine computes it: developed
    ''' Nu from the aspect ratio, 1.42 times that over the entry length 0.05 Re Dh, length-weighted.
    ''' </summary>
    Public Function calcul_h_parralel_plate_Michel(ByVal Re As Double, ByVal Dh As Double, ByVal aspect As Double, ByVal Tm As Double, ByVal L As Double) As Double
        ' Air conductivity is linear in temperature, so Tm = 20 gives 0.02560.
        Dim kair As Double = (0.0794 * Tm + 24.016) / 1000
        Dim hlam As Double = (2.9 + 5.34 * (1 - Math.Exp(-aspect / 6.9))) * kair / Dh * 1.02
        ' The entry length is capped at L. When it reaches L, the whole length gets the 1.42
        ' factor.
        Dim Lentry As Double = Math.Min(0.05 * Re * Dh, L)
        Return hlam * 1.42 * Lentry / L + hlam * (L - Lentry) / L
    End Function

    ''' <summary>
    ''' Balanced-flow effectiveness d * c * (1 - Exp(-b * NTU)) up to the pivot NTU a, as the IPE5
    ''' fits with K1 = c, K2 = b and K3 = 0; past the pivot the rate b is scaled by e, and the two
    ''' branches meet at a. d is a factor on the result.
    ''' </summary>
    Public Function eff_IKEA(ByVal NTU As Double, ByVal a As Double, ByVal b As Double, ByVal c As Double, ByVal d As Double, ByVal e As Double) As Double
        ' With e = 1 the two branches form one exponential. NTU 8 with a = 6 and b = 2 gives rate
        ' 12 + 4 = 16.
        Dim rate As Double = b * Math.Min(NTU, a) + e * b * Math.Max(NTU - a, 0)
        Return d * c * (1 - Math.Exp(-rate))
    End Function

End Class
