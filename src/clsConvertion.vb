''' <summary>
''' Converts between imperial and SI units for air-handling quantities, each by a fixed factor or
''' offset with the result rounded to a set number of decimals. The functions are independent and
''' share no state; some return Object.
''' </summary>
Public Class clsConvertion
    Public Function MMtoIN(MM As Double) As Double
        MMtoIN = Math.Round(MM * 0.03937, 2)
    End Function

    Public Function FPMtoMPS(Fpm As Double) As Double
        FPMtoMPS = Math.Round(Fpm * 0.3048 / 60, 4)
    End Function

    Public Function BtuHtoKW(BtuH As Double) As Object
        BtuHtoKW = Math.Round(BtuH * 0.0002930710702, 2)
    End Function

    Public Function BTULbtoJPG(BTUlb As Double, TS As Double) As Object
        ' The humidity ratio is recovered by inverting EnthalpyIMP at the °F temperature TS. SI
        ' enthalpy is then rebuilt at the same temperature converted to °C.
        Dim Wval As Double = (BTUlb - 0.24 * TS) / (1061 + 0.444 * TS)
        BTULbtoJPG = 1.006 * FtoC(TS) + Wval * (2501 + 1.805 * FtoC(TS))
    End Function

    Public Function EnthalpyIMP(TF As Double, W As Double) As Double
        EnthalpyIMP = 0.24 * TF + W * (1061 + 0.444 * TF)
    End Function

    Public Function GrLbToGKg(GrLb As Double) As Object
        ' 1000 × 0.0001429 equals the 0.1429 used by GrLbtoGrKg, and GKgToGrLb divides by it.
        GrLbToGKg = Math.Round(GrLb * 1000 * 0.0001429, 2)
    End Function

    Public Function GKgToGrLb(GKg As Double) As Object
        GKgToGrLb = Math.Round(GKg / 0.1429, 2)
    End Function

    Public Function GrLbtoGrKg(Grain As Double) As Object
        GrLbtoGrKg = Math.Round(Grain * 0.1429, 2)
    End Function

    Public Function InWGtoPa(InWG As Double) As Object
        ' These use 250 Pa per inch of water, while PaToWg uses 248.845, so mixing them will not
        ' round-trip exactly.
        InWGtoPa = Math.Round(InWG * 250, 3)
    End Function

    Public Function PatoInWG(pa As Double) As Object
        PatoInWG = Math.Round(pa / 250, 3)
    End Function

    Public Function INtoMM(Inch As Double) As Double
        ' Dividing by 0.03937 rather than multiplying by 25.4 gives 25.4001 mm per inch.
        INtoMM = Math.Round(Inch / 0.03937, 4)
    End Function

    Function USGALtoLitre(Gal As Double) As Double
        USGALtoLitre = Math.Round(Gal * 3.785, 2)
    End Function

    Function M3htoCFM(m3h As Double) As Double
        M3htoCFM = Math.Round(m3h * 0.5885778, 1)
    End Function

    Function m3htoLS(m3h As Double) As Double
        m3htoLS = Math.Round(m3h * 0.277777777777778, 1)
    End Function

    Function LStoCFM(LS As Double) As Double
        LStoCFM = Math.Round(LS * 2.118880003, 1)
    End Function

    Function LStoM3h(LS As Double) As Double
        LStoM3h = Math.Round(LS * 3.6, 1)
    End Function

    Function CFMtoM3h(CFM As Double) As Double
        CFMtoM3h = Math.Round(CFM * 1.699010796, 1)
    End Function

    Function CFMtoLS(CFM As Double) As Double
        CFMtoLS = Math.Round(CFM * 0.4719474432, 1)
    End Function

    Public Function psitokPa(psi As Double) As Double
        psitokPa = Math.Round(psi * 6.8947, 2)
    End Function

    Public Function kPatopsi(Kpa As Double) As Double
        kPatopsi = Math.Round(Kpa * 0.14504, 2)
    End Function

    Public Function FTtoM(FT As Double) As Double
        FTtoM = Math.Round(FT * 0.3048, 3)
    End Function

    Public Function LBtoKG(LB As Double) As Double
        LBtoKG = Math.Round(LB * 0.453592, 3)
    End Function

    Public Function KGtoLB(KG As Double) As Double
        KGtoLB = Math.Round(KG / 0.453592, 3)
    End Function

    Public Function MtoFT(M As Double) As Double
        MtoFT = Math.Round(M / 0.3048, 3)
    End Function

    Public Function PaToWg(Pa As Double) As Double
        PaToWg = Math.Round(Pa / 248.845, 2)
    End Function

    Public Function FtoC(Temperature As Double) As Double
        FtoC = Math.Round((Temperature - 32) / 1.8, 2)
    End Function

    Public Function HPtoKW(Hp As Double) As Double
        ' HPtoKW divides by 1.34 while HPtoW and WtoHP use 0.001341, so the kW and W results
        ' differ slightly.
        HPtoKW = Math.Round(Hp / 1.34, 2)
    End Function
    Public Function HPtoW(Hp As Double) As Double
        HPtoW = Math.Round(Hp / 0.001341, 2)
    End Function
    Public Function WtoHP(W As Double) As Double
        WtoHP = Math.Round(W * 0.001341, 5)
    End Function

    Public Function CtoF(Temperature As Double) As Double
        CtoF = Math.Round(Temperature * 1.8 + 32, 2)
    End Function

End Class
