''' <summary>
''' Stores Double samples in a zero-based buffer that callers reach through a shifted lower bound;
''' reads outside the valid range return 0 and such writes are dropped. Capacity is rounded up to
''' whole WAVE_ALLOC_CHUNK steps and grows by one chunk in Add. Cut and &amp; copy ranges into new
''' objects that keep the lower bound of the source or of the left operand.
''' </summary>
Public Class WaveDouble
	Inherits Wave

#Region "Data"

	Protected _buf() As Double
#End Region

#Region "Constructors"

	' Allocate memory for empty wave
	Public Sub New(ByVal length As Integer, ByVal rate As Double)
		_alloc = 0
		While _alloc < length
			_alloc = _alloc + WAVE_ALLOC_CHUNK
		End While

		ReDim _buf(0 To _alloc)
		' Clears indices 0 to _alloc - 1, which a fresh Double array already holds as zero.
		Array.Clear(_buf, 0, _alloc)
		_siz = length
		_tau = 1 / rate
		_lobound = 1
	End Sub

	' Allocate memory for empty wave (This constructor have lobound parameter)
	Public Sub New(ByVal length As Integer, ByVal rate As Double, ByVal lobound As Integer)

		_alloc = 0
		While _alloc < length
			_alloc = _alloc + WAVE_ALLOC_CHUNK
		End While

		ReDim _buf(0 To _alloc)

		_siz = length
		_tau = 1 / rate
		_lobound = lobound
	End Sub

	' Copy constructor
	Public Sub New(ByVal wv As WaveDouble)
		_alloc = wv.Allocsize
		ReDim _buf(0 To _alloc)
		' Copies the first _alloc elements of wv's buffer.
		Array.Copy(wv._buf, _buf, _alloc)
		_siz = wv.Count
		_tau = wv.Period
		_lobound = wv.First
	End Sub
#End Region

#Region "Array-like operations"

	' Return element with given index
	Public Default Property Element(ByVal index As Integer) As Double
		Get
			index -= _lobound
			If 0 <= index And index < _siz Then
				Return _buf(index)
			End If
			' Out-of-range reads return 0, so callers never index past the valid samples.
			Return 0
		End Get
		Set(ByVal Value As Double)
			index -= _lobound
			If 0 <= index And index < _siz Then
				_buf(index) = Value
			End If
		End Set
	End Property

	' Insert a new value in the end of array and increament size
	Public Overloads Sub Add(ByVal value As Double)
		' Grows capacity by one chunk only when size reaches _alloc.
		If _siz >= _alloc Then
			_alloc = _alloc + WAVE_ALLOC_CHUNK
			ReDim Preserve _buf(0 To _alloc)
		End If
		_buf(_siz) = value
		_siz = _siz + 1
	End Sub

	' Return a part of the array.
	Public Function Cut(ByVal first As Integer, ByVal len As Integer) As WaveDouble
		first -= _lobound
		If first < 0 Or first >= _siz Then first = 0
		If len < 0 Then len = 0
		If (first + len) > _siz Then len = _siz - first
		' The cut keeps this object's lower bound, and a first index outside the range restarts at
		' element 0.
		Dim sig As WaveDouble = New WaveDouble(len, Rate, _lobound)
		Array.Copy(_buf, first, sig._buf, 0, len)
		Return sig
	End Function

	' Endless-concatenation
	Public Shared Operator &(ByVal wv1 As WaveDouble, ByVal wv2 As WaveDouble) As WaveDouble
		Dim sig As WaveDouble = New WaveDouble(wv1.Count + wv2.Count, wv1.Rate, wv1.First)
		Array.Copy(wv1._buf, 0, sig._buf, 0, wv1.Count)
		Array.Copy(wv2._buf, 0, sig._buf, wv1.Count, wv2.Count)
		Return sig
	End Operator
#End Region
End Class
