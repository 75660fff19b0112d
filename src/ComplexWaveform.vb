''' <summary>
''' Complex-valued sample sequence at a given rate that can be cut into a new waveform.
''' </summary>
Public Class ComplexWaveform
    Inherits WaveComplex

    Public Sub New(ByVal length As Integer, ByVal rate As Double)
        MyBase.New(length, rate, 1)
    End Sub

    Public Function Cut(ByVal first As Integer, ByVal len As Integer) As ComplexWaveform
        Dim seg As ComplexWaveform

        ' first arrives as a waveform index and is shifted by _lobound to a buffer offset; a start
        ' out of range falls back to 0, and len is clipped to the buffer, so _siz 10, offset 8 and
        ' len 5 give 2 samples.
        first -= _lobound
        If (first < 0) Or (first >= _siz) Then first = 0  ' Check range.
        If (len < 0) Then len = 0
        If (first + len > _siz) Then len = _siz - first
        seg = New ComplexWaveform(len, Rate)    ' Create a waveform.
        Array.Copy(_buf, first, seg._buf, 0, len)   ' Copy data into it.
        Return (seg)      ' Return the segment.
    End Function

End Class
