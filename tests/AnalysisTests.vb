Imports BasicDSP
Imports Xunit

Public Class AnalysisTests
    <Fact>
    Public Sub AutoAndSolveAgree()
        ' Two sinusoids plus a small repeating ramp give non-trivial data, so the two routes to
        ' order-4 predictor coefficients, LPC.Auto and LPC.Solve, must agree in b to nine places
        ' and both put 1 in a(0).
        Dim x As New Waveform(200, 8000)
        For i As Integer = 1 To 200
            x(i) = Math.Sin(0.3 * i) + 0.5 * Math.Cos(1.1 * i) + 0.01 * (i Mod 7)
        Next
        Dim pe As Double
        Dim a As LTISystem = LPC.Auto(x, 4, pe)
        Dim s As LTISystem = LPC.Solve(x, 4)
        Assert.Equal(1.0, a.a(0))
        Assert.Equal(1.0, s.a(0))
        For m As Integer = 1 To 4
            Assert.Equal(s.b(m), a.b(m), 9)
        Next
        Assert.True(pe > 0)
    End Sub

    <Fact>
    Public Sub AutoGivesTheOrderOneCoefficientAndError()
        Dim x As New Waveform(2, 8000)
        ' With samples 1 and 1 the autocorrelation is R0 = 2 and R1 = 1, so the expected
        ' coefficient is -R1/R0 = -0.5 and the error R0 - R1*R1/R0 = 1.5.
        x(1) = 1 : x(2) = 1
        Dim pe As Double
        Dim a As LTISystem = LPC.Auto(x, 1, pe)
        Assert.Equal(-0.5, a.b(1), 12)
        Assert.Equal(1.5, pe, 12)
    End Sub

    <Fact>
    Public Sub SilentInputGivesZeroGain()
        Dim x As New Waveform(50, 8000)
        ' The error starts at 7, so the assertion below shows that Auto overwrites it with 0 for
        ' all-zero input.
        Dim pe As Double = 7
        Assert.Equal(0.0, LPC.Auto(x, 3, pe).a(0))
        Assert.Equal(0.0, pe)
        Assert.Equal(0.0, LPC.Solve(x, 3).a(0))
    End Sub

    <Fact>
    Public Sub FindRootsSortsTheRootsByAngle()
        ' (x^2 + 1)(x - 2)(x + 1) = x^4 - x^3 - x^2 - x - 2
        Dim ap() As Double = {-2, -1, -1, -1, 1}
        ' The coefficients go lowest power first; the roots i, -i, 2 and -1 are expected back from
        ' index 1 in order of angle, from -i at -90 degrees to -1 at 180.
        Dim r() As Complex = Roots.FindRoots(ap, 4)
        Dim expected() As Complex = {New Complex(0, -1), New Complex(2, 0), New Complex(0, 1), New Complex(-1, 0)}
        For i As Integer = 1 To 4
            Assert.Equal(expected(i - 1).Real, r(i).Real, 9)
            Assert.Equal(expected(i - 1).Imag, r(i).Imag, 9)
        Next
        ' The real root must come back with an imaginary part of exactly zero, not just within the
        ' tolerance above.
        Assert.Equal(0.0, r(2).Imag)
    End Sub
End Class
