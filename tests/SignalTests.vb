Imports System.IO
Imports BasicDSP
Imports Xunit

Public Class SignalTests
    Private Shared Function TempFile() As String
        ' A fresh GUID gives each test its own file name.
        Return Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".wav")
    End Function

    Private Shared Function Ramp(ByVal n As Integer, ByVal rate As Double) As Signal
        Dim s As New Signal(n, rate)
        For i As Integer = 1 To n
            ' Values step by 7, wrap every 30000 and shift down by 15000, so they stay within
            ' Short.
            s(i) = CShort((i * 7) Mod 30000 - 15000)
        Next
        Return s
    End Function

    ' A PCM WAV file with a chunk before fmt, as other writers make them.
    Private Shared Function WavBytes(ByVal channels As Short, ByVal bits As Short, ByVal rate As Integer, ByVal data() As Byte) As Byte()
        Dim ms As New MemoryStream
        Dim w As New BinaryWriter(ms)
        ' The RIFF size counts "WAVE" (4), the LIST chunk (8 + 4), the fmt chunk (8 + 16), the
        ' data header (8) and the data.
        w.Write("RIFF".ToCharArray()) : w.Write(4 + 12 + 24 + 8 + data.Length) : w.Write("WAVE".ToCharArray())
        ' The LIST chunk comes before fmt, so the loader has to step over a chunk it does not use.
        w.Write("LIST".ToCharArray()) : w.Write(4) : w.Write("INFO".ToCharArray())
        w.Write("fmt ".ToCharArray()) : w.Write(16) : w.Write(1S) : w.Write(channels) : w.Write(rate)
        ' These are the byte rate and the bytes per frame.
        w.Write(rate * channels * bits \ 8) : w.Write(CShort(channels * bits \ 8)) : w.Write(bits)
        w.Write("data".ToCharArray()) : w.Write(data.Length) : w.Write(data)
        Return ms.ToArray()
    End Function

    <Fact>
    Public Sub SavedSignalLoadsBack()
        Dim f As String = TempFile()
        Dim s As Signal = Ramp(5001, 11025)
        Assert.True(s.SaveWaveFile(f))
        Dim bytes() As Byte = File.ReadAllBytes(f)
        ' 5001 samples of 2 bytes follow a 46-byte header, and the RIFF size field at offset 4 is
        ' the file length less 8.
        Assert.Equal(46 + 10002, bytes.Length)
        Assert.Equal(bytes.Length - 8, BitConverter.ToInt32(bytes, 4))
        Dim t As New Signal(f)
        Assert.Equal(5001, t.Count)
        Assert.Equal(11025, t.Rate)
        For i As Integer = 1 To 5001
            Assert.Equal(s(i), t(i))
        Next
        File.Delete(f)
    End Sub

    <Fact>
    Public Sub StereoAndEightBitFilesLoad()
        Dim f As String = TempFile()
        ' Each stereo frame is the left sample followed by a 9,9 right sample; the left samples
        ' read little-endian are 1, -2 and &H0103 = 259, so only the first channel is kept.
        File.WriteAllBytes(f, WavBytes(2, 16, 8000, New Byte() {1, 0, 9, 9, &HFE, &HFF, 9, 9, 3, 1, 9, 9}))
        Dim s As New Signal(f)
        Assert.Equal(3, s.Count)
        Assert.Equal(8000, s.Rate)
        Assert.Equal(1S, s(1))
        Assert.Equal(-2S, s(2))
        Assert.Equal(259S, s(3))
        ' 8-bit samples are unsigned around 128 and scaled by 256: 128 gives 0 and 255 gives 127 *
        ' 256 = 32512.
        File.WriteAllBytes(f, WavBytes(1, 8, 4000, New Byte() {0, 128, 255}))
        Assert.True(s.LoadWaveFile(f))
        Assert.Equal(3, s.Count)
        Assert.Equal(4000, s.Rate)
        Assert.Equal(0S, s(2))
        Assert.Equal(32512S, s(3))
        File.Delete(f)
    End Sub

    <Fact>
    Public Sub SegmentLoadsFromStartForDuration()
        Dim f As String = TempFile()
        Ramp(100, 100).SaveWaveFile(f)
        ' At 100 samples a second, 0.2 s starts at sample 21 and 0.3 s takes 30 samples, up to
        ' sample 50; starting at 0.9 s for 5 s is cut to the 10 samples left, and a start past the
        ' end gives none.
        Dim s As New Signal(f, 0.2, 0.3)
        Assert.Equal(30, s.Count)
        Assert.Equal(Ramp(100, 100)(21), s(1))
        Assert.Equal(Ramp(100, 100)(50), s(30))
        Assert.True(s.LoadWaveFile(f, 0.9, 5))
        Assert.Equal(10, s.Count)
        Assert.Equal(Ramp(100, 100)(100), s(10))
        Assert.Equal(0, New Signal(f, 2, 0.1).Count)
        File.Delete(f)
    End Sub

    <Fact>
    Public Sub OtherFilesAreRefused()
        Dim f As String = TempFile()
        File.WriteAllText(f, "not a wave file at all")
        ' A text file gives False from both overloads, and so does a missing file after the
        ' delete.
        Assert.False(New Signal().LoadWaveFile(f))
        Assert.False(New Signal().LoadWaveFile(f, 0, 1))
        File.Delete(f)
        Assert.False(New Signal().LoadWaveFile(f))
    End Sub

    <Fact>
    Public Sub ReplayPlaysTheSamples()
        Dim f As String = TempFile()
        ' With DIRECTSOUND_PLAYBACK set, the DirectSound buffer here writes its bytes to that
        ' file, so 800 samples must appear as 1600 bytes of little-endian 16-bit values.
        Environment.SetEnvironmentVariable("DIRECTSOUND_PLAYBACK", f)
        Dim s As Signal = Ramp(800, 8000)
        s.Replay()
        Dim bytes() As Byte = File.ReadAllBytes(f)
        Assert.Equal(1600, bytes.Length)
        For i As Integer = 1 To 800
            Assert.Equal(s(i), BitConverter.ToInt16(bytes, 2 * (i - 1)))
        Next
        File.Delete(f)
    End Sub

    Private Shared Function StartCapture(ByVal s As Signal, ByVal n As Integer) As Byte()
        Dim f As String = TempFile()
        ' Seeded random bytes, 100 more than the samples need, make the expected capture
        ' repeatable.
        Dim bytes(2 * n + 99) As Byte
        Call New Random(5).NextBytes(bytes)
        File.WriteAllBytes(f, bytes)
        Environment.SetEnvironmentVariable("DIRECTSOUND_CAPTURE", f)
        s.RecordStart(n)
        ' The file is deleted as soon as RecordStart returns; the capture buffer here reads the
        ' whole file in Start.
        File.Delete(f)
        Return bytes
    End Function

    <Fact>
    Public Sub RecordCapturesTheRequestedSamples()
        ' RecordWait is called until Recording turns False, and the 2000 samples must then match
        ' the first 4000 bytes of the file.
        Dim s As New Signal(0, 8000)
        Dim bytes() As Byte = StartCapture(s, 2000)
        Assert.True(s.Recording())
        While s.Recording()
            s.RecordWait()
        End While
        s.RecordDone()
        Assert.Equal(2000, s.Count)
        For i As Integer = 1 To 2000
            Assert.Equal(BitConverter.ToInt16(bytes, 2 * (i - 1)), s(i))
        Next
        Assert.False(s.Recording())
    End Sub

    <Fact>
    Public Sub RecordAbortEndsTheCaptureEarly()
        Dim s As New Signal(0, 8000)
        ' 80000 samples would take ten seconds at 8000 a second, so after one RecordWait the abort
        ' ends the capture early, and what was taken before it must still match the file.
        Dim bytes() As Byte = StartCapture(s, 80000)
        s.RecordWait()
        s.RecordAbort()
        Assert.False(s.Recording())
        s.RecordDone()
        Assert.InRange(s.Count, 1, 40000)
        Assert.Equal(BitConverter.ToInt16(bytes, 2 * (s.Count - 1)), s(s.Count))
    End Sub
End Class
