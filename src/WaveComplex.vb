''' <summary>
''' Holds a resizable buffer of Complex samples with a sample period, a size and a lower index bound
''' that callers index through. The sizing constructors round capacity up to a multiple of
''' WAVE_ALLOC_CHUNK and fill each slot with zero. The default property maps caller indices through
''' _lobound into the zero-based buffer, and Add grows capacity one chunk at a time. Cut and &amp;
''' copy ranges into new objects, while Real, Imag, Mag and Arg project the elements into separate
''' Waveforms at the same rate.
''' </summary>
Public Class WaveComplex
	Inherits Wave
#Region "Data"
	Public _buf() As Complex
#End Region

#Region "Constructors"
	' Allocate memory for empty wave
	Public Sub New(ByVal length As Integer, ByVal rate As Double)
		_alloc = 0
		' Capacity rounds up to whole chunks at or above length, and the array gets one slot more
		' than _alloc.
		While _alloc < length
			_alloc = _alloc + WAVE_ALLOC_CHUNK
		End While
		ReDim _buf(0 To _alloc)
		Dim i As Integer
		For i = 0 To _alloc
			' Every slot, the spare one included, gets a Complex zero, so elements never written
			' read as zero.
			_buf(i) = New Complex(0)
		Next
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
		Dim i As Integer
		For i = 0 To _alloc
			_buf(i) = New Complex(0)
		Next
		_siz = length
		_tau = 1 / rate
		_lobound = lobound
	End Sub

	' Copy constructor
	Public Sub New(ByVal wv As WaveComplex)
		' Copies all _alloc + 1 slots along with wv's size, period and lower bound.
		_alloc = wv.Allocsize
		ReDim _buf(0 To _alloc)
		Dim i As Integer
		For i = 0 To _alloc
			_buf(i) = wv._buf(i)
		Next
		_siz = wv.Count
		_tau = wv.Period
		_lobound = wv.First
	End Sub
#End Region

#Region "Array-like operations"

	Public Default Property Element(ByVal index As Integer) As Complex
		Get
			index -= _lobound
			' Out-of-range reads give a zero Complex and out-of-range writes are ignored; with
			' lower bound 1, index 1 is _buf(0).
			If 0 <= index And index < _siz Then
				Return _buf(index)
			End If
			Return New Complex(0)
		End Get
		Set(ByVal value As Complex)
			index -= _lobound
			If 0 <= index And index < _siz Then
				_buf(index) = value
			End If
		End Set
	End Property

	' Insert a new value in the end of array and increament size
	Public Overloads Sub Add(ByVal value As Complex)
		' Grows by one chunk once size reaches _alloc, keeping the existing elements.
		If _siz >= _alloc Then
			_alloc = _alloc + WAVE_ALLOC_CHUNK
			ReDim Preserve _buf(0 To _alloc)
		End If
		_buf(_siz) = value
		_siz = _siz + 1
	End Sub

	' Return a part of the array.
	Public Function Cut(ByVal first As Integer, ByVal len As Integer) As WaveComplex
		first -= _lobound
		If first < 0 Or first >= _siz Then first = 0
		If len < 0 Then len = 0
		If (first + len) > _siz Then len = _siz - first
		' Unlike Signal.Cut, the result keeps this object's lower bound.
		Dim wv As WaveComplex = New WaveComplex(len, Rate, _lobound)
		Array.Copy(_buf, first, wv._buf, 0, len)
		Return wv
	End Function

#End Region


#Region "Take data"
	Public Function Real() As Waveform
		Dim wf As Waveform = New Waveform(_siz, Rate)
		For i As Integer = 0 To _siz - 1
			' Buffer element i goes to Waveform index i + 1.
			wf(i + 1) = _buf(i).Real
		Next
		Return wf
	End Function

	Public Function Imag() As Waveform
		Dim wf As Waveform = New Waveform(_siz, Rate)
		For i As Integer = 0 To _siz - 1
			wf(i + 1) = _buf(i).Imag
		Next
		Return wf
	End Function
	Public Function Mag() As Waveform
		Dim wf As Waveform = New Waveform(_siz, Rate)
		For i As Integer = 0 To _siz - 1
			wf(i + 1) = _buf(i).Mag
		Next
		Return wf
	End Function
	Public Function Arg() As Waveform
		Dim wf As Waveform = New Waveform(_siz, Rate)
		For i As Integer = 0 To _siz - 1
			wf(i + 1) = _buf(i).Arg
		Next
		Return wf
	End Function
#End Region

#Region "Array-like operations"

	' Endless-concatenation
	Public Shared Operator &(ByVal wv1 As WaveComplex, ByVal wv2 As WaveComplex) As WaveComplex
		' Rate and lower bound come from wv1.
		Dim sig As WaveComplex = New WaveComplex(wv1.Count + wv2.Count, wv1.Rate, wv1.First)
		Array.Copy(wv1._buf, 0, sig._buf, 0, wv1.Count)
		Array.Copy(wv2._buf, 0, sig._buf, wv1.Count, wv2.Count)
		Return sig
	End Operator
#End Region
End Class
