Public Class WaveShort
  Inherits Wave
  'Just like WaveDouble but 16-bit, instead of double.  It'll do for buffers.
  'The values of the samples are not normalised, but have the same value as 
  'those in a 16-bit Wave file (8-bit samples are centred and scaled to 16 bits)
  Protected _buf() As Short
  'constructors
  Public Sub New(ByVal length As Integer, ByVal rate As Double)
    ' The allocation is rounded up to a whole number of WAVE_ALLOC_CHUNK blocks. A length of 0
    ' allocates no chunks.
    _alloc = 0
    While _alloc < length
      _alloc = _alloc + WAVE_ALLOC_CHUNK
    End While
    ReDim _buf(_alloc)
    Array.Clear(_buf, 0, _alloc)
    _siz = length
    _tau = 1 / rate
    _lobound = 1
  End Sub

  Public Sub New(ByVal length As Integer, _
                ByVal rate As Double, _
                ByVal lobound As Integer)
    _alloc = 0
    While _alloc < length
      _alloc = _alloc + WAVE_ALLOC_CHUNK
    End While
    ReDim _buf(_alloc)
    _siz = length
    _tau = 1 / rate
    _lobound = lobound
  End Sub

  'copy constructor
  Public Sub New(ByVal wv As WaveShort)
    _alloc = wv.Allocsize
    ReDim _buf(_alloc)
    Array.Copy(wv._buf, _buf, _alloc)
    _siz = wv.Count
    _tau = wv.Period
    _lobound = wv.First
  End Sub

  'Default property uses 1 as lowest point of array,
  'values beyond the end of the current array are ignored
  Public Default Property Element(ByVal index As Integer) As Short
    Get
      ' Reads outside the wave return 0, and writes outside it are dropped.
      index = index - _lobound
      If 0 <= index And index < _siz Then
        Element = _buf(index)
      Else
        Element = 0
      End If
    End Get
    Set(ByVal Value As Short)
      index = index - _lobound
      If 0 <= index And index < _siz Then
        _buf(index) = Value
        Return
      End If
    End Set
  End Property

  Public Sub Add(ByVal value As Short)
    'Only added to the end of the wave
    If _siz >= _alloc Then
      _alloc = _alloc + WAVE_ALLOC_CHUNK
      ReDim Preserve _buf(_alloc)
    End If

    _buf(_siz) = value
    _siz = _siz + 1
  End Sub

  Public Function Cut(ByVal first As Integer, ByVal len As Integer) As WaveShort
    'Clip off some bits
    first = first - _lobound
    If first < 0 Or first >= _siz Then first = 0
    If len < 0 Then len = 0
    If (first + len) > _siz Then len = _siz - first
    Cut = New WaveShort(len, Rate, _lobound)
    Array.Copy(_buf, first, Cut._buf, 0, len)
  End Function
  Public Shared Operator &(ByVal wv1 As WaveShort, ByVal wv2 As WaveShort) _
                                             As WaveShort
    'Concatenate two waves
    Dim result As New WaveShort(wv1.Count + wv2.Count, wv1.Rate, wv1.First)
    Array.Copy(wv1._buf, 0, result._buf, 0, wv1.Count)
    Array.Copy(wv2._buf, 0, result._buf, wv1.Count, wv2.Count)
    Return result
  End Operator
End Class
