Imports Microsoft.DirectX.DirectSound
Public Class Signal
	Inherits WaveShort

#Region "Constructors"
	'Allocate memory for empty signal
	Public Sub New()
		' Empty signal with base storage for 100 samples at rate 10000, using the same third base
		' argument of 1 as every other constructor here.
		MyBase.New(100, 10000, 1)
	End Sub

	'Allocate memory for empty signal
	Public Sub New(ByVal length As Integer, ByVal rate As Double)
		MyBase.New(length, rate, 1)
	End Sub

	' Read signal from .WAV file
	Public Sub New(ByVal fname As String)
		' Starts from an empty base and lets LoadWaveFile replace buffer, size, period and lower
		' bound. Its Boolean result is discarded, and every failure path returns before touching a
		' field, so a missing or invalid file leaves the empty signal in place.
		MyBase.New(0, 1, 1)
		LoadWaveFile(fname)
	End Sub

	'Read signal from .WAV file
	Public Sub New(ByVal fname As String, ByVal stime As Double, ByVal duration As Double)
		' Same as above but keeps only duration seconds starting at stime seconds; windows outside
		' the data are clipped by the loader.
		MyBase.New(0, 1, 1)
		LoadWaveFile(fname, stime, duration)
	End Sub

#End Region

#Region "Array-like operations"

	' Return a part of the array.
	Public Function Cut(ByVal first As Integer, ByVal len As Integer) As Signal
		' Converts the caller's index to a zero-based offset, falls back to offset 0 when it is
		' out of range, and clips len to the data left. With lower bound 1 and 10 samples, Cut(8,
		' 5) gives offset 7 and len 3, so _buf(7) to _buf(9) are copied.
		first -= _lobound
		If first < 0 Or first >= _siz Then first = 0
		If len < 0 Then len = 0
		If (first + len) > _siz Then len = _siz - first
		Dim sig As Signal = New Signal(len, Rate)
		Array.Copy(_buf, first, sig._buf, 0, len)
		Return sig
	End Function

	' Endless-concatenation
	Public Overloads Shared Operator &(ByVal wv1 As Signal, ByVal wv2 As Signal) As Signal
		' The result takes wv1's rate and wv2's rate is not checked, so joining signals of
		' different rates just appends raw samples. Only the first Count elements of each buffer
		' are copied.
		Dim sig As Signal = New Signal(wv1.Count + wv2.Count, wv1.Rate)
		Array.Copy(wv1._buf, 0, sig._buf, 0, wv1.Count)
		Array.Copy(wv2._buf, 0, sig._buf, wv1.Count, wv2.Count)
		Return sig
	End Operator
#End Region

#Region "Play/Rec"
	' Replay signal
	Public Sub Replay()
		Dim hWnd As IntPtr
		hWnd = System.Diagnostics.Process.GetCurrentProcess.MainWindowHandle

		' A process without a main window gets handle 0, so the desktop window is used instead
		' because SetCooperativeLevel needs a window handle.
		If hWnd = 0 Then
			hWnd = CType(GetDesktopWindow, IntPtr)
		End If

		Dim dsDevice As Device = New Device()
		' A new device is created on each call and disposed only after playback has had time to
		' finish.
		dsDevice.SetCooperativeLevel(hWnd, CooperativeLevel.Priority)

		Dim desc As BufferDescription
		Dim formatType As WaveFormat
		' 16-bit mono PCM: BlockAlign is 1 channel × 2 bytes, and the byte rate is 2 × Rate, e.g.
		' 16000 bytes per second at Rate 8000.
		formatType.FormatTag = WaveFormatTag.Pcm
		formatType.Channels = 1
		formatType.SamplesPerSecond = Rate
		formatType.BitsPerSample = 16
		formatType.BlockAlign = 2
		formatType.AverageBytesPerSecond = 2 * CInt(Rate)
		desc = New BufferDescription(formatType)
		' The buffer holds the whole signal at once, 2 bytes per sample, so no refill during
		' playback is needed.
		desc.BufferBytes = 2 * Count
		' GlobalFocus keeps the sound audible while another application has focus.
		desc.Flags = BufferDescriptionFlags.StickyFocus Or BufferDescriptionFlags.GlobalFocus
		desc.DeferLocation = True

		Dim playbuff As SecondaryBuffer
		playbuff = New SecondaryBuffer(desc, dsDevice)

		' _buf can be longer than Count because of spare capacity, so an exact-length copy is
		' written to fill the buffer with only the signal.
		Dim tmpbuf(0 To Count - 1) As Short

		Array.Copy(_buf, tmpbuf, Count)
		playbuff.Write(0, tmpbuf, LockFlag.EntireBuffer)
		playbuff.Play(0, BufferPlayFlags.Default)
		' Play returns immediately, so the thread blocks for the signal's length in milliseconds
		' before disposing. For example, 20000 samples at Rate 10000 sleep 2000 ms; disposing
		' sooner would cut playback short.
		Sleep(1000 * Count / Rate)
		playbuff.Dispose()
		dsDevice.Dispose()
	End Sub

	' Start record "maxsample" integer values with Rate-Frequency
	Dim RecordInit As Boolean = False
	''' <summary>
	''' Recording state shared by RecordStart, Recording, RecordWait, RecordAbort and RecordDone.
	''' RecordInit says whether RecordBuff and Recorder currently hold live objects.
	''' GetCurrentPosition fills CapturePos and RecordPos, and RecordDone treats RecordPos as the
	''' byte count of captured data.
	''' </summary>
	Dim RecordBuff As CaptureBuffer
	Dim Recorder As Capture
	Dim RecordPos, CapturePos As Integer
	''' <summary>
	''' Must run before the other Record methods; calling it again disposes the previous capture
	''' objects first. It opens the default capture device with the same 16-bit mono format as
	''' Replay and a buffer of 2 × maxsample bytes, e.g. 16000 bytes for maxsample 8000.
	''' </summary>
	Public Sub RecordStart(ByVal maxsample As Integer)
		If RecordInit Then
			RecordBuff.Dispose()
			Recorder.Dispose()
		End If
		Dim desc As CaptureBufferDescription = New CaptureBufferDescription
		Recorder = New Capture
		Dim wf As WaveFormat
		wf.FormatTag = WaveFormatTag.Pcm
		wf.Channels = 1
		wf.SamplesPerSecond = Rate
		wf.BitsPerSample = 16
		wf.BlockAlign = 2
		wf.AverageBytesPerSecond = 2 * CInt(Rate)
		desc.Format = wf
		desc.BufferBytes = 2 * maxsample
		RecordBuff = New CaptureBuffer(desc, recorder)
		' A non-looping start makes capture stop by itself when the buffer fills, which is what
		' eventually makes Recording return False.
		RecordBuff.Start(False)
		RecordBuff.GetCurrentPosition(CapturePos, RecordPos)
		RecordInit = True
	End Sub

	' Check that record process continues
	Public Function Recording() As Boolean
		' Keeps the calls below from touching RecordBuff before RecordStart or after RecordDone
		' has disposed it.
		If Not RecordInit Then Return False
		Return RecordBuff.Capturing
	End Function

	''' <summary>
	''' One polling step that refreshes the positions and sleeps 100 ms; callers loop on Recording
	''' and RecordWait until capture ends.
	''' </summary>
	Public Sub RecordWait()
		If Not Recording() Then Return
		RecordBuff.GetCurrentPosition(CapturePos, RecordPos)
		Sleep(100)
	End Sub

	''' <summary>
	''' Stops capture early but keeps the buffer, so RecordDone is still needed to copy the samples
	''' and release the device. The positions are taken before Stop so they reflect the data
	''' captured so far.
	''' </summary>
	Public Sub RecordAbort()
		If Not Recording() Then Return
		RecordBuff.GetCurrentPosition(CapturePos, RecordPos)
		RecordBuff.Stop()
	End Sub

	' Stop recording and copy obtained data to the object.
	Public Sub RecordDone()
		If Not RecordInit Then Return
		' The position is read before any Stop, so RecordPos marks how many bytes are copied
		' below.
		RecordBuff.GetCurrentPosition(CapturePos, RecordPos)
		If Recording() Then
			'If we have read all available valid data from the capture buffer and 
			'there is no Timer Interrupt active to put additional data into the buffers, 
			'the only way to read more is to Stop the capture and then do another Start.
			RecordBuff.Stop()
			' Polls until the buffer no longer reports capturing, so the read below sees a settled
			' buffer.
			While Recording()
				Sleep(100)
			End While
		End If
		' Bytes to 16-bit samples, so RecordPos 32000 gives 16000 samples. _siz equals _alloc
		' here, and the array keeps one spare slot at index _alloc.
		_alloc = CType(RecordPos / 2, Integer)
		ReDim _buf(0 To _alloc)
		_siz = _alloc

		' Reads _alloc shorts from offset 0 of the capture buffer; data past RecordPos is not
		' copied.
		Array.Copy(RecordBuff.Read(0, GetType(Short), LockFlag.None, New Integer() {_alloc}), _buf, _alloc)
		RecordBuff.Dispose()
		Recorder.Dispose()
		' Cleared last so Recording returns False and the next RecordStart does not dispose these
		' objects again.
		RecordInit = False
	End Sub


#End Region

#Region "Conversion"
	' Convert Signal to Waveform
	Public Function Float() As Waveform
		' The period is turned back into a rate, and zero-based buffer element i - 1 goes to
		' Waveform index i, so indices 1 to _siz are filled.
		Dim wf As Waveform = New Waveform(_siz, 1 / _tau)
		For i As Integer = 1 To _siz
			wf(i) = _buf(i - 1)
		Next
		Return wf
	End Function
#End Region

#Region "Wave Files"
	''' <summary>
	''' Layout of the winmm chunk descriptor passed ByRef to mmioDescend, mmioAscend and
	''' mmioCreateChunk, so the field order must stay as it is.
	''' </summary>
	Private Structure MMCKINFO
		Public ckid As Integer
		Public ckSize As Integer
		Public fccType As Integer
		Public dwDataOffset As Integer
		Public dwFlags As Integer
	End Structure
	''' <summary>
	''' PCM format header whose first seven fields take 18 bytes (2+2+4+4+2+2+2), the size both
	''' loaders copy and SaveWaveFile writes.
	''' </summary>
	Private Structure WAVEFORMATEX
		Public wFormatTag As Short
		Public nChannels As Short
		Public nSamplesPerSec As Integer
		Public nAvgBytesPerSec As Integer
		Public nBlockAlign As Short
		Public wBitsPerSample As Short
		Public cbSize As Short
	End Structure

	Const MMIO_CREATE As Integer = &H1000
	Const MMIO_READ As Integer = &H0
	Const MMIO_WRITE As Integer = &H1

	Const MMIO_FINDCHUNK As Integer = &H10
	Const MMIO_FINDRIFF As Integer = &H20
	''' <summary>
	''' Shares its value with MMIO_FINDRIFF, but one goes only to mmioDescend and the other only to
	''' mmioCreateChunk.
	''' </summary>
	Const MMIO_CREATERIFF As Integer = &H20

	Const WAVE_FORMAT_PCM As Integer = &H1

	Const MMSYSERR_NOERROR As Integer = &H0

	Const SEEK_CUR As Integer = 1

	' from Winuser.h
	Friend Declare Function GetDesktopWindow Lib "user32.dll" () As Integer
	Friend Declare Function GetForegroundWindow Lib "user32.dll" () As Integer
	' from Wincon.h
	Friend Declare Function GetConsoleWindow Lib "kernel32.dll" () As Integer

	' from Winbase.h
	Private Declare Sub Sleep Lib "kernel32" (ByVal dwMilliseconds As Integer)

	Private Declare Function mmioClose Lib "winmm.dll" (ByVal hmmio As IntPtr, ByVal uFlags As Integer) As Integer
	Private Declare Function mmioDescend Lib "winmm.dll" Alias "mmioDescend" (ByVal hmmio As IntPtr, ByRef lpck As MMCKINFO, ByRef lpckParent As MMCKINFO, ByVal uFlags As Integer) As Integer
	''' <summary>
	''' Second declaration of mmioDescend with an Integer parent, so 0 can be passed when searching
	''' for the top-level RIFF chunk, which has no parent.
	''' </summary>
	Private Declare Function mmioDescendParent Lib "winmm.dll" Alias "mmioDescend" (ByVal hmmio As IntPtr, ByRef lpck As MMCKINFO, ByVal lpckParent As Integer, ByVal uFlags As Integer) As Integer
	Private Declare Function mmioCreateChunk Lib "winmm.dll" (ByVal hmmio As IntPtr, ByRef lpck As MMCKINFO, ByVal uFlags As Integer) As Integer
	''' <summary>
	''' ANSI entry point that returns a zero handle on failure, which each caller checks.
	''' </summary>
	Private Declare Function mmioOpen Lib "winmm.dll" Alias "mmioOpenA" (ByVal szFileName As String, ByVal JunkRef As Integer, ByVal dwOpenFlags As Integer) As IntPtr
	Private Declare Function mmioRead Lib "winmm.dll" (ByVal hmmio As IntPtr, ByVal pch As IntPtr, ByVal cch As Integer) As Integer
	Private Declare Function mmioWrite Lib "winmm.dll" (ByVal hmmio As IntPtr, ByVal pch As IntPtr, ByVal cch As Integer) As Integer
	Private Declare Function mmioSeek Lib "winmm.dll" (ByVal hmmio As IntPtr, ByVal lOffset As Integer, ByVal iOrigin As Integer) As Integer
	Private Declare Function mmioStringToFOURCC Lib "winmm.dll" Alias "mmioStringToFOURCCA" (ByVal sz As String, ByVal uFlags As Integer) As Integer
	Private Declare Function mmioAscend Lib "winmm.dll" (ByVal hmmio As IntPtr, ByRef lpck As MMCKINFO, ByVal uFlags As Integer) As Integer

	''' <summary>
	''' RtlMoveMemory declared to copy raw fmt bytes straight into a WAVEFORMATEX.
	''' </summary>
	Private Declare Sub CopyWaveFormatFromBytes Lib "kernel32" Alias "RtlMoveMemory" (ByRef dest As WAVEFORMATEX, ByVal source() As Byte, ByVal cb As Integer)

	' Load signal
	Public Function LoadWaveFile(ByVal sSoundFile As String) As Boolean
		Dim dwSizeInBytes As Integer
		Dim dwNumSamples As Integer
		Dim dwNumChannels As Integer
		Dim dwDataNeeded As Integer
		Dim lpFormat As WAVEFORMATEX
		Dim sInfoChunk(0 To 49) As Byte

		Dim sound As IntPtr = IntPtr.Zero
		Dim gchPinned As System.Runtime.InteropServices.GCHandle

		'// open the wave file
		sound = mmioOpen(sSoundFile, 0, MMIO_READ)
		If sound.ToInt64 = 0 Then Return False

		Dim i, j As Integer

		Dim ckData As New MMCKINFO
		Dim ck As New MMCKINFO
		Dim ckRIFF As New MMCKINFO

		'// descend into the RIFF/WAVE chunk
		ckRIFF.fccType = mmioStringToFOURCC("WAVE", 0)
		' A nonzero result is an error code, which If treats as True.
		Dim iRetVal As Integer = mmioDescendParent(sound, ckRIFF, 0, MMIO_FINDRIFF)

		'// make sure we got the right kind of file
		If iRetVal Then
			mmioClose(sound, 0)
			Return False
		End If

		'// descend into the fmt chunk
		ck.ckid = mmioStringToFOURCC("fmt ", 0)
		iRetVal = mmioDescend(sound, ck, ckRIFF, MMIO_FINDCHUNK)

		'// make sure we got the right kind of chunk
		If iRetVal Then
			mmioClose(sound, 0)
			Return False
		End If

		'// read the fmt chunk
		Dim fmtReadSize As Integer = ck.ckSize
		' Clamps the read to the 50-byte scratch buffer so a long fmt chunk cannot overrun it.
		If fmtReadSize < 0 Or fmtReadSize > sInfoChunk.Length Then fmtReadSize = sInfoChunk.Length
		gchPinned = System.Runtime.InteropServices.GCHandle.Alloc(sInfoChunk, System.Runtime.InteropServices.GCHandleType.Pinned)

		dwSizeInBytes = mmioRead(sound, gchPinned.AddrOfPinnedObject(), fmtReadSize)
		gchPinned.Free()

		' Only the first 18 bytes are used, the fixed PCM part of the header.
		CopyWaveFormatFromBytes(lpFormat, sInfoChunk, 18)

		' Ascending leaves the fmt chunk so the data search continues after it; the result is not
		' checked.
		iRetVal = mmioAscend(sound, ck, 0)

		'// descend into the data chunk
		ckData.ckid = mmioStringToFOURCC("data", 0)
		iRetVal = mmioDescend(sound, ckData, ckRIFF, MMIO_FINDCHUNK)

		' make sure we got the right kind of chunk
		If iRetVal Then
			mmioClose(sound, 0)
			Return False
		End If
		dwSizeInBytes = ckData.ckSize

		Dim bytesperchannel As Integer

		' Samples of 8 bits or fewer take one byte, and every wider format is read as two bytes.
		If lpFormat.wBitsPerSample <= 8 Then
			bytesperchannel = 1
		Else
			bytesperchannel = 2
		End If

		' Any channel count other than 2 is treated as mono.
		If lpFormat.nChannels = 2 Then
			dwNumChannels = 2
		Else
			dwNumChannels = 1
		End If
		' Bytes to frames, e.g. 8000 data bytes of 16-bit stereo give 8000 \ 4 = 2000 samples.
		dwNumSamples = dwSizeInBytes \ (bytesperchannel * dwNumChannels)

		_alloc = dwNumSamples
		' The array gets one spare slot past _alloc, and lower bound 1 makes the first sample
		' index 1.
		ReDim _buf(0 To _alloc)
		_siz = dwNumSamples
		_tau = 1 / lpFormat.nSamplesPerSec
		_lobound = 1

		'// only read a maximum of 4096 bytes at a time
		Dim subc(0 To 4096) As Byte
		Dim subs(0 To 2048) As Short

		i = 0
		While i < dwNumSamples
			'// get the amount to read in this iteration
			dwDataNeeded = (dwNumSamples - i) * dwNumChannels * bytesperchannel
			If dwDataNeeded > 4096 Then dwDataNeeded = 4096

			If bytesperchannel = 1 Then
				gchPinned = System.Runtime.InteropServices.GCHandle.Alloc(subc, System.Runtime.InteropServices.GCHandleType.Pinned)
				' mmioRead returns the bytes actually delivered. Zero or an error ends the loop
				' and leaves the unread samples at zero.
				dwDataNeeded = mmioRead(sound, gchPinned.AddrOfPinnedObject(), dwDataNeeded)
				gchPinned.Free()
				If dwDataNeeded <= 0 Then Exit While
				If dwNumChannels = 1 Then
					For j = 0 To dwDataNeeded - 1
						' 8-bit WAV samples are unsigned around 128, so 0 maps to -32768, 128 to 0
						' and 255 to 32512.
						_buf(i) = (subc(j) - 128) * 256
						i = i + 1
					Next j
				Else
					For j = 0 To dwDataNeeded \ 2 - 1
						' A stereo 8-bit frame is two bytes, so each even byte is the first
						' channel.
						_buf(i) = (subc(2 * j) - 128) * 256
						i = i + 1
					Next j
				End If
			Else
				gchPinned = System.Runtime.InteropServices.GCHandle.Alloc(subs, System.Runtime.InteropServices.GCHandleType.Pinned)
				dwDataNeeded = mmioRead(sound, gchPinned.AddrOfPinnedObject(), dwDataNeeded)
				gchPinned.Free()
				If dwDataNeeded <= 0 Then Exit While
				If dwNumChannels = 1 Then
					For j = 0 To dwDataNeeded \ 2 - 1
						_buf(i) = subs(j)
						i = i + 1
					Next j
				Else
					' A stereo 16-bit frame is 4 bytes, and subs(2 * j) is the first channel of
					' frame j.
					For j = 0 To dwDataNeeded \ 4 - 1
						_buf(i) = subs(2 * j)
						i = i + 1
					Next j
				End If
			End If
		End While

		mmioClose(sound, 0)
		Return True
	End Function

	' Load signal
	Public Function LoadWaveFile(ByVal sSoundFile As String, ByVal stime As Double, ByVal duration As Double) As Boolean
		Dim dwSizeInBytes As Integer
		Dim dwNumSamples As Integer
		Dim dwNumChannels As Integer
		Dim dwDataNeeded As Integer
		Dim lpFormat As WAVEFORMATEX
		Dim sInfoChunk(0 To 49) As Byte

		Dim sound As IntPtr = IntPtr.Zero
		Dim gchPinned As System.Runtime.InteropServices.GCHandle
		Dim dwStartPosInBytes As Integer

		'// open the wave file
		sound = mmioOpen(sSoundFile, 0, MMIO_READ)
		If sound.ToInt64 = 0 Then Return False

		Dim i, j As Integer

		Dim ckData As New MMCKINFO
		Dim ck As New MMCKINFO
		Dim ckRIFF As New MMCKINFO

		'// descend into the RIFF/WAVE chunk
		ckRIFF.fccType = mmioStringToFOURCC("WAVE", 0)
		Dim iRetVal As Integer = mmioDescendParent(sound, ckRIFF, 0, MMIO_FINDRIFF)

		'// make sure we got the right kind of file
		If iRetVal Then
			mmioClose(sound, 0)
			Return False
		End If

		'// descend into the fmt chunk
		ck.ckid = mmioStringToFOURCC("fmt ", 0)
		iRetVal = mmioDescend(sound, ck, ckRIFF, MMIO_FINDCHUNK)

		'// make sure we got the right kind of chunk
		If iRetVal Then
			mmioClose(sound, 0)
			Return False
		End If

		'// read the fmt chunk
		Dim fmtReadSize As Integer = ck.ckSize
		If fmtReadSize < 0 Or fmtReadSize > sInfoChunk.Length Then fmtReadSize = sInfoChunk.Length
		gchPinned = System.Runtime.InteropServices.GCHandle.Alloc(sInfoChunk, System.Runtime.InteropServices.GCHandleType.Pinned)

		dwSizeInBytes = mmioRead(sound, gchPinned.AddrOfPinnedObject(), fmtReadSize)
		gchPinned.Free()

		CopyWaveFormatFromBytes(lpFormat, sInfoChunk, 18)

		iRetVal = mmioAscend(sound, ck, 0)

		'// descend into the data chunk
		ckData.ckid = mmioStringToFOURCC("data", 0)
		iRetVal = mmioDescend(sound, ckData, ckRIFF, MMIO_FINDCHUNK)

		' make sure we got the right kind of chunk
		If iRetVal Then
			mmioClose(sound, 0)
			Return False
		End If
		dwSizeInBytes = ckData.ckSize

		Dim bytesperchannel As Integer

		If lpFormat.wBitsPerSample <= 8 Then
			bytesperchannel = 1
		Else
			bytesperchannel = 2
		End If

		If lpFormat.nChannels = 2 Then
			dwNumChannels = 2
		Else
			dwNumChannels = 1
		End If
		' Seconds to frames; the start becomes a byte offset rounded to whole frames, e.g. stime
		' 0.5 at 44100 Hz 16-bit stereo gives 22050 × 4 = 88200 bytes.
		dwNumSamples = CType(duration * lpFormat.nSamplesPerSec, Integer)
		dwStartPosInBytes = CType(stime * lpFormat.nSamplesPerSec, Integer) * dwNumChannels * bytesperchannel
		' A start past the data yields an empty signal.
		If dwStartPosInBytes > dwSizeInBytes Then
			dwStartPosInBytes = 0
			dwNumSamples = 0
		End If
		' Clips the window to the data left. With 100000 data bytes, start 88200 and a one-second
		' window of 176400 bytes, the result is (100000 - 88200) / 4 = 2950 samples.
		If dwStartPosInBytes + dwNumSamples * dwNumChannels * bytesperchannel > dwSizeInBytes Then
			dwNumSamples = CType((dwSizeInBytes - dwStartPosInBytes) / (dwNumChannels * bytesperchannel), Integer)
		End If
		' After mmioDescend the file sits at the start of the data chunk, so a relative seek lands
		' on the requested frame.
		mmioSeek(sound, dwStartPosInBytes, SEEK_CUR)
		_alloc = dwNumSamples
		ReDim _buf(0 To _alloc)
		_siz = dwNumSamples
		_tau = 1 / lpFormat.nSamplesPerSec
		_lobound = 1

		'// only read a maximum of 4096 bytes at a time
		Dim subc(0 To 4096) As Byte
		Dim subs(0 To 2048) As Short

		i = 0
		While i < dwNumSamples
			'// get the amount to read in this iteration
			dwDataNeeded = (dwNumSamples - i) * dwNumChannels * bytesperchannel
			If dwDataNeeded > 4096 Then dwDataNeeded = 4096

			If bytesperchannel = 1 Then
				gchPinned = System.Runtime.InteropServices.GCHandle.Alloc(subc, System.Runtime.InteropServices.GCHandleType.Pinned)
				dwDataNeeded = mmioRead(sound, gchPinned.AddrOfPinnedObject(), dwDataNeeded)
				gchPinned.Free()
				If dwDataNeeded <= 0 Then Exit While
				If dwNumChannels = 1 Then
					For j = 0 To dwDataNeeded - 1
						_buf(i) = (subc(j) - 128) * 256
						i = i + 1
					Next j
				Else
					For j = 0 To dwDataNeeded \ 2 - 1
						_buf(i) = (subc(2 * j) - 128) * 256
						i = i + 1
					Next j
				End If
			Else
				gchPinned = System.Runtime.InteropServices.GCHandle.Alloc(subs, System.Runtime.InteropServices.GCHandleType.Pinned)
				dwDataNeeded = mmioRead(sound, gchPinned.AddrOfPinnedObject(), dwDataNeeded)
				gchPinned.Free()
				If dwDataNeeded <= 0 Then Exit While
				If dwNumChannels = 1 Then
					For j = 0 To dwDataNeeded \ 2 - 1
						_buf(i) = subs(j)
						i = i + 1
					Next j
				Else
					For j = 0 To dwDataNeeded \ 4 - 1
						_buf(i) = subs(2 * j)
						i = i + 1
					Next j
				End If
			End If
		End While

		mmioClose(sound, 0)
		Return True
	End Function

	' Save data in .WAV file
	Public Function SaveWaveFile(ByVal sSoundFile As String) As Boolean
		Dim sound As IntPtr = IntPtr.Zero
		Dim gchPinned As System.Runtime.InteropServices.GCHandle
		Dim wfm As WAVEFORMATEX
		Dim chunk As MMCKINFO
		Dim ckFmt As MMCKINFO
		Dim ckRIFF As MMCKINFO

		' open the wave file
		sound = mmioOpen(sSoundFile, 0, MMIO_CREATE Or MMIO_WRITE)
		If sound.ToInt64 = 0 Then Return False

		' create riff chunk
		ckRIFF.fccType = mmioStringToFOURCC("WAVE", 0)
		ckRIFF.ckSize = 0
		' Size 0 is provisional; the mmioAscend at the end writes the actual RIFF length.
		mmioCreateChunk(sound, ckRIFF, MMIO_CREATERIFF)

		' create fmt chunk
		ckFmt.ckid = mmioStringToFOURCC("fmt ", 0)
		ckFmt.ckSize = &H12
		mmioCreateChunk(sound, ckFmt, 0)

		wfm.wFormatTag = WAVE_FORMAT_PCM
		wfm.nChannels = 1
		wfm.nSamplesPerSec = Rate
		wfm.wBitsPerSample = 16
		wfm.nBlockAlign = 2
		' 2 bytes per frame × rate, e.g. 8000 Hz gives 16000.
		wfm.nAvgBytesPerSec = wfm.nBlockAlign * wfm.nSamplesPerSec
		wfm.cbSize = 0

		Dim gchPinned2 As System.Runtime.InteropServices.GCHandle
		' Alloc boxes wfm, so the pinned copy holds the fields set above, and later changes to wfm
		' would not be written.
		gchPinned2 = System.Runtime.InteropServices.GCHandle.Alloc(wfm, System.Runtime.InteropServices.GCHandleType.Pinned)

		' 18 bytes, matching ckFmt.ckSize and the fixed PCM part of WAVEFORMATEX.
		mmioWrite(sound, gchPinned2.AddrOfPinnedObject(), &H12)
		gchPinned2.Free()

		mmioAscend(sound, ckFmt, 0)

		' create the data chunk
		chunk.ckid = mmioStringToFOURCC("data", 0)
		' Two bytes for each of the _siz samples, so only these leading elements of _buf are
		' written.
		chunk.ckSize = 2 * _siz
		mmioCreateChunk(sound, chunk, 0)

		gchPinned = System.Runtime.InteropServices.GCHandle.Alloc(_buf, System.Runtime.InteropServices.GCHandleType.Pinned)
		' A short write closes the file and returns False, skipping the ascends below.
		If mmioWrite(sound, gchPinned.AddrOfPinnedObject(), 2 * _siz) <> 2 * _siz Then
			gchPinned.Free()
			mmioClose(sound, 0)
			Return False
		End If
		gchPinned.Free()

		' The inner data chunk is closed before the RIFF chunk, so each size is patched in nesting
		' order.
		mmioAscend(sound, chunk, 0)
		mmioAscend(sound, ckRIFF, 0)

		mmioClose(sound, 0)

		Return True
	End Function
#End Region
End Class
