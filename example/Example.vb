' The one short example: does a caller's part with BasicDSP and shows the result in a window.
' Usage: BasicDSPExample.exe [file.wav]
Imports System.IO
Imports System.Windows.Forms
Imports BasicDSP

Module Example
    Sub Main(ByVal args() As String)
        Dim sig As Signal
        If args.Length > 0 Then
            sig = New Signal(args(0))
        Else
            ' Half a second of 440 Hz and 2500 Hz tones in noise, at 8000 samples a second.
            Dim w As New Waveform(4000, 8000)
            For i As Integer = 1 To w.Count
                w(i) = Sample.Sine(440, 0.5, 0, i / w.Rate) + Sample.Sine(2500, 0.3, 0, i / w.Rate) + Sample.Noise(0.05)
            Next
            sig = w.Quantise()
        End If

        Dim fname As String = Path.Combine(Path.GetTempPath(), "basicdsp-example.wav")
        sig.SaveWaveFile(fname)
        sig = New Signal(fname)

        Dim samples As Waveform = sig.Float()
        Dim spect As Spectrum = DFT.ComplexFFT(samples.Complex()).Half()
        Dim lowpass As LTISystem = Filter.NRLowPass(1000 / sig.Rate, 51)
        Dim filtered As Waveform = lowpass.Filter(samples)

        Dim form As New Form With {.Text = "BasicDSP example", .Size = New Drawing.Size(900, 700)}
        Dim zgc As New ZedGraph.ZedGraphControl With {.Dock = DockStyle.Fill}
        form.Controls.Add(zgc)
        Dim gr As New Graph(zgc.CreateGraphics(), zgc, 2, 2, "BasicDSP example")
        gr.PlotSignal(1, sig, "Signal")
        gr.PlotDbSpectrum(2, spect, "Spectrum")
        gr.PlotCoeff(3, lowpass.a, "Low-pass filter (1000 Hz)", "Coefficient", "Tap")
        gr.PlotWaveform(4, filtered, "Filtered signal")
        Application.Run(form)
    End Sub
End Module
