Public Class Window
  'Special window functions to combine with Fn and Response functions
  Const ITERLIMIT As Integer = 15 'limit to number of iterations for
  'Bessel function evaluation
  Const CONVERGE As Double = 0.00000001 'Convergence for Bessel function
  'evaluation

  'Hamming window, cosine on a pedestal.
  Public Shared Function Hamming(ByVal len As Integer) As Waveform
    'Generates a Hamming window
    'Window only, will number from 1.
    Dim k As Double
    Dim y As New Waveform(len, 1)
    Dim i As Integer

    ' Dividing by len-1 makes both end samples 0.08. For example, len 5 gives 0.08, 0.54, 1.0,
    ' 0.54, 0.08.
    k = 2 * Math.PI / (len - 1)
    For i = 1 To y.Count
      y.Element(i) = 0.54 - 0.46 * Math.Cos(k * (i - 1))
    Next i
    Return y
  End Function

  Public Shared Function Hamming(ByVal iwv As Waveform) As Waveform
    'Knocks the ends off using a Hamming function
    'This does exactly the same as for standard arrays but for
    'dowsn-and-up waveforms.  Could probably be done in one but
    'it gets messy.
    Dim k As Double
    Dim y As New Waveform(iwv.Count, iwv.Rate)
    Dim i As Integer

    k = 2 * Math.PI / (iwv.Count - 1)
    For i = 1 To y.Count
      y.Element(i) = (0.54 - 0.46 * Math.Cos(k * (i - 1))) * iwv.Element(i)
    Next i
    Return y
  End Function

  Public Shared Function Hamming(ByVal iwv As ComplexWaveform) As ComplexWaveform
    'Knocks the ends off using a Hamming function
    'This does exactly the same as for standard arrays but for
    'dowsn-and-up waveforms
    Dim k As Double
    Dim y As New ComplexWaveform(iwv.Count, iwv.Rate)
    Dim i As Integer

    k = 2 * Math.PI / (iwv.Count - 1)
    For i = 1 To y.Count
      y.Element(i) = (0.54 - 0.46 * Math.Cos(k * (i - 1))) * iwv.Element(i)
    Next i
    Return y
  End Function

  ''' <summary>
  ''' This sums the squares of (p/2)^n/n!. It stops after ITERLIMIT terms or once a term drops below
  ''' CONVERGE, and p = 0 gives 1.
  ''' </summary>
  Private Shared Function besselI0(ByVal p As Double) As Double
    'internal function, evaluates a Bessel function
    Dim terms, factorial, sum, ratio As Double
    Dim n As Integer
    p /= 2
    terms = 1
    sum = 1
    factorial = 1
    n = 1
    Do
      terms *= p
      factorial *= n
      ratio = terms / factorial
      sum += ratio * ratio
      n += 1
    Loop While n < ITERLIMIT And ratio > CONVERGE
    besselI0 = sum
  End Function

  'Kaiser produces a window for an FIR bandpass or lowpass filter with limited length
  '
  'Inputs:
  '       ripple : this is the maximum point to point ripple
  '           in the response [in dB above infinite attenuation]
  '       twidth: tranisition width in units of cycles/sample for low-pass
  '           [or as a fraction of a pi-radians/sample]
  '       kmaxlen: maximum allowed length, +1, where length = 2M+1
  '
  'Outputs:
  '       Kaiser: a Waveform containing the Kaiser window, starting at 1
  '               The returned length, +1, may be less than the maximum
  '               allowed length if ripple and transition width permit.

  Public Shared Function Kaiser(ByVal ripple As Double, _
                                ByVal twidth As Double, _
                                ByVal kmaxlen As Integer) As Waveform
    'Creates a Kaiser window.
    Dim al, bot, x As Double
    Dim m As Integer
    Dim win As Waveform

    ' When al is 0, every sample is 1, which is a rectangular window.
    If ripple <= 21 Then
      al = 0
    ElseIf ripple < 50 Then
      al = 0.5842 * Math.Exp(0.4 * Math.Log(ripple - 21)) + 0.07886 * (ripple - 21)
    Else
      al = 0.1102 * (ripple - 8.7)
    End If

    If ripple < 7.95 Then
      m = 0
    Else
      ' For example, ripple 50 and twidth 0.1 give al of about 4.55 and m = CInt(15.64) = 16, so
      ' the window has 17 samples.
      m = CInt(1 + (ripple - 7.95) / (28.72 * twidth))
    End If
    If m + 1 > kmaxlen Then m = kmaxlen - 1

    win = New Waveform(m + 1, 1)
    bot = besselI0(al)
    ' Only the centre and one side are built. Element 1 is the peak, and element m+1 is the edge,
    ' equal to 1/bot.
    win.Element(1) = 1
    ' When m is 0 this loop does not run, so the division by m never happens.
    For k As Integer = 1 To m
      x = k / m
      win.Element(k + 1) = besselI0(al * Math.Sqrt(1 - x * x)) / bot
    Next k
    Return win

End Function
End Class
