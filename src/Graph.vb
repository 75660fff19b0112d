''' <summary>
''' Lays out a ZedGraph control's master pane as a grid of panes numbered from 1, and draws sample
''' waveforms, complex waveforms, spectra, coefficient arrays and pole-zero diagrams into them.
''' Every constructor goes through ConfigPlot, which builds the grid, styles the master pane and
''' sets the layout; PlotResize rebuilds the grid later. Each plot method takes a one-based pane
''' number, restyles that pane through ConfigPane, adds a curve coloured by that pane's entry in
''' _pstate, then calls AxisChange and Invalidate. _pstate counts curves per pane and is reset by
''' PlotClear and by both layout builders, so overlaid curves go blue, red, green, orange, then
''' black.
''' </summary>
Public Class Graph
    Private _zgc As ZedGraph.ZedGraphControl
    ''' <summary>
    ''' Kept so PlotResize can call SetLayout again without the caller passing a Graphics.
    ''' </summary>
    Private _g As Graphics
    Private _nrows As Integer = 1
    Private _ncols As Integer = 1
    ''' <summary>
    ''' Per-pane curve counter, indexed by pane number minus one, which GetColor reads to pick the
    ''' next colour; ReDim sizes it to nrows*ncols+1 slots, so the last slot is never used.
    ''' </summary>
    Private _pstate() As Integer

    Sub New(ByVal g As System.Drawing.Graphics, ByVal zgc As ZedGraph.ZedGraphControl)
        Me.ConfigPlot(g, zgc, 1, 1, "")
    End Sub

    Public Sub New(ByVal g As Graphics, ByVal zgc As ZedGraph.ZedGraphControl, ByVal maintitle As String)
        Me.ConfigPlot(g, zgc, 1, 1, maintitle)
    End Sub
    Public Sub New(ByVal g As System.Drawing.Graphics, ByVal zgc As ZedGraph.ZedGraphControl, ByVal nrows As Integer, ByVal ncols As Integer)
        Me.ConfigPlot(g, zgc, nrows, ncols, "")
    End Sub

    Public Sub New(ByVal g As Graphics, ByVal zgc As ZedGraph.ZedGraphControl, ByVal nrows As Integer, ByVal ncols As Integer, ByVal maintitle As String)
        Me.ConfigPlot(g, zgc, nrows, ncols, maintitle)
    End Sub

    ''' <summary>
    ''' Rebuilds the grid from scratch. The pane list is emptied first, so the loop adds all
    ''' nrows*ncols panes, and every earlier curve is discarded. Master-pane fill and border
    ''' settings from ConfigPlot stay in place, but the new panes keep ZedGraph defaults until a
    ''' plot method runs ConfigPane on them.
    ''' </summary>
    Public Sub PlotResize(ByVal nrows As Integer, ByVal ncols As Integer, ByVal maintitle As String)
        Dim bd As Double

        _zgc.MasterPane.PaneList.Clear()
        _nrows = nrows
        _ncols = ncols
        For i As Integer = 1 To (nrows * ncols)
            _zgc.MasterPane.Add(New ZedGraph.GraphPane)
        Next
        If (maintitle = "") Then
            _zgc.MasterPane.Title.IsVisible = False
        Else
            _zgc.MasterPane.Title.Text = maintitle
            _zgc.MasterPane.Title.IsVisible = True
        End If

        ' Packs the grid shape into one key, so 2 rows by 3 columns gives 23 and falls to 3, while
        ' 3 by 2 gives 32 and gets 3.5. Smaller panes get a smaller base dimension, which with
        ' font scaling on keeps their text from shrinking in step with the pane.
        Select Case 10 * nrows + ncols
            Case 11
                bd = 7
            Case 12, 21, 22
                bd = 4
            Case 32, 13
                bd = 3.5
            Case Else
                bd = 3
        End Select

        ' ReDim discards old counts, so every pane starts again at blue; the loop below zeroes
        ' them anyway.
        ReDim _pstate(nrows * ncols)
        For i As Integer = 0 To _zgc.MasterPane.PaneList.Count - 1
            _zgc.MasterPane.PaneList.Item(i).BaseDimension = bd
            _pstate(i) = 0
        Next

        ' Arranges the panes row by row into the grid, using the Graphics stored at construction.
        _zgc.MasterPane.SetLayout(_g, _nrows, _ncols)
    End Sub

    ''' <summary>
    ''' Shared by all constructors: stores the control and Graphics, grows the pane list to the grid
    ''' size, styles the master pane, then applies the same base-dimension table and layout as
    ''' PlotResize.
    ''' </summary>
    Private Sub ConfigPlot(ByVal g As Graphics, ByVal zgc As ZedGraph.ZedGraphControl, ByVal nrows As Integer, ByVal ncols As Integer, ByVal maintitle As String)
        Dim bd As Double

        _zgc = zgc
        _nrows = nrows
        _ncols = ncols
        _g = g
        ' Starts at 2 because a new ZedGraphControl already holds one pane, so adding
        ' nrows*ncols-1 panes brings the total to the grid size.
        For i As Integer = 2 To (nrows * ncols)
            _zgc.MasterPane.Add(New ZedGraph.GraphPane)
        Next
        _zgc.MasterPane.Border.IsVisible = False
        _zgc.MasterPane.IsFontsScaled = True
        ' A zero gap lets neighbouring panes touch, with spacing left to each pane's own margin.
        _zgc.MasterPane.InnerPaneGap = 0
        _zgc.MasterPane.BaseDimension = 6
        _zgc.MasterPane.Title.FontSpec.Size = 13

        If (maintitle = "") Then
            _zgc.MasterPane.Title.IsVisible = False
        Else
            _zgc.MasterPane.Title.Text = maintitle
            _zgc.MasterPane.Title.IsVisible = True
        End If
        _zgc.MasterPane.Fill = New ZedGraph.Fill(Color.Cornsilk)

        Select Case 10 * nrows + ncols
            Case 11
                bd = 7
            Case 12, 21, 22
                bd = 4
            Case 32, 13
                bd = 3.5
            Case Else
                bd = 3
        End Select

        ReDim _pstate(nrows * ncols)
        For i As Integer = 0 To _zgc.MasterPane.PaneList.Count - 1
            _zgc.MasterPane.PaneList.Item(i).BaseDimension = bd
            _pstate(i) = 0
        Next

        _zgc.MasterPane.SetLayout(g, _nrows, _ncols)
    End Sub

    ''' <summary>
    ''' Run on every plot call, so it overwrites the pane's title and axis labels each time; an
    ''' empty title hides the title instead of showing a blank line.
    ''' </summary>
    Private Sub ConfigPane(ByVal gp As ZedGraph.GraphPane, ByVal title As String, ByVal ylabel As String, ByVal xlabel As String)
        If (title = "") Then
            gp.Title.IsVisible = False
        Else
            gp.Title.Text = title
            gp.Title.IsVisible = True
        End If
        gp.XAxis.Title.Text = xlabel
        gp.YAxis.Title.Text = ylabel

        gp.Border.IsVisible = False
        gp.Title.FontSpec.Size = 12
        gp.Title.FontSpec.IsBold = True
        gp.IsFontsScaled = True
        gp.Margin.All = 3
        gp.Fill = New ZedGraph.Fill(Color.Cornsilk)

        ' Tics are drawn only on the bottom and left axes, pointing outward, and the zero line is
        ' turned off on both axes.
        gp.XAxis.MajorTic.IsOpposite = False
        gp.XAxis.MinorTic.IsOpposite = False
        gp.XAxis.MajorTic.IsInside = False
        gp.XAxis.MinorTic.IsInside = False
        gp.XAxis.MajorGrid.IsZeroLine = False
        ' With zero grace the X range ends exactly at the first and last data points; the Y axis
        ' keeps ZedGraph's default padding.
        gp.XAxis.Scale.MinGrace = 0.0
        gp.XAxis.Scale.MaxGrace = 0.0
        gp.XAxis.Scale.FontSpec.Size = 10
        gp.XAxis.Title.FontSpec.Size = 12
        gp.XAxis.Title.FontSpec.IsBold = False
        gp.XAxis.MajorGrid.IsVisible = True

        gp.YAxis.MajorTic.IsOpposite = False
        gp.YAxis.MinorTic.IsOpposite = False
        gp.YAxis.MajorTic.IsInside = False
        gp.YAxis.MinorTic.IsInside = False
        gp.YAxis.MajorGrid.IsZeroLine = False
        gp.YAxis.Scale.FontSpec.Size = 10
        gp.YAxis.Title.FontSpec.Size = 12
        gp.YAxis.Title.FontSpec.IsBold = False
        gp.YAxis.MajorGrid.IsVisible = True
    End Sub

    ''' <summary>
    ''' Pane numbers outside 1 to the pane count are ignored. Only curves are removed; titles and
    ''' labels stay, and the counter reset makes the next curve blue.
    ''' </summary>
    Public Sub PlotClear(ByVal gno As Integer)
        If ((1 <= gno) And (gno <= _zgc.MasterPane.PaneList.Count)) Then
            Dim myPane As ZedGraph.GraphPane = _zgc.MasterPane.PaneList(gno - 1)

            myPane.CurveList.Clear()
            _pstate(gno - 1) = 0
        End If
    End Sub

    ''' <summary>
    ''' Maps the pane's curve count to a colour: 0 blue, 1 red, 2 green, 3 orange, 4 or more black.
    ''' gno is not range-checked here.
    ''' </summary>
    Private Function GetColor(ByVal gno As Integer) As System.Drawing.Color
        If (_pstate(gno - 1) = 0) Then
            Return Drawing.Color.Blue
        ElseIf (_pstate(gno - 1) = 1) Then
            Return Drawing.Color.Red
        ElseIf (_pstate(gno - 1) = 2) Then
            Return Drawing.Color.Green
        ElseIf (_pstate(gno - 1) = 3) Then
            Return Drawing.Color.Orange
        End If

        Return Drawing.Color.Black
    End Function

    ''' <summary>
    ''' The only plot method that ignores an out-of-range pane number rather than failing in the
    ''' pane list indexer.
    ''' </summary>
    Public Sub PlotWaveShort(ByVal gno As Integer, ByRef wv As WaveShort, ByVal title As String, ByVal ylabel As String, ByVal xlabel As String)
        If ((1 <= gno) And (gno <= _zgc.MasterPane.PaneList.Count)) Then
            Dim myPane As ZedGraph.GraphPane = _zgc.MasterPane.PaneList(gno - 1)
            Dim list As ZedGraph.PointPairList
            Dim myCurve As ZedGraph.LineItem
            Dim pts As Integer
            Dim j As Integer
            Dim MaxDV As Short, MinDV As Short
            Dim x As Double
            Dim index As Integer
            Dim Decimation As Integer

            ' Keeps the plotted block count near or below 3000. For 10000 samples, Decimation is
            ' 1+3=4 and pts is 2500; for 2999 samples it is 1 and every sample is plotted. The
            ' last Count mod Decimation samples are left out.
            Decimation = 1 + wv.Count \ 3000                    ' Resulting depth should be 3000
            pts = wv.Count \ Decimation

            Call ConfigPane(myPane, title, ylabel, xlabel)
            list = New ZedGraph.PointPairList

            index = wv.First
            For i As Integer = 1 To pts
                ' Starting the extremes at the opposite limits lets the first sample of each block
                ' replace both.
                MaxDV = Short.MinValue
                MinDV = Short.MaxValue

                For j = 0 To Decimation - 1
                    If (wv(index) < MinDV) Then
                        MinDV = wv(index)
                    End If

                    If (wv(index) > MaxDV) Then
                        MaxDV = wv(index)
                    End If

                    index += 1
                Next

                ' Each block becomes two points, its minimum at the block start and its maximum
                ' half a sample period later, so narrow peaks survive decimation as near-vertical
                ' strokes. With Decimation 4 and Period 0.001, block 3 gives points at 0.008 and
                ' 0.0085. Time starts at 0 whatever wv.First is.
                x = (i - 1) * Decimation * wv.Period
                list.Add(x, MinDV)
                list.Add(x + wv.Period / 2, MaxDV)
            Next

            ' Adding a curve then incrementing _pstate means the next curve on this pane takes the
            ' next colour.
            myCurve = myPane.AddCurve("Signal", list, Me.GetColor(gno), ZedGraph.SymbolType.None)
            myCurve.Label.IsVisible = False
            _pstate(gno - 1) += 1

            ' AxisChange recomputes axis ranges to take in the new points, and Invalidate makes
            ' the control repaint.
            _zgc.AxisChange()
            _zgc.Invalidate()
        End If
    End Sub

    ''' <summary>
    ''' Has no range check, so a bad gno fails in the pane list indexer. X is measured from
    ''' wv.First, so the trace always starts at time 0. The curve is returned so callers can restyle
    ''' it.
    ''' </summary>
    Public Function PlotWaveDouble(ByVal gno As Integer, ByRef wv As WaveDouble, ByVal title As String, ByVal ylabel As String, ByVal xlabel As String) As ZedGraph.LineItem
        Dim myPane As ZedGraph.GraphPane = _zgc.MasterPane.PaneList(gno - 1)
        Dim list As ZedGraph.PointPairList
        Dim myCurve As ZedGraph.LineItem

        Call ConfigPane(myPane, title, ylabel, xlabel)
        list = New ZedGraph.PointPairList
        For i = wv.First To wv.Last
            list.Add((i - wv.First) * wv.Period, wv(i))
        Next
        myCurve = myPane.AddCurve("Waveform", list, Me.GetColor(gno), ZedGraph.SymbolType.None)
        myCurve.Label.IsVisible = False
        _pstate(gno - 1) += 1

        _zgc.AxisChange()
        _zgc.Invalidate()
        Return myCurve
    End Function

    ''' <summary>
    ''' Same point mapping as PlotWaveDouble, drawn as bars instead of a line.
    ''' </summary>
    Public Function PlotWaveDoubleBar(ByVal gno As Integer, ByRef wv As WaveDouble, ByVal title As String, ByVal ylabel As String, ByVal xlabel As String) As ZedGraph.BarItem
        Dim myPane As ZedGraph.GraphPane = _zgc.MasterPane.PaneList(gno - 1)
        Dim list As ZedGraph.PointPairList
        Dim myCurve As ZedGraph.BarItem

        Call ConfigPane(myPane, title, ylabel, xlabel)
        list = New ZedGraph.PointPairList
        For i = wv.First To wv.Last
            list.Add((i - wv.First) * wv.Period, wv(i))
        Next
        myCurve = myPane.AddBar("Waveform", list, Me.GetColor(gno))
        myCurve.Label.IsVisible = False
        _pstate(gno - 1) += 1

        _zgc.AxisChange()
        _zgc.Invalidate()
        Return myCurve
    End Function

    ''' <summary>
    ''' Unlike the WaveDouble plots, X here is the absolute index times the period, so a wave whose
    ''' First is 10 starts at 10*Period. This method and the other three complex plots all use the
    ''' label WaveComplexMag, which stays hidden.
    ''' </summary>
    Public Sub PlotWaveComplexReal(ByVal gno As Integer, ByRef wv As WaveComplex, ByVal title As String, ByVal ylabel As String, ByVal xlabel As String)
        Dim myPane As ZedGraph.GraphPane = _zgc.MasterPane.PaneList(gno - 1)
        Dim list As ZedGraph.PointPairList
        Dim myCurve As ZedGraph.LineItem

        Call ConfigPane(myPane, title, ylabel, xlabel)
        list = New ZedGraph.PointPairList
        For i = wv.First To wv.Last
            list.Add(i * wv.Period, wv(i).Real)
        Next
        myCurve = myPane.AddCurve("WaveComplexMag", list, Me.GetColor(gno), ZedGraph.SymbolType.None)
        myCurve.Label.IsVisible = False
        _pstate(gno - 1) += 1

        _zgc.AxisChange()
        _zgc.Invalidate()
    End Sub

    Public Sub PlotWaveComplexImag(ByVal gno As Integer, ByRef wv As WaveComplex, ByVal title As String, ByVal ylabel As String, ByVal xlabel As String)
        Dim myPane As ZedGraph.GraphPane = _zgc.MasterPane.PaneList(gno - 1)
        Dim list As ZedGraph.PointPairList
        Dim myCurve As ZedGraph.LineItem

        Call ConfigPane(myPane, title, ylabel, xlabel)
        list = New ZedGraph.PointPairList
        For i = wv.First To wv.Last
            list.Add(i * wv.Period, wv(i).Imag)
        Next
        myCurve = myPane.AddCurve("WaveComplexMag", list, Me.GetColor(gno), ZedGraph.SymbolType.None)
        myCurve.Label.IsVisible = False
        _pstate(gno - 1) += 1

        _zgc.AxisChange()
        _zgc.Invalidate()
    End Sub

    Public Sub PlotWaveComplexMag(ByVal gno As Integer, ByRef wv As WaveComplex, ByVal title As String, ByVal ylabel As String, ByVal xlabel As String)
        Dim myPane As ZedGraph.GraphPane = _zgc.MasterPane.PaneList(gno - 1)
        Dim list As ZedGraph.PointPairList
        Dim myCurve As ZedGraph.LineItem

        Call ConfigPane(myPane, title, ylabel, xlabel)
        list = New ZedGraph.PointPairList
        For i = wv.First To wv.Last
            list.Add(i * wv.Period, wv(i).Mag)
        Next
        myCurve = myPane.AddCurve("WaveComplexMag", list, Me.GetColor(gno), ZedGraph.SymbolType.None)
        myCurve.Label.IsVisible = False
        _pstate(gno - 1) += 1

        _zgc.AxisChange()
        _zgc.Invalidate()
    End Sub

    Public Sub PlotWaveComplexArg(ByVal gno As Integer, ByRef wv As WaveComplex, ByVal title As String, ByVal ylabel As String, ByVal xlabel As String)
        Dim myPane As ZedGraph.GraphPane = _zgc.MasterPane.PaneList(gno - 1)
        Dim list As ZedGraph.PointPairList
        Dim myCurve As ZedGraph.LineItem

        Call ConfigPane(myPane, title, ylabel, xlabel)
        list = New ZedGraph.PointPairList
        For i = wv.First To wv.Last
            list.Add(i * wv.Period, wv(i).Arg)
        Next
        myCurve = myPane.AddCurve("WaveComplexMag", list, Me.GetColor(gno), ZedGraph.SymbolType.None)
        myCurve.Label.IsVisible = False
        _pstate(gno - 1) += 1

        _zgc.AxisChange()
        _zgc.Invalidate()
    End Sub
    ''' <summary>
    ''' Thin wrappers below fix the axis labels for common data types; PlotComplexWaveform shows
    ''' only the real part.
    ''' </summary>
    Public Sub PlotSignal(ByVal gno As Integer, ByRef wv As Signal, ByVal title As String)
        Call PlotWaveShort(gno, wv, title, "Amplitude", "Time(s)")
    End Sub

    Public Sub PlotWaveform(ByVal gno As Integer, ByRef wv As Waveform, ByVal title As String)
        Call PlotWaveDouble(gno, wv, title, "Amplitude", "Time(s)")
    End Sub

    Public Sub PlotComplexWaveform(ByVal gno As Integer, ByRef wv As ComplexWaveform, ByVal title As String)
        Call PlotWaveComplexReal(gno, wv, title, "Real Amplitude", "Time(s)")
    End Sub

    Public Sub PlotDbSpectrum(ByVal gno As Integer, ByRef sp As Spectrum, ByVal title As String)
        ' Copies dB values into a temporary WaveDouble that uses the same index range as the
        ' spectrum, so PlotWaveDouble can draw it.
        Dim wv As WaveDouble = New WaveDouble(sp.Count, sp.Count / sp.Rate, sp.First)

        For i As Integer = sp.First To sp.Last
            ' The 0.00001 offset keeps empty bins finite: a magnitude of 0 plots at
            ' 20*log10(0.00001) = -100 dB, while a magnitude of 1 gives about 0 dB.
            wv(i) = 20 * Math.Log10(0.00001 + sp(i).Mag)
        Next

        Call Me.PlotWaveDouble(gno, wv, title, "Magnitude (dB)", "Frequency (Hz)")
    End Sub

    Public Sub PlotPhaseSpectrum(ByVal gno As Integer, ByRef sp As Spectrum, ByVal title As String)
        Dim wv As WaveDouble = New WaveDouble(sp.Count, sp.Count / sp.Rate, sp.First)

        For i As Integer = sp.First To sp.Last
            ' Converts radians to degrees; an Arg of pi/2 plots as 90.
            wv(i) = 180 * sp(i).Arg / Math.PI
        Next

        Call Me.PlotWaveDouble(gno, wv, title, "Phase (°)", "Frequency (Hz)")
    End Sub

    Public Sub PlotSpectrumReal(ByVal gno As Integer, ByRef sp As Spectrum, ByVal title As String)
        Dim myPane As ZedGraph.GraphPane = _zgc.MasterPane.PaneList(gno - 1)
        Dim list As ZedGraph.PointPairList
        Dim myCurve As ZedGraph.LineItem

        Call ConfigPane(myPane, title, "Real Amplitude", "Frequency (Hz)")
        list = New ZedGraph.PointPairList
        For i = sp.First To sp.Last
            ' Bin index times bin spacing gives frequency. With Rate 8000 and Count 1024, bin 64
            ' lands at 64*8000/1024 = 500 Hz. VB's / operator divides in floating point, so
            ' nothing is truncated.
            list.Add(i * sp.Rate / sp.Count, sp(i).Real)
        Next
        myCurve = myPane.AddCurve("WaveComplexMag", list, Me.GetColor(gno), ZedGraph.SymbolType.None)
        myCurve.Label.IsVisible = False
        _pstate(gno - 1) += 1

        _zgc.AxisChange()
        _zgc.Invalidate()
    End Sub

    Public Sub PlotSpectrumImag(ByVal gno As Integer, ByRef sp As Spectrum, ByVal title As String)
        Dim myPane As ZedGraph.GraphPane = _zgc.MasterPane.PaneList(gno - 1)
        Dim list As ZedGraph.PointPairList
        Dim myCurve As ZedGraph.LineItem

        Call ConfigPane(myPane, title, "Imaginary Amplitude", "Frequency (Hz)")
        list = New ZedGraph.PointPairList
        For i = sp.First To sp.Last
            list.Add(i * sp.Rate / sp.Count, sp(i).Imag)
        Next
        myCurve = myPane.AddCurve("WaveComplexMag", list, Me.GetColor(gno), ZedGraph.SymbolType.None)
        myCurve.Label.IsVisible = False
        _pstate(gno - 1) += 1

        _zgc.AxisChange()
        _zgc.Invalidate()
    End Sub

    Public Sub PlotSpectrumMag(ByVal gno As Integer, ByRef sp As Spectrum, ByVal title As String)
        Dim myPane As ZedGraph.GraphPane = _zgc.MasterPane.PaneList(gno - 1)
        Dim list As ZedGraph.PointPairList
        Dim myCurve As ZedGraph.LineItem

        Call ConfigPane(myPane, title, "Magnitude", "Frequency (Hz)")
        list = New ZedGraph.PointPairList
        For i = sp.First To sp.Last
            list.Add(i * sp.Rate / sp.Count, sp(i).Mag)
        Next
        myCurve = myPane.AddCurve("WaveComplexMag", list, Me.GetColor(gno), ZedGraph.SymbolType.None)
        myCurve.Label.IsVisible = False
        _pstate(gno - 1) += 1

        _zgc.AxisChange()
        _zgc.Invalidate()
    End Sub

    ''' <summary>
    ''' Phase is plotted in radians here, unlike PlotPhaseSpectrum, which converts to degrees.
    ''' </summary>
    Public Sub PlotSpectrumArg(ByVal gno As Integer, ByRef sp As Spectrum, ByVal title As String)
        Dim myPane As ZedGraph.GraphPane = _zgc.MasterPane.PaneList(gno - 1)
        Dim list As ZedGraph.PointPairList
        Dim myCurve As ZedGraph.LineItem

        Call ConfigPane(myPane, title, "Phase (rad)", "Frequency (Hz)")
        list = New ZedGraph.PointPairList
        For i = sp.First To sp.Last
            list.Add(i * sp.Rate / sp.Count, sp(i).Arg)
        Next
        myCurve = myPane.AddCurve("WaveComplexMag", list, Me.GetColor(gno), ZedGraph.SymbolType.None)
        myCurve.Label.IsVisible = False
        _pstate(gno - 1) += 1

        _zgc.AxisChange()
        _zgc.Invalidate()
    End Sub

    ''' <summary>
    ''' X is the array position from 0, not a time or frequency. An empty array still adds a curve
    ''' and moves this pane to the next colour.
    ''' </summary>
    Public Sub PlotCoeff(ByVal gno As Integer, ByRef wv() As Double, ByVal title As String, ByVal ylabel As String, ByVal xlabel As String)
        Dim myPane As ZedGraph.GraphPane = _zgc.MasterPane.PaneList(gno - 1)
        Dim list As ZedGraph.PointPairList
        Dim myCurve As ZedGraph.LineItem

        Call ConfigPane(myPane, title, ylabel, xlabel)
        list = New ZedGraph.PointPairList
        For i = 0 To wv.Length - 1
            list.Add(i, wv(i))
        Next
        myCurve = myPane.AddCurve("Coeff", list, Me.GetColor(gno), ZedGraph.SymbolType.None)
        myCurve.Label.IsVisible = False
        _pstate(gno - 1) += 1

        _zgc.AxisChange()
        _zgc.Invalidate()
    End Sub

    ''' <summary>
    ''' Draws a reference unit circle, then poles as crosses and zeros as circles, markers only.
    ''' </summary>
    Public Sub PlotZPlane(ByVal gno As Integer, ByRef poles() As Complex, ByVal zeros() As Complex, ByVal title As String)
        Dim myPane As ZedGraph.GraphPane = _zgc.MasterPane.PaneList(gno - 1)
        Dim list As ZedGraph.PointPairList
        Dim myCurve As ZedGraph.LineItem
        Dim i As Integer

        Call Me.ConfigPane(myPane, title, "Imaginary", "Real")
        ' Setting Min and Max explicitly turns off ZedGraph's auto-scaling for them, so AxisChange
        ' keeps the square -1.05 to 1.05 window and the circle shows with a small margin.
        myPane.XAxis.Scale.Min = -1.05
        myPane.XAxis.Scale.Max = 1.05
        myPane.YAxis.Scale.Min = -1.05
        myPane.YAxis.Scale.Max = 1.05

        list = New ZedGraph.PointPairList
        i = 0
        ' Steps 0 to 360 inclusive, giving 361 points, so the last point meets the first and the
        ' circle closes.
        Do While (i <= 360)
            list.Add(System.Math.Cos(2 * Math.PI * i / 360), System.Math.Sin(2 * Math.PI * i / 360))
            i += 1
        Loop

        ' The circle is grey and does not advance _pstate, so the first data series still gets the
        ' pane's current colour.
        myCurve = myPane.AddCurve("UnitCircle", list, Color.Gray, ZedGraph.SymbolType.None)
        myCurve.Label.IsVisible = False

        list = New ZedGraph.PointPairList
        For i = 0 To poles.Length - 1
            list.Add(poles(i).Real, poles(i).Imag)
        Next
        myCurve = myPane.AddCurve("Poles", list, GetColor(gno), ZedGraph.SymbolType.XCross)
        myCurve.Line.IsVisible = False
        myCurve.Symbol.Size = 4
        myCurve.Label.IsVisible = False
        ' Poles and zeros each advance the counter, so on a fresh pane poles are blue and zeros
        ' red.
        _pstate(gno - 1) += 1

        list = New ZedGraph.PointPairList
        For i = 0 To zeros.Length - 1
            list.Add(zeros(i).Real, zeros(i).Imag)
        Next
        myCurve = myPane.AddCurve("Zeros", list, GetColor(gno), ZedGraph.SymbolType.Circle)
        myCurve.Line.IsVisible = False
        myCurve.Symbol.Size = 4
        myCurve.Label.IsVisible = False
        _pstate(gno - 1) += 1

        _zgc.AxisChange()
        _zgc.Invalidate()
    End Sub
End Class
