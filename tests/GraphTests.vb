Imports System.Drawing
Imports BasicDSP
Imports Xunit
Imports ZedGraph

Public Class GraphTests
    ''' <summary>
    ''' xUnit builds a new instance of the class for each test, so each test starts with a fresh
    ''' control of its own.
    ''' </summary>
    Private ReadOnly _zgc As New ZedGraphControl With {.Size = New Size(640, 480)}

    Private Function Pane(ByVal gno As Integer) As GraphPane
        ' Graph numbers are counted from 1, while PaneList is counted from 0.
        Return _zgc.MasterPane.PaneList(gno - 1)
    End Function

    <Fact>
    Public Sub PlotWaveformDrawsItsPointsFromTimeZero()
        ' Two rows by two columns give four panes, and the title goes on the master pane.
        Dim gr As New Graph(_zgc.CreateGraphics(), _zgc, 2, 2, "Main")
        Assert.Equal(4, _zgc.MasterPane.PaneList.Count)
        Assert.Equal("Main", _zgc.MasterPane.Title.Text)
        Dim w As New Waveform(3, 100)
        w(1) = 0.5 : w(2) = -1 : w(3) = 2
        gr.PlotWaveform(2, w, "Wave")
        Dim c As CurveItem = Pane(2).CurveList(0)
        Assert.Equal(3, c.Points.Count)
        ' Points are placed in seconds from time zero, so the third sample at 100 Hz sits at 2/100
        ' = 0.02 s; the first curve in a pane is blue and other panes stay empty.
        Assert.Equal(0.02, c.Points(2).X, 12)
        Assert.Equal(-1.0, c.Points(1).Y)
        Assert.Equal("Wave", Pane(2).Title.Text)
        Assert.Equal(Color.Blue.ToArgb(), c.Color.ToArgb())
        Assert.Empty(Pane(1).CurveList)
    End Sub

    <Fact>
    Public Sub PlotSignalDrawsTheMinAndMaxOfEachBucket()
        Dim gr As New Graph(_zgc.CreateGraphics(), _zgc)
        ' 6000 samples of i Mod 5 come back as 4000 points, two for each bucket of three samples:
        ' samples 1-3 give a min of 1 and a max of 3, the max at 0.0005 s, and the next bucket,
        ' samples 4-6, starts at 0.003 s with its min of 0.
        Dim s As New Signal(6000, 1000)
        For i As Integer = 1 To 6000
            s(i) = CShort(i Mod 5)
        Next
        gr.PlotSignal(1, s, "Long")
        Dim pts As IPointList = Pane(1).CurveList(0).Points
        Assert.Equal(4000, pts.Count)
        Assert.Equal(1.0, pts(0).Y)
        Assert.Equal(3.0, pts(1).Y)
        Assert.Equal(0.0005, pts(1).X, 12)
        Assert.Equal(0.003, pts(2).X, 12)
        Assert.Equal(0.0, pts(2).Y)
        ' Pane 2 and pane 0 do not exist in a one-pane graph, and these calls must change nothing
        ' and not throw.
        gr.PlotSignal(2, s, "Out of range")
        gr.PlotClear(0)
        Assert.Single(Pane(1).CurveList)
    End Sub

    <Fact>
    Public Sub PlotDbSpectrumGivesDecibelsAgainstHertz()
        Dim gr As New Graph(_zgc.CreateGraphics(), _zgc, "Spectrum")
        ' Eight bins at 8000 Hz are 1000 Hz apart, so bin 2, counted from 0, is at 2000 Hz; 20
        ' log10(0.1) = -20 dB, and an empty bin is drawn at -100 dB.
        Dim sp As New Spectrum(8, 8000)
        sp(2) = New Complex(0.1)
        gr.PlotDbSpectrum(1, sp, "dB")
        Dim pts As IPointList = Pane(1).CurveList(0).Points
        Assert.Equal(8, pts.Count)
        Assert.Equal(2000, pts(2).X, 9)
        Assert.Equal(-20, pts(2).Y, 2)
        Assert.Equal(-100, pts(3).Y, 9)
        Assert.Equal("Frequency (Hz)", Pane(1).XAxis.Title.Text)
    End Sub

    <Fact>
    Public Sub PlotZPlaneDrawsCirclePolesAndZeros()
        Dim gr As New Graph(_zgc.CreateGraphics(), _zgc, 1, 2)
        Dim poles() As Complex = {New Complex(0.5, 0.5), New Complex(0.5, -0.5)}
        Dim zeros() As Complex = {New Complex(-1, 0)}
        gr.PlotZPlane(2, poles, zeros, "Z")
        Dim curves As CurveList = Pane(2).CurveList
        ' The pane gets three curves: the unit circle with 361 points, one per degree from 0 to
        ' 360 inclusive, then the poles, then the zeros in red, on axes from -1.05 to 1.05.
        Assert.Equal(3, curves.Count)
        Assert.Equal(361, curves(0).Points.Count)
        Assert.Equal(-0.5, curves(1).Points(1).Y)
        Assert.Equal(-1.0, curves(2).Points(0).X)
        Assert.Equal(Color.Red.ToArgb(), curves(2).Color.ToArgb())
        Assert.Equal(-1.05, Pane(2).XAxis.Scale.Min)
        Assert.Equal(1.05, Pane(2).YAxis.Scale.Max)
    End Sub

    <Fact>
    Public Sub PlotClearEmptiesAPaneAndRestartsItsColours()
        Dim gr As New Graph(_zgc.CreateGraphics(), _zgc)
        Dim w As New Waveform(2, 10)
        gr.PlotWaveform(1, w, "")
        gr.PlotWaveform(1, w, "")
        ' The second curve in a pane is red, and after PlotClear the colours start again from
        ' blue.
        Assert.Equal(Color.Red.ToArgb(), Pane(1).CurveList(1).Color.ToArgb())
        gr.PlotClear(1)
        Assert.Empty(Pane(1).CurveList)
        gr.PlotWaveform(1, w, "")
        Assert.Equal(Color.Blue.ToArgb(), Pane(1).CurveList(0).Color.ToArgb())
    End Sub

    <Fact>
    Public Sub PlotResizeRebuildsTheGrid()
        Dim gr As New Graph(_zgc.CreateGraphics(), _zgc, 2, 2, "Old")
        gr.PlotWaveform(1, New Waveform(2, 10), "")
        ' Resizing to one row of three rebuilds the panes, drops the old curves and hides the
        ' master title when the new title is empty.
        gr.PlotResize(1, 3, "")
        Assert.Equal(3, _zgc.MasterPane.PaneList.Count)
        Assert.False(_zgc.MasterPane.Title.IsVisible)
        Assert.Empty(Pane(1).CurveList)
        gr.PlotWaveform(3, New Waveform(2, 10), "")
        Assert.Single(Pane(3).CurveList)
    End Sub

    <Fact>
    Public Sub EachPlotTakesItsPartOfTheData()
        ' Twelve panes each take their point 1; for the complex waveform at 10 Hz that is sample
        ' 2, expected at 0.2 s, while the bar plot of its magnitudes places it at 0.1 s.
        Dim gr As New Graph(_zgc.CreateGraphics(), _zgc, 3, 4, "All")
        Dim c As New ComplexWaveform(2, 10)
        c(2) = New Complex(3, 4)
        ' Four bins at rate 8 are 2 Hz apart, so bin 1 is at 2 Hz, with real part 0, imaginary
        ' part -2, magnitude 2 and angle -π/2, which the phase spectrum gives as -90 degrees.
        Dim sp As New Spectrum(4, 8)
        sp(1) = New Complex(0, -2)
        Dim coeff() As Double = {0.25, 0.5}
        gr.PlotWaveComplexReal(1, c, "", "", "")
        gr.PlotWaveComplexImag(2, c, "", "", "")
        gr.PlotWaveComplexMag(3, c, "", "", "")
        gr.PlotWaveComplexArg(4, c, "", "", "")
        gr.PlotComplexWaveform(5, c, "")
        gr.PlotSpectrumReal(6, sp, "")
        gr.PlotSpectrumImag(7, sp, "")
        gr.PlotSpectrumMag(8, sp, "")
        gr.PlotSpectrumArg(9, sp, "")
        gr.PlotPhaseSpectrum(10, sp, "")
        gr.PlotCoeff(11, coeff, "", "", "")
        Dim bar As BarItem = gr.PlotWaveDoubleBar(12, c.Mag(), "", "", "")
        Dim expected(,) As Double = {{0.2, 3}, {0.2, 4}, {0.2, 5}, {0.2, Math.Atan2(4, 3)}, {0.2, 3},
                                     {2, 0}, {2, -2}, {2, 2}, {2, -Math.PI / 2}, {2, -90}, {1, 0.5}, {0.1, 5}}
        For gno As Integer = 1 To 12
            Dim p As PointPair = Pane(gno).CurveList(0).Points(1)
            Assert.Equal(expected(gno - 1, 0), p.X, 9)
            Assert.Equal(expected(gno - 1, 1), p.Y, 9)
        Next
        ' PlotWaveDoubleBar must return the very BarItem it adds to the pane.
        Assert.Same(bar, Pane(12).CurveList(0))
    End Sub
End Class
