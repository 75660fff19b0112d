' This class represent the Fourier spectrum
' Complex amplitudes are placed in first Count elements of _buf.
' _buf(n) represent the amplitude of component with frequency = n/Count/period
Public Class Spectrum
	Inherits WaveComplex

#Region "Constructors"
	' Allocate memory for empty spectrum
	Public Sub New(ByVal length As Integer, ByVal rate As Double)
		MyBase.New(length, rate, 0)
	End Sub
#End Region

	' Cutting elementary spectrums block
	Overloads Function Cut(ByVal first As Integer, ByVal len As Integer) As Spectrum
		If first < 0 Or first >= _siz Then first = 0
		If len < 0 Then len = 0
		If (first + len) > _siz Then len = _siz - first
		Dim sig As Spectrum = New Spectrum(len, len * Rate / _siz)
		Array.Copy(_buf, first, sig._buf, 0, len)
		Return sig
	End Function

	' Return first HALF of array.
	Public Function Half() As Spectrum
		Return Cut(0, Count \ 2)
	End Function

End Class
