Public Class Waveform
  'Class to contain waveforms
  Inherits WaveDouble

  'constructor
  'length constructor
  Public Sub New(ByVal length As Integer, ByVal rate As Double)
    ' Passing 1 as the low bound makes Element(1) the first sample of every Waveform.
    MyBase.New(length, rate, 1)
  End Sub

  Public Function Cut(ByVal first As Integer, _
                      ByVal len As Integer) As Waveform
    'Clip off some bits
    first = first - _lobound
    If first < 0 Or first >= _siz Then first = 0
    If len < 0 Then len = 0
    ' A length that runs past the end is cut short, so the copy never reads beyond _siz.
    If (first + len) > _siz Then len = _siz - first
    Cut = New Waveform(len, Rate)
    Array.Copy(_buf, first, Cut._buf, 0, len)
  End Function

  'Other real conversions
  Public Overloads Function Quantise(ByVal quanta As Double) As Signal
    'Force all samples to the nearest integer multiple of quanta
    'Signal (so only returns integer values)
    Dim tout As New Signal(Count, Rate)
    For i As Integer = 1 To Count
      tout.Element(i) = Sample.Quantise(_buf(i - _lobound), quanta)
    Next
    Return tout
  End Function

  Public Overloads Function Quantise() As Signal
    'Force all samples to the nearest integer multiple of quanta
    'Signal (so only returns integer values)
    'Process every value into a normalised to 32767
    Dim tout As Signal
    Dim qta As Double
    Dim i As Integer
    tout = New Signal(Count, Rate)
    ' Starting the peak at 0.0001 keeps the step size above zero for a silent or all-zero
    ' waveform.
    qta = 0.0001
    For i = 0 To Count - 1
      If Math.Abs(_buf(i)) > qta Then qta = Math.Abs(_buf(i))
    Next
    For i = 1 To Count
      ' The step is peak/24000, so the largest sample becomes about 24000. For example, a peak of
      ' 0.5 gives a step of about 2.08e-5.
      tout.Element(i) = Sample.Quantise(_buf(i - _lobound), qta / 24000)
    Next
    Return tout
  End Function

  Public Function Complex() As ComplexWaveform
    'Convert to complex
    Dim ot As New ComplexWaveform(Count, Rate)
    For i As Integer = 1 To Count
      ot(i) = _buf(i - _lobound)
    Next
    Return ot
  End Function
End Class
