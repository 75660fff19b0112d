Imports BasicDSP
Imports Xunit

Public Class ComplexTests
    <Fact>
    Public Sub ArithmeticAndConversions()
        Dim a As New Complex(1, 2)
        Dim b As New Complex(3, 4)
        ' (1+2i)/(3+4i) = (1+2i)(3-4i)/25 = (11+2i)/25, which is 0.44 + 0.08i.
        Dim q As Complex = a / b
        Assert.Equal(0.44, q.Real, 12)
        Assert.Equal(0.08, q.Imag, 12)
        ' (1+2i)(3+4i) = 3 + 4i + 6i - 8 = -5 + 10i, shown as "(real,imag)".
        Dim p As Complex = a * b
        Assert.Equal("(-5,10)", p.ToString())
        Assert.Equal("(4,6)", (a + b).ToString())
        Assert.Equal("(-2,-2)", (a - b).ToString())
        Dim r As Complex = 2.5
        Assert.Equal("(2.5,0)", r.ToString())
        Assert.Equal(5, b.Mag, 12)
        Assert.Equal(Math.Atan2(4, 3), b.Arg, 12)
        Dim e As Complex = Complex.Exp(New Complex(0, Math.PI))
        Assert.Equal(-1, e.Real, 12)
        Assert.Equal(0, e.Imag, 12)
        ' a is unchanged after being used in every operator above.
        Assert.Equal("(1,2)", a.ToString())
    End Sub

    <Fact>
    Public Sub DivisionByZeroGivesZeroAndTinyArgIsZero()
        ' Dividing by zero gives 0 + 0i instead of infinities or NaN.
        Dim q As Complex = New Complex(1, 1) / New Complex(0, 0)
        Assert.Equal(0, q.Real)
        Assert.Equal(0, q.Imag)
        ' The true angle here would be 3π/4, so Arg is expected to treat a number this small as
        ' having angle 0.
        Assert.Equal(0, New Complex(-0.0000001, 0.0000001).Arg)
    End Sub

    <Fact>
    Public Sub SqrtKeepsRealPartNonNegativeAndFollowsImagSign()
        Dim s As Complex = Complex.Sqrt(New Complex(-4, 0))
        Assert.Equal(0, s.Real, 12)
        Assert.Equal(2, s.Imag, 12)
        ' (1-2i)² = 1 - 4i - 4 = -3 - 4i, so the root keeps a non-negative real part and takes the
        ' sign of the imaginary part.
        s = Complex.Sqrt(New Complex(-3, -4))
        Assert.Equal(1, s.Real, 12)
        Assert.Equal(-2, s.Imag, 12)
        s = Complex.Sqrt(New Complex(3, 4))
        Assert.Equal(2, s.Real, 12)
        Assert.Equal(1, s.Imag, 12)
        Assert.Equal("(0,0)", Complex.Sqrt(New Complex(0, 0)).ToString())
    End Sub

    <Fact>
    Public Sub ExceptionNamesItselfAndItsMessage()
        Dim ex As Exception = Assert.Throws(Of BasicDSPException)(Sub() Throw New BasicDSPException("bad rate"))
        ' ToString is expected to begin with the class name, a colon and the message.
        Assert.StartsWith("BasicDSPException: bad rate", ex.ToString())
    End Sub
End Class
