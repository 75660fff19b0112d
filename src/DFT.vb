''' <summary>
''' Converts between complex waveforms and spectra, either by direct summation or by an iterative
''' radix-2 FFT. The FFT paths first place samples in bit-reversed order using FFTBitReverseTable,
''' then run passes of FFTButterfly over doubling section sizes, updating the destination in place.
''' Waveform samples are addressed at 1-based positions and spectrum bins at 0-based ones. The
''' forward transforms divide by the sample count and the inverses apply no scale, so the 1/N factor
''' is applied once, in the forward direction.
''' </summary>
Public Class DFT
    ' Complex DFT of a complex data.
    Public Shared Function ComplexDFT(ByVal x As ComplexWaveform) As Spectrum
        Dim o As Double
        Dim i, j As Integer
        Dim z As Complex
        Dim s As Spectrum

        s = New Spectrum(x.Count, x.Rate)
        For i = s.First To s.Last
            o = 2 * Math.PI * i / s.Count
            z = New Complex(0)
            For j = 0 To x.Count
                z += x(j + 1) * Complex.Exp(New Complex(0, (-o) * j))
            Next
            s(i) = z / x.Count
        Next i
        Return (s)
    End Function

    ' Complex Inverse DFT of a complex spectrum. 
    Public Shared Function ComplexIDFT(ByVal s As Spectrum) As ComplexWaveform
        Dim o As Double
        Dim i, j As Integer
        Dim z As Complex
        Dim x As ComplexWaveform

        x = New ComplexWaveform(s.Count, s.Rate)
        For i = 0 To x.Count
            o = 2 * Math.PI * i / x.Count
            z = New Complex(0)
            For j = 0 To x.Count
                z += s(j) * Complex.Exp(New Complex(0, (o) * j))
            Next
            x(i + 1) = z
        Next i
        Return (x)
    End Function

    ''' <summary>
    ''' Returns the smallest i with 2^i ≥ x, so sizes round up: 5 gives 3, 8 gives 3, and 1 or less
    ''' gives 0.
    ''' </summary>
    Private Shared Function ILog2(ByVal x As Integer) As Integer
        Dim i As Integer = 0
        Dim j As Integer = 1
        Do While (j < x)
            i += 1
            j = 2 * j
        Loop
        Return (i)
    End Function
    ''' <summary>
    ''' Computes 2^p by repeated doubling; p ≤ 0 returns 1.
    ''' </summary>
    Private Shared Function IPow2(ByVal p As Integer) As Integer
        Dim w As Integer = 1
        Do While (p > 0)
            p -= 1
            w *= 2
        Loop
        Return (w)
    End Function
    ' Returns the bit-reversed positions of a vector.
    Private Shared Sub FFTBitReverseTable(ByVal size As Integer, ByRef idx() As Integer)
        Dim i, rev As Integer
        Dim j, rn As Integer

        ' Reverses the low i bits of each index: for size 8, j = 3 (011) becomes 6 (110).
        i = DFT.ILog2(size)
        For j = 0 To size - 1
            rn = j
            rev = 0
            For bit As Integer = 1 To i
                rev *= 2
                If ((rn And 1) = 1) Then rev = rev Or 1
                rn \= 2
            Next
            idx(j) = rev
        Next
    End Sub

    ' FFT Butterfly.
    Private Shared Sub FFTButterfly(ByRef upper As Complex, ByRef lower As Complex, ByVal w As Complex)
        Dim t As Complex

        ' ByRef lets the results land in the caller's storage; when an indexed property is passed,
        ' as the FFTs do, VB copies the value in and writes it back after the call. The pair
        ' becomes upper + lower·w and upper − lower·w.
        t = lower * w
        lower = upper - t
        upper = upper + t
    End Sub

    ' Cooley and Tukey FFT algorithm.
    Public Shared Function ComplexFFT(ByRef x As ComplexWaveform) As Spectrum
        Dim w As Complex
        Dim fftsize As Integer
        Dim section As Integer
        Dim k, index As Integer
        Dim s As Spectrum
        Dim ridx() As Integer
        Dim i As Integer

        ' N rounds up to a power of two, so 5 samples give an 8-point transform.
        fftsize = IPow2(ILog2(x.Count))    ' Get the FFT size.
        s = New Spectrum(fftsize, x.Rate)

        ReDim ridx(fftsize)    ' Bit-reverse x() data.
        FFTBitReverseTable(fftsize, ridx)
        ' Writing each sample into its bit-reversed bin gives the in-place passes their inputs in
        ' the order they expect.
        For i = 0 To fftsize - 1
            s(ridx(i)) = x(i + 1)
        Next i
        ' Perform the FFT by dividing an N-point transform into N 1-point transforms.
        section = 1
        ' Each pass merges pairs of section-length transforms into transforms of length 2·section;
        ' with twiddle angle −πk/section, section 2 uses the factors 1 and −j.
        Do While (section < fftsize)
            For k = 0 To section - 1
                w = Complex.Exp(New Complex(0, -Math.PI * k / section))
                index = k
                Do While (index < fftsize)
                    FFTButterfly(s(index), s(index + section), w)
                    ' Stepping by 2·section visits every block, pairing index with index +
                    ' section.
                    index = index + (2 * section)
                Loop
            Next k
            section = section * 2
        Loop
        ' Scale the coefficients (convert into Volts).
        For i = 0 To fftsize - 1
            s(i) = s(i) / x.Count
        Next
        Return (s)
    End Function


    ' Complex IFFT of a complex spectrum.
    Public Shared Function ComplexIFFT(ByRef s As Spectrum) As ComplexWaveform
        Dim w As Complex
        Dim section As Integer
        Dim k, index As Integer
        Dim ridx() As Integer
        Dim i As Integer
        Dim x As ComplexWaveform

        x = New ComplexWaveform(s.Count, s.Rate)
        ReDim ridx(s.Count)  ' Bit-reverse s() data.
        ' The bit reversal and the butterfly passes assume that s.Count is a power of two.
        FFTBitReverseTable(s.Count, ridx)
        For i = 0 To s.Count - 1
            x(i + 1) = s(ridx(i))
        Next i
        ' Perform the FFT by dividing an N-point transform into N 1-point transforms.
        section = 1
        Do While (section < s.Count)
            For k = 0 To section - 1
                ' Uses the positive twiddle angle, the conjugate of the forward one; no final
                ' division follows, because the forward transform already applied 1/N.
                w = Complex.Exp(New Complex(0, Math.PI * k / section))
                ' index starts at k + 1 because waveform positions are 1-based.
                index = k + 1
                Do While (index <= s.Count)
                    FFTButterfly(x(index), x(index + section), w)
                    index = index + (2 * section)
                Loop
            Next k
            section = section * 2
        Loop
        Return (x)

    End Function
End Class
