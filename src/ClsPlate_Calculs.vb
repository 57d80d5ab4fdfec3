Imports System.Math

Partial Public Class ClsPlate

#Region "Calculations"

    ''' <summary>
    ''' Err and ErrMsg report the outcome. Some checks exit at once, and others let the run
    ''' continue, so ErrMsg holds only the last message set.
    ''' </summary>
    Public Sub Calculs()
        Err = False
        '---------------------------FROST IN EXCHANGER CALCULATION
        FlagFrost = False
        Cond = 0

        'First step, design number
        MakeModelNo()

        Dim aWinter, h, n, j, i As Integer

        'Standard check
        If PlateType = 0 AndAlso Not varUL AndAlso spacing = 2.032 Then
            ' Later checks can overwrite this message. Err stays True either way.
            ErrMsg = "Model only available with UL listed plastic"
            Err = True
        End If

        'Limit application
        Select Case PlateType
            ' Types 0, 1, 2, 4 and 5 stop here, so everything below runs only for the other type
            ' values.
            Case 0
                ErrMsg = "Not Available"
                Err = True
                Exit Sub
            Case 1
                ErrMsg = "Not Available"
                Err = True
                Exit Sub
            Case 2
                ErrMsg = "Not Available"
                Err = True
                Exit Sub
            Case 4
                ErrMsg = "Not Available"
                Err = True
                Exit Sub
            Case 5
                ErrMsg = "Not Available"
                Err = True
                Exit Sub
            Case 8, 9, 10
                If (T1C > 60) Or (T3C > 60) Then
                    ErrMsg = "Air temperature is too high."
                    ErrMsg += vbCrLf + "Maximum of 60C (140F)."
                    Err = True
                End If
            Case 6
                If (T1C > 60) Or (T3C > 60) Then
                    ErrMsg = "Air temperature is too high."
                    ErrMsg += vbCrLf + "Maximum of 60C (140F)."
                    Err = True
                End If
        End Select

        'Extreme temperature check
        If (T1C < -40) Or (T3C < -40) Then
            ErrMsg = "Air temperature is too low."
            ErrMsg += vbCrLf + "Minimum of -40C (-40F)."
            Err = True
        End If

        'Humidity check
        If (RH1 < 0) Or (RH3 < 0) Then
            ErrMsg = "Air humidity is too low."
            Err = True
        End If
        If (RH1 > 100) Or (RH3 > 100) Then
            ErrMsg = "Air humidity is too high."
            Err = True
        End If

        '-----------------------------------CALCULATIONS
        '----STANDARD FIRST
        If Elevation > 0 Or Elevation < 0 Then FlagStd = False 'Standard Conditions
        ' This method only clears FlagStd. A nonzero elevation always takes the altitude path, and
        ' zero elevation keeps the incoming flag.
        If FlagStd Then 'CAGI
            P = 101325      'Pa
            scfms = cfms    'convert at same value
            scfme = cfme    'convert at same value
            rho1 = 1.2      'kg/m3
            rho3 = 1.2      'kg/m3
            ' 0.0283 m³ per ft³, and / 60 gives per second. For example, 1000 cfm at 1.2 kg/m³
            ' gives 0.566 kg/s.
            mf1 = cfms * 0.02831684659 / 60 * rho1    'Imperial to metric
            mf3 = cfme * 0.02831684659 / 60 * rho3    'Imperial to metric
        Else
            ' Barometric pressure at elevation in metres. At 1000 m this gives about 89,870 Pa.
            P = 101325 * (1 - 0.0000225577 * Elevation) ^ 5.2559    'Pa

            'First step finding air density
            rho1 = P / 0.287 / (T1C + 273.16) / 1000    'g/L
            rho3 = P / 0.287 / (T3C + 273.16) / 1000    'g/L

            'Finding standard flows. (Modifiy accordingly)
            scfms = cfms * rho1 / 1.2
            scfme = cfme * rho3 / 1.2

            'Convert cfm to kg/s stated mass flow at 20C at sea level only
            mf1 = cfms * 0.02831684659 / 60 * rho1    'Imperial to metric
            mf3 = cfme * 0.02831684659 / 60 * rho3    'Imperial to metric
        End If
        '----

        'Select case for plate type (dim variable)
        spacings = spacing
        spacinge = spacing
        Select Case PlateType
            Case 0
                'Dim variables
                sides = sides - 25.4    'ATTENTIO
                sidee = sidee - 25.4    'ATTENTIO
                sfvelmin = 0.35
                sfvelmax = 3.5

                ' Any spacing from 2.75 to 2.85 rounds to 2.8 and gets unequal supply and exhaust
                ' spacings.
                If Round(spacing, 1) = 2.8 Then
                    spacings = 3.048
                    spacinge = 2.54
                Else
                    spacings = spacing
                    spacinge = spacing
                End If

                'Split heights are only taller than 18'
                If height < 457.2 Then        '457.2mm = 18 in
                    splitheight = height
                    section = 1
                Else
                    'Find how many sections are required
                    section = height / 457.2
                    section = CInt(section + 0.499)

                    'Calculate height of each section
                    splitheight = height / section
                End If

                'Calculating transfer area (A)
                Area = splitheight / spacing * (sides * sidee) * section
            Case 1
                'Dim variables
                sfvelmin = 0.35
                sfvelmax = 3.5
                splitheight = height
                section = 1
            Case 2
                'Dim variables
                sfvelmin = 0.4
                sfvelmax = 2.0
                sides = 178
                sidee = 178
                height = height - 2 * 25.4
            Case 4
                'Dim variables
                sides = sides - 25.4    'ATTENTIO
                sidee = sidee - 25.4    'ATTENTIO
                sfvelmin = 0.35
                sfvelmax = 3.5

                If Round(spacing, 1) = 2.8 Then
                    spacings = 3.048
                    spacinge = 2.54
                Else
                    spacings = spacing
                    spacinge = spacing
                End If

                'Split heights are only taller than 18'
                If height < 457.2 Then        '457.2mm = 18 in
                    splitheight = height
                    section = 1
                Else
                    'Find how many sections are required
                    section = height / 457.2
                    section = CInt(section + 0.499)

                    'Calculate height of each section
                    splitheight = height / section
                End If

                'Calculating transfer area (A)
                Area = splitheight / spacing * (sides * sidee) * section
            Case 5
                'Dim variables
                sfvelmin = 0.4
                sfvelmax = 3.5

                'Split heights are only taller than 60'
                If height < 1828.9 Then        '1828.8mm = 60 in
                    splitheight = height
                    section = 1
                Else
                    'Find how many sections are required
                    section = height / 1828.8
                    section = CInt(section + 0.499)

                    'Calculate height of each section
                    splitheight = height / section
                End If
            Case 8, 9, 10
                'Dim variables
                sfvelmin = 0.4
                sfvelmax = 3.5

                'Split heights are only taller than 96'
                If height < 96 * 25.4 Then        '2438.4mm = 96 in
                    splitheight = height
                    section = 1
                Else
                    'Find how many sections are required
                    section = height / (96 * 25.4)
                    section = CInt(section + 0.499)

                    'Calculate height of each section
                    splitheight = height / section
                End If
            Case 6
                'Dim variables
                sfvelmin = 0.4
                sfvelmax = 3.5
                ' Select Case on a Double matches exactly. A sides value not listed leaves sides
                ' and sidee unchanged.
                Select Case sides   'Not Ready, Need to evaluate it.
                    Case 5562.6
                        sides = 500
                        sidee = 500
                    Case 5689.6
                        sides = 600
                        sidee = 600
                    Case 5765.8
                        sides = 685.8
                        sidee = 685.8
                    Case 5943.6
                        sides = 850
                        sidee = 850
                    Case 6096
                        sides = 1000
                        sidee = 1000
                End Select

                'Split heights are only taller than 60'
                If height < 1828.9 Then        '1828.8mm = 60 in
                    splitheight = height
                    section = 1
                Else
                    'Find how many sections are required
                    section = height / 1828.8
                    section = CInt(section + 0.499)

                    'Calculate height of each section
                    splitheight = height / section
                End If
        End Select

        'Finding which air stream is the minimum (3) or maximum (1)
        If scfms < scfme Then
            cmin = scfms
            cmax = scfme
        Else
            cmin = scfme
            cmax = scfms
        End If

        'Finding SqFtSCFM
        sqftscfm = (Area / 92903.04) / cmin

        'Matching Air Velocity with design
        If PlateType = 6 Then
            'Calculate velocity
            sfvels = (scfms / 2.12) * 1000 / (sides * 2 * height) 'Front face velocity based on height (Metric) (m/s)
            sfvele = (scfme / 2.12) * 1000 / (sidee * 2 * height) 'Front face velocity based on height (Metric) (m/s)
            fvels = (cfms / 2.12) * 1000 / (sides * 2 * height) 'Front face velocity based on height (Metric) (m/s)
            fvele = (cfme / 2.12) * 1000 / (sidee * 2 * height) 'Front face velocity based on height (Metric) (m/s)
        Else
            'Calculate velocity
            sfvels = (scfms / 2.12) * 1000 / (sides * height) 'Front face velocity based on height (Metric) (m/s)
            sfvele = (scfme / 2.12) * 1000 / (sidee * height) 'Front face velocity based on height (Metric) (m/s)
            fvels = (cfms / 2.12) * 1000 / (sides * height) 'Front face velocity based on height (Metric) (m/s)
            fvele = (cfme / 2.12) * 1000 / (sidee * height) 'Front face velocity based on height (Metric) (m/s)
        End If

        'Velocity check
        If sfvels < sfvelmin Or sfvele < sfvelmin Then
            ' 196.85 fpm per m/s.
            ErrMsg = "Air velocities should not" & vbCrLf & "be lower than " & sfvelmin & " m/s (" & (System.Math.Round(sfvelmin * 196.8503937)) & " fpm)."
            Err = True
            Exit Sub
        ElseIf sfvels > sfvelmax Or sfvele > sfvelmax Then
            ErrMsg = "Air velocities should not" & vbCrLf & "exceed " & sfvelmax & " m/s (" & (System.Math.Round(sfvelmax * 196.8503937)) & " fpm)."
            Err = True
            Exit Sub
        End If

        'Calculate efficiency
        nbstack = height / spacing / 2.0       '1 nbstack = 2 ave

        ' aWinter and h are fixed offsets subtracted from the film coefficients. Outside types 0
        ' and 4, the four coefficients keep the values they already hold.
        aWinter = 5
        h = 7
        'Select case for plate type (calculate efficiency)
        If PlateType = 4 Or PlateType = 0 Then
            'Histerosis equation (y in °F, x flow in cfm/ft2)
            If cfms / cfme < 0.5 Or cfms / cfme > 2 Then
                ErrMsg = "Air flows are too unbalanced"
                Err = True
                Exit Sub
            ElseIf sqftscfm < 0.4 Then
                hsWinter = 43 - aWinter
                heWinter = 35 - aWinter
            ElseIf sqftscfm < nail Then
                hsWinter = -33.5 * sqftscfm + 56.4 - aWinter
                heWinter = -33.5 * sqftscfm + 48.4 - aWinter
            ElseIf sqftscfm < 0.8 Then
                hsWinter = -16.5 * sqftscfm + 46.2 - aWinter
                heWinter = -16.5 * sqftscfm + 38.2 - aWinter
            Else
                hsWinter = 35 - aWinter
                heWinter = 27 - aWinter
            End If

            If sfvels < 1.524 Or sfvele < 1.524 Then    '1.524 m/s = 300 fpm
                If sfvels < sfvele Then
                    hsSummer = sfvels * 5.4133858 + 33.75 - h
                    heSummer = sfvels * 5.4133858 + 25.75 - h
                Else
                    hsSummer = sfvele * 5.4133858 + 33.75 - h
                    heSummer = sfvele * 5.4133858 + 25.75 - h
                End If
            Else
                hsSummer = 42 - h
                heSummer = 33.5 - h
            End If
        End If

        'Air temperature check
        If (T1C < 10) Or (T3C < 10) Then
            hs = hsWinter
            he = heWinter
        ElseIf (T1C > 35) Or (T3C > 35) Then
            hs = hsSummer
            he = heSummer
        Else
            hs = hsWinter - (max(T1C, T3C) - 10) / 25 * (hsWinter - hsSummer)
            he = heWinter - (max(T1C, T3C) - 10) / 25 * (heWinter - heSummer)
        End If
        ' Slot width grows linearly with spacing. For example, spacing 2.54 gives 0.6667 * 2.54 +
        ' 2.333 = 4.03.
        widthhole = 0.6667 * spacings + 2.333

        'CALCULATION (efficiency)
        'Area for condensation wise
        Areae = 2 * sides / 30 * sidee / 30 / 1000 ^ 2                    'better way to calculate
        If PlateType <> 4 Then
            Areas = Areae
        Else
            Areas = (1 - eplast / widthhole) * sides / 30 * sidee / 30
            Areas = 2 * (Areas + sides / 30 / widthhole * (spacings - 0.4) * sidee / 30) / 1000 ^ 2
        End If
        Areabase = sides * (1 - eplast / widthhole) * sidee * 2 * nbstack / 1000 ^ 2
        Areawall = sides * sidee / widthhole * (spacings - 0.4) * 2 * nbstack / 1000 ^ 2

        ' Wall surface counts at 0.6 effectiveness. If walls are 25 % of the total area, No = 1 -
        ' 0.25 * 0.4 = 0.9.
        No = 1 - Areawall / (Areabase + Areawall) * (1 - 0.6)
        If PlateType = 4 Then   'EXCEMPT
            ' Overall conductance per cell: exhaust film, supply film and a plate term in series.
            ' Only PlateType 4 applies No and a 1/1080 plate term.
            varu = 1 / (1 / he / Areae + 1 / hs / Areas / No + 1 / 1080)
        Else
            varu = 1 / (1 / he / Areae + 1 / hs / Areas + 4.12037037037037E-07)
        End If

        'Hot air side, inlet air humidity calculation (Winter Version)
        If T3C > T1C Then
            T1K = T1C + 273.15                      'Temperature in Kelvin Degree
            T3K = T3C + 273.15                      'Temperature in Kelvin Degree
            Ps3 = Ps(T3K)
            f3 = f(T3C, P, T3K, Ps3)
            W3 = WfromRH(RH3 / 100, f3, Ps3, P)     'Absolute humidity ratio of vapor (kg water / kg air)
            Dew3 = DewPoint(T3K, Ps3, RH3 / 100, f3)
            ' The mass flow is split across nbstack channel pairs and 30 cells along the flow.
            mf1mesh = (mf1 / nbstack) / 30.0#
            mf3mesh = (mf3 / nbstack) / 30.0#
        Else
            T1K = T3C + 273.15                      'Temperature in Kelvin Degree
            T3K = T1C + 273.15                      'Temperature in Kelvin Degree
            Ps3 = Ps(T3K)
            f3 = f(T1C, P, T3K, Ps3)
            W3 = WfromRH(RH1 / 100, f3, Ps3, P)     'Absolute humidity ratio of vapor (kg water / kg air)
            Dew3 = DewPoint(T3K, Ps3, RH1 / 100, f3)
            mf1mesh = (mf3 / nbstack) / 30.0#
            mf3mesh = (mf1 / nbstack) / 30.0#
        End If

        'Cold air side
        'Temperature is in Kelvin and Celsius Degree
        '======================================================================
        Ps1 = Ps(T1K)
        f1 = f(T1C, P, T1K, Ps1)
        W1 = WfromRH(RH1 / 100, f1, Ps1, P)     'Absolute humidity ratio of vapor (kg water / kg air)
        If (W1 < 0) Or (W3 < 0) Then
            ErrMsg = "Air humidity is too low."
            Err = True
            Exit Sub
        ElseIf (W1 > 1) Or (W3 > 1) Or (W1 < 0) Or (W3 < 0) Then
            ErrMsg = "Air humidity is too high."
            Err = True
            Exit Sub
        End If

        'Give value In chart
        ntus = varu / mf1mesh / 1000
        ntue = varu / mf3mesh / 1000
        For n = 1 To 31
            For j = 1 To 31
                Te(n, j) = T3K
                Ts(n, j) = T1K
                Dewe(n, j) = Dew3

                'In/Out of the Heat Exchanger
                'Dictionnary: 
                '"We"    = Absolute humidity ratio of vapor (kg water / kg air)
                '"RH3"   = Relative humidity of outdoor air (%)
                '"f3"    = Enhanced factor (Unitless)
                '"P"     = Atmospheric pressure (Pa)
                '"T3K"   = Temperature at point 3 (K)
                We(n, j) = W3           'absolute humidity ratio of vapor (kg water / kg air) 
            Next
        Next

        For j = 1 To 31
            NOTE(j) = 0
        Next

        ' Dry-air mass flow per cell: moist flow / (1 + W). For example, 0.001 kg/s at W = 0.01
        ' gives 0.00099 kg/s.
        mf3air = mf3mesh / (We(1, 1) + 1)

        'Changes with height after each subsection (Each loops = 1 sheet)
        For n = 1 To 30

            'Changes with spacing after each subsection (Each loops = 2 difference stream)
            For j = 1 To 30

                'Ts and Te are the same for each column when the temperature exceed zero degree celsius
                Ts(n, j + 1) = Ts(n, j) + ntus * (Te(n, j) - Ts(n, j))      'Temperature increase with height
                Te(n + 1, j) = Te(n, j) - ntue * (Te(n, j) - Ts(n, j))      'Temperature decrease with height

                'Humidity Ws depends only on stream in temperature so we separate the channels
                'We need to find where frost appear on the surface, with Te lower than the Dew point of warm mass flow
                If Te(n + 1, j) <= Dew3 Then
                    If PlateType < 4 Then
                        If Te(n + 1, j) < 271.15 Then   'Does not apply on exempt 
                            FlagFrost = True        'Frosting flag
                        End If
                    End If

                    'On check d'abord si c'est la première loop qui passe à la condition, si c'est le cas, on écrit une nouvelle température limite
                    If NOTE(j) = 0 Then             'Initialise a value for temperature at border of frost  
                        'Find the width to see where on at this height (Dew point)
                        Te1 = Dew3                                                          'Set Te at the dew point
                        ntue1 = (Te(n, j) - Te1) / (Te(n, j) - Ts(n, j))                    'Find correct percentage
                        A1 = ntue1 * mf3mesh * 1000 / varu
                        Ts1 = Ts(n, j) + varu * A1 / mf1mesh / 1000 * (Te(n, j) - Ts(n, j)) 'Find new measure
                        NOTE(j) = 1                                                         'Only go once in Note loop for each temperature
                    Else
                        ' After the first crossing, the cell inlet is already saturated, so the
                        ' balance starts from the cell's own inlet temperatures.
                        Te1 = Te(n, j)                                      'Dew1
                        Ts1 = Ts(n, j)                                      'Ts1
                    End If
                    'Bisection Method -----------------------------------------

                    'On doit d'abord trouver le premier et le plus petit intervalle qui comprend la solution
                    X1 = Te1 - 2                                        'On commence à 2K sous la temperature (on essait de trouver la temperature du brouillard)
                    X2 = Te1                                            'Équivalent à la température de rosée

                    'First test bracket
                    PsX1 = Ps(X1)                                                                       'in Pa
                    fX1 = f(X1 - 273.15, P, X1, PsX1)                                                   '-
                    WX1 = WfromRH(1.0, fX1, PsX1, P)                                                'in kgwater/kgair

                    'Equations to test in Bisection Method
                    fx = CPAIR * (Te1 - X1) + cpvap * We(n, j) * (Te1 - X1)  'add water latent heast at the end, depend of gap
                    ' Latent heat falls linearly with X in kelvin. At 273.15 K it gives -2.4267 *
                    ' 273.15 + 3164.88 = 2502 kJ/kg, and the * 1000 below turns that into J/kg.
                    tmphfg = -2.4267 * X1 + 3164.88    'latent heat of vaporization, kJ/kg (http://www.engineeringtoolbox.com/dry-saturated-steam-d_457.html)
                    f_new = fx + tmphfg * 1000 * (We(n, j) - WX1) - varu / mf3air * (Te1 - Ts1)

                    'Snd test bracket
                    PsX2 = Ps(X2)                                                                       'in Pa
                    fX2 = f(X2 - 273.15, P, X2, PsX2)                                                   '-
                    WX1 = WfromRH(1.0, fX2, PsX2, P)                                                'in kgwater/kgair

                    fx = CPAIR * (Te1 - X2) + cpvap * We(n, j) * (Te1 - X2)              'add water latent heast at the end, depend of gap
                    tmphfg = -2.4267 * X2 + 3164.88    'latent heat of vaporization, kJ/kg (http://www.engineeringtoolbox.com/dry-saturated-steam-d_457.html)
                    fmid = fx + tmphfg * 1000 * (We(n, j) - WX1) - varu / mf3air * (Te1 - Ts1)

                    ' This widening has no iteration limit. It only runs when both residuals are
                    ' nonnegative, and it raises the upper bracket 0.1 K at a time until the two
                    ' residuals differ in sign. When both residuals are negative, no widening
                    ' happens.
                    If f_new >= 0 And fmid >= 0 Then        'No change of sign detect
                        Do While (f_new * fmid) >= 0        'Changes sign detected
                            X2 = X2 + 0.1                                                  'On incrémente le 2e bracket
                            PsX2 = Ps(X2)                                                                       'in Pa
                            fX2 = f(X2 - 273.15, P, X2, PsX2)                                                   '-
                            WX1 = WfromRH(1.0, fX2, PsX2, P)                                                    'in kgwater/kgair

                            fx = CPAIR * (Te1 - X2) + cpvap * We(n, j) * (Te1 - X2)       'add water latent heast at the end, depend of gap
                            tmphfg = -2.4267 * X2 + 3164.88    'latent heat of vaporization, kJ/kg (http://www.engineeringtoolbox.com/dry-saturated-steam-d_457.html)
                            fmid = fx + tmphfg * 1000 * (We(n, j) - WX1) - varu / mf3air * (Te1 - Ts1)
                        Loop
                    End If


                    'REAL ROUTINE --------
                    If f_new < 0 Then   'Bisection Method
                        rtb = X1
                        dx = X2 - X1
                    Else
                        rtb = X2
                        dx = X1 - X2
                    End If

                    ' With dx starting at 2 K or more, 40 halvings leave it near 2 / 2^40, about
                    ' 1.8e-12 K, before rtb is taken as the answer.
                    For i = 1 To 40     'Let's try n number of loop
                        dx = 0.5 * dx
                        xmid = rtb + dx

                        Psxmid = Ps(xmid)                                                                   'in Pa
                        fxmid = f(xmid - 273.15, P, xmid, Psxmid)                                                   '-
                        WX1 = WfromRH(1.0, fxmid, Psxmid, P)                                                    'in kgwater/kgair

                        fx = CPAIR * (Te1 - xmid) + cpvap * We(n, j) * (Te1 - xmid)     'add water latent heast at the end, depend of gap
                        tmphfg = -2.4267 * xmid + 3164.88    'latent heat of vaporization, kJ/kg (http://www.engineeringtoolbox.com/dry-saturated-steam-d_457.html)
                        fmid = fx + tmphfg * 1000 * (We(n, j) - WX1) - varu / mf3air * (Te1 - Ts1)

                        If fmid <= 0 Then rtb = xmid
                        If Abs(dx) < 1.0E-20 And Abs(fmid) <= 0.000001 Then
                            ErrMsg = "Too many sections  Invalid Results..."
                            Err = True
                            Exit Sub
                        End If
                    Next
                    '---------------------
                    '-----------------------------------------------------------------------

                    'Build How Much Frost on Each col
                    Te(n + 1, j) = rtb                                              'dont change this, new Te(n,j) 
                    Dewe(n + 1, j) = Te(n + 1, j)                                   'dont change this, new Dewe(n,j) 

                    'Te(n,j) change b4 we(n,j) is calculated
                    PsTe = Ps(Te(n + 1, j))                                         'Ps inlet of hot air (Pa)
                    fte = f(Te(n + 1, j) - 273.15, P, Te(n + 1, j), PsTe)

                    We(n + 1, j) = WfromRH(1.0, fte, PsTe, P)

                End If          'Frost condition
            Next                'j
        Next                    'n

        'Row average output temperatures and humidity 
        T2C = 0
        T4C = 0
        W4 = 0
        For j = 1 To 30
            T2C = T2C + Ts(j, 31)
            T4C = T4C + Te(31, j)
            W4 = W4 + We(31, j)
        Next
        ' Only T3C > T1C leaves results in natural order. Otherwise the grid outlets are exchanged
        ' back, and W3 and W4 are recomputed from stream 3's own inputs.
        If T3C > T1C Then
            T4C = T4C / 30 - 273.15
            W4 = W4 / 30
            T2C = T2C / 30 - 273.15
        Else
            T1K = T1C + 273.15
            W1 = W3

            'Exchange temperature for cold input
            T2Cprime = T2C
            T2C = T4C / 30 - 273.15
            W2 = W4 / 30
            T4C = T2Cprime / 30 - 273.15

            T3K = T3C + 273.15
            Ps3 = Ps(T3K)
            f3 = f(T3C, P, T3K, Ps3)
            W3 = WfromRH((RH3 / 100), f3, Ps3, P)
            W4 = W3
        End If

        Ps1 = Ps(T1K)                      'Air pressure saturation at input point 1 in Pa
        f1 = f(T1C, P, T1K, Ps1)           'Enhancement factor
        W1 = WfromRH(RH1 / 100, f1, Ps1, P)    'Absolute humidity ratio of vapor (kg water / kg air)

        ' The supply outlet keeps the supply inlet humidity ratio, so no moisture crosses to the
        ' supply side in this model.
        W2 = W1                         'Even Plat
        '======================================================================
        '-----------------------------------CALCULATIONS (end)

        'Enthalpy balance calculations
        E1 = Enthalpy(T1C, W1)      '(kJ/kg)
        E3 = Enthalpy(T3C, W3)      '(kJ/kg)

        Select Case PlateType
            Case 1 'ICE
                ICE2()
            Case 5 'PVC
                IPE5_for_single_modular()
            Case 8, 9, 10 'CORE
                P1 = SP1
                P3 = SP3
                IPE6_core()
            Case 6 'SAM
                test_SAM()
        End Select

        '-----Output and ASHRAE graph
        T2T4_STL_Effec()

        '-------------Air Pressure drop Calculation
        Select Case PlateType
            Case 0
                'Air velocities in the slots (=ums) (vitesse périmètre)  'need to be verified
                If res < 2000 Then
                    ' The 64/Re laminar friction factor applies below Re 2000.
                    APDs = 64 / res * rho1 * ums ^ 2 / 2 / Dhs * sides + 2 * rho1 ^ 2 / 2
                ElseIf res > 3000 Then
                    ErrMsg = "Air velocities is too high"
                    Err = True
                    Exit Sub
                Else
                    ErrMsg = "Air velocities is too high"
                    Err = True
                    Exit Sub
                End If
                'Air velocities in the slots (=ume) (vitesse périmètre)  'need to be verified
                If ree < 2000 Then
                    APDe = 64 / ree * rho3 * ume ^ 2 / 2 / Dhe * sidee + 2 * rho3 ^ 2 / 2
                ElseIf ree > 3000 Then
                    ' Above Re 3000 the 0.3164 / Re^0.25 friction factor is used. Between 2000 and
                    ' 3000 the two results are averaged.
                    APDe = 0.3164 / (ree ^ 0.25) * rho3 * ume ^ 2 / 2 / Dhe * sidee + 1.88 * rho3 ^ 2 / 2
                Else
                    APDe = (64 / ree * rho3 * ume ^ 2 / 2 / Dhe * sidee + 2 * rho3 ^ 2 / 2 +
                    0.3164 / (ree ^ 0.25) * rho3 * ume ^ 2 / 2 / Dhe * sidee + 1.88 * rho3 ^ 2 / 2) / 2
                End If

            Case 4
                'Air velocities in the slots (=ums) (vitesse périmètre), need to be verified
                Cover = 2 * spacings / 25.4 'in inch
                ' Exact Double match. Any spacing not listed takes the 6.096 values.
                Select Case spacings
                    Case 2.032
                        Sloths = 1.6764
                        Slotws = 2.7432
                        Densitys = 0.000000467
                    Case 2.54
                        Sloths = 0.085 * 25.4
                        Slotws = 2.7432
                        Densitys = 0.000000508
                    Case 3.048
                        Sloths = 2.4892
                        Slotws = 0.205 * 25.4
                        Densitys = 0.000000591
                    Case 4.064
                        Sloths = 3.556
                        Slotws = 0.15 * 25.4
                        Densitys = 0.000000708
                    Case 5.08
                        Sloths = 0.17 * 25.4
                        Slotws = 5.334
                        Densitys = 0.000000975
                    Case Else      '= 6.096
                        Sloths = 5.08
                        Slotws = 5.08
                        Densitys = 0.000001266
                End Select
                ' Exhaust slot width by band of sidee. For example, 500 mm is 19.69 in, and (19.69
                ' - 2) / 3 * 25.4 gives 149.7 mm.
                If sidee <= 342.9 Then          '13.5 in
                    Slotwe = ((sidee / 25.4) - 1.5) / 2 * 25.4
                    Densitye = 0.000003798
                ElseIf sidee <= 533.4 Then      '21 in
                    Slotwe = ((sidee / 25.4) - 2) / 3 * 25.4
                    Densitye = 0.000005064
                ElseIf sidee <= 838.2 Then      '33 in
                    Slotwe = ((sidee / 25.4) - 2.5) / 4 * 25.4
                    Densitye = 0.00000633
                ElseIf sidee <= 1016 Then       '40 in
                    Slotwe = ((sidee / 25.4) - 3) / 5 * 25.4
                    Densitye = 0.000007596
                Else
                    Slotwe = ((sidee / 25.4) - 3.5) / 6 * 25.4
                    Densitye = 0.000008862
                End If
                Slothe = spacinge           'Need To Be Verified
                SLayers = ((sides / 25.4) - 1.125) / (Slotws / 25.4 * 1.1) '1.125 is the thikness of all plates and 1.1 is the space between plate
                SLayere = ((sidee / 25.4) - 1.125) / (Slotwe / 25.4 * 1.1)

            Case 5

        End Select

        ' This runs for every type. Cover, SLayers, SLayere, Slotws, Sloths, Slotwe and Slothe are
        ' set only in the Case 4 branch above, and otherwise keep earlier values.
        QLayer = (splitheight / 25.4 - Cover) / ((spacings + spacinge) / 25.4) 'Adjust to include the spacer
        ums = Airflows / section / QLayer / SLayers / 1000 / (Slotws * Sloths / 1000 ^ 2)
        ume = Airflowe / section / QLayer / SLayere / 1000 / (Slotwe * Slothe / 1000 ^ 2)

        ' Hydraulic diameter 4A/P in metres, times 1.22. For example, a 2.7432 by 1.6764 mm slot
        ' gives 2.081 mm, then 0.00254 m.
        Dhs = 4 * ((Slotws * Sloths) / (2 * (Slotws + Sloths))) / 1000 * 1.22
        Dhe = 4 * ((Slotwe * Slothe) / (2 * (Slotwe + Slothe))) / 1000 * 1.22
        fts = 0.3164 / (res ^ 0.25)
        fte = 0.3164 / (ree ^ 0.25)

        Select Case PlateType
            Case 0
                ' The last argument passes pressure in kPa.
                subdeltapr(False, PlateType, sides, sidee, spacing, height, cfms, cfme, T1C, T2C, T3C, T4C, P / 1000.0#)
            Case 4
                subdeltapr(False, PlateType, sides, sidee, spacing, height, cfms, cfme, T1C, T2C, T3C, T4C, P / 1000.0#)
            Case 5

        End Select


        Select Case PlateType
            Case 1 'ICE
                'Air Pressure In Heat Exchanger
                If (APDs > 375) Or (APDe > 375) Then
                    ErrMsg = "Air pressure drop should not" & vbCrLf & "be higher than 375 Pa (1.5 inwg)."
                    Err = True
                    Exit Sub
                End If
                P2 = P1 - APDs
                P4 = P3 - APDe

                'Static Air Pressure Check
                'As per CSA C439-09, the 3.7(c)
                'Minimum 0.1 inches wc (25 Pa) (perhaps 0.12 inches wc (30 Pa) @ 2.3 m3 / s per 0.1 inches wc (25 Pa) @ 2.0 m3 / s per 0.1 inches wc (25 Pa))
                If (Abs(P2 / 248.84 - P3 / 248.84) > 2) Then
                    ErrMsg = "Average pressure differential exceed 500 Pa (2 in)"
                    Err = True
                End If

            Case 0, 4
                'Air Pressure In Heat Exchanger
                'Supply Static Air Pressure Check, Minimum 0.1 inches wc (25 Pa at 2.3 m3 / s)
                'Exhaust Static Air Pressure Check, Minimum 0.04 inches wc (10 Pa at 2.3 m3 / s)
                If (APDs < 25) Or (APDe < 10) Then
                    ErrMsg = "Air pressure drop should not" & vbCrLf & "be lower than 25 Pa (0.1 inwg)."
                    Err = True
                    Exit Sub
                End If

            Case 5
                'Air Pressure In Heat Exchanger
                If (APDs > 375) Or (APDe > 375) Then
                    ErrMsg = "Air pressure drop should not" & vbCrLf & "be higher than 375 Pa (1.5 inwg)."
                    Err = True
                    Exit Sub
                End If
                'Les pressions statiques sont prises dans chaque collecteur (1 = entré d'air_frais, 2 = sortie d'air_frais, 3 = entré d'air_vicié, 4 = sortie d'air_vicié)

                'Static Air Pressure Check
                'As per CSA C439-09, the 3.7(c)
                'Minimum 0.1 inches wc (25 Pa) (perhaps 0.12 inches wc (30 Pa) @ 2.3 m3 / s per 0.1 inches wc (25 Pa) @ 2.0 m3 / s per 0.1 inches wc (25 Pa))
                If spacings = 0.0027178 Then
                    'Les guides n'étant pas forcément collés des bons cotés par inattention ou mauvaise manipulation par l'installation Pour garantir 
                    'les installateurs, (puisqu'il y a un guide des 2 cotés) pour chaque plaque, on ajoute 500 Pa (2 in) sur chaque côté du delta P maximal permis
                    If (Abs((P1 / 248.84) - (P2 / 248.84)) + Abs((P2 / 248.84) - (P3 / 248.84)) + Abs((P3 / 248.84) - (P4 / 248.84)) + Abs((P4 / 248.84) - (P1 / 248.84))) / 4 > 2 Then
                        ErrMsg = "Average pressure differential exceed 500 Pa (2 in)"
                        Err = True
                    End If
                Else
                    If (Abs((P1 / 248.84) - (P2 / 248.84)) + Abs((P2 / 248.84) - (P3 / 248.84)) + Abs((P3 / 248.84) - (P4 / 248.84)) + Abs((P4 / 248.84) - (P1 / 248.84))) / 4 > 5 Then
                        ErrMsg = "Average pressure differential exceed 1250 Pa (5 in)"
                        Err = True
                    End If
                End If
            Case 6 'SAM
                'Air Pressure In Heat Exchanger
                If (APDe > 500) Then
                    ErrMsg = "Exhaust Air pressure drop should not" & vbCrLf & "be higher than 500 Pa (2.0 inwg)."
                    Err = True
                    Exit Sub
                ElseIf (APDs > 425) Then
                    ErrMsg = "Supply Air pressure drop should not" & vbCrLf & "be higher than 425 Pa (1.7 inwg)."
                    Err = True
                    Exit Sub
                End If
                'Static Air Pressure Check
                'As per CSA C439-09, the 3.7(c)
                'Les guides n'étant pas forcément collés des bons cotés par inattention ou mauvaise manipulation par l'installation Pour garantir 
                'les installateurs, (puisqu'il y a un guide des 2 cotés) pour chaque plaque, on ajoute 500 Pa (2 po) sur chaque côté du delta P maximal permis
                If (Abs((P1 / 248.84) - (P2 / 248.84)) > 5 Or Abs((P2 / 248.84) - (P3 / 248.84)) > 5 Or Abs((P3 / 248.84) - (P4 / 248.84)) > 5) Or Abs((P4 / 248.84) - (P1 / 248.84)) > 5 Then
                    ErrMsg = "Average pressure differential exceed 1250 Pa (5 in)"
                    Err = True
                End If

            Case 8, 9, 10 'loop plate ERV
                'Air Pressure In Heat Exchanger
                If (APDe > 373.26) Then
                    ErrMsg = "Exhaust Air pressure drop should not" & vbCrLf & "be higher than 373 Pa (1.5 inwg)."
                    Err = True
                    Exit Sub
                ElseIf (APDs > 373.26) Then
                    ErrMsg = "Supply Air pressure drop should not" & vbCrLf & "be higher than 373 Pa (1.5 inwg)."
                    Err = True
                    Exit Sub
                End If
                'Static Air Pressure Check
                'As per CSA C439-09, the 3.7(c)
                'Les guides n'étant pas forcément collés des bons cotés par inattention ou mauvaise manipulation par l'installation Pour garantir 
                'les installateurs, (puisqu'il y a un guide des 2 cotés) pour chaque plaque, on ajoute 500 Pa (2 po) sur chaque côté du delta P maximal permis
                If (Abs((P1 / 248.84) - (P2 / 248.84)) > 5 Or Abs((P2 / 248.84) - (P3 / 248.84)) > 5 Or Abs((P3 / 248.84) - (P4 / 248.84)) > 5) Or Abs((P4 / 248.84) - (P1 / 248.84)) > 5 Then
                    ErrMsg = "Average pressure differential exceed 1250 Pa (5 in)"
                    Err = True
                End If
        End Select
        'Air Pressure In Heat Exchanger
        If (APDs > 750) Or (APDe > 750) Then
            ErrMsg = "Air pressure drop should not" & vbCrLf & "be higher than 750 Pa (3 inwg)."
            Err = True
            Exit Sub
        End If

        'This procedure to get OACF (outside air correction factor) & EATR (exhaust air transfer ratio) value should
        'be executed after getting eplast (cores thickness), height & fixed height, section number value Etc...

        'Flow Balance Check
        If PlateType = 4 Or PlateType = 0 Then
            sides = sides + 25.40005
            sidee = sidee + 25.40005
        End If
        ' The check passes only when A is strictly inside ±251 Pa.
        A = SP1 - APDs - SP3
        Select Case PlateType
            Case 0
                If (A > -251) And (A < 251) Then
                    OACF = 1
                    EATR = 0
                Else
                    ErrMsg = "Pressure differential exceed 250 Pa (1 in)"
                    Err = True
                End If
            Case 4
                If (A > -251) And (A < 251) Then
                    OACF = 1
                    EATR = 0
                Else
                    ErrMsg = "Pressure differential exceed 250 Pa (1 in)"
                    Err = True
                End If
            Case 5
                If (A > -1251) And (A < 1251) Then
                    Dim ZTemp As Double
                    ' 645.16 mm² per in². The polynomial term below is in units of 250 Pa. At |A|
                    ' = 250 it adds 0.1005 times the height factor.
                    Z = Abs(A) / 1470.0# * (Area / section / 645.16) / 1.55 * 15 * 2.12 / 60000.0#   'SP1, SP2 = inwc, Q = cfm, L = mm,   Area in m2 so Area / 645.16 = Ain2
                    ZTemp = Z + (-0.0012 * ((Abs(A) / 250) ^ 4) + 0.0145 * ((Abs(A) / 250) ^ 3) - 0.0638 * ((Abs(A) / 250) ^ 2) + 0.151 * (Abs(A) / 250)) * (((splitheight - 41.28) / 25.4) * 4 * 4)
                    OACF = ((cfms / section) + ZTemp) / (cfms / section)
                    If A < 0 Then
                        ' A negative A inverts the correction factor.
                        OACF = 1 / OACF                                 'A < 0 means internal deltaP lower than outside (neg value)
                    End If
                    EATR = -0.2709 * sqftscfm ^ 2 + 2.694 * sqftscfm + -1.45 * (A / 250 - eplast)       'Equation Modified
                    ' EATR is clamped at zero.
                    If EATR < 0 Then EATR = 0
                Else
                    ' 999 marks a pressure difference outside ±1251 Pa in OACF and EATR.
                    OACF = 999
                    EATR = 999
                End If
        End Select

        'WEIGHT OF THE CORE
        Select Case PlateType
            Case 0
                ' Only these exact heights set Weight. Any other height keeps its previous value.
                Select Case height    'in mm
                    Case 177.8
                        Weight = 3.1
                    Case 190.5
                        Weight = 2.27
                    Case 314.326
                        Weight = 5.45
                    Case 330.2
                        Weight = 5
                    Case 431.8
                        Weight = 8.18
                End Select
            Case 1
                Select Case height    'in mm
                    Case 177.8
                        Weight = 3.1
                    Case 190.5
                        Weight = 2.27
                    Case 314.326
                        Weight = 5.45
                    Case 330.2
                        Weight = 5
                    Case 431.8
                        Weight = 8.18
                End Select
            Case 4
                ' Layer pairs in the stack, used below with the side areas and densities.
                Weight = height / (spacings + spacinge)
                Weight = Weight * sidee * sides * Densitys + Weight * Densitye * 12.7 * sides + height * 0.0003378       'Estimative Core Weight
            Case 8, 9, 10     'ERV new plate
                IPE6_new_weight_v2()
            Case 5
                ' The second pass uses the first estimate to allow 0.05 in per separator. For
                ' example, 1000 mm gives 2.687, then 2.677, and Int keeps 2.
                NbrSep = ((splitheight / 25.4 - 1.75) / 14)                             'nbr of separator
                NbrSep = ((splitheight / 25.4 - 1.76 - 0.05 * NbrSep) / 14)                          'nbr plastic between each separator, corrected from 1.74"
                NbrSep = Int(NbrSep)        'permet juste de prendre seulement les entiers pas d'arrondis
                NbrSheet = System.Math.Round(((splitheight / 25.4 - 1.75 - NbrSep * 0.05) / spacings), 0) 'nbr of sheet
                Weight = ((splitheight / 25.4 - 1.75) * 4 / 12 * 0.741) + ((splitheight / 25.4 - 1.75) * 4 / 12 * 5.714 * 12 * 1.25 * 1.075 / 1000 * 2.2) 'Cover
                Weight = Weight + ((((LenghtAlu - 0.25) / 0.375 * (spacings - 0.01) + (LenghtAlu - 0.25)) / 12 * splitheight / 25.4 / spacings) * WeightAlu)   'Aluminium
                Weight = Weight + ((LenghtAlu - 0.25 - 0.125) / 12 * (splitheight / 25.4 / spacings + 1)) * WeightPaper  'Paper
                Weight = Weight + WeightCov * 2 + NbrSep * WeightSep 'Plastic
                ' Same formulation for modular or simple (APRIL 2023)
                Weight = Weight + ((((sides / 25.4) / IIf(modulaire = 1, 1, 2) - 0.375) * 2 * 0.000023556 * NbrSheet * 3.7854 * 0.82) * 2.2) ' Nylon Tube
                ' Pounds are turned into kg with / 2.2. When modulaire is not 1, four cores plus 2
                ' lb are counted per section.
                Weight = (IIf(modulaire = 1, Weight + 2, (Weight + 2) * 4 + 2) * section) / 2.2

            Case 6 'SAM
                Dim AluLenght, AluWeight, AluWeight2, NbrAlu As Integer
                NbrSep = ((splitheight / 25.4 - 1.75) / 14)                             'nbr of separator
                NbrSep = ((splitheight / 25.4 - 1.76 - 0.05 * NbrSep) / 14)                          'nbr plastic between each separator, corrected from 1.74"
                NbrSep = Int(NbrSep)        'permet juste de prendre seulement les entiers pas d'arrondis
                NbrSheet = System.Math.Round(((splitheight / 25.4 - 1.75 - NbrSep * 0.05) / spacings), 0) 'nbr of sheet
                WeightIPE = ((splitheight / 25.4 - 1.75) * 4 / 12 * 0.741) + ((splitheight / 25.4 - 1.75) * 4 / 12 * 5.714 * 12 * 1.25 * 1.075 / 1000 * 2.2) 'Cover
                WeightIPE = WeightIPE + ((((LenghtAlu - 0.25) / 0.375 * (spacings - 0.01) + (LenghtAlu - 0.25)) / 12 * splitheight / 25.4 / spacings) * WeightAlu)   'Aluminium
                WeightIPE = WeightIPE + ((LenghtAlu - 0.25 - 0.125) / 12 * (splitheight / 25.4 / spacings + 1)) * WeightPaper  'Paper
                WeightIPE = WeightIPE + WeightCov * 2 + NbrSep * WeightSep 'Plastic
                ' Same formulation for modular or simple (APRIL 2023)
                WeightIPE = WeightIPE + ((((sides / 25.4) / IIf(modulaire = 1, 1, 2) - 0.375) * 2 * 0.000023556 * NbrSheet * 3.7854 * 0.82) * 2.2) ' Nylon Tube
                WeightIPE = (IIf(modulaire = 1, WeightIPE + 2, (WeightIPE + 2) * 4 + 2) * section) / 2.2
                'HOVAL ALU
                If varPLHorizontal Then
                    Select Case sides
                        Case 500
                            AluLenght = 3000
                            AluWeight = 29
                            AluWeight2 = 202
                        Case 600
                            AluLenght = 3000
                            AluWeight = 35
                            AluWeight2 = 242
                        Case 700, 685.8
                            AluLenght = 3000
                            AluWeight = 54
                            AluWeight2 = 349
                        Case 850
                            AluLenght = 2490
                            AluWeight = 77
                            AluWeight2 = 423
                        Case 1000
                            AluLenght = 1778
                            AluWeight = 114
                            AluWeight2 = 414
                    End Select
                Else
                    Select Case sides
                        Case 500
                            AluLenght = 3000
                            AluWeight = 24
                            AluWeight2 = 150
                        Case 600, 609.6
                            AluLenght = 3000
                            AluWeight = 29
                            AluWeight2 = 180
                        Case 700, 685.8
                            AluLenght = 3000
                            AluWeight = 43
                            AluWeight2 = 239
                        Case 850, 863.6
                            AluLenght = 3000
                            AluWeight = 61
                            AluWeight2 = 346
                        Case 1000, 1016
                            AluLenght = 2668
                            AluWeight = 92
                            AluWeight2 = 419
                    End Select
                End If
                ' Pieces needed for the height. For example, 4000 mm with 3000 mm pieces gives 2.
                NbrAlu = Int(((height - 0.01) / AluLenght)) + 1
                ' Piece weight is linear between AluWeight at 305 mm and AluWeight2 at AluLenght,
                ' times the piece count, in kg.
                WeightHoval = NbrAlu * (((AluWeight2 - AluWeight) / (AluLenght - 305)) * height / NbrAlu + (AluWeight2 - ((AluWeight2 - AluWeight) / (AluLenght - 305)) * AluLenght)) / 2.2
                'TOTAL WEIGHT
                Weight = (WeightIPE + WeightHoval) * 2
        End Select

        're-adjust value for UI
        RH2 = RH2 * 100
        RH4 = RH4 * 100

    End Sub

#End Region

End Class
