' Class Wave represent the base functionality
' for operations with one-dimensional array.
' _buf is dynamic array.
' _alloc is number of allocated cell of _buf
Public Class Wave
#Region "Data"
	' wave is _buf, its valid elements current is
	' 0 <= n < _siz (_siz <= _alloc)
	Public Const WAVE_ALLOC_CHUNK = 1024
	Protected _alloc As Integer '< number of allocated valid elements of the array

	Protected _siz As Integer   '< current size of the array

	Protected _lobound As Integer   '< Lower bound

	Protected _tau As Double    '< sampling period

	Public Sub New()
		_alloc = 0
		_siz = 0
		_lobound = 0
		_tau = 1
	End Sub
#End Region

#Region "Properties"
	' Properties
	Public ReadOnly Property Allocsize() As Integer
		Get
			Return _alloc
		End Get
	End Property

	Public ReadOnly Property Count() As Integer
		Get
			Return _siz
		End Get
	End Property

	Public ReadOnly Property First() As Integer
		Get
			Return _lobound
		End Get
	End Property

	Public ReadOnly Property Last() As Integer
		Get
			Return _lobound + _siz - 1
		End Get
	End Property

	Public ReadOnly Property Rate() As Double
		Get
			Return 1 / _tau
		End Get
	End Property

	Public ReadOnly Property Period() As Double
		Get
			Return _tau
		End Get
	End Property
#End Region

End Class
