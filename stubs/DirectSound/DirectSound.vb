' Stand-in for Managed DirectX's Microsoft.DirectX.DirectSound, with only the members that
' src/Signal.vb calls. There is no sound card: playback writes the buffer's bytes to the file named
' by DIRECTSOUND_PLAYBACK (or drops them), and capture reads the raw bytes of the file named by
' DIRECTSOUND_CAPTURE (silence when unset or used up) at the format's AverageBytesPerSecond.
Imports System.IO

Public Enum CooperativeLevel
    Priority = 2
End Enum

Public Enum WaveFormatTag As Short
    Pcm = 1
End Enum

<Flags()> Public Enum BufferDescriptionFlags
    StickyFocus = &H4000
    GlobalFocus = &H8000
End Enum

Public Enum LockFlag
    None = 0
    EntireBuffer = 2
End Enum

Public Enum BufferPlayFlags
    [Default] = 0
End Enum

Public Structure WaveFormat
    Public FormatTag As WaveFormatTag
    Public Channels As Short
    Public SamplesPerSecond As Integer
    Public BitsPerSample As Short
    Public BlockAlign As Short
    Public AverageBytesPerSecond As Integer
End Structure

Public Class Device
    ''' <summary>
    ''' SetCooperativeLevel does nothing in this stub, whereas Managed DirectX sets how the device
    ''' shares the sound hardware with other applications for the given window.
    ''' </summary>
    Public Sub SetCooperativeLevel(ByVal owner As IntPtr, ByVal level As CooperativeLevel)
    End Sub

    Public Sub Dispose()
    End Sub
End Class

Public Class BufferDescription
    Public Format As WaveFormat
    Public BufferBytes As Integer
    Public Flags As BufferDescriptionFlags
    Public DeferLocation As Boolean

    Public Sub New(ByVal format As WaveFormat)
        Me.Format = format
    End Sub
End Class

Public Class SecondaryBuffer
    Private _bytes() As Byte

    Public Sub New(ByVal desc As BufferDescription, ByVal parent As Device)
        ReDim _bytes(desc.BufferBytes - 1)
    End Sub

    Public Sub Write(ByVal offset As Integer, ByVal data As Array, ByVal flags As LockFlag)
        Buffer.BlockCopy(data, 0, _bytes, offset, Math.Min(Buffer.ByteLength(data), _bytes.Length - offset))
    End Sub

    ''' <summary>
    ''' Play here ignores its priority and flags and only copies bytes out, while DirectSound starts
    ''' the buffer playing on the sound hardware and returns at once.
    ''' </summary>
    Public Sub Play(ByVal priority As Integer, ByVal flags As BufferPlayFlags)
        Dim path As String = Environment.GetEnvironmentVariable("DIRECTSOUND_PLAYBACK")
        If Not String.IsNullOrEmpty(path) Then File.WriteAllBytes(path, _bytes)
    End Sub

    Public Sub Dispose()
        _bytes = Nothing
    End Sub
End Class

Public Class Capture
    Public Sub Dispose()
    End Sub
End Class

Public Class CaptureBufferDescription
    Public Format As WaveFormat
    Public BufferBytes As Integer
End Class

Public Class CaptureBuffer
    Private _desc As CaptureBufferDescription
    Private _source() As Byte = New Byte() {}
    Private _clock As New Diagnostics.Stopwatch
    Private _stopped As Boolean = True
    Private _stoppedAt As Integer

    Public Sub New(ByVal desc As CaptureBufferDescription, ByVal parent As Capture)
        _desc = desc
    End Sub

    Public Sub Start(ByVal looping As Boolean)
        Dim path As String = Environment.GetEnvironmentVariable("DIRECTSOUND_CAPTURE")
        _source = If(String.IsNullOrEmpty(path), New Byte() {}, File.ReadAllBytes(path))
        _stopped = False
        _clock.Restart()
    End Sub

    Public Sub [Stop]()
        If Not _stopped Then _stoppedAt = Captured()
        _stopped = True
    End Sub

    ' Whole frames that have arrived since Start, up to BufferBytes.
    Private Function Captured() As Integer
        If _stopped Then Return _stoppedAt
        Dim align As Integer = Math.Max(1, CInt(_desc.Format.BlockAlign))
        Dim n As Long = CLng(_clock.Elapsed.TotalSeconds * _desc.Format.AverageBytesPerSecond)
        Return (CInt(Math.Min(n, _desc.BufferBytes)) \ align) * align
    End Function

    Public ReadOnly Property Capturing() As Boolean
        Get
            Return Not _stopped AndAlso Captured() < _desc.BufferBytes
        End Get
    End Property

    Public Sub GetCurrentPosition(ByRef capturePosition As Integer, ByRef readPosition As Integer)
        capturePosition = Captured()
        readPosition = capturePosition
    End Sub

    Public Function Read(ByVal offset As Integer, ByVal returnedDataType As Type, ByVal flag As LockFlag, ByVal ranks() As Integer) As Array
        Dim result As Array = Array.CreateInstance(returnedDataType, ranks(0))
        Dim count As Integer = Math.Min(Buffer.ByteLength(result), Captured() - offset)
        count = Math.Min(count, _source.Length - offset)
        If count > 0 Then Buffer.BlockCopy(_source, offset, result, 0, count)
        Return result
    End Function

    Public Sub Dispose()
        _source = Nothing
    End Sub
End Class
