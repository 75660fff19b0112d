''' <summary>
''' Finds the complex roots of a real polynomial whose coefficient ap(i) multiplies x^i, for i from
''' 0 to m. FindRoots calls Lagmethod from zero on the current polynomial, divides the root found
''' out of it, and repeats. It then sorts the roots by angle and returns them in indices 1..m,
''' leaving index 0 at its default.
''' </summary>
Public Class Roots
Const ROUND_ERROR As Double = 0.00000006
Const IM_RANGE As Double = 0.000001

Private Shared Function Lagmethod(ByVal p() As Complex, ByVal order As Integer, ByVal x0 As Complex)
    Dim n1, n2, den, G, H As Complex
    Dim i As Integer

    For i = 1 To 100
        Dim x As Complex = x0

        Dim xd As Complex = 1.0
        den = p(0) + p(1) * x
        G = p(1)
        H = 0.0

        For j As Integer = 2 To order
            den += p(j) * xd * x * x
            G += j * p(j) * xd * x
            H += j * (j - 1) * p(j) * xd
            xd *= x
        Next

        ' den, G and H hold p(x), p'(x) and p''(x). G becomes p'/p and H becomes G² - p''/p for
        ' the Laguerre step.
        G /= den
        H = G * G - H / den
        n1 = order / (G + Complex.Sqrt((order - 1) * (order * H - G * G)))
        n2 = order / (G - Complex.Sqrt((order - 1) * (order * H - G * G)))

        ' The smaller candidate step is taken. Iteration stops once that step is below ROUND_ERROR
        ' times the new estimate's magnitude; otherwise the estimate after 100 rounds is returned.
        If n1.Mag < n2.Mag Then
            x0 = x - n1
            If n1.Mag < x0.Mag * ROUND_ERROR Then Return x0
        Else
            x0 = x - n2
            If n2.Mag < x0.Mag * ROUND_ERROR Then Return x0
        End If
    Next

    Return x0
End Function

Public Shared Function FindRoots(ByVal ap() As Double, ByVal m As Integer) As Complex()
    Dim p(m) As Complex
    Dim root(m) As Complex
    Dim i, j As Integer
    Dim cr As Complex

    For i = 0 To m
        p(i) = ap(i)
    Next

    For i = m To 1 Step -1
        cr = Lagmethod(p, i, New Complex(0, 0))
        ' Example: 2+1e-7i has an imaginary part below 1e-6*2, so it becomes the real root 2.
        If Math.Abs(cr.Imag) <= IM_RANGE * Math.Abs(cr.Real) Then cr.Imag = 0
        root(i) = cr

        ' Synthetic division by (x - cr) leaves the degree i-1 quotient in p(0..i-1), and the
        ' remainder s is dropped.
        Dim s = p(i)
        For j = i - 1 To 0 Step -1
            Dim t As Complex = p(j)
            p(j) = s
            s = t + cr * s
        Next
    Next

    ' Insertion sort of root(1..m) by ascending Arg.
    For i = 2 To m
        Dim x As Complex = root(i)
        Dim k As Integer = i
        While k > 1 AndAlso x.Arg < root(k - 1).Arg
            root(k) = root(k - 1)
            k -= 1
        End While
        root(k) = x
    Next

    FindRoots = root
End Function

End Class
