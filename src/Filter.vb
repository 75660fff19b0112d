''' <summary>
''' Builds and applies FIR and simple recursive filters on Waveform data. Convolve computes a direct
''' sum of a signal with an impulse response given as a Waveform or as a Double array. NRLowPass
''' designs a windowed, symmetric ideal-impulse lowpass, and NRHighPass and NRBandPass each design a
''' lowpass prototype and pass it through the matching tap transform. Resonator and ButterworthPoles
''' take frequencies as fractions of the sample rate.
''' </summary>
Public Class Filter
    Public Shared Function Convolve(ByRef x As Waveform, ByRef h As Waveform) As Waveform
        Dim m, N As Integer
        Dim temp As Double
        Dim y As Waveform

        ' Full convolution length is x.Count + h.Count − 1, so 4 samples with 3 taps give 6; y(N)
        ' sums h(m+1)·x(N−m).
        y = New Waveform(x.Count + h.Count - 1, x.Rate)
        For N = 1 To y.Count
            temp = 0
            For m = 0 To h.Count - 1
                temp += x(N - m) * h(m + 1)
            Next m
            y(N) = temp
        Next N
        Return (y)
    End Function
    Public Shared Function Convolve(ByRef x As Waveform, ByRef h() As Double) As Waveform
        Dim m, N As Integer
        Dim temp As Double
        Dim y As Waveform

        ' Same sum with a 0-based tap array: y(N) = Σ h(m)·x(N−m).
        y = New Waveform(x.Count + h.Length - 1, x.Rate)
        For N = 1 To y.Count
            temp = 0
            For m = 0 To h.Length - 1
                temp += x(N - m) * h(m)
            Next m
            y(N) = temp
        Next N
        Return (y)
    End Function
    Public Shared Function NRLowPass(ByVal freq As Double, ByVal ncoeff As Integer) As LTISystem
        Dim fwin As Waveform
        Dim H As LTISystem
        Dim wc As Double
        Dim lc As Integer
        Dim i As Integer


        ' freq is a fraction of the sample rate, so wc is in radians per sample; lc = ncoeff \ 2
        ' taps per side, so both 20 and 21 give lc 10.
        wc = 2 * Math.PI * freq
        lc = ncoeff \ 2
        fwin = New Waveform(lc, 1)  ' sampling 1 Hz

        ' Get the ideal impulse and window it
        For i = 1 To lc
            fwin(i) = wc * Utility.sinc(i * wc) / Math.PI
        Next
        ' Apply the window
        For i = 1 To lc
            ' Hamming weights taper the truncated impulse from near 1 beside the centre down to
            ' 0.08 at i = lc.
            fwin(i) = fwin(i) * (0.54 + 0.46 * Math.Cos(i * Math.PI / lc))
        Next
        ' Create symmetic FIR filter
        H = New LTISystem((2 * lc), 0)
        ' The centre tap wc/π is the i = 0 value of the ideal impulse; the mirrored taps fill
        ' indices 0..2·lc symmetrically.
        H.a(lc) = wc / Math.PI
        For i = 1 To lc
            H.a(lc - i) = fwin(i)
            H.a(lc + i) = fwin(i)
        Next
        Return (H)
    End Function
    Public Shared Function NRHighPassTransform(ByVal lpfilt As LTISystem) As LTISystem
        Dim hpfilt As LTISystem
        Dim lc As Integer
        Dim i As Integer

        hpfilt = New LTISystem(lpfilt)
        lc = lpfilt.a.Length \ 2
        hpfilt.a(lc) = lpfilt.a(lc)
        ' Negating the taps at odd distance from the centre shifts the response by half the sample
        ' rate, which is why NRHighPass designs its prototype at 0.5 − freq: freq 0.1 gives a
        ' lowpass edge of 0.4 and a highpass edge of 0.1.
        For i = 1 To lc Step 2
            hpfilt.a(lc - i) = -lpfilt.a(lc - i)
            hpfilt.a(lc + i) = -lpfilt.a(lc + i)
        Next
        Return (hpfilt)
    End Function
    Public Shared Function NRBandPassTransform(ByVal lpfilt As LTISystem, ByVal freq As Double) As LTISystem
        Dim bpfilt As LTISystem
        Dim lc As Integer
        Dim w0 As Double
        Dim i As Integer

        bpfilt = New LTISystem(lpfilt)
        lc = lpfilt.a.Length \ 2
        w0 = 2 * Math.PI * freq
        bpfilt.a(lc) = 2 * lpfilt.a(lc)
        ' Multiplying each tap by 2·cos(i·w0) moves the lowpass passband so that it centres on
        ' freq.
        For i = 1 To lc
            bpfilt.a(lc - i) = 2 * lpfilt.a(lc - i) * Math.Cos(i * w0)
            bpfilt.a(lc + i) = 2 * bpfilt.a(lc + i) * Math.Cos(i * w0)
        Next
        Return (bpfilt)
    End Function
    Public Shared Function NRHighPass(ByVal freq As Double, ByVal ncoeff As Integer) As LTISystem
        Return NRHighPassTransform(NRLowPass(0.5 - freq, ncoeff))
    End Function
    Public Shared Function NRBandPass(ByVal lofreq As Double, ByVal hifreq As Double, ByVal ncoeff As Integer) As LTISystem
        ' The band edges give the prototype half-width and the centre: 0.1 to 0.2 gives cutoff
        ' 0.05, centred on 0.15.
        Return NRBandPassTransform(NRLowPass((hifreq - lofreq) / 2, ncoeff), (lofreq + hifreq) / 2)
    End Function
    Public Shared Function Resonator(ByVal freq As Double, ByVal bwidth As Double) As LTISystem
        Dim r, w0, dw As Double
        Dim resfilt As LTISystem

        resfilt = New LTISystem(1, 3)       ' 1 pole, 3 zeros
        w0 = 2 * Math.PI * freq
        dw = 2 * Math.PI * bwidth
        ' b(1) and b(2) are the coefficients of z² − 2r·cos(w0)·z + r², whose roots are
        ' r·e^(±j·w0); a narrower bwidth pushes r toward 1, so bwidth 0.02 gives r ≈ 0.937.
        r = 1 - dw / 2
        resfilt.a(0) = 1
        resfilt.b(1) = -2 * r * Math.Cos(w0)
        resfilt.b(2) = r * r
        resfilt.a(0) = resfilt.a(0) / resfilt.Response(freq).Mag   ' Normalize the filter to unit gain at freq.
        Return (resfilt)
    End Function
    Public Shared Function ButterworthPoles(ByVal freq As Double, ByVal nsection As Integer) As Complex()
        Dim theta, sn, esk, re As Double
        Dim i As Integer
        Dim poles() As Complex

        ReDim poles(nsection - 1)
        theta = Math.PI * freq
        ' sn = tan(π·freq), the prewarped analog cutoff.
        sn = Math.Sin(theta) / Math.Cos(theta)
        For i = nsection To 2 * nsection - 1
            ' Each pole is the bilinear image z = (1+s)/(1−s) of s = sn·e^(j·esk); esk spans
            ' (2n+1)π/4n to (4n−1)π/4n in the upper left half-plane, so only one pole of each
            ' conjugate pair is returned, for example esk = 3π/4 when nsection is 1.
            esk = (2 * i + 1) * Math.PI / (4 * nsection)
            re = 1 - 2 * sn * Math.Cos(esk) + sn * sn
            poles(i - nsection) = New Complex((1 - sn * sn) / re, 2 * sn * Math.Sin(esk) / re)
        Next i
        Return (poles)
    End Function

End Class
