Imports BasicDSP
Imports Xunit

Public Class WaveTests
    ''' <summary>
    ''' Builds an n-sample Waveform at rate 100 holding 1, 2, ..., n, so sample i equals i and later
    ''' assertions can read positions straight off the values.
    ''' </summary>
    Private Shared Function Ramp(ByVal n As Integer) As Waveform
        Dim w As New Waveform(n, 100)
        For i As Integer = 1 To n
            w(i) = i
        Next
        Return w
    End Function

    <Fact>
    Public Sub IndexingFromFirstAndOutsideTheWave()
        Dim w As Waveform = Ramp(3)
        Assert.Equal(1, w.First)
        Assert.Equal(3, w.Last)
        Assert.Equal(2.0, w.Element(2))
        ' Period is the reciprocal of the rate: 1/100 = 0.01, compared to 12 decimal places.
        Assert.Equal(0.01, w.Period, 12)
        ' Indexes 0 and 4 fall outside the 1-based range 1..3, so these writes are expected to be
        ' dropped and reads there to give zero; Signal and ComplexWaveform below follow the same
        ' rule.
        w(0) = 9 : w(4) = 9
        Assert.Equal(0.0, w(0))
        Assert.Equal(0.0, w(4))
        Dim s As New Signal(2, 8000)
        s(3) = 7
        Assert.Equal(0S, s(3))
        Dim c As New ComplexWaveform(2, 10)
        c(5) = New Complex(1, 1)
        Assert.Equal(0, c(5).Mag)
        ' Spectrum counts from 0, so its four bins run 0..3.
        Dim sp As New Spectrum(4, 10)
        Assert.Equal(0, sp.First)
        Assert.Equal(3, sp.Last)
    End Sub

    <Fact>
    Public Sub AddGrowsPastTheAllocation()
        ' Filling exactly one allocation chunk first forces Add to extend storage, and the new
        ' sample must land at Last.
        Dim w As New Waveform(WaveDouble.WAVE_ALLOC_CHUNK, 1)
        w.Add(5)
        Assert.Equal(WaveDouble.WAVE_ALLOC_CHUNK + 1, w.Count)
        Assert.Equal(5.0, w(w.Last))
        ' Add on an empty wave places the first sample at index 1.
        Dim s As New Signal(0, 1)
        s.Add(3)
        Assert.Equal(3S, s(1))
        Dim c As New ComplexWaveform(0, 1)
        c.Add(New Complex(0, 2))
        Assert.Equal(2, c(1).Imag)
    End Sub

    <Fact>
    Public Sub CutClipsItsRange()
        Dim w As Waveform = Ramp(5)
        ' Cut takes a start and a count; from 3 with count 10 on five samples, only 3, 4 and 5
        ' remain.
        Dim c As Waveform = w.Cut(3, 10)
        Assert.Equal(3, c.Count)
        Assert.Equal(3.0, c(1))
        ' A negative start still yields sample 1 first, and a negative count yields an empty wave.
        Assert.Equal(1.0, w.Cut(-2, 1)(1))
        Assert.Equal(0, w.Cut(1, -3).Count)
        Dim s As Signal = w.Quantise(1).Cut(4, 5)
        Assert.Equal(2, s.Count)
        Assert.Equal(4S, s(1))
        Dim cw As ComplexWaveform = w.Complex().Cut(1, 2)
        Assert.Equal(1.0, cw(1).Real)
        ' Cut(2, 9) on five samples keeps samples 2..5, four in all.
        Dim ws As WaveShort = New WaveShort(w.Quantise(1)).Cut(2, 9)
        Assert.Equal(4, ws.Count)
        Assert.Equal(2S, ws(1))
    End Sub

    <Fact>
    Public Sub ConcatenationJoinsInOrder()
        ' The & operator appends the right wave after the left: 1, 2 then 1, 2, 3, so index 3
        ' holds 1.
        Dim d As WaveDouble = Ramp(2) & Ramp(3)
        Assert.Equal(5, d.Count)
        Assert.Equal(1.0, d(3))
        Dim s As Signal = Ramp(2).Quantise(1) & Ramp(1).Quantise(1)
        Assert.Equal(3, s.Count)
        Assert.Equal(1S, s(3))
        Dim c As WaveComplex = Ramp(1).Complex() & Ramp(2).Complex()
        Assert.Equal(2.0, c(3).Real)
        Dim ws As WaveShort = New WaveShort(Ramp(1).Quantise(1)) & New WaveShort(Ramp(2).Quantise(1))
        Assert.Equal(2S, ws(3))
    End Sub

    <Fact>
    Public Sub ComplexPartsAndConversions()
        Dim c As New ComplexWaveform(1, 10)
        c(1) = New Complex(0, -2)
        Assert.Equal(0.0, c.Real()(1))
        Assert.Equal(-2.0, c.Imag()(1))
        Assert.Equal(2.0, c.Mag()(1))
        ' The point (0, -2) lies on the negative imaginary axis, so its angle is -pi/2 and its
        ' magnitude is 2.
        Assert.Equal(-Math.PI / 2, c.Arg()(1), 12)
        Assert.Equal(10, c.Mag().Rate)
        Dim s As New Signal(2, 8000)
        s(1) = -3 : s(2) = 4
        Dim f As Waveform = s.Float()
        Assert.Equal(-3.0, f(1))
        Assert.Equal(4.0, f(2))
        Assert.Equal(8000, f.Rate)
        Assert.Equal(4.0, f.Complex()(2).Real)
    End Sub

    <Fact>
    Public Sub QuantiseClampsAndNormalises()
        Dim w As New Waveform(3, 10)
        w(1) = 40 : w(2) = -40 : w(3) = 0.0126
        ' With a step of 0.001, 40 becomes 40000 and saturates at 32767, -40 saturates at
        ' Short.MinValue, and 0.0126 becomes 12.6, rounded to 13.
        Dim s As Signal = w.Quantise(0.001)
        Assert.Equal(32767S, s(1))
        Assert.Equal(Short.MinValue, s(2))
        Assert.Equal(13S, s(3))
        w(1) = 0.5 : w(2) = -0.25 : w(3) = 0
        ' Without a step, the peak magnitude is scaled to 24000, so 0.5 gives 24000 and -0.25
        ' gives -12000; an all-zero wave stays 0.
        s = w.Quantise()
        Assert.Equal(24000S, s(1))
        Assert.Equal(-12000S, s(2))
        Assert.Equal(0S, New Waveform(2, 1).Quantise()(1))
    End Sub

    <Fact>
    Public Sub HalfKeepsTheBinFrequencies()
        Dim sp As New Spectrum(8, 8000)
        sp(3) = New Complex(1)
        ' Half keeps the first 4 of 8 bins and halves the rate, so the bin spacing stays 8000/8 =
        ' 1000 Hz.
        Dim h As Spectrum = sp.Half()
        Assert.Equal(4, h.Count)
        Assert.Equal(1, h(3).Real)
        Assert.Equal(sp.Rate / sp.Count, h.Rate / h.Count)
    End Sub
End Class
