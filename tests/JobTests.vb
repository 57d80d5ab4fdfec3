Imports prjClsPlate
Imports Xunit

''' <summary>
''' Each test rates through the Rating module's Rate and checks the public results. Inner reads
''' private fields by reflection, so renaming those fields breaks the tests that use it.
''' </summary>
Public Class JobTests
    <Theory>
    <InlineData(8)>
    <InlineData(9)>
    <InlineData(10)>
    Public Sub IPE6CoreRatesBalancedFlows(type As Integer)
        ' Rate's arguments are type, side, height, supply cfm, exhaust cfm, outdoor T1C and RH1,
        ' then indoor T3C and RH3. This is a heating case: -10 C at 50 % outdoors against 22 C at
        ' 40 % indoors, with 2000 cfm on each path.
        Dim p = Rate(type, 1000, 1000, 2000, 2000, -10, 50, 22, 40)
        ' ErrMsg is the assertion message, so a failed rating reports its own reason.
        Assert.False(p.Err, p.ErrMsg)
        Assert.InRange(p.T2C, -10, 22)
        ' Equal flows: the supply gains what the exhaust loses.
        Assert.Equal(p.T2C + 10, 22 - p.T4C, 0.000001)
        ' qS is mass flow (kg/s) times the supply rise times 1.006, the dry-air heat in Enthalpy.
        ' The factor 1000 turns kJ/s into W.
        Assert.Equal(MassFlow(2000, 1.2) * 1000 * (p.T2C + 10) * 1.006, p.qS, 0.000001)
        ' The inlet difference is 22 - (-10) = 32 K, so a 24 K supply rise gives SEffec = 75.
        Assert.Equal((p.T2C + 10) / 32 * 100, p.SEffec, 0.000001)
        ' The supply picks up moisture from the exhaust but cannot pass the indoor humidity ratio
        ' W3.
        Assert.InRange(p.W2, p.W1, p.W3)
        Assert.InRange(p.TEffec, p.LEffec, p.SEffec)
        Assert.True(p.Weight > 0)
        Assert.StartsWith("IPE6-", p.Model)
        Dim q = Rate(type, 1000, 1000, 1500, 1500, -10, 50, 22, 40)
        ' With the same core, lowering both flows from 2000 to 1500 cfm must lower both pressure
        ' drops.
        Assert.True(p.APDs > q.APDs And p.APDe > q.APDe)
    End Sub

    ' Heating puts the stage-2 cores in their free-cooling branch, where the exhaust drop follows
    ' each size's own fit at mfm3 * 0.8644 = 1823.1 (1.699 kg/s * 1800 / 1.45 m * 0.8644).
    <Theory>
    <InlineData(5562.6, 18.709)>
    <InlineData(5689.6, 47)>
    <InlineData(5765.8, 46.5)>
    <InlineData(5943.6, 89.5)>
    <InlineData(6096, 80.5)>
    Public Sub SAMUnitRatesEachSizeOnItsOwnStage2Core(side As Double, stage2APDe As Double)
        ' The side selects the SAM size, and each data row pairs it with the exhaust drop that
        ' size's stage-2 core should give.
        Dim p = Rate(6, side, 1500, 3000, 3000, -10, 60, 22, 40)
        Assert.False(p.Err, p.ErrMsg)
        Assert.InRange(p.T2C, -10, 22)
        Assert.InRange(p.RH2, 0, 100)
        Assert.InRange(p.RH4, 0, 100)
        Assert.True(p.W2 > 0 And p.W4 > 0)
        Assert.Equal(stage2APDe, Inner(p, "APDe2"), 0.001)
    End Sub

    <Theory>
    <InlineData(0)>
    <InlineData(1)>
    <InlineData(2)>
    <InlineData(4)>
    <InlineData(5)>
    Public Sub RetiredTypesAreNotAvailable(type As Integer)
        ' Every type in the data rows reports exactly "Not Available" with Err set.
        Dim p = Rate(type, 1000, 1000, 2000, 2000, -10, 50, 22, 40)
        Assert.True(p.Err)
        Assert.Equal("Not Available", p.ErrMsg)
    End Sub

    <Theory>
    <InlineData(61, 50, 1500, 1500, 1000, "Air temperature is too high.")>
    <InlineData(-41, 50, 1500, 1500, 1000, "Air temperature is too low.")>
    <InlineData(-10, -1, 1500, 1500, 1000, "Air humidity is too low.")>
    <InlineData(-10, 101, 1500, 1500, 1000, "Air humidity is too high.")>
    <InlineData(-10, 50, 500, 1500, 1000, "be lower than 0.4 m/s")>
    <InlineData(-10, 50, 8000, 1500, 1000, "exceed 3.5 m/s")>
    <InlineData(-10, 50, 1500, 1500, 700, "IPE6 called for a square not available")>
    <InlineData(-10, 50, 1500, 1500, 1000, "IPE6 called for a spacing not available", 2.8)>
    <InlineData(-10, 50, 4000, 1500, 1000, "Supply Air pressure drop should not")>
    <InlineData(-10, 50, 1500, 3500, 1000, "Exhaust Air pressure drop should not")>
    Public Sub InputChecksReportTheirError(T1C As Double, RH1 As Double, cfms As Double, cfme As Double, side As Double, message As String, Optional spacing As Double = 2.54)
        ' Contains matches only part of each message. The face-velocity rows use 500 cfm (too low)
        ' and 8000 cfm (too high), and the side 700 row has no matching square.
        Dim p = Rate(8, side, 1000, cfms, cfme, T1C, RH1, 22, 40, spacing)
        Assert.True(p.Err)
        Assert.Contains(message, p.ErrMsg)
    End Sub

    <Fact>
    Public Sub AltitudeRatesAtItsOwnPressureAndDensity()
        ' Rate sets FlagStd to True, and a nonzero elevation is expected to leave it False after
        ' Calculs.
        Dim p = Rate(8, 1000, 1000, 2000, 2000, -10, 50, 22, 40, elevation:=1000)
        Assert.False(p.FlagStd)
        ' 101325 (1 - 2.25577e-5 * 1000)^5.2559 = 89874.5 Pa; rho1 = 89874.5 / 287 / 263.16 K.
        Assert.Equal(MassFlow(2000, 1.18997) * 1000 * (p.T2C + 10) * 1.006, p.qS, 0.1)
        ' Ice at -10 C: Ps = 259.9 Pa, so W1 = 0.621945 * 1.0038 * 0.5 * 259.9 / (89874.5 - 130.5).
        Assert.Equal(0.000904, p.W1, 0.000005)
    End Sub

    <Fact>
    Public Sub ModelCodeAndVersion()
        ' Dimensions appear in inches: 1000 mm gives 39.37 and the 2.54 mm spacing gives 0.1.
        Assert.Equal("IPE6-IP-39.37H-39.37S-0.1", Rate(8, 1000, 1000, 2000, 2000, -10, 50, 22, 40).Model)
        Dim p As New ClsPlate With {.PlateType = 10, .sides = 1000, .sidee = 500, .height = 1000, .spacing = 4.064, .varUL = True}
        p.Calculs()
        ' Unequal sides print as 39.37/19.69R, the 4.064 mm spacing prints as 0.16, and varUL
        ' appends UL.
        Assert.Equal("IPE6-PM-39.37H-39.37/19.69R-0.16UL", p.Model)
        p = New ClsPlate With {.PlateType = 6, .sides = 5562.6, .height = 1500, .spacing = 2.54, .varPLHorizontal = True}
        p.Calculs()
        ' 5562.6 mm / 25.4 = 219 gives the SAM size, and varPLHorizontal appends -L.
        Assert.Equal("SAM-219-59.06H-0.1-L", p.Model)
        Dim v = GetType(ClsPlate).Assembly.GetName().Version
        ' The minor version is padded to two digits, so version 1.5 reads "1.05".
        Assert.Equal(v.Major & "." & v.Minor.ToString("00"), p.DLLVersion)
    End Sub

    <Fact>
    Public Sub UnitConversions()
        Dim c As New clsConvertion
        Assert.Equal(25.4001, c.INtoMM(1))
        Assert.Equal(1, c.MMtoIN(25.4))
        Assert.Equal(100, c.FtoC(212))
        Assert.Equal(-40, c.CtoF(-40))
        Assert.Equal(51.93, CDbl(c.BTULbtoJPG(30, 70)), 0.01)
        ' W is solved from h = 0.24 T + W (1061 + 0.444 T) with h = 30, so EnthalpyIMP must return
        ' 30.
        Assert.Equal(30, c.EnthalpyIMP(70, (30 - 0.24 * 70) / (1061 + 0.444 * 70)), 0.000001)
        Assert.Equal(250.0, CDbl(c.InWGtoPa(1)))
        Assert.Equal(1.0, c.PaToWg(248.845))
        ' 1000 cfm is 1699 m³/h, the factor used in the SAM data comment above.
        Assert.Equal(1699, c.CFMtoM3h(1000))
        Assert.Equal(1.0, c.FPMtoMPS(196.85))
        Assert.Equal(1, c.KGtoLB(0.453592))
    End Sub

    <Fact>
    Public Sub NTUItsInverseAndEATR()
        Dim p As New ClsPlate
        ' NTU_INV must undo NTU at the same capacity ratio.
        Assert.Equal(2, p.NTU_INV(p.NTU(2, 1), 1), 0.001)
        Assert.Equal(1.5, p.NTU_INV(p.NTU(1.5, 0.5), 0.5), 0.001)
        ' With almost no capacity on the other side, crossflow tends to 1 - e^-NTU.
        Assert.Equal(1 - Math.Exp(-1), p.NTU(1, 0.0001), 0.001)
        ' Without leakage EATR is the supply transfer efficiency; a negative leak is dropped,
        ' a leak towards the supply raises it.
        Assert.Equal(0.3, p.eatr0(0.3, 0.2, 0, 0, 0, 0, 1, 1), 0.000001)
        ' The third argument is the leak, and a negative leak leaves the result at the transfer
        ' efficiency.
        Assert.Equal(0.3, p.eatr0(0.3, 0.3, -0.01, 0, 0, 0, 1, 1), 0.000001)
        Assert.True(p.eatr0(0.3, 0.3, 0.01, 0, 0, 0, 1, 1) > 0.3)
    End Sub
End Class
