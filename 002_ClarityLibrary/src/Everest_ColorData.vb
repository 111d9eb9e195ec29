Public Module Everest_ColorData
	Public Class EverestColorData
		Public UnitSN As String
		Public EngSN As String
		Public CSBSN As String
		Public ImageFile As String
		Public ProductType As String

		' RGB data, before and after calibration 
#Region " Enum Property Declarations "
		Public IWhite As TypeYxy
		Public IRed As TypeYxy
		Public IGreen As TypeYxy
		Public IBlue As TypeYxy
		Public IYellow As TypeYxy
		Public ICyan As TypeYxy
		Public IMag As TypeYxy

		Public CWhite As TypeYxy
		Public CRed As TypeYxy
		Public CGreen As TypeYxy
		Public CBlue As TypeYxy
		Public CYellow As TypeYxy
		Public CCyan As TypeYxy
		Public CMag As TypeYxy

		' Frequency
		Public Whitef As TypeFrequency
		Public Redf As TypeFrequency
		Public Greenf As TypeFrequency
		Public Bluef As TypeFrequency
		Public Cyanf As TypeFrequency
		Public Yellowf As TypeFrequency
		Public Magf As TypeFrequency

		Public FWhite As TypeYxy
		Public FRed As TypeYxy
		Public FGreen As TypeYxy
		Public FBlue As TypeYxy
		Public FCyan As TypeYxy
		Public FYellow As TypeYxy
		Public FMag As TypeYxy

		Public TWhite As TypeYxy
		Public TRed As TypeYxy
		Public TGreen As TypeYxy
		Public TBlue As TypeYxy
		Public TCyan As TypeYxy
		Public TYellow As TypeYxy
		Public TMag As TypeYxy
#End Region
#Region " Double Property Declarations "
		Public WhiteGain As Double
		Public RedGain As Double
		Public GreenGain As Double
		Public BlueGain As Double
		Public CyanGain As Double
		Public YellowGain As Double
		Public MagGain As Double

		Public Rxoff, Ryoff As Double
		Public Gxoff, Gyoff As Double
		Public Bxoff, Byoff As Double
		Public Cxoff, Cyoff As Double
		Public Yxoff, Yyoff As Double
		Public Mxoff, Myoff As Double
		Public Wxoff, Wyoff As Double
#End Region
#Region " Enum Property Arrays "
		' temp values
		Public PWhite As TypeYxy
		Public PRed As TypeYxy
		Public PGreen As TypeYxy
		Public PBlue As TypeYxy
		Public PYellow As TypeYxy
		Public PCyan As TypeYxy
		Public PMag As TypeYxy
#End Region

		Public ColorWhite As TypeYxy
		Public ColorRed As TypeYxy
		Public ColorBlue As TypeYxy
		Public ColorGreen As TypeYxy

		''' <summary>
		''' Filled by CheckPassCSB: the Dx and Dy fields hold after-minus-before chromaticity
		''' rounded to four places, and the DBY fields hold the percent change in luminance Y1.
		''' </summary>
		Public RDx, RDy As Double
		Public GDx, GDy As Double
		Public BDx, BDy As Double
		Public WDx, WDy As Double
		Public CDx, CDy As Double
		Public YDx, YDy As Double
		Public MDx, MDY As Double
		Public RDBY, GDBY, BDBY, WDBY, CDBY, YDBY, MDBY As Double
		' define color variables to send
		Public RedPassCSB, GreenPassCSB, BluePassCSB, WhitePassCSB, CyanPassCSB, YellowPassCSB, MagPassCSB As String
		Public RedPassCCA, GreenPassCCA, BluePassCCA, WhitePassCCA, CyanPassCCA, YellowPassCCA, MagPassCCA As String

		Public UPlusPass, UminusPass, UniformPass, ContrastPass As String
		Public AnsiBPass, U9Pass, U13Pass As String

		Public CUPass As String
		Public AnsiB As Double
		Public ANSI13_UPlus As Double
		Public ANSI13_Uminus As Double
		Public ANSI13_Uniform As Double
		Public Contrast As Double
		Public ANSIContrast As Double
		Public ColorUniform As Double
		Public ANSI9_Uniform As Double
		Public ContrastWhite As Double
		Public ContrastBlack As Double

		' More Thesholds Variables
		Public TAnsiB As Double
		Public TAnsiBcca_off As Double
		Public TUPlus As Double
		Public TUminus As Double
		Public TUniform As Double
		Public TContrast As Double
		Public T9U As Double
		Public T13U As Double
		Public TCU As Double

		' IQC Variables to Log
#Region " EverestServ may need Updating Unless following comment out "
		Public AlignSet As Boolean
		Public FocusSet As Boolean
		Public IllumCheck As Boolean
		Public IndexDelaySet As Boolean
		Public CSBalign As Boolean

		''' <summary>
		''' TCSBdxdy bounds the magnitude of both the x shift and the y shift in CheckPassCSB.
		''' </summary>
		Public TCCAdxdy As Double
		Public TCSBdxdy As Double
		' more threshold variables
		Public TDY As Double
#End Region

		''' <summary>
		''' InitANSIU sizes this to 13 entries, indexes 0 to 12.
		''' </summary>
		Public ANSI_U() As TypeYxy

		Public Cal3021 As LEDdisplay3021.Calibration

		Public Sub New()
		End Sub
		Public Sub InitANSIU()
			' ReDim without Preserve discards any earlier entries.
			ReDim ANSI_U(12)
		End Sub
		Public Sub ClearInterimData()
			PWhite.Clear()
			PRed.Clear()
			PGreen.Clear()
			PBlue.Clear()
			PYellow.Clear()
			PCyan.Clear()
			PMag.Clear()
		End Sub
		Public Sub ClearCSBData()
			CWhite.Clear()
			CRed.Clear()
			CGreen.Clear()
			CBlue.Clear()
			CYellow.Clear()
			CCyan.Clear()
			CMag.Clear()
		End Sub
		''' <summary>
		''' Resets all reading groups, the IQC flags, serial strings, Cal3021 and four result
		''' scalars, then re-creates ANSI_U; gains, offsets and thresholds keep their values.
		''' </summary>
		Public Sub ClearData()
			ClearFinalData()
			ClearCSBData()
			ClearInitialData()
			ClearInterimData()
			ClearFreqData()
			ClearIQCdata()
			Cal3021.Clear()
			InitANSIU()
			ClearSNs()
			ANSI13_Uminus = 0.0
			ANSI13_UPlus = 0.0
			Contrast = 0.0
			AnsiB = 0.0
		End Sub
		Public Sub ClearIQCdata()
			IndexDelaySet = False
			AlignSet = False
			FocusSet = False
			IllumCheck = False
			CSBalign = False
		End Sub
		Public Sub ClearFinalData()
			FWhite.Clear()
			FRed.Clear()
			FGreen.Clear()
			FBlue.Clear()
			FCyan.Clear()
			FYellow.Clear()
			FMag.Clear()
		End Sub
		Public Sub ClearInitialData()
			IWhite.Clear()
			IRed.Clear()
			IGreen.Clear()
			IBlue.Clear()
			ICyan.Clear()
			IYellow.Clear()
			IMag.Clear()
		End Sub
		Public Sub ClearFreqData()
			Whitef.Clear()
			Redf.Clear()
			Greenf.Clear()
			Bluef.Clear()
			Cyanf.Clear()
			Yellowf.Clear()
			Magf.Clear()
		End Sub
		Public Sub ClearSNs()
			ImageFile = ""
			UnitSN = ""
			EngSN = ""
			CSBSN = ""
			ProductType = ""
		End Sub
		Public Function CheckPassCSB() As Boolean
			Dim ColorPass As Boolean

			' Format returns a string, which is converted back to Double on assignment, so the
			' value is rounded. For example, an initial Y1 of 200 and an after value of 190 give
			' 100 * |-10 / 200| = 5.0 in RDBY.
			RDBY = Format((100.0 * Abs((cRed.Y1 - iRed.Y1) / iRed.Y1)), "0.0")
			RDx = Format((cRed.x - iRed.x), "0.0000")
			RDy = Format((cRed.y2 - iRed.y2), "0.0000")

			GDBY = Format((100.0 * Abs((cGreen.Y1 - iGreen.Y1) / iGreen.Y1)), "0.0")
			GDx = Format((cGreen.x - iGreen.x), "0.0000")
			GDy = Format((cGreen.y2 - iGreen.y2), "0.0000")

			BDBY = Format((100.0 * Abs((cBlue.Y1 - iBlue.Y1) / iBlue.Y1)), "0.0")
			BDx = Format((cBlue.x - iBlue.x), "0.0000")
			BDy = Format((cBlue.y2 - iBlue.y2), "0.0000")

			WDBY = Format((100.0 * Abs((cWhite.Y1 - iWhite.Y1) / iWhite.Y1)), "0.0")
			WDx = Format((cWhite.x - iWhite.x), "0.0000")
			WDy = Format((cWhite.y2 - iWhite.y2), "0.0000")

			CDBY = Format((100.0 * Abs((cCyan.Y1 - iCyan.Y1) / iCyan.Y1)), "0.0")
			CDx = Format((cCyan.x - iCyan.x), "0.0000")
			CDy = Format((cCyan.y2 - iCyan.y2), "0.0000")

			YDBY = Format((100.0 * Abs((cYellow.Y1 - iYellow.Y1) / iYellow.Y1)), "0.0")
			YDx = Format((cYellow.x - iYellow.x), "0.0000")
			YDy = Format((cYellow.y2 - iYellow.y2), "0.0000")

			' Magenta's percent is kept to two decimal places; the other colors keep one.
			MDBY = Format((100.0 * Abs((cMag.Y1 - iMag.Y1) / iMag.Y1)), "0.00")
			MDx = Format((cMag.x - iMag.x), "0.0000")
			MDY = Format((cMag.y2 - iMag.y2), "0.0000")

			' CInt(True) is -1 and Abs turns it into 1, so the last term is true exactly when the
			' percent change is below TDY. Shifts equal to TCSBdxdy still pass.
			If Abs(RDx) <= TCSBdxdy And Abs(RDy) <= TCSBdxdy And Abs(CInt(RDBY < TDY)) Then
				RedPassCSB = "Pass"
			Else
				RedPassCSB = "Fail"
			End If

			If Abs(GDx) <= TCSBdxdy And Abs(GDy) <= TCSBdxdy And Abs(CInt(GDBY < TDY)) Then
				GreenPassCSB = "Pass"
			Else
				GreenPassCSB = "Fail"
			End If


			If Abs(BDx) <= TCSBdxdy And Abs(BDy) <= TCSBdxdy And Abs(CInt(BDBY < TDY)) Then
				BluePassCSB = "Pass"
			Else
				BluePassCSB = "Fail"
			End If


			If Abs(WDx) <= TCSBdxdy And Abs(WDy) <= TCSBdxdy And Abs(CInt(WDBY < TDY)) Then
				WhitePassCSB = "Pass"
			Else
				WhitePassCSB = "Fail"
			End If

			' Cyan, yellow and magenta differences are computed above but do not affect this
			' result.
			If RedPassCSB = "Pass" And BluePassCSB = "Pass" And GreenPassCSB = "Pass" And WhitePassCSB = "Pass" Then
				ColorPass = True
			Else
				ColorPass = False
			End If

			Return ColorPass
		End Function

		Public Function CheckUniformity() As Boolean
			Dim pass As Boolean
			' A zero AnsiB re-creates ANSI_U before judging; CheckUniform itself reads only the
			' scalar uniformity fields.
			If AnsiB = 0 Then
				InitANSIU()
			End If
			If CheckUniform() = True Then
				pass = True
			Else
				pass = False
			End If
			Return pass
		End Function
		Public Function CheckU9() As Boolean
			Dim pass As Boolean
			' This check passes when the magnitude exceeds the threshold, for example
			' ANSI9_Uniform 0.85 against T9U 0.8. CheckUplus and CheckUminus work the other way.
			If Abs(ANSI9_Uniform) > Abs(T9U) Then
				pass = True
				U9Pass = "Pass"
			Else
				pass = False
				U9Pass = "Fail"
			End If
			Return pass
		End Function
		Public Function CheckU13() As Boolean
			Dim pass As Boolean
			If Abs(ANSI13_Uniform) > Abs(T13U) Then
				pass = True
				U13Pass = "Pass"
			Else
				pass = False
				U13Pass = "Fail"
			End If
			Return pass
		End Function
		Public Function CheckUplus() As Boolean
			Dim pass As Boolean
			' A magnitude equal to the limit fails here.
			If Abs(ANSI13_UPlus) < Abs(TUPlus) Then
				pass = True
				UPlusPass = "Pass"
			Else
				pass = False
				UPlusPass = "Fail"
			End If
			Return pass
		End Function
		Public Function CheckUminus() As Boolean
			Dim pass As Boolean
			If Abs(ANSI13_Uminus) < Abs(TUminus) Then
				pass = True
				UminusPass = "Pass"
			Else
				pass = False
				UminusPass = "Fail"
			End If
			Return pass
		End Function
		Public Function CheckUniform() As Boolean
			Dim pass As Boolean
			' And and Or do not short-circuit, so all four checks run and all four pass strings
			' are set on every call. Either the plus/minus pair or the 9/13 pair passing is
			' enough.
			If ((CheckUminus() And CheckUplus()) Or (CheckU9() And CheckU13())) = True Then
				pass = True
				UniformPass = "Pass"
			Else
				pass = False
				UniformPass = "Fail"
			End If
			Return pass
		End Function
		Public Function CheckColor_Uniformity() As Boolean
			Dim pass As Boolean
			' Only a value strictly below TCU passes; equality fails.
			If (ColorUniform < TCU) Then
				pass = True
				CUPass = "Pass"
			Else
				pass = False
				CUPass = "Fail"
			End If
			Return pass
		End Function
		Public Function CheckContrast() As Boolean
			Dim pass As Boolean
			' Contrast must strictly exceed TContrast; equality fails.
			If Contrast > TContrast Then
				pass = True
				ContrastPass = "Pass"
			Else
				pass = False
				ContrastPass = "Fail"
			End If
			Return pass
		End Function
		Public Function CheckAnsiB() As Boolean
			Dim pass As Boolean
			' AnsiB must strictly exceed TAnsiB.
			If AnsiB > TAnsiB Then
				pass = True
				AnsiBPass = "Pass"
			Else
				pass = False
				AnsiBPass = "Fail"
			End If
			Return pass
		End Function

		Public Function CheckPassFQC() As Boolean
			Dim pass As Boolean
			' The non-short-circuit And runs every check, so each pass string is refreshed even
			' after an early failure. CheckPassCSB is not part of this result.
			If (CheckUniformity() = True) And (CheckContrast() = True) And (CheckAnsiB() = True) And (CheckColor_Uniformity() = True) Then
				pass = True
			Else
				pass = False
			End If
			Return pass
		End Function

	End Class
End Module
