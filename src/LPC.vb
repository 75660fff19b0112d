' Fits an all-pole linear predictor to a waveform by two routes that share the same
' autocorrelation sums r(0..order), taken over samples 1..Count. Solve builds the Toeplitz normal
' equations, prints them, and solves them with Eliminate. Auto runs the Levinson-Durbin recursion
' instead. On success both return an LTISystem with a(0)=1 and the predictor coefficients in
' b(1..order); when the fit fails, a(0) stays 0 and the system outputs zero.
Option Strict On

Public Class LPC

Const EPSILON As Double = 0.0000000001

''' <summary>
''' Gauss-Jordan elimination with partial pivoting on a 1-based augmented matrix, where column n+1
''' is the right-hand side and row and column 0 are ignored. On success column n+1 holds the
''' solution. A pivot below EPSILON returns 0 and leaves mat partly reduced. Example with n=1 and
''' row [2 | -1]: the row becomes [1 | -0.5] and the result is 2.
''' </summary>
Private Shared Function Eliminate(ByRef mat As Double(,), ByVal n As Integer) As Double
    Dim det As Double = 1
    Dim i, j, k, m As Integer
    Dim q As Double
    Dim p, pivot As Double

    For i = 1 To n
        pivot = 0
        k = 1
        For m = i To n
            If Math.Abs(mat(m, i)) > pivot Then
                pivot = Math.Abs(mat(m, i))
                k = m
            End If
        Next

        If pivot < EPSILON Then Return 0
        pivot = mat(k, i)

        For j = 1 To n + 1
            q = mat(k, j)
            mat(k, j) = mat(i, j)
            mat(i, j) = q / pivot
        Next

        If i <> k Then
            det = det * (0 - pivot)
        Else
            det = det * pivot
        End If

        For j = 1 To n
            If j <> i Then
                p = mat(j, i)
                For k = i To n + 1
                    mat(j, k) = mat(j, k) - p * mat(i, k)
                Next
            End If
        Next
    Next

    Return det
End Function

Public Shared Function Solve(ByVal x As Waveform, ByVal order As Integer) As LTISystem
    Dim r(order) As Double
    Dim ls As New LTISystem(0, order)
    Dim s As Double
    Dim i, j, k, m As Integer

    For i = 0 To order
        s = 0
        For j = 1 To x.Count - i
            s += x(j) * x(j + i)
        Next
        r(i) = s
    Next

    ' Row j gets r(|j-k|) in column k and -r(j) on the right. For order 1 this is [r(0) | -r(1)],
    ' which gives b(1) = -r(1)/r(0), the same value Auto gives.
    Dim mat(order, order + 1) As Double
    For j = 1 To order
        For k = 1 To order
            mat(j, k) = r(Math.Abs(j - k))
        Next
        mat(j, order + 1) = -r(j)
    Next

    Console.WriteLine("Matrix=")
    For j = 1 To order
        For k = 1 To order
            Console.Write("{0} ", mat(j, k))
        Next
        Console.WriteLine(" = {0}", mat(j, order + 1))
    Next

    If Eliminate(mat, order) = 0 Then
        ls.a(0) = 0
        Return ls
    End If

    Console.WriteLine("Solved=")
    For j = 1 To order
        For k = 1 To order
            Console.Write("{0} ", mat(j, k))
        Next
        Console.WriteLine(" = {0}", mat(j, order + 1))
    Next


    ls.a(0) = 1
    ls.b(0) = 1
    For m = 1 To order
        ls.b(m) = mat(m, order + 1)
    Next

    Return ls
End Function

Public Shared Function Auto(ByVal x As Waveform, ByVal order As Integer, ByRef pe As Double) As LTISystem
    Dim r(order) As Double
    Dim ls As New LTISystem(0, order)
    Dim s As Double
    Dim i, j As Integer

    For i = 0 To order
        s = 0
        For j = 1 To x.Count - i
            s += x(j) * x(j + i)
        Next
        r(i) = s
    Next

    If r(0) = 0 Then
        pe = 0
        Return ls
    End If

    Dim a(order) As Double
    pe = r(0)
    a(0) = 1
    For i = 1 To order
        s = 0
        For j = 1 To i
            s -= a(i - j) * r(j)
        Next
        ' a(i) is the reflection coefficient. The loop below updates each pair a(j), a(i-j) from
        ' their old values together; when i is even, the middle term gets identical t1 and t2.
        a(i) = s / pe

        For j = 1 To (i \ 2)
            Dim t1 As Double = a(j) + a(i) * a(i - j)
            Dim t2 As Double = a(i - j) + a(i) * a(j)
            a(j) = t1
            a(i - j) = t2
        Next

        ' Example with order 1, r(0)=2 and r(1)=1: a(1) is -0.5 and pe becomes 2*(1-0.25)=1.5. A
        ' pe of zero or less returns the all-zero system.
        pe *= (1.0# - a(i) * a(i))
        If pe <= 0.0# Then Return ls
    Next

    ls.a(0) = 1
    ls.b(0) = 1
    For i = 1 To order
        ls.b(i) = a(i)
    Next

    Return ls
End Function

End Class
