Imports BasicDSP
Imports Xunit

Public Class FilterTests
    <Fact>
    Public Sub ConvolveGivesTheFullLinearConvolution()
        Dim x As New Waveform(3, 100)
        x(1) = 1 : x(2) = 2 : x(3) = 3
        Dim h As New Waveform(2, 100)
        h(1) = 1 : h(2) = -1
        ' The full convolution of 1,2,3 with 1,-1 has 3 + 2 - 1 = 4 samples: 1, 2-1, 3-2 and -3,
        ' and both overloads, with a Waveform kernel or an array of taps, must give it.
        Dim y As Waveform = Filter.Convolve(x, h)
        Dim taps() As Double = {1, -1}
        Dim z As Waveform = Filter.Convolve(x, taps)
        Dim expected() As Double = {1, 1, 1, -3}
        Assert.Equal(4, y.Count)
        Assert.Equal(4, z.Count)
        For i As Integer = 1 To 4
            Assert.Equal(expected(i - 1), y(i))
            Assert.Equal(expected(i - 1), z(i))
        Next
    End Sub

    <Fact>
    Public Sub NRFiltersPassAndStopWhereTheyShould()
        ' Frequencies are fractions of the sample rate, so 0.5 is half the rate; the 41 taps land
        ' in a, the pass band must sit within 2% of unity and the stop band below 0.01.
        Dim lp As LTISystem = Filter.NRLowPass(0.1, 41)
        Assert.Equal(41, lp.a.Length)
        Assert.InRange(lp.Response(0.02).Mag, 0.98, 1.02)
        Assert.InRange(lp.Response(0.25).Mag, 0, 0.01)
        Dim hp As LTISystem = Filter.NRHighPass(0.3, 41)
        Assert.InRange(hp.Response(0.45).Mag, 0.98, 1.02)
        Assert.InRange(hp.Response(0.1).Mag, 0, 0.01)
        ' A 61-tap band-pass from 0.15 to 0.25 must pass its centre and stop both sides.
        Dim bp As LTISystem = Filter.NRBandPass(0.15, 0.25, 61)
        Assert.InRange(bp.Response(0.2).Mag, 0.98, 1.02)
        Assert.InRange(bp.Response(0.05).Mag, 0, 0.01)
        Assert.InRange(bp.Response(0.4).Mag, 0, 0.01)
    End Sub

    <Fact>
    Public Sub ResonatorPeaksAtItsFrequencyWithUnitGainThere()
        ' The resonator must have gain exactly 1 at its own frequency and more than twice the gain
        ' found 0.01 away on either side.
        Dim r As LTISystem = Filter.Resonator(0.1, 0.01)
        Assert.Equal(1, r.Response(0.1).Mag, 9)
        Assert.True(r.Response(0.1).Mag > 2 * r.Response(0.09).Mag)
        Assert.True(r.Response(0.1).Mag > 2 * r.Response(0.11).Mag)
    End Sub

    <Fact>
    Public Sub ButterworthPolesGiveHalfPowerAtTheCutoff()
        ' Each returned pole lies inside the unit circle with positive imaginary part; each
        ' section takes that pole and its conjugate in 1 + b1 z^-1 + b2 z^-2 with b1 = -2 Re p and
        ' b2 = |p|², puts both zeros at z = -1, and sets g = (1 + b1 + b2)/4 so the gain at zero
        ' frequency is 1, leaving half power at the cutoff.
        Dim poles() As Complex = Filter.ButterworthPoles(0.1, 2)
        Dim chain As New LTISystemChain(2)
        For n As Integer = 0 To 1
            Assert.True(poles(n).Mag < 1 And poles(n).Imag > 0)
            Dim sec As New LTISystem(2, 2)
            sec.b(1) = -2 * poles(n).Real
            sec.b(2) = poles(n).Mag * poles(n).Mag
            Dim g As Double = (1 + sec.b(1) + sec.b(2)) / 4
            sec.a(0) = g : sec.a(1) = 2 * g : sec.a(2) = g
            chain(n) = sec
        Next
        Assert.Equal(1, chain.Response(0).Mag, 9)
        Assert.Equal(Math.Sqrt(0.5), chain.Response(0.1).Mag, 9)
        Assert.Empty(Filter.ButterworthPoles(0.1, 0))
    End Sub

    <Fact>
    Public Sub LTISystemFiltersSampleBySampleAndClears()
        ' Indexing the system steps it by one sample and keeps its state: y = a0 x - b1 y_prev, so
        ' input 1 then 0 gives 1 and then 0 + 0.5 * 1 = 0.5, and Clear resets the state to zero.
        Dim sys As New LTISystem(0, 1)
        sys.a(0) = 1 : sys.b(1) = -0.5
        Assert.Equal(1.0, sys(1))
        Assert.Equal(0.5, sys(0))
        sys.Clear()
        Assert.Equal(0.0, sys(0))
        Dim x As New Waveform(3, 100)
        x(1) = 1
        ' An impulse gives 1, 0.5, 0.25, so the third output is 0.25 and the rate is kept.
        Dim y As Waveform = sys.Filter(x)
        Assert.Equal(0.25, y(3))
        Assert.Equal(100, y.Rate)
        ' The response is 1/(1 - 0.5 z^-1): 1/0.5 = 2 at zero frequency, 1/1.5 = 2/3 at 0.5, and
        ' 1/(1 + 0.5i) = 0.8 - 0.4i at 0.25, where z^-1 = -i.
        Assert.Equal(2, sys.Response(0).Mag, 12)
        Assert.Equal(2 / 3, sys.Response(0.5).Mag, 12)
        Assert.Equal(-0.4, sys.Response(0.25).Imag, 12)
        Dim s As New Signal(3, 8000)
        s(1) = 1000 : s(3) = -100
        ' For Signal input the same recursion gives 1000, 500 and 250 - 100 = 150 as Short values.
        Dim o As Signal = sys.Filter(s)
        Assert.Equal(1000S, o(1))
        Assert.Equal(500S, o(2))
        Assert.Equal(150S, o(3))
        ' Now the second output would be 30000 + 15000 = 45000, beyond the range of Short, and the
        ' filter must throw rather than clip.
        s(1) = 30000 : s(2) = 30000
        Assert.Throws(Of OverflowException)(Function() sys.Filter(s))
    End Sub

    <Fact>
    Public Sub ChainCascadesItsSections()
        ' one is 1 + z^-1 and two is 1/(1 - 0.5 z^-1); the chain's response must equal their
        ' product at each test frequency.
        Dim one As New LTISystem(1, 0)
        one.a(0) = 1 : one.a(1) = 1
        Dim two As New LTISystem(0, 1)
        two.a(0) = 1 : two.b(1) = -0.5
        Dim chain As New LTISystemChain(2)
        chain(0) = one : chain(1) = two
        For Each f As Double In {0.0, 0.1, 0.3}
            Dim p As Complex = one.Response(f) * two.Response(f)
            Assert.Equal(p.Real, chain.Response(f).Real, 12)
            Assert.Equal(p.Imag, chain.Response(f).Imag, 12)
        Next
        Dim x As New Waveform(3, 100)
        x(1) = 2
        ' An impulse of 2 becomes 2, 2, 0 after one, and then 2, 2 + 1 = 3, 0 + 1.5 = 1.5 after
        ' two.
        Dim y As Waveform = chain.Filter(x)
        Assert.Equal(2.0, y(1))
        Assert.Equal(3.0, y(2))
        Assert.Equal(1.5, y(3))
        Dim s As New Signal(2, 100)
        s(1) = 2
        Assert.Equal(3S, chain.Filter(s)(2))
        ' A chain with no sections passes everything with gain 1.
        Assert.Equal(1, New LTISystemChain(0).Response(0.1).Mag)
    End Sub
End Class
