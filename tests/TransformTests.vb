Imports BasicDSP
Imports Xunit

Public Class TransformTests
    ''' <summary>
    ''' The real part has bin cycles over n samples, and the imaginary ramp keeps the input from
    ''' being purely real.
    ''' </summary>
    Private Shared Function Cosine(ByVal n As Integer, ByVal bin As Integer) As ComplexWaveform
        Dim x As New ComplexWaveform(n, 1000)
        For i As Integer = 1 To n
            x(i) = New Complex(Math.Cos(2 * Math.PI * bin * (i - 1) / n), 0.1 * i)
        Next
        Return x
    End Function

    <Fact>
    Public Sub DFTFindsTheBinsAndIDFTInverts()
        Dim x As New ComplexWaveform(10, 1000)
        For i As Integer = 1 To 10
            ' Two cycles in ten samples put 0.5 in bins 2 and 8, as cos = (e^+ + e^-)/2 with the
            ' DFT scaled by 1/N; spectra are counted from 0 and waveforms from 1.
            x(i) = Math.Cos(2 * Math.PI * 2 * (i - 1) / 10)
        Next
        Dim s As Spectrum = DFT.ComplexDFT(x)
        Assert.Equal(10, s.Count)
        Assert.Equal(0.5, s(2).Real, 9)
        Assert.Equal(0.5, s(8).Real, 9)
        Assert.Equal(0, s(3).Mag, 9)
        Dim y As ComplexWaveform = DFT.ComplexIDFT(s)
        For i As Integer = 1 To 10
            Assert.Equal(x(i).Real, y(i).Real, 9)
            Assert.Equal(0, y(i).Imag, 9)
        Next
    End Sub

    <Fact>
    Public Sub FFTMatchesTheDFTAndIFFTInverts()
        Dim x As ComplexWaveform = Cosine(16, 3)
        Dim f As Spectrum = DFT.ComplexFFT(x)
        Dim d As Spectrum = DFT.ComplexDFT(x)
        For i As Integer = 0 To 15
            Assert.Equal(d(i).Real, f(i).Real, 9)
            Assert.Equal(d(i).Imag, f(i).Imag, 9)
        Next
        Dim y As ComplexWaveform = DFT.ComplexIFFT(f)
        For i As Integer = 1 To 16
            Assert.Equal(x(i).Real, y(i).Real, 9)
            Assert.Equal(x(i).Imag, y(i).Imag, 9)
        Next
    End Sub

    <Fact>
    Public Sub FFTPadsToAPowerOfTwo()
        Dim x As New ComplexWaveform(5, 1000)
        ' Five samples are padded to 8 bins, and every bin is 1, which is the impulse of 5 divided
        ' by the 5 input samples rather than by the 8 bins.
        x(1) = 5
        Dim f As Spectrum = DFT.ComplexFFT(x)
        Assert.Equal(8, f.Count)
        For i As Integer = 0 To 7
            Assert.Equal(1, f(i).Real, 12)
        Next
        Assert.Equal(1, DFT.ComplexFFT(New ComplexWaveform(1, 1)).Count)
    End Sub

    <Fact>
    Public Sub SamplesAndSinc()
        Assert.Equal(-2, Sample.Sine(1, 2, 90, 0), 12)
        ' 0.25 Hz at t = 1 s is a quarter cycle, giving the full amplitude of 3.
        Assert.Equal(3, Sample.Sine(0.25, 3, 0, 1), 12)
        ' 0.5 is 500 steps of 0.001; -1 in steps of 0.00001 would be -100000, which is held at
        ' Short.MinValue.
        Assert.Equal(500S, Sample.Quantise(0.5, 0.001))
        Assert.Equal(Short.MinValue, Sample.Quantise(-1, 0.00001))
        ' sinc here is sin(x)/x with 1 at zero, so sinc(π/2) = 1/(π/2) = 2/π.
        Assert.Equal(1, Utility.sinc(0))
        Assert.Equal(0, Utility.sinc(Math.PI), 12)
        Assert.Equal(2 / Math.PI, Utility.sinc(Math.PI / 2), 12)
        Dim sum, sq As Double
        ' Over 20000 draws, Noise(2) must have a mean near 0 and an RMS near 2.
        For i As Integer = 1 To 20000
            Dim v As Double = Sample.Noise(2)
            sum += v : sq += v * v
        Next
        Assert.InRange(sum / 20000, -0.1, 0.1)
        Assert.InRange(Math.Sqrt(sq / 20000), 1.9, 2.1)
    End Sub

    <Fact>
    Public Sub WindowsTaperTheEnds()
        ' Five Hamming points are 0.54 - 0.46 cos(2πn/4) for n = 0 to 4: 0.08, 0.54, 1, 0.54 and
        ' 0.08.
        Dim h As Waveform = Window.Hamming(5)
        Dim expected() As Double = {0.08, 0.54, 1.0, 0.54, 0.08}
        For i As Integer = 1 To 5
            Assert.Equal(expected(i - 1), h(i), 12)
        Next
        Dim w As New Waveform(5, 100)
        Dim c As New ComplexWaveform(5, 100)
        For i As Integer = 1 To 5
            w(i) = 2 : c(i) = New Complex(0, 2)
        Next
        ' Windowing a constant 2 gives 2 * 0.54 = 1.08 at sample 2, keeps the rate, and scales the
        ' imaginary parts to 2 in the middle and 0.16 at the end.
        Assert.Equal(1.08, Window.Hamming(w)(2), 12)
        Assert.Equal(100, Window.Hamming(w).Rate)
        Assert.Equal(2.0, Window.Hamming(c)(3).Imag, 12)
        Assert.Equal(0.16, Window.Hamming(c)(5).Imag, 12)
    End Sub

    <Fact>
    Public Sub KaiserLengthFollowsRippleAndLimit()
        ' The window starts at its peak of 1 and falls to a small positive value by its last
        ' point; the third argument caps the length at 5.
        Dim k As Waveform = Window.Kaiser(50, 0.1, 100)
        Assert.Equal(17, k.Count)
        Assert.Equal(1.0, k(1))
        Assert.True(k(9) < k(1) And k(17) < k(9) And k(17) > 0)
        Assert.Equal(5, Window.Kaiser(50, 0.1, 5).Count)
        Dim r As Waveform = Window.Kaiser(20, 0.1, 100)
        ' At 20 the last point is still 1, so this window has no taper, and at 5 it has only one
        ' point.
        Assert.Equal(1.0, r(r.Count), 12)
        Assert.Equal(1, Window.Kaiser(5, 0.1, 100).Count)
    End Sub
End Class
