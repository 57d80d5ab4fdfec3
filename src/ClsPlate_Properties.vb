' Computes the leaving states of both air streams in a plate exchanger, then derives sensible,
' latent and total effectiveness and heat rates, and builds a model code string; plain
' backing-field properties carry the inputs and results. T2T4_STL_Effec reads inlet values (T1C,
' T3C, W1, W3, E1, E3, mf1, mf3) and the leaving temperatures and humidity ratios that must be set
' before it runs. It calls the helpers Ps, f, RelativeHumidity, WfromRH and Enthalpy, and writes
' RH2, RH4, E2, E4, Cond, the effectiveness values and qS, qL, qT back through the properties.
' Because it can lower W2 and W4 to saturation, callers should read those back afterwards.
' MakeModelNo reads PlateType and the dimension fields and stores its result in varModel, which
' Model returns.
Option Compare Text
Option Strict Off
Option Explicit On

Partial Public Class ClsPlate
	
	
	
    Public Sub T2T4_STL_Effec()
        '================================================
        '---------- (2) SUPPLY AIR SIDE ----------
        T2K = T2C + 273.15
        ' Saturation pressure at the leaving supply temperature in kelvin. It and f2 go to both
        ' RelativeHumidity and, when clipping is needed, WfromRH, so the forward and inverse
        ' conversions share one correction.
        Ps2 = Ps(T2K)
        f2 = f(T2C, P, T2K, Ps2)
        ' RH2 is a fraction, not a percent: the saturation test below compares it with 1.
        RH2 = RelativeHumidity(W2, f2, Ps2, P)
        E2 = Enthalpy(T2C, W2)
        ' Ideal-gas density with R = 0.287 kJ/(kg·K); dividing by 1000 makes it P/(287·T), which
        ' is kg/m³ when P is in pascals. Example: P = 101325 and T2C = 20 give about 1.204.
        rho2 = P / 0.287 / (T2C + 273.16) / 1000
        ' Mass flow in kg/s: cfm times 0.02831684659 m³ per ft³, divided by 60 s per minute, times
        ' density. Example: 1000 cfm is 0.4719 m³/s, which at 1.204 kg/m³ gives about 0.568 kg/s.
        mf2 = cfms * 0.02831684659 / 60 * rho2
        ' A humidity ratio above what air at T2C can hold is treated as condensation. RH is
        ' clamped to saturation, the surplus becomes condensate, and W2 and E2 are rewritten to
        ' the saturated state, so the caller's W2 input is replaced.
        If RH2 > 1 Then
            RH2 = 1
            W2cond = WfromRH(RH2, f2, Ps2, P)
            ' Condensate rate is mass flow times the humidity-ratio surplus. Example: 0.568 kg/s ×
            ' (0.012 − 0.010) gives 0.001136 kg of water per second. If the exhaust side does not
            ' saturate, this stays the final Cond.
            Cond = mf2 * (W2 - W2cond)
            W2 = W2cond
            ' Recomputed so the supply enthalpy matches the clipped W2; the earlier E2 survives
            ' only when no clipping happened.
            E2 = Enthalpy(T2C, W2)
        End If
        '================================================
        '---------- (4) EXHAUST AIR SIDE ----------
        T4K = T4C + 273.15
        ' Same sequence as the supply side, with the exhaust temperature and cfme giving the
        ' exhaust density and mass flow.
        Ps4 = Ps(T4K)
        f4 = f(T4C, P, T4K, Ps4)
        RH4 = RelativeHumidity(W4, f4, Ps4, P)
        rho4 = P / 0.287 / (T4C + 273.16) / 1000
        mf4 = cfme * 0.02831684659 / 60 * rho4
        ' Exhaust over-saturation is clamped the same way, and the caller's W4 is replaced by the
        ' saturated value.
        If RH4 > 1 Then
            RH4 = 1
            W4cond = WfromRH(RH4, f4, Ps4, P)
            ' When both sides saturate (RH2 was clipped to 1), this adds to the supply-side
            ' condensate. When neither saturates, Cond keeps the value it held on entry.
            Cond = mf4 * (W4 - W4cond) + IIf(RH2 = 1, Cond, 0)
            W4 = W4cond
        End If
		
        ' Computed once, after any clipping, so E4 always reflects the final W4. The supply side
        ' instead computes E2 before its check and again inside it.
        E4 = Enthalpy(T4C, W4)
		
        '================================================
        '---------- (5) SENSIBLE HEAT TRANSFER AIR FLOW SIDE---------
        SEffec = cfms / IIf(cfms < cfme, cfms, cfme) * (T2C - T1C) / (T3C - T1C) * 100
        ' The effectiveness above scales the temperature ratio by cfms / min(cfms, cfme), which is
        ' 1 unless supply is the larger flow. Example: cfms = 1000, cfme = 800, T1C = 30, T2C = 24
        ' and T3C = 20 give 1.25 × 0.6 × 100 = 75. qS uses mf1, which this method does not
        ' compute, so it must already be set; its sign follows T2C − T1C.
        qS = mf1 * 1000 * (T2C - T1C) * 1.006
        '---------- LATENT HEAT TRANSFER AIR FLOW SIDE---------
        If PlateType = 4 Then
            ' Plate type 4 is treated as moving no moisture. Latent effectiveness and latent heat
            ' are forced to zero, so the division by W3 − W1 is never reached for it.
            LEffec = 0
            qL = 0
        Else
            ' Uses W2 after any saturation clipping, so condensation lowers the latent figure. W3
            ' equal to W1 divides by zero in Double arithmetic and yields infinity or NaN rather
            ' than an exception.
            LEffec = cfms / IIf(cfms < cfme, cfms, cfme) * (W2 - W1) / (W3 - W1) * 100
            ' The sign follows W2 − W1, as qS follows the temperature change.
            qL = mf1 * 1000 * 2468 * (W2 - W1)
        End If
        '---------- TOTAL HEAT TRANSFER AIR FLOW SIDE---------
        TEffec = cfms / IIf(cfms < cfme, cfms, cfme) * (E2 - E1) / (E3 - E1) * 100
        ' The total effectiveness above applies the same flow factor to the enthalpy change. qT
        ' adds magnitudes, so a sensible gain and a latent loss both count toward the total
        ' instead of cancelling.
        qT = Math.Abs(qS) + Math.Abs(qL)
        ' Replaces a total effectiveness that falls outside the band from LEffec to SEffec with
        ' their blend weighted by the sensible share. The test assumes LEffec ≤ SEffec: when
        ' LEffec is larger, every TEffec value trips it. For type 4, LEffec is 0, so the blend
        ' reduces to qSMax × SEffec.
        If TEffec > SEffec Or TEffec < LEffec Then
            ' Fraction of the total driving potential that is sensible. m = min(mf1, mf3) and
            ' CPAIR appear in every term and cancel, leaving 1.006*|dT| / (1.006*|dT| + 2468*|dW|).
            ' Example: dT = 20, dW = 0.005 gives 20.12 / (20.12 + 12.34) = 0.620. With dW = 0 the
            ' result is 1. With dT and dW both zero, or a zero mass flow, it is 0/0 = NaN.
            qSMax = Math.Abs(IIf(mf1 < mf3, mf1, mf3) * CPAIR * (T3C - T1C) * 1.006) / (Math.Abs(IIf(mf1 < mf3, mf1, mf3) * CPAIR * (T3C - T1C) * 1.006) + Math.Abs(IIf(mf1 < mf3, mf1, mf3) * CPAIR * 2468 * (W3 - W1)))
            ' Example: qSMax = 0.62, SEffec = 70 and LEffec = 60 give 43.4 + 22.8 = 66.2. A NaN
            ' qSMax makes TEffec NaN.
            TEffec = qSMax * SEffec + (1 - qSMax) * LEffec
        End If
		
		
		' Only a value above 100 trips the error. Negative values and NaN pass, because any
		' comparison with NaN is False and its negation is True.
		If Not SEffec > 100 And Not LEffec > 100 And Not TEffec > 100 Then
		Else
			 ErrMsg = ("Exceeding maximum effectiveness.")
            ErrMsg = ErrMsg & vbCrLf & "Please revised your input data"
            ' Inside this class, Err resolves to the Boolean property rather than the runtime Err
            ' object. This method only ever sets it to True and never clears it or ErrMsg, and the
            ' results already written stay in place.
            Err = True		 
		End If
		
    End Sub
	
	'----------------------------------------------------------------------------------
	' <Summary>displays property value. </Summary>
	'----------------------------------------------------------------------------------
	Public Property FlagStd() As Boolean
		Get
			FlagStd = varFlagStd
		End Get
		Set(ByVal Value As Boolean)
			varFlagStd = Value
		End Set
	End Property	
	
	'----------------------------------------------------------------------------------
	' <Summary>displays property value. </Summary>
	'----------------------------------------------------------------------------------
	Public Property Elevation() As Double
		Get
			Elevation = varElevation
		End Get
		Set(ByVal Value As Double)
			varElevation = Value
		End Set
	End Property			
	
	'----------------------------------------------------------------------------------
	' <Summary>displays property value. </Summary>
	'----------------------------------------------------------------------------------
	Public Property cfms() As Double
		Get
			' Supply airflow, read as cubic feet per minute by the conversion in T2T4_STL_Effec.
			' It sets the supply mass flow and is the numerator of every effectiveness flow
			' factor.
			cfms = varcfms
		End Get
		Set(ByVal Value As Double)
			varcfms = Value
		End Set
	End Property		
	
	'----------------------------------------------------------------------------------
	' <Summary>displays property value. </Summary>
	'----------------------------------------------------------------------------------
	Public Property cfme() As Double
		Get
			' Exhaust airflow. When it is smaller than cfms, it becomes the divisor in the flow
			' factor and pushes each effectiveness up.
			cfme = varcfme
		End Get
		Set(ByVal Value As Double)
			varcfme = Value
		End Set
	End Property		
	
	'----------------------------------------------------------------------------------
	' <Summary>displays property value. </Summary>
	'----------------------------------------------------------------------------------
	Public Property T1C() As Double
		Get
			T1C = varT1C
		End Get
		Set(ByVal Value As Double)
			varT1C = Value
		End Set
	End Property		
	
	'----------------------------------------------------------------------------------
	' <Summary>displays property value. </Summary>
	'----------------------------------------------------------------------------------
	Public Property T3C() As Double
		Get
			T3C = varT3C
		End Get
		Set(ByVal Value As Double)
			varT3C = Value
		End Set
	End Property		
	
	'----------------------------------------------------------------------------------
	' <Summary>displays property value. </Summary>
	'----------------------------------------------------------------------------------
	Public Property RH1() As Double
		Get
			RH1 = varRH1
		End Get
		Set(ByVal Value As Double)
			varRH1 = Value
		End Set
	End Property			
	
	'----------------------------------------------------------------------------------
	' <Summary>displays property value. </Summary>
	'----------------------------------------------------------------------------------
	Public Property RH3() As Double
		Get
			RH3 = varRH3
		End Get
		Set(ByVal Value As Double)
			varRH3 = Value
		End Set
	End Property		
	
	'----------------------------------------------------------------------------------
	' <Summary>displays property value. </Summary>
	'----------------------------------------------------------------------------------
	Public Property SP1() As Double
		Get
			SP1 = varSP1
		End Get
		Set(ByVal Value As Double)
			varSP1 = Value
		End Set
	End Property			
	
	'----------------------------------------------------------------------------------
	' <Summary>displays property value. </Summary>
	'----------------------------------------------------------------------------------
	Public Property SP3() As Double
		Get
			SP3 = varSP3
		End Get
		Set(ByVal Value As Double)
			varSP3 = Value
		End Set
	End Property		
	
	'----------------------------------------------------------------------------------
	' <Summary>displays property value. </Summary>
	'----------------------------------------------------------------------------------
	Public Property PlateType() As Integer
		Get
			' Selects the latent branch in T2T4_STL_Effec, where 4 means no moisture transfer.
			' Offset by one, it also indexes the type-name list in MakeModelNo, so values outside
			' 0 to 10 yield no name there.
			PlateType = varPlateType
		End Get
		Set(ByVal Value As Integer)
			varPlateType = Value
		End Set
	End Property		
	
		
	'----------------------------------------------------------------------------------
	' <Summary>displays property value. </Summary>
	'----------------------------------------------------------------------------------
	Public Property spacing() As Double
		Get
			' MakeModelNo reads this through its backing field; its converted text is the only
			' model part whose commas become dots.
			spacing = varspacing
		End Get
		Set(ByVal Value As Double)
			varspacing = Value
		End Set
	End Property				
	
	'----------------------------------------------------------------------------------
	' <Summary>displays property value. </Summary>
	'----------------------------------------------------------------------------------
	Public Property sides() As Double
		Get
			' MakeModelNo matches this by exact Double equality for type 8, and compares it with
			' sidee to choose the S or R width suffix.
			sides = varsides
		End Get
		Set(ByVal Value As Double)
			varsides = Value
		End Set
	End Property			
	
	'----------------------------------------------------------------------------------
	' <Summary>displays property value. </Summary>
	'----------------------------------------------------------------------------------
	Public Property sidee() As Double
		Get
			sidee = varsidee
		End Get
		Set(ByVal Value As Double)
			varsidee = Value
		End Set
	End Property				
	
	'----------------------------------------------------------------------------------
	' <Summary>displays property value. </Summary>
	'----------------------------------------------------------------------------------
	Public Property height() As Double
		Get
			height = varheight
		End Get
		Set(ByVal Value As Double)
			varheight = Value
		End Set
	End Property				
	
	'----------------------------------------------------------------------------------
	' <Summary>displays property value. </Summary>
	'----------------------------------------------------------------------------------
	Public Property BypassWidth() As Double
		Get
			BypassWidth = varBypassWidth
		End Get
		Set(ByVal Value As Double)
			varBypassWidth = Value
		End Set
	End Property					
	
	'----------------------------------------------------------------------------------
	' <Summary>displays property value. </Summary>
	'----------------------------------------------------------------------------------
	Public Property fvels() As Double
		Get
			fvels = varfvels
		End Get
		Set(ByVal Value As Double)
			varfvels = Value
		End Set
	End Property					
	
	'----------------------------------------------------------------------------------
	' <Summary>displays property value. </Summary>
	'----------------------------------------------------------------------------------
	Public Property fvele() As Double
		Get
			fvele = varfvele
		End Get
		Set(ByVal Value As Double)
			varfvele = Value
		End Set
	End Property						
	
	'----------------------------------------------------------------------------------
	' <Summary>displays property value. </Summary>
	'----------------------------------------------------------------------------------
	Public Property SEffec() As Double
		Get
			' Percent, written by T2T4_STL_Effec; a value above 100 raises Err.
			SEffec = varSEffec
		End Get
		Set(ByVal Value As Double)
			varSEffec = Value
		End Set
	End Property		
	
	'----------------------------------------------------------------------------------
	' <Summary>displays property value. </Summary>
	'----------------------------------------------------------------------------------
	Public Property LEffec() As Double
		Get
			LEffec = varLEffec
		End Get
		Set(ByVal Value As Double)
			varLEffec = Value
		End Set
	End Property					
	
	'----------------------------------------------------------------------------------
	' <Summary>displays property value. </Summary>
	'----------------------------------------------------------------------------------
	Public Property TEffec() As Double
		Get
			' May be overwritten after computation by the sensible-weighted blend of SEffec and
			' LEffec.
			TEffec = varTEffec
		End Get
		Set(ByVal Value As Double)
			varTEffec = Value
		End Set
	End Property					
	
	'----------------------------------------------------------------------------------
	' <Summary>displays property value. </Summary>
	'----------------------------------------------------------------------------------
	Public Property T2C() As Double
		Get
			T2C = varT2C
		End Get
		Set(ByVal Value As Double)
			varT2C = Value
		End Set
	End Property				
	
	'----------------------------------------------------------------------------------
	' <Summary>displays property value. </Summary>
	'----------------------------------------------------------------------------------
	Public Property T4C() As Double
		Get
			T4C = varT4C
		End Get
		Set(ByVal Value As Double)
			varT4C = Value
		End Set
	End Property					
	
	'----------------------------------------------------------------------------------
	' <Summary>displays property value. </Summary>
	'----------------------------------------------------------------------------------
	Public Property RH2() As Double
		Get
			RH2 = varRH2
		End Get
		Set(ByVal Value As Double)
			varRH2 = Value
		End Set
	End Property						
	
	'----------------------------------------------------------------------------------
	' <Summary>displays property value. </Summary>
	'----------------------------------------------------------------------------------
	Public Property RH4() As Double
		Get
			RH4 = varRH4
		End Get
		Set(ByVal Value As Double)
			varRH4 = Value
		End Set
	End Property							
	
	'----------------------------------------------------------------------------------
	' <Summary>displays property value. </Summary>
	'----------------------------------------------------------------------------------
	Public Property E1() As Double
		Get
			E1 = varE1
		End Get
		Set(ByVal Value As Double)
			varE1 = Value
		End Set
	End Property							
	
	'----------------------------------------------------------------------------------
	' <Summary>displays property value. </Summary>
	'----------------------------------------------------------------------------------
	Public Property E2() As Double
		Get
			E2 = varE2
		End Get
		Set(ByVal Value As Double)
			varE2 = Value
		End Set
	End Property							
	
	'----------------------------------------------------------------------------------
	' <Summary>displays property value. </Summary>
	'----------------------------------------------------------------------------------
	Public Property E3() As Double
		Get
			E3 = varE3
		End Get
		Set(ByVal Value As Double)
			varE3 = Value
		End Set
	End Property					
	
	'----------------------------------------------------------------------------------
	' <Summary>displays property value. </Summary>
	'----------------------------------------------------------------------------------
	Public Property E4() As Double
		Get
			E4 = varE4
		End Get
		Set(ByVal Value As Double)
			varE4 = Value
		End Set
	End Property					
	
	'----------------------------------------------------------------------------------
	' <Summary>displays property value. </Summary>
	'----------------------------------------------------------------------------------
	Public Property Cond() As Double
		Get
			' Holds the condensate rate, which T2T4_STL_Effec leaves unchanged when neither stream
			' saturates.
			Cond = varCond
		End Get
		Set(ByVal Value As Double)
			varCond = Value
		End Set
	End Property						
	
	
	'----------------------------------------------------------------------------------
	' <Summary>displays property value. </Summary>
	'----------------------------------------------------------------------------------
	Public Property APDs() As Double
		Get
			APDs = varAPDs
		End Get
		Set(ByVal Value As Double)
			varAPDs = Value
		End Set
	End Property							
	
	'----------------------------------------------------------------------------------
	' <Summary>displays property value. </Summary>
	'----------------------------------------------------------------------------------
	Public Property APDe() As Double
		Get
			APDe = varAPDe
		End Get
		Set(ByVal Value As Double)
			varAPDe = Value
		End Set
	End Property							
	
	'----------------------------------------------------------------------------------
	' <Summary>displays property value. </Summary>
	'----------------------------------------------------------------------------------
	Public Property qS() As Double
		Get
			qS = varqS
		End Get
		Set(ByVal Value As Double)
			varqS = Value
		End Set
	End Property	
	
	'----------------------------------------------------------------------------------
	' <Summary>displays property value. </Summary>
	'----------------------------------------------------------------------------------
	Public Property qL() As Double
		Get
			qL = varqL
		End Get
		Set(ByVal Value As Double)
			varqL = Value
		End Set
	End Property					
	
	'----------------------------------------------------------------------------------
	' <Summary>displays property value. </Summary>
	'----------------------------------------------------------------------------------
	Public Property qT() As Double
		Get
			qT = varqT
		End Get
		Set(ByVal Value As Double)
			varqT = Value
		End Set
	End Property						
	
	'----------------------------------------------------------------------------------
	' <Summary>displays property value. </Summary>
	'----------------------------------------------------------------------------------
	Public Property Weight() As Double
		Get
			Weight = varWeight
		End Get
		Set(ByVal Value As Double)
			varWeight = Value
		End Set
	End Property						
	
	'----------------------------------------------------------------------------------
	' <Summary>displays property value. </Summary>
	'----------------------------------------------------------------------------------
	Public Property FlagFrost() As Boolean
		Get
			FlagFrost = varFlagFrost
		End Get
		Set(ByVal Value As Boolean)
			varFlagFrost = Value
		End Set
	End Property						
	
	
	'----------------------------------------------------------------------------------
	' <Summary>displays property value. </Summary>
	'----------------------------------------------------------------------------------
	Public Property Err() As Boolean
		Get
			Err = varErr
		End Get
		Set(ByVal Value As Boolean)
			varErr = Value
		End Set
	End Property								
	
	'----------------------------------------------------------------------------------
	' <Summary>displays property value. </Summary>
	'----------------------------------------------------------------------------------
	Public Property ErrMsg() As String
		Get
			ErrMsg = varErrMsg
		End Get
		Set(ByVal Value As String)
			varErrMsg = Value
		End Set
	End Property							
	
	
	'----------------------------------------------------------------------------------
	' <Summary>displays property value. </Summary>
	'----------------------------------------------------------------------------------
	Public Property W1() As Double
		Get
			W1 = varW1
		End Get
		Set(ByVal Value As Double)
			varW1 = Value
		End Set
	End Property						
	
	'----------------------------------------------------------------------------------
	' <Summary>displays property value. </Summary>
	'----------------------------------------------------------------------------------
	Public Property W2() As Double
		Get
			' An input to T2T4_STL_Effec, which lowers it to the saturated value when RH2 would
			' exceed 1.
			W2 = varW2
		End Get
		Set(ByVal Value As Double)
			varW2 = Value
		End Set
	End Property						
	
	'----------------------------------------------------------------------------------
	' <Summary>displays property value. </Summary>
	'----------------------------------------------------------------------------------
	Public Property W3() As Double
		Get
			W3 = varW3
		End Get
		Set(ByVal Value As Double)
			varW3 = Value
		End Set
	End Property					
	
	'----------------------------------------------------------------------------------
	' <Summary>displays property value. </Summary>
	'----------------------------------------------------------------------------------
	Public Property W4() As Double
		Get
			W4 = varW4
		End Get
		Set(ByVal Value As Double)
			varW4 = Value
		End Set
	End Property						
	
	'----------------------------------------------------------------------------------
	' <Summary>displays property value. </Summary>
	'----------------------------------------------------------------------------------
	Public Property OACF() As Double
		Get
			OACF = varOACF
		End Get
		Set(ByVal Value As Double)
			varOACF = Value
		End Set
	End Property					
	
	'----------------------------------------------------------------------------------
	' <Summary>displays property value. </Summary>
	'----------------------------------------------------------------------------------
	Public Property EATR() As Double
		Get
			EATR = varEATR
		End Get
		Set(ByVal Value As Double)
			varEATR = Value
		End Set
	End Property							
	
	'----------------------------------------------------------------------------------
	' <Summary>displays property value. </Summary>
	'----------------------------------------------------------------------------------
	Public Property Model() As String
		Get
			' Returns the string MakeModelNo stores in varModel. Setting this directly replaces
			' that string until MakeModelNo runs again.
			Model = varModel
		End Get
		Set(ByVal Value As String)
			varModel = Value
		End Set
	End Property					
	
	
	'----------------------------------------------------------------------------------
	' <Summary>displays property value. </Summary>
	'----------------------------------------------------------------------------------
	Public ReadOnly Property DLLVersion() As String
		Get
			DLLVersion = VarDLLVersion
		End Get
	End Property					
	
	''' <summary>
	''' Builds varModel in one of three formats: one for type 6, one for types 8 to 10 with a
	''' membrane abbreviation, and one for all other types.
	''' </summary>
	Private Sub MakeModelNo()
		' Choose is 1-based, hence PlateType + 1: type 0 takes the first name and type 10 the
		' eleventh. Types 3 and 7 get an empty name, and an index outside the list makes Choose
		' return Nothing, which concatenates as an empty string.
		varPlateTypeString = Choose(PlateType + 1, "ICS1", "ICE2", "ICCO1", "", "PHE500", "IPE5", "SAM", "", "IPE6", "IPE6", "IPE6")
		
		' Sets the membrane name and abbreviation only for types 6, 8, 9 and 10; for any other
		' type both keep the values they held before.
		Select Case PlateType
			Case 6
				Membrane_name = "ERpaper"
				IPE6_membrane_abreviation = "IP-"
				
			Case 8
				Membrane_name = "Fortuneway"
				IPE6_membrane_abreviation = "PM-"
				' Type 8 defaults to the PM- abbreviation but switches to IP- for four exact
				' widths. The match is exact Double equality, so a width of 1219.19 keeps PM-.
				Select Case sides
					Case 1000.0#, 1016
						Membrane_name = "ERpaper"
						IPE6_membrane_abreviation = "IP-"
					Case 1219.2
						Membrane_name = "ERpaper"
						IPE6_membrane_abreviation = "IP-"
					Case 2006.6
						Membrane_name = "ERpaper"
						IPE6_membrane_abreviation = "IP-"
				End Select
				
			Case 9
				Membrane_name = "ERpaper"
				IPE6_membrane_abreviation = "IP-"
				
			Case 10
				Membrane_name = "Fortuneway"
				IPE6_membrane_abreviation = "PM-"
		End Select
		
		' Type 6 uses only sides, height and spacing, with no sidee, UL or comma replacement, and
		' appends -L when varPLHorizontal is set. It then exits so the general formats below
		' cannot overwrite it.
		If PlateType = 6 Then
            varModel = varPlateTypeString & "-" & Cls.MMtoIN(varsides) & "-" & Cls.MMtoIN(varheight) & "H-" & Cls.MMtoIN(varspacing) & IIf(varPLHorizontal, "-L", "")
			Exit Sub
		End If
        ' Equal sides and sidee give one width followed by S; unequal ones give sides/sidee
        ' followed by R. Example: if MMtoIN returns 24 for height, 36 for both widths and 0,2 for
        ' spacing, type 9 yields IPE6-IP-24H-36S-0.2.
        If PlateType = 8 Or PlateType = 9 Or PlateType = 10 Then
            varModel = varPlateTypeString & "-" & IIf(PlateType = 0 Or PlateType = 3 Or PlateType = 4, "", IPE6_membrane_abreviation) & Cls.MMtoIN(varheight) & "H-" & IIf(varsides = varsidee, (Cls.MMtoIN(varsides) & "S"), (Cls.MMtoIN(varsides) & "/" & Cls.MMtoIN(varsidee) & "R")) & "-" & Trim(Replace(Cls.MMtoIN(varspacing), ",", ".")) & IIf(varUL, "UL", "")
        Else
            ' Types 0, 3 and 4 get no prefix and every other type gets IM-. With the same
            ' converted values, type 0 yields ICS1-24H-36S-0.2 and type 5 yields
            ' IPE5-IM-24H-36S-0.2.
            varModel = varPlateTypeString & "-" & IIf(PlateType = 0 Or PlateType = 3 Or PlateType = 4, "", "IM-") & Cls.MMtoIN(varheight) & "H-" & IIf(varsides = varsidee, (Cls.MMtoIN(varsides) & "S"), (Cls.MMtoIN(varsides) & "/" & Cls.MMtoIN(varsidee) & "R")) & "-" & Trim(Replace(Cls.MMtoIN(varspacing), ",", ".")) & IIf(varUL, "UL", "")
        End If
	End Sub
End Class
