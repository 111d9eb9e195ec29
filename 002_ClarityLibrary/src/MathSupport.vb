''' <summary>
''' Tests whether Single or Double values are near zero by comparing their absolute value with
''' separate shared tolerances, each adjustable through its own property and shared by all callers.
''' </summary>
Public Class MathSupport

	Private Shared s_Tolerance As Single = 0.00000012
	Private Shared s_dblTolerance As Double = 0.00000012

	Public Shared Property ZeroTolerance() As Single
		Get
			Return s_Tolerance
		End Get
		Set(ByVal value As Single)
			s_Tolerance = value
		End Set
	End Property

	Public Shared Function NearZero(ByVal x As Single) As Boolean
		' The comparison is strict, so a value exactly equal to the tolerance counts as not near
		' zero.
		Return (MathFunctions.Abs(x) < s_Tolerance)
	End Function

	Public Shared Property ZeroToleranceDbl() As Double
		Get
			Return s_dblTolerance
		End Get
		Set(ByVal value As Double)
			s_dblTolerance = value
		End Set
	End Property

	Public Shared Function NearZero(ByVal x As Double) As Boolean
		Return (MathFunctions.Abs(x) < s_dblTolerance)
	End Function

End Class
