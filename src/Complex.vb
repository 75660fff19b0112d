''' <summary>
''' Holds a complex number as a real and an imaginary Double and supplies the arithmetic that the
''' DFT, FFT and filter code build on. Each operator builds a new instance from its operands' parts,
''' while the Real and Imag setters allow in-place change. The widening conversion lets a real
''' number stand wherever a Complex is expected, so expressions such as z / x.Count need no explicit
''' cast.
''' </summary>
Public Class Complex
    Private _re As Double = 0
    Private _im As Double = 0

    Public Sub New()	' default = 0+j0.0
        _re = 0.0
        _im = 0.0
    End Sub
    Public Sub New(ByVal rval As Double)	' default j0.0
        _re = rval
        _im = 0.0
    End Sub
    Public Sub New(ByVal rval As Double, ByVal ival As Double)
        _re = rval
        _im = ival
    End Sub
    Public Sub New(ByVal cval As Complex) ' Constructor.
        _re = cval.Real
        _im = cval.Imag
    End Sub
    Public Property Real() As Double
        Get
            Return (_re)
        End Get
        Set(ByVal value As Double)
            _re = value
        End Set
    End Property
    Public Property Imag() As Double
        Get
            Return (_im)
        End Get
        Set(ByVal value As Double)
            _im = value
        End Set
    End Property
    ' Addition operator overloading
    Public Shared Operator +(ByVal cval1 As Complex, ByVal cval2 As Complex) As Complex
        Return New Complex(cval1.Real + cval2.Real, cval1.Imag + cval2.Imag)
    End Operator
    ' Subtraction operator overloading.
    Public Shared Operator -(ByVal cval1 As Complex, ByVal cval2 As Complex) As Complex
        Return New Complex(cval1.Real - cval2.Real, cval1.Imag - cval2.Imag)
    End Operator
    ' Multiplication operator overloading.
    Public Shared Operator *(ByVal cval1 As Complex, ByVal cval2 As Complex) As Complex
        ' (a+jb)(c+jd) = (ac−bd) + j(ad+bc); for example (1+2j)(3+j) gives 1+7j.
        Return New Complex(cval1.Real * cval2.Real - cval1.Imag * cval2.Imag, cval1.Real * cval2.Imag + cval1.Imag * cval2.Real)
    End Operator
    ' Division operator overloading.
    Public Shared Operator /(ByVal cval1 As Complex, ByVal cval2 As Complex) As Complex
        Dim den As Double

        ' den is |cval2|², and the quotient is cval1 times the conjugate of cval2, divided by den;
        ' for example (1+2j)/(1+j): den 2, real (1+2)/2 = 1.5, imag (2−1)/2 = 0.5.
        den = cval2.Real * cval2.Real + cval2.Imag * cval2.Imag
        ' A zero divisor yields 0+j0 instead of raising an error or producing infinities.
        If den = 0 Then
            Return New Complex(0.0)
        Else
            Return New Complex((cval1.Real * cval2.Real + cval1.Imag * cval2.Imag) / den, (cval1.Imag * cval2.Real - cval1.Real * cval2.Imag) / den)
        End If
    End Operator
    ' Conversion from a real number.
    Public Shared Widening Operator CType(ByVal val As Double) As Complex
        Return New Complex(val)
    End Operator
    ' Magnitude of the complex number.
    Public ReadOnly Property Mag() As Double
        Get
            Return (Math.Sqrt(_re * _re + _im * _im))
        End Get
    End Property
    ' Angle (argument) of the complex number.
    Public ReadOnly Property Arg() As Double
        Get
            ' Magnitudes below 1e-6 report angle 0, so values at noise level get no arbitrary
            ' phase; otherwise Atan2 returns an angle in −π..π.
            If (Mag < 0.000001) Then
                Return (0.0)
            Else
                Return (Math.Atan2(_im, _re))
            End If
        End Get
    End Property
    ' Exponentiation of the complex number.
    Public Shared Function Exp(ByVal cval As Complex) As Complex
        Dim temp As Double

        ' Uses e^(a+jb) = e^a·(cos b + j·sin b); with a = 0 this is the unit phasor that the
        ' transforms use as a twiddle factor.
        temp = Math.Exp(cval.Real)
        Return (New Complex(temp * Math.Cos(cval.Imag), temp * Math.Sin(cval.Imag)))
    End Function
    ' Square root of the complex number
    Public Shared Function Sqrt(ByVal cval As Complex) As Complex
        Dim wr As Double
        Dim wi As Double
        Dim amag As Double
        Dim temp As Double

        amag = Math.Sqrt(cval.Real * cval.Real + cval.Imag * cval.Imag)
        ' Zero input returns 0 directly, which also keeps temp below from being 0 when it becomes
        ' a divisor.
        If (amag = 0) Then
            Return (New Complex(0, 0))
        End If
        ' temp = sqrt((|re| + |z|)/2) is the larger-magnitude part of the root and wi =
        ' im/(2·temp) is the other; for example 3+4j gives |z| 5, temp 2 and wi 1, so the result
        ' is 2+j.
        temp = Math.Sqrt((Math.Abs(cval.Real) + amag) * 0.5)
        wi = cval.Imag / (2.0 * temp)

        If (cval.Real > 0.0) Then      ' Quadrants I and IV.
            wr = temp
            Return (New Complex(wr, wi))
        Else                            ' Quadrants II and III.
            ' For re ≤ 0 the two parts swap so that the real part stays non-negative and the
            ' imaginary part takes the input's sign: −4 gives 0+2j, and −3−4j gives temp 2, wi −1,
            ' result 1−2j.
            If (cval.Imag >= 0.0) Then
                wr = wi
                wi = temp
            Else
                wr = -wi
                wi = -temp

            End If
            Return (New Complex(wr, wi))
        End If
    End Function
    ' Return as a string.
    Public Overrides Function ToString() As String
        Return "(" & _re & "," & _im & ")"
    End Function
End Class
