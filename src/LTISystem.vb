''' <summary>
''' Runs a direct-form II recursive filter with numerator coefficients a and denominator
''' coefficients b, taking b(0) as 1, over a state line s. Each read of the default Item property
''' pushes one input sample through and advances s. The Filter overloads therefore clear s first and
''' feed samples in order, while Response evaluates the same transfer function at a normalised
''' frequency.
''' </summary>
Public Class LTISystem
    Public a() As Double
    Public b() As Double
    Public s() As Double

    Sub New(ByVal na As Integer, ByVal nb As Integer)
        ReDim a(na), b(nb)
        If na > nb Then ReDim s(na) Else ReDim s(nb)
        Clear()
    End Sub

    Sub New(ByVal ltis As LTISystem)
        ' Copies array references, so the copy and the source share coefficients and state.
        a = ltis.a
        b = ltis.b
        s = ltis.s
    End Sub

    Sub Clear()
        Array.Clear(s, 0, s.Length)
    End Sub

    Default ReadOnly Property Item(ByVal ival As Double) As Double
        Get
            Dim i As Integer
            For i = s.Length - 1 To 1 Step -1
                s(i) = s(i - 1)
            Next
            s(0) = ival

            ' The new state value is the input minus the weighted past states, and b(0) is never
            ' read here.
            For i = 1 To b.Length - 1
                s(0) -= b(i) * s(i)
            Next

            Item = 0
            For i = 0 To a.Length - 1
                Item += a(i) * s(i)
            Next
        End Get
    End Property

    Function Filter(ByRef iwv As Waveform) As Waveform
        Dim owv As New Waveform(iwv.Count, iwv.Rate)

        Clear()
        For i As Integer = iwv.First To iwv.Last
            owv(i) = Item(iwv(i))
        Next

        Filter = owv
    End Function

    Function Filter(ByRef iwv As Signal) As Signal
        Dim owv As New Signal(iwv.Count, iwv.Rate)

        Clear()
        For i As Integer = iwv.First To iwv.Last
            ' CShort rounds the output and throws OverflowException when it lies outside the Short
            ' range.
            owv(i) = CShort(Item(iwv(i)))
        Next

        Filter = owv
    End Function

    Function Response(ByVal freq As Double) As Complex
        Dim rot(s.Length) As Complex
        Dim cnum, cden As Complex
        ' freq is in cycles per sample, and rot(i) is e^(-j2πfi). At freq 0 with a=[1] and
        ' b=[1,-0.5], the result is 1/0.5=2.
        Dim exp As Complex = Complex.Exp(New Complex(0, -2 * Math.PI * freq))
        rot(0) = New Complex(1) : rot(1) = exp
        For i As Integer = 2 To s.Length - 1
            rot(i) = rot(i - 1) * exp
        Next

        cnum = New Complex(0)
        For i As Integer = 0 To a.Length - 1
            cnum += a(i) * rot(i)
        Next

        cden = New Complex(1)
        For i As Integer = 1 To b.Length - 1
            cden += b(i) * rot(i)
        Next

        ' A zero denominator returns a fixed large value instead of dividing by zero.
        If cden.Mag = 0 Then Return New Complex(100000)

        Response = cnum / cden
    End Function

End Class
