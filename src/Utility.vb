Imports System.Math

Public Module Utility

#Region "Math"
	Public Function sinc(ByVal x As Double) As Double
		' The limit of sin(x)/x at zero is 1, avoiding division by zero.
		If x = 0 Then Return 1
		Return Sin(x) / x
	End Function
#End Region
End Module
