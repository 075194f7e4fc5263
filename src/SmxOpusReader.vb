Imports GaldeLio.Smx5.MediaFoundation

''' <summary>
''' Decodes an Opus file through libopusfile, always as 48000 Hz 16-bit stereo, and hands its audio
''' out as Media Foundation samples of about 100 ms.
''' </summary>
Friend Class SmxOpusReader
	Implements IDisposable

	Private Const SampleRate As Integer = 48000
	Private Const FramesPerSample As Integer = SampleRate \ 10

	Private Declare Function op_open_file Lib "opusfile" (path As String, ByRef [error] As Integer) As IntPtr
	Private Declare Function op_pcm_total Lib "opusfile" (handle As IntPtr, link As Integer) As Long
	Private Declare Function op_read_stereo Lib "opusfile" (handle As IntPtr, <Out> pcm As Short(), bufSize As Integer) As Integer
	Private Declare Function op_pcm_seek Lib "opusfile" (handle As IntPtr, pcmOffset As Long) As Integer
	Private Declare Sub op_free Lib "opusfile" (handle As IntPtr)

	Private _handle As IntPtr
	Private ReadOnly _lock As New Object
	Private _frame As Long
	Private _totalFrames As Long
	Private _WaveFormat As WAVEFORMATEX

	Public ReadOnly Property WaveFormat As WAVEFORMATEX
		Get
			Return _WaveFormat
		End Get
	End Property

	Public ReadOnly Property Duration As TimeSpan
		Get
			Return TimeSpan.FromTicks(_totalFrames * TimeSpan.TicksPerSecond \ SampleRate)
		End Get
	End Property

	Private Sub New(handle As IntPtr)
		_handle = handle
		_totalFrames = op_pcm_total(handle, -1)
		_WaveFormat.wFormatTag = 1
		_WaveFormat.nChannels = 2
		_WaveFormat.nSamplesPerSec = SampleRate
		_WaveFormat.wBitsPerSample = 16
		_WaveFormat.nBlockAlign = 4
		_WaveFormat.nAvgBytesPerSec = SampleRate * 4
	End Sub

	''' <summary>
	''' Opens the file on a worker; fails with the opusfile error code, or TimeoutException.
	''' </summary>
	Public Shared Async Function CreateFromUrlAsync(url As String, timeout As TimeSpan) As Task(Of SmxOpusReader)
		Dim open As Task(Of SmxOpusReader) = Task.Run(
			Function()
				Dim [error] As Integer
				Dim handle As IntPtr = op_open_file(url, [error])
				If handle = IntPtr.Zero Then
					Throw New InvalidOperationException($"'{url}' could not be opened as Opus (error {[error]}).")
				End If
				Return New SmxOpusReader(handle)
			End Function)
		If Await Task.WhenAny(open, Task.Delay(timeout)) IsNot open Then
			Throw New TimeoutException($"A timeout occurred ({timeout}) while attempting to open the Media '{url}'")
		End If
		Return Await open
	End Function

	''' <summary>
	''' The next decoded audio with its timestamp and duration, or the end-of-stream flag.
	''' </summary>
	Public Function GetSample() As SmxSampleInfo
		SyncLock _lock
			Dim timestamp As TimeSpan = TimeSpan.FromTicks(_frame * TimeSpan.TicksPerSecond \ SampleRate)
			Dim pcm(FramesPerSample * 2 - 1) As Short
			Dim frames As Integer = 0
			While frames < FramesPerSample
				Dim part(2 * (FramesPerSample - frames) - 1) As Short
				Dim n As Integer = op_read_stereo(_handle, part, part.Length)
				If n <= 0 Then Exit While
				Array.Copy(part, 0, pcm, frames * 2, n * 2)
				frames += n
			End While
			If frames = 0 Then
				Return New SmxSampleInfo(0, MF_SOURCE_READER_FLAG.MF_SOURCE_READERF_ENDOFSTREAM, Nothing, timestamp, TimeSpan.Zero)
			End If
			_frame += frames

			Dim sample As IMFSample = Nothing
			Dim buffer As IMFMediaBuffer = Nothing
			Dim data As IntPtr
			NativeMethods.MFCreateSample(sample)
			NativeMethods.MFCreateMemoryBuffer(frames * 4, buffer)
			buffer.Lock(data, Nothing, Nothing)
			Marshal.Copy(pcm, 0, data, frames * 2)
			buffer.Unlock()
			buffer.SetCurrentLength(frames * 4)
			sample.AddBuffer(buffer)
			Dim duration As TimeSpan = TimeSpan.FromTicks(frames * TimeSpan.TicksPerSecond \ SampleRate)
			sample.SetSampleTime(timestamp.Ticks)
			sample.SetSampleDuration(duration.Ticks)
			Return New SmxSampleInfo(0, 0, sample, timestamp, duration)
		End SyncLock
	End Function

	Public Sub Seek(position As TimeSpan)
		SyncLock _lock
			Dim frame As Long = Math.Max(0, Math.Min((position.Ticks * SampleRate + TimeSpan.TicksPerSecond \ 2) \ TimeSpan.TicksPerSecond, _totalFrames))
			If op_pcm_seek(_handle, frame) = 0 Then
				_frame = frame
			End If
		End SyncLock
	End Sub

	Public Sub Dispose() Implements IDisposable.Dispose
		SyncLock _lock
			If _handle <> IntPtr.Zero Then
				op_free(_handle)
				_handle = IntPtr.Zero
			End If
		End SyncLock
	End Sub
End Class
