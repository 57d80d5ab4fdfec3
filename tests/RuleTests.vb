Imports prjClsPlate
Imports Xunit

Public Class RuleTests
    ' Hand values from tabled saturation pressures (ice at -10 C: 259.9 Pa; water at 22, 35 and
    ' 24 C: 2645.3, 5629.1 and 2985.2 Pa) with W = 0.621945 f RH Ps / (P - f RH Ps), f about 1.004.
    <Theory>
    <InlineData(-10, 50, 22, 40, 0.000802, 0.006592, -8.069, 38.879)>
    <InlineData(35, 60, 24, 50, 0.02155, 0.009339, 90.469, 47.906)>
    Public Sub InletHumidityAndEnthalpy(T1C As Double, RH1 As Double, T3C As Double, RH3 As Double, W1 As Double, W3 As Double, E1 As Double, E3 As Double)
        Dim p = Rate(8, 1000, 1000, 2000, 2000, T1C, RH1, T3C, RH3)
        Assert.Equal(W1, p.W1, W1 / 200)
        Assert.Equal(W3, p.W3, W3 / 200)
        Assert.Equal(E1, p.E1, 0.05)
        Assert.Equal(E3, p.E3, 0.05)
    End Sub

    <Fact>
    Public Sub IPE6BlendsHeatingAndCoolingFitsBetween2Point2And34Point4()
        Dim heating = Rate(8, 1000, 1000, 1500, 1500, 2.1, 50, 22, 40).SEffec
        Dim cooling = Rate(8, 1000, 1000, 1500, 1500, 34.5, 50, 22, 40).SEffec
        Assert.NotEqual(heating, cooling, 1)
        ' 10.25 C is a quarter of the way from 2.2 to 34.4.
        Assert.Equal(0.75 * heating + 0.25 * cooling, Rate(8, 1000, 1000, 1500, 1500, 10.25, 50, 22, 40).SEffec, 0.02)
    End Sub

    <Fact>
    Public Sub IPE6SplitsLargeCoresIntoFourModules()
        ' A 1397 mm core is four 698.5 mm modules, two in series on each path, each with the
        ' plate length of a single 685.8 mm core carrying half the flow.
        Dim p = Rate(8, 1397, 1000, 3000, 3000, -10, 50, 22, 40)
        Dim half = Rate(8, 685.8, 1000, 1500, 1500, -10, 50, 22, 40)
        Assert.False(p.Err, p.ErrMsg)
        Assert.Equal(1397, p.sides)
        Assert.Equal(2 * half.APDs, p.APDs, 0.01 * p.APDs)
    End Sub

    ' The cooling fits remove 1 to 60 kg/h of condensate from 3000 cfm at 60 % RH.
    <Theory>
    <InlineData(5689.6, 45)>
    <InlineData(5765.8, 45)>
    <InlineData(5943.6, 45)>
    <InlineData(5689.6, 55)>
    <InlineData(5765.8, 55)>
    Public Sub HovalCoolingCondensateStaysInItsBand(side As Double, T1C As Double)
        Dim p = Rate(6, side, 1500, 3000, 3000, T1C, 60, 24, 50)
        Assert.False(p.Err, p.ErrMsg)
        Assert.InRange((p.W1 - Inner(p, "W22")) * MassFlow(3000, 1.2) * 1800, 1, 60)
        Assert.InRange(p.T2C, 24, T1C)
    End Sub

    <Fact>
    Public Sub HovalFreeCoolingKeepsSupplyDryAndBalancesHeat()
        Dim p = Rate(6, 5765.8, 1500, 3000, 3000, -10, 60, 22, 40)
        Assert.Equal(p.W1, Inner(p, "W22"))
        Assert.Equal(Inner(p, "T22C") - p.T1C, Inner(p, "T41C") - Inner(p, "T42C"), 0.000001)
    End Sub

    <Fact>
    Public Sub SaturatedExhaustIsClippedAndDrains()
        Dim p = Rate(8, 1000, 1000, 2000, 2000, -10, 50, 22, 40)
        Dim T4K = p.T4C + 273.15
        Assert.Equal(100, p.RH4)
        Assert.Equal(p.WfromRH(1, p.f(p.T4C, 101325, T4K, p.Ps(T4K)), p.Ps(T4K), 101325), p.W4, 0.0000001)
        Assert.Equal(p.Enthalpy(p.T4C, p.W4), p.E4, 0.000001)
        ' Equal flows: the exhaust would hold W1 + W3 - W2; the excess over saturation drains.
        Dim mf4 = MassFlow(2000, 101325 / 0.287 / (p.T4C + 273.16) / 1000)
        Assert.Equal(mf4 * (p.W1 + p.W3 - p.W2 - p.W4), p.Cond, 0.0000001)
    End Sub

    <Fact>
    Public Sub FrostFlagFollowsOutdoorTemperature()
        Assert.True(Rate(8, 1000, 1000, 2000, 2000, -10, 50, 22, 40).FlagFrost)
        Assert.False(Rate(8, 1000, 1000, 2000, 2000, -2, 50, 22, 40).FlagFrost)
    End Sub

    <Fact>
    Public Sub SAMExhaustDropAddsCoresOnTheExhaustPath()
        ' At 20 C outdoors core 2 is in free-cooling and core 3 (fed at about 27 C) in cooling,
        ' so their exhaust drops differ.
        Dim p = Rate(6, 5765.8, 1500, 3000, 3000, 20, 50, 30, 40)
        Assert.NotEqual(Inner(p, "APDe2"), Inner(p, "APDe3"), 1)
        Assert.Equal(Math.Max(Inner(p, "APDe1") + Inner(p, "APDe2"), Inner(p, "APDe3") + Inner(p, "APDe4")), p.APDe, 0.000001)
    End Sub

    <Fact>
    Public Sub SAMCore4StartsFromThePressuresCores2And3HandOn()
        ' Core 4's own outlets follow its supply inlet P22 (after core 2) and its exhaust inlet
        ' P43 (after core 3), not the unit's inlet setpoints.
        Dim p = Rate(6, 5765.8, 1500, 3000, 3000, -10, 60, 22, 40)
        Assert.Equal(Inner(p, "P24"), Inner(p, "P2"), 0.000001)
        Assert.Equal(Inner(p, "P44"), Inner(p, "P4"), 0.000001)
    End Sub

    ' A heating run that frosts and condenses, then a cooling run on the same object.
    <Theory>
    <InlineData(8, 1000)>
    <InlineData(6, 5765.8)>
    Public Sub RecalculatingMatchesAFreshRating(type As Integer, side As Double)
        Dim p = Rate(type, side, 1500, 3000, 3000, -10, 60, 22, 40)
        Assert.True(p.Cond > 0 And p.FlagFrost)
        p.sides = side : p.sidee = side : p.T1C = 35 : p.T3C = 24 : p.RH3 = 50
        p.Calculs()
        Dim fresh = Rate(type, side, 1500, 3000, 3000, 35, 60, 24, 50)
        Assert.Equal(fresh.Cond, p.Cond)
        Assert.Equal(fresh.FlagFrost, p.FlagFrost)
        Assert.Equal(fresh.T2C, p.T2C)
    End Sub

    <Fact>
    Public Sub EATRGivesTheFullTransferToTheSmallerStream()
        ' Same exchanger and smaller flow: with more supply the supply side takes only
        ' Cr = 0.75 of the transfer efficiency the exhaust side takes.
        Dim moreExhaust = Rate(8, 1000, 1000, 1500, 2000, -10, 50, 22, 40).EATR
        Dim moreSupply = Rate(8, 1000, 1000, 2000, 1500, -10, 50, 22, 40).EATR
        Assert.InRange(moreSupply / moreExhaust, 0.7, 0.85)
    End Sub
End Class
