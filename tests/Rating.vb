Imports System.Reflection
Imports prjClsPlate

''' <summary>
''' Rates a core as a caller does: input properties, then Calculs.
''' </summary>
Module Rating
    Function Rate(type As Integer, side As Double, height As Double, cfms As Double, cfme As Double, T1C As Double, RH1 As Double, T3C As Double, RH3 As Double, Optional spacing As Double = 2.54, Optional elevation As Double = 0) As ClsPlate
        Dim p As New ClsPlate With {.PlateType = type, .sides = side, .sidee = side, .height = height, .spacing = spacing, .cfms = cfms, .cfme = cfme,
            .T1C = T1C, .RH1 = RH1, .T3C = T3C, .RH3 = RH3, .FlagStd = True, .Elevation = elevation}
        p.Calculs()
        Return p
    End Function

    ''' <summary>
    ''' A value that one of a unit's inner cores left in the class.
    ''' </summary>
    Function Inner(p As ClsPlate, name As String) As Double
        Return CDbl(GetType(ClsPlate).GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(p))
    End Function

    ''' <summary>
    ''' kg/s from cfm at a density in kg/m³.
    ''' </summary>
    Function MassFlow(cfm As Double, rho As Double) As Double
        Return cfm * 0.02831684659 / 60 * rho
    End Function
End Module
