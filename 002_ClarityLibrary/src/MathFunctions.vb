Public Module MathFunctions

	Private OnBits(31) As Long

	''' <summary>
	''' Q15 scaling: value × 32768, so 0.5 gives 16384. CShort rounds and raises OverflowException
	''' outside -1.0 to just under 1.0.
	''' </summary>
	Public Function dblToFixed15signed(ByVal dblValue As Double) As Int16
		dblToFixed15signed = CShort(dblValue * 32768)
	End Function
	''' <summary>
	''' The unsigned form covers 0 to just under 2.0, so 1.0 gives 32768. A negative input
	''' overflows.
	''' </summary>
	Public Function dblToFixed15(ByVal dblValue As Double) As UInt16
		dblToFixed15 = CUShort(dblValue * 32768)
	End Function
	Public Function fixed15ToDbl(ByVal u16 As UInt16) As Double
		fixed15ToDbl = u16 / 32768.0
	End Function
	''' <summary>
	''' Returns the magnitude only, so -16384 gives 0.5. Use fixed15signedToSng to keep the sign.
	''' </summary>
	Public Function fixed15ToSng(ByVal i16 As Int16) As Single
		fixed15ToSng = Math.Abs(i16 / 32768.0)
	End Function
	Public Function fixed15ToSng(ByVal u16 As UInt16) As Single
		fixed15ToSng = u16 / 32768.0
	End Function
	Public Function fixed15signedToSng(ByVal i16 As Int16) As Single
		fixed15signedToSng = i16 / 32768.0
	End Function
	''' <summary>
	''' Converts through Int32 and keeps the low 16 bits, so gains of 1.0 or more wrap instead of
	''' overflowing. For example, 1.5 gives 49152, stored as -16384.
	''' </summary>
	Public Function sngToFixed15gain(ByVal sngValue As Single) As Int16
		sngToFixed15gain = BitConverter.ToInt16(BitConverter.GetBytes(CInt(sngValue * 32768)), 0)
	End Function
	Public Function sngToFixed15signed(ByVal sngValue As Single) As Int16
		sngToFixed15signed = CShort(sngValue * 32768)
	End Function
	Public Function sngToFixed15(ByVal sngValue As Single) As UInt16
		sngToFixed15 = CUShort(sngValue * 32768)
	End Function
	''' <summary>
	''' Accepts only values strictly between 0 and 1; 0 and 1 themselves throw. For example, 0.3127
	''' gives 10247.
	''' </summary>
	Public Function xyToFixed15(ByVal dblValue As Double) As UInt16
		If dblValue > 0 And dblValue < 1 Then
			xyToFixed15 = CUShort(dblValue * 32768)
		Else
			Throw New ArgumentOutOfRangeException("dblValue", dblValue, "Value must be > 0 and < 1.0")
		End If
	End Function
	Public Function xyToFixed15(ByVal sngValue As Single) As UInt16
		If sngValue > 0 And sngValue < 1 Then
			xyToFixed15 = CUShort(sngValue * 32768)
		Else
			Throw New ArgumentOutOfRangeException("sngValue", sngValue, "Value must be > 0 and < 1.0")
		End If
	End Function

	Public Function LSnib(ByVal w As UInt16) As Byte
		LSnib = CByte(w And &HF)
	End Function
	Public Function LSnib(ByVal b As Byte) As Byte
		LSnib = CByte(b And &HF)
	End Function
	Public Function MSnib(ByVal b As Byte) As Byte
		MSnib = CByte((b And &HF0) >> 4)
	End Function
	Public Function LSB(ByVal u16 As UInt16) As Byte
		LSB = CByte(u16 And &HFF)
	End Function
	Public Function MSB(ByVal u16 As UInt16) As Byte
		MSB = CByte(u16 >> 8)
	End Function
	''' <summary>
	''' For example, msb &amp;H12 and lsb &amp;H34 give &amp;H1234.
	''' </summary>
	Public Function BytesToUInt16(ByVal msb As Byte, ByVal lsb As Byte) As UInt16
		BytesToUInt16 = CUShort((CUShort(msb) << 8) + lsb)
	End Function

	''' <summary>
	''' Extracts the least significant byte of a Signed 16-bit value.
	''' </summary>
	''' <param name="s16">The Singed 16bit value to be extracted.</param>
	''' <returns>The LSB of a Two's-complement signed 16-bit value.</returns>
	''' <remarks>An extra step is required to get the two's complement signed 16-bit integer in an form that will suit things like the XDS100 USB ipc interface.</remarks>
	Public Function LSBsigned(ByVal s16 As Int16) As Byte
		' Returns the two's-complement low byte, so -2 (&HFFFE) gives &HFE.
		LSBsigned = CByte(s16 And &HFF)
	End Function

	''' <summary>
	''' The shift keeps the sign, and the mask keeps the byte, so -2 gives &amp;HFF.
	''' </summary>
	Public Function MSBsigned(ByVal s16 As Int16) As Byte
		MSBsigned = CByte((s16 >> 8) And &HFF)
	End Function

	''' <summary>
	''' Needs at least three elements and looks only at the first three.
	''' </summary>
	Public Function d3Max(ByVal d() As Double) As Double
		If d(0) > d(1) Then
			d3Max = CDbl(IIf(d(0) > d(2), d(0), d(2)))
		Else
			d3Max = CDbl(IIf(d(1) > d(2), d(1), d(2)))
		End If
	End Function

	''' <summary>
	''' An empty array gives NaN (0/0). A non-numeric element raises an error, and the function then
	''' returns 0.
	''' </summary>
	Public Function Average(ByVal A1 As System.Array) As Double
		On Error GoTo ErrorHandler
		Dim dTot As Double
		Dim x, UB, LB, i As Integer
		With A1
			'Get the upper bound for the first (and presumedly only) dimension.
			UB = .GetUpperBound(0)

			'Get the lower bound for the first dimension.
			LB = .GetLowerBound(0)

			'Get length
			i = .GetLength(0)

			For x = LB To UB
				dTot += CDbl(.GetValue(x))
			Next x
		End With
		Average = dTot / i
ErrorHandler:
	End Function

	''' <summary>
	''' An empty array raises an error on the first GetValue, and the function returns 0.
	''' </summary>
	Public Function Max(ByVal A1 As System.Array) As Double
		On Error GoTo ErrorHandler
		Dim x, UB, LB, i As Integer
		Dim dMax As Double
		With A1
			'Get the upper bound for the first (and presumedly only) dimension.
			UB = .GetUpperBound(0)

			'Get the lower bound for the first dimension.
			LB = .GetLowerBound(0)

			' Initialize count to 1st value:
			dMax = CDbl(.GetValue(LB))
			For x = LB To UB
				If .GetValue(x) > dMax Then dMax = CDbl(.GetValue(x))
			Next x
		End With
		Max = dMax

ErrorHandler:
	End Function

	''' <summary>
	''' An empty array raises an error on the first GetValue, and the function returns 0.
	''' </summary>
	Public Function Min(ByVal A1 As System.Array) As Double
		On Error GoTo ErrorHandler
		Dim x, UB, LB, i As Integer
		Dim dMin As Double
		With A1
			'Get the upper bound for the first (and presumedly only) dimension.
			UB = .GetUpperBound(0)

			'Get the lower bound for the first dimension.
			LB = .GetLowerBound(0)

			' Initialize count to 1st value:
			dMin = CDbl(.GetValue(LB))
			For x = LB To UB
				If .GetValue(x) < dMin Then dMin = CDbl(.GetValue(x))
			Next x
		End With
		Min = dMin

ErrorHandler:
	End Function

	Public Function Abs(ByVal A1 As Double) As Double
		On Error GoTo ErrorHandler
		If A1 < 0 Then
			A1 = -A1
		Else
			A1 = A1
		End If

		Return A1
ErrorHandler:
	End Function

	' Shifts long left, while preserving high bit  30 March 1999
	Public Function LShiftLong(ByVal Value As Long, ByVal Shift As Integer) As Long

		MakeOnBits()

		If (Value And CLng(2 ^ (31 - Shift))) = 0 Then
			LShiftLong = CLng(((Value And OnBits(31 - Shift)) * (2 ^ Shift)))
		Else
			LShiftLong = CLng(((Value And OnBits(31 - (Shift + 1))) * (2 ^ Shift))) Or &H80000000
		End If

	End Function

	' Shifts long right, handling high bit as a count modifier 30 March 1999
	Public Function RShiftLong(ByVal Value As Long, ByVal Shift As Integer) As Long

		MakeOnBits()
		If Shift = 0 Then Return Value

		Dim HighBit As Long

		If (Value And &H80000000) Then

			HighBit = &H40000000

		End If

		RShiftLong = (Value And &H7FFFFFFE) \ (2 ^ Shift)
		RShiftLong = RShiftLong Or (HighBit \ (2 ^ (Shift - 1)))

	End Function

	' Generates values for OnBits array 30 March 1999
	Private Sub MakeOnBits()

		Dim nIndex As Integer
		Dim nValue As Long

		Do While nIndex <= 30
			nValue = nValue + (2 ^ nIndex)
			OnBits(nIndex) = nValue
			nIndex = nIndex + 1
		Loop

		OnBits(nIndex) = nValue + &H80000000

	End Sub

	''' <summary>
	''' Result is in degrees Celsius. An ADC of about 44.74 makes the log term 0 and gives 1192600 /
	''' 4000 - 273.15 = 25.0.
	''' </summary>
	Public Function LEDdriverADCtoTEMP(ByVal ADC As Double)
		Return 1192600.0 / (4000 + 298.15 * Math.Log(0.2127659574468085 * (255 / ADC - 1))) - 273.15
	End Function

	''' <summary>
	''' Result is in degrees Celsius. An ADC of about 63.27 makes the log term 0 and gives 1007747 /
	''' 3380 - 273.15 = 25.0.
	''' </summary>
	Public Function LEDADCtoTEMP_LUMINOUS(ByVal ADC As Double)
		Return 1007747.0 / (3380 + 298.15 * Math.Log(0.33 * (255 / ADC - 1))) - 273.15
	End Function

	''' <summary>
	''' Result is in degrees Celsius. An ADC of about 131.33 makes the log term 0 and gives 1186637
	''' / 3980 - 273.15 = 25.0.
	''' </summary>
	Public Function LEDADCtoTEMP_P3W(ByVal ADC As Double)
		Return 1186637.0 / (3980 + 298.15 * Math.Log(306 / ADC - 1.33)) - 273.15
	End Function

End Module
