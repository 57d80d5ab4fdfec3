' Rates one core from Name=Value arguments, for example:
' PlateType=8 sides=1000 sidee=1000 height=1000 spacing=2.54 cfms=2000 cfme=2000 T1C=-10 RH1=50 T3C=22 RH3=40 FlagStd=True
Module Program
    Sub Main(args As String())
        Threading.Thread.CurrentThread.CurrentCulture = Globalization.CultureInfo.InvariantCulture
        Dim plate As New prjClsPlate.ClsPlate
        For Each arg As String In args
            Dim pair() As String = arg.Split("="c)
            CallByName(plate, pair(0), CallType.Let, pair(1))
        Next
        plate.Calculs()
        For Each name As String In "T2C T4C RH2 RH4 W1 W2 W3 W4 E1 E2 E3 E4 SEffec LEffec TEffec qS qL qT APDs APDe Cond OACF EATR FlagFrost Weight Model Err ErrMsg DLLVersion".Split(" "c)
            Console.WriteLine(name & " = " & CallByName(plate, name, CallType.Get))
        Next
    End Sub
End Module
