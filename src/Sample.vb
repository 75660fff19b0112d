' Shared helpers for making test signals: a sine value at a given time, a Gaussian noise value,
' and an amplitude turned into a clamped 16-bit sample.
Imports System.Math

Public Class Sample
    Public Shared Function Sine(ByVal freq As Double, ByVal amp As Double, ByVal phase As Double, ByVal time As Double)
        Dim o As Double = 2 * Math.PI * freq
        ' phase is in degrees and delays the wave, so 90 gives sin(ωt - π/2).
        Dim p As Double = 2 * Math.PI * phase / 360
        Return amp * Math.Sin(o * time - p)
    End Function

    Public Shared Function Noise(ByVal amp As Double)
        Dim x1, x2, w, y1 As Double
        ' Polar Box-Muller rejection: a w of 0 would break Log, and a w above 1 lies outside the
        ' unit circle.
        Do
            x1 = 2 * Rnd() - 1.0#
            x2 = 2 * Rnd() - 1.0#
            w = x1 * x1 + x2 * x2
        Loop While w = 0 Or w > 1

        y1 = x1 * Sqrt((-2 * Log(w)) / w)
        Return amp * y1
    End Function

    Public Shared Function Quantise(ByVal amp As Double, ByVal quanta As Double) As Short
        ' CInt rounds halves to even, so 2.5 quanta gives 2.
        Dim v As Integer = CInt(amp / quanta)
        If v > Short.MaxValue Then Return Short.MaxValue
        If v < Short.MinValue Then Return Short.MinValue
        Return CShort(v)
    End Function

End Class
