' STAND-IN for Windows Media Foundation (mfplat, mfreadwrite) and propsys, which do not exist here.
' Plain managed classes behind the library's own interop interfaces: a source resolver that opens
' RIFF WAV files (16-bit PCM, mono or stereo) from a path or an http:// URL, a line-in capture
' source, a source reader that converts to the PCM type asked for, media types, samples, buffers,
' a property store and a metadata provider for the WAV's LIST/INFO tags.
Imports System.IO
Imports System.Net
Imports System.Threading
Imports GaldeLio.Smx5.COM
Imports GaldeLio.Smx5.MediaFoundation

Friend Module StandInErrors
	Public Const ERROR_FILE_NOT_FOUND As Integer = &H80070002
	Public Const E_NOINTERFACE As Integer = &H80004002
	Public Const E_INVALIDARG As Integer = &H80070057
	Public Const E_NOTFOUND As Integer = &H80070490
	Public Const MF_E_INVALIDREQUEST As Integer = &HC00D36B2
	Public Const MF_E_UNSUPPORTED_SERVICE As Integer = &HC00D36BA
	Public Const MF_E_UNSUPPORTED_BYTESTREAM_TYPE As Integer = &HC00D36C4
	Public Const MF_E_ATTRIBUTENOTFOUND As Integer = &HC00D36E6
	Public Const MF_E_INVALIDMEDIATYPE As Integer = &HC00D36B4
	Public Const MF_E_SHUTDOWN As Integer = &HC00D3E85
	Public Const VT_LPWSTR As UShort = 31
	Public Const VT_UI4 As UShort = 19
	Public Const VT_UI8 As UShort = 21
	Public Const VT_VECTOR As UShort = &H1000

	Public Function Fail(hr As Integer, message As String) As COMException
		Return New COMException(message, hr)
	End Function
End Module

''' <summary>
''' Attributes and media types: a keyed store; a missing key fails as Media Foundation does.
''' </summary>
Friend Class StandInAttributes
	Implements IMFMediaType

	Private ReadOnly _values As New Dictionary(Of Guid, Object)

	Public Function TryGet(key As Guid, ByRef value As Object) As Boolean
		SyncLock _values
			Return _values.TryGetValue(key, value)
		End SyncLock
	End Function

	Private Function GetValue(key As Guid) As Object
		Dim value As Object = Nothing
		If Not TryGet(key, value) Then
			Throw Fail(MF_E_ATTRIBUTENOTFOUND, "The requested attribute was not found.")
		End If
		Return value
	End Function

	Private Sub SetValue(key As Guid, value As Object)
		SyncLock _values
			_values(key) = value
		End SyncLock
	End Sub

	Public Sub GetUINT32(ByRef guidKey As Guid, ByRef punValue As UInteger) Implements IMFAttributes.GetUINT32
		punValue = CUInt(GetValue(guidKey))
	End Sub

	Public Sub GetGUID(ByRef guidKey As Guid, ByRef pguidValue As Guid) Implements IMFAttributes.GetGUID
		pguidValue = CType(GetValue(guidKey), Guid)
	End Sub

	Public Sub SetUINT32(ByRef guidKey As Guid, unValue As UInteger) Implements IMFAttributes.SetUINT32
		SetValue(guidKey, unValue)
	End Sub

	Public Sub SetGUID(ByRef guidKey As Guid, ByRef guidValue As Guid) Implements IMFAttributes.SetGUID
		SetValue(guidKey, guidValue)
	End Sub

	Public Sub SetString(ByRef guidKey As Guid, wszValue As String) Implements IMFAttributes.SetString
		SetValue(guidKey, wszValue)
	End Sub
End Class

''' <summary>
''' A memory buffer in unmanaged memory, freed when the buffer is collected.
''' </summary>
Friend Class StandInMediaBuffer
	Implements IMFMediaBuffer

	Private ReadOnly _data As IntPtr
	Private ReadOnly _maxLength As Integer
	Private _length As Integer

	Public Sub New(maxLength As Integer)
		_maxLength = maxLength
		_data = Marshal.AllocHGlobal(Math.Max(1, maxLength))
	End Sub

	Public Sub Lock(ByRef ppbBuffer As IntPtr, ByRef pcbMaxLength As Integer, ByRef pcbCurrentLength As Integer) Implements IMFMediaBuffer.Lock
		ppbBuffer = _data
		pcbMaxLength = _maxLength
		pcbCurrentLength = _length
	End Sub

	Public Sub Unlock() Implements IMFMediaBuffer.Unlock
	End Sub

	Public Sub SetCurrentLength(cbCurrentLength As Integer) Implements IMFMediaBuffer.SetCurrentLength
		If cbCurrentLength > _maxLength Then Throw Fail(E_INVALIDARG, "Length exceeds the buffer.")
		_length = cbCurrentLength
	End Sub

	''' <summary>
	''' The memory is freed only when the buffer is collected, not on its final release as in Media
	''' Foundation, so a pointer from Lock stays valid for as long as the object is reachable.
	''' </summary>
	Protected Overrides Sub Finalize()
		Marshal.FreeHGlobal(_data)
		MyBase.Finalize()
	End Sub
End Class

Friend Class StandInSample
	Implements IMFSample

	Private ReadOnly _buffers As New List(Of IMFMediaBuffer)
	Private _time As Long
	Private _duration As Long

	Public Sub GetSampleTime(ByRef phnsSampleTime As Long) Implements IMFSample.GetSampleTime
		phnsSampleTime = _time
	End Sub

	Public Sub SetSampleTime(hnsSampleTime As Long) Implements IMFSample.SetSampleTime
		_time = hnsSampleTime
	End Sub

	Public Sub GetSampleDuration(ByRef phnsSampleDuration As Long) Implements IMFSample.GetSampleDuration
		phnsSampleDuration = _duration
	End Sub

	Public Sub SetSampleDuration(hnsSampleDuration As Long) Implements IMFSample.SetSampleDuration
		_duration = hnsSampleDuration
	End Sub

	Public Sub AddBuffer(pBuffer As IMFMediaBuffer) Implements IMFSample.AddBuffer
		_buffers.Add(pBuffer)
	End Sub

	Public Sub ConvertToContiguousBuffer(ByRef ppBuffer As IMFMediaBuffer) Implements IMFSample.ConvertToContiguousBuffer
		If _buffers.Count = 1 Then
			ppBuffer = _buffers(0)
			Return
		End If
		Dim bytes As New List(Of Byte)
		For Each b As IMFMediaBuffer In _buffers
			Dim p As IntPtr, max As Integer, length As Integer
			b.Lock(p, max, length)
			Dim part(length - 1) As Byte
			Marshal.Copy(p, part, 0, length)
			bytes.AddRange(part)
			b.Unlock()
		Next
		ppBuffer = NativeMethods.MakeBuffer(bytes.ToArray())
		_buffers.Clear()
		_buffers.Add(ppBuffer)
	End Sub
End Class

''' <summary>
''' A memory property store. Strings are handed out in fresh memory that PropVariantClear frees.
''' </summary>
Friend Class StandInPropertyStore
	Implements IPropertyStore

	Private ReadOnly _values As New Dictionary(Of PropertyKey, Object)

	Public Sub Add(key As PropertyKey, value As Object)
		_values(key) = value
	End Sub

	Public Sub GetValue(ByRef key As PropertyKey, ByRef pv As PropVariant) Implements IPropertyStore.GetValue
		pv = New PropVariant
		Dim value As Object = Nothing
		If Not _values.TryGetValue(key, value) Then Return
		If TypeOf value Is String Then
			pv.vt = VT_LPWSTR
			pv.pointerValue = Marshal.StringToHGlobalAuto(CStr(value))
		Else
			pv = CType(value, PropVariant)
		End If
	End Sub

	Public Sub SetValue(ByRef key As PropertyKey, ByRef pv As PropVariant) Implements IPropertyStore.SetValue
		If pv.vt = VT_LPWSTR Then
			_values(key) = Marshal.PtrToStringAuto(pv.pointerValue)
		Else
			_values(key) = pv
		End If
	End Sub
End Class

Friend Class StandInAsyncResult
	Implements IMFAsyncResult

	Public Status As Integer
	Public Value As Object

	Public Function GetStatus() As Integer Implements IMFAsyncResult.GetStatus
		Return Status
	End Function
End Class

''' <summary>
''' Resolves a path or an http:// URL to a WAV media source on a worker thread and calls back.
''' </summary>
Friend Class StandInSourceResolver
	Implements IMFSourceResolver

	''' <summary>
	''' dwFlags, pProps and punkState are ignored: every URL, https included, resolves to a WAV
	''' media source reported as object type 0, and the callback gets no state object back.
	''' </summary>
	Public Sub BeginCreateObjectFromURL(pwszURL As String, dwFlags As UInteger, pProps As IPropertyStore, ByRef ppIUnknownCancelCookie As Object, pCallback As IntPtr, punkState As IntPtr) Implements IMFSourceResolver.BeginCreateObjectFromURL
		Dim callback As IMFAsyncCallback = CType(Marshal.GetObjectForIUnknown(pCallback), IMFAsyncCallback)
		Dim cookie As New CancelCookie
		ppIUnknownCancelCookie = cookie
		Dim worker As New Thread(
			Sub()
				Dim result As New StandInAsyncResult
				Try
					result.Value = New WavMediaSource(OpenUrl(pwszURL))
				Catch ex As Exception
					result.Status = If(TypeOf ex Is FileNotFoundException OrElse TypeOf ex Is DirectoryNotFoundException, ERROR_FILE_NOT_FOUND, ex.HResult)
				End Try
				If Not cookie.Cancelled Then callback.Invoke(result)
			End Sub) With {.IsBackground = True}
		worker.Start()
	End Sub

	Private Shared Function OpenUrl(url As String) As Stream
		If url.StartsWith("http://", StringComparison.OrdinalIgnoreCase) OrElse url.StartsWith("https://", StringComparison.OrdinalIgnoreCase) Then
			Dim request As HttpWebRequest = CType(WebRequest.Create(url), HttpWebRequest)
			request.ReadWriteTimeout = 60000
			Return request.GetResponse().GetResponseStream()
		End If
		Return New FileStream(url, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete)
	End Function

	Public Function EndCreateObjectFromURL(pResult As IMFAsyncResult, ByRef pObjectType As Integer, ByRef ppObject As Object) As Integer Implements IMFSourceResolver.EndCreateObjectFromURL
		Dim result As StandInAsyncResult = CType(pResult, StandInAsyncResult)
		pObjectType = 0
		ppObject = result.Value
		Return result.Status
	End Function

	Public Sub CancelObjectCreation(pIUnknownCancelCookie As Object) Implements IMFSourceResolver.CancelObjectCreation
		Dim cookie As CancelCookie = TryCast(pIUnknownCancelCookie, CancelCookie)
		If cookie IsNot Nothing Then cookie.Cancelled = True
	End Sub

	Private Class CancelCookie
		Public Cancelled As Boolean
	End Class
End Class

''' <summary>
''' What the source reader reads from: 16-bit PCM frames, its format, and the source's
''' characteristics (1 live, 2 can seek, 4 can pause). It is also its own presentation descriptor
''' and metadata provider.
''' </summary>
Friend MustInherit Class StandInMediaSource
	Implements IMFMediaSource, IMFPresentationDescriptor, IMFMetadataProvider, IMFMetadata

	Public Channels As Integer
	Public SampleRate As Integer
	Public TotalFrames As Long
	Public Characteristics As UInteger
	Public IsShutdown As Boolean
	Public ReadOnly Tags As New List(Of KeyValuePair(Of String, String))

	''' <summary>
	''' Up to maxFrames interleaved frames, or Nothing at the end.
	''' </summary>
	Public MustOverride Function ReadFrames(maxFrames As Integer) As Short()

	Public Overridable Sub SeekFrame(frame As Long)
		Throw Fail(MF_E_INVALIDREQUEST, "The source cannot seek.")
	End Sub

	Public Sub CreatePresentationDescriptor(ByRef ppPresentationDescriptor As IMFPresentationDescriptor) Implements IMFMediaSource.CreatePresentationDescriptor
		ppPresentationDescriptor = Me
	End Sub

	Public Overridable Sub Shutdown() Implements IMFMediaSource.Shutdown
		IsShutdown = True
	End Sub

	Public Sub GetMFMetadata(pPresentationDescriptor As IMFPresentationDescriptor, dwStreamIdentifier As Integer, dwFlags As Integer, ByRef ppMFMetadata As IMFMetadata) Implements IMFMetadataProvider.GetMFMetadata
		' The presentation descriptor and stream identifier are not checked; the one list of WAV
		' INFO tags is returned for any of them.
		ppMFMetadata = Me
	End Sub

	Public Sub GetAllPropertyNames(ByRef ppvNames As PropVariant) Implements IMFMetadata.GetAllPropertyNames
		ppvNames = New PropVariant
		ppvNames.vt = VT_VECTOR Or VT_LPWSTR
		ppvNames.blobVal.Length = Tags.Count
		ppvNames.blobVal.Data = Marshal.AllocHGlobal(Math.Max(1, Tags.Count) * IntPtr.Size)
		For i As Integer = 0 To Tags.Count - 1
			Marshal.WriteIntPtr(ppvNames.blobVal.Data, i * IntPtr.Size, Marshal.StringToHGlobalAuto(Tags(i).Key))
		Next
	End Sub

	Public Sub GetProperty(pwszName As String, ByRef ppvValue As PropVariant) Implements IMFMetadata.GetProperty
		For Each tag As KeyValuePair(Of String, String) In Tags
			If tag.Key = pwszName Then
				ppvValue = New PropVariant
				ppvValue.vt = VT_LPWSTR
				ppvValue.pointerValue = Marshal.StringToHGlobalAuto(tag.Value)
				Return
			End If
		Next
		Throw Fail(MF_E_ATTRIBUTENOTFOUND, $"No property {pwszName}.")
	End Sub
End Class

''' <summary>
''' A RIFF WAV read from a file (seekable) or from an http response as it arrives.
''' </summary>
Friend Class WavMediaSource
	Inherits StandInMediaSource

	Private ReadOnly _stream As Stream
	Private ReadOnly _reader As BinaryReader
	Private _dataStart As Long
	Private _dataFrames As Long
	Private _frame As Long

	Private Shared ReadOnly InfoNames As New Dictionary(Of String, String) From {{"INAM", "Title"}, {"IART", "Artist"}, {"IPRD", "Album"}, {"ICMT", "Comment"}, {"IGNR", "Genre"}, {"ICRD", "Date"}}

	Public Sub New(stream As Stream)
		_stream = stream
		_reader = New BinaryReader(stream)
		Try
			If ReadId() <> "RIFF" Then Throw Fail(MF_E_UNSUPPORTED_BYTESTREAM_TYPE, "Not a RIFF file.")
			_reader.ReadInt32()
			If ReadId() <> "WAVE" Then Throw Fail(MF_E_UNSUPPORTED_BYTESTREAM_TYPE, "Not a WAVE file.")
			Dim dataSize As Long = -1
			Do
				Dim id As String = ReadId()
				Dim size As Long = _reader.ReadUInt32()
				Dim padded As Long = size + (size And 1)
				Select Case id
					Case "fmt "
						Dim fmt As Byte() = _reader.ReadBytes(CInt(padded))
						Dim tag As Integer = BitConverter.ToUInt16(fmt, 0)
						Channels = BitConverter.ToUInt16(fmt, 2)
						SampleRate = BitConverter.ToInt32(fmt, 4)
						Dim bits As Integer = BitConverter.ToUInt16(fmt, 14)
						' Only 16-bit PCM with one or two channels is opened; Media Foundation's
						' WAV source also reads other layouts, such as 8- and 24-bit PCM, IEEE
						' float and more channels.
						If (tag <> 1 AndAlso tag <> &HFFFE) OrElse bits <> 16 OrElse Channels < 1 OrElse Channels > 2 Then
							Throw Fail(MF_E_UNSUPPORTED_BYTESTREAM_TYPE, "Only 16-bit PCM mono or stereo is supported.")
						End If
					Case "LIST"
						ReadList(_reader.ReadBytes(CInt(padded)))
					Case "data"
						dataSize = size
						If Not _stream.CanSeek Then Exit Do
						_dataStart = _stream.Position
						_stream.Seek(Math.Min(padded, _stream.Length - _stream.Position), SeekOrigin.Current)
					Case Else
						_reader.ReadBytes(CInt(padded))
				End Select
				If _stream.CanSeek AndAlso _stream.Position + 8 > _stream.Length Then Exit Do
			Loop
			If Channels = 0 OrElse dataSize < 0 Then Throw Fail(MF_E_UNSUPPORTED_BYTESTREAM_TYPE, "No fmt or data chunk.")
			If _stream.CanSeek Then
				dataSize = Math.Min(dataSize, _stream.Length - _dataStart)
				_stream.Position = _dataStart
				Characteristics = 6
			Else
				Characteristics = 4
			End If
			' A stream's data chunk may give no real size; it then runs until the server stops.
			_dataFrames = If(dataSize = 0 OrElse dataSize = UInteger.MaxValue, Long.MaxValue, dataSize \ (Channels * 2))
			TotalFrames = If(_stream.CanSeek, _dataFrames, 0)
		Catch ex As EndOfStreamException
			_stream.Dispose()
			Throw Fail(MF_E_UNSUPPORTED_BYTESTREAM_TYPE, "Truncated WAV header.")
		Catch
			_stream.Dispose()
			Throw
		End Try
	End Sub

	Private Function ReadId() As String
		Dim bytes As Byte() = _reader.ReadBytes(4)
		If bytes.Length < 4 Then Throw New EndOfStreamException()
		Return Text.Encoding.ASCII.GetString(bytes)
	End Function

	Private Sub ReadList(list As Byte())
		If list.Length < 4 OrElse Text.Encoding.ASCII.GetString(list, 0, 4) <> "INFO" Then Return
		Dim pos As Integer = 4
		While pos + 8 <= list.Length
			Dim id As String = Text.Encoding.ASCII.GetString(list, pos, 4)
			Dim size As Integer = BitConverter.ToInt32(list, pos + 4)
			Dim value As String = Text.Encoding.UTF8.GetString(list, pos + 8, Math.Min(size, list.Length - pos - 8)).TrimEnd(ChrW(0))
			Dim name As String = Nothing
			Tags.Add(New KeyValuePair(Of String, String)(If(InfoNames.TryGetValue(id, name), name, id), value))
			pos += 8 + size + (size And 1)
		End While
	End Sub

	Public Overrides Function ReadFrames(maxFrames As Integer) As Short()
		If IsShutdown Then Throw Fail(MF_E_SHUTDOWN, "The source was shut down.")
		Dim frames As Integer = CInt(Math.Min(maxFrames, _dataFrames - _frame))
		If frames <= 0 Then Return Nothing
		Dim blockAlign As Integer = Channels * 2
		Dim bytes(frames * blockAlign - 1) As Byte
		Dim count As Integer = 0
		While count < bytes.Length
			Dim n As Integer = _stream.Read(bytes, count, bytes.Length - count)
			If n <= 0 Then Exit While
			count += n
		End While
		frames = count \ blockAlign
		If frames = 0 Then Return Nothing
		_frame += frames
		Dim result(frames * Channels - 1) As Short
		Buffer.BlockCopy(bytes, 0, result, 0, frames * blockAlign)
		Return result
	End Function

	Public Overrides Sub SeekFrame(frame As Long)
		If Not _stream.CanSeek Then MyBase.SeekFrame(frame)
		_frame = Math.Max(0, Math.Min(frame, _dataFrames))
		_stream.Position = _dataStart + _frame * Channels * 2
	End Sub

	Public Overrides Sub Shutdown()
		MyBase.Shutdown()
		_stream.Dispose()
	End Sub
End Class

''' <summary>
''' The line-in capture device: it hears the WAV named by SMX5_STANDIN_LINEIN, looped, in real
''' time (silence at 48000 Hz stereo when none is named). Reads wait until the audio has arrived.
''' </summary>
Friend Class LineInMediaSource
	Inherits StandInMediaSource

	Private ReadOnly _audio As Short()
	Private ReadOnly _clock As New Stopwatch()
	Private _delivered As Long
	Private _loopFrame As Long

	Public Sub New()
		Characteristics = 1
		Dim path As String = Environment.GetEnvironmentVariable("SMX5_STANDIN_LINEIN")
		If String.IsNullOrEmpty(path) Then
			Channels = 2
			SampleRate = 48000
			_audio = New Short(Channels * 4800 - 1) {}
		Else
			Dim wav As New WavMediaSource(New FileStream(path, FileMode.Open, FileAccess.Read, FileShare.Read))
			Channels = wav.Channels
			SampleRate = wav.SampleRate
			_audio = wav.ReadFrames(CInt(wav.TotalFrames))
			wav.Shutdown()
		End If
	End Sub

	Public Overrides Function ReadFrames(maxFrames As Integer) As Short()
		If IsShutdown Then Throw Fail(MF_E_SHUTDOWN, "The device source was shut down.")
		If Not _clock.IsRunning Then _clock.Start()
		' Capture hands out 10 ms packets as they arrive.
		Dim packet As Integer = Math.Min(maxFrames, SampleRate \ 100)
		Do
			Dim arrived As Long = CLng(_clock.Elapsed.TotalSeconds * SampleRate) - _delivered
			If arrived >= packet Then Exit Do
			Thread.Sleep(2)
			If IsShutdown Then Throw Fail(MF_E_SHUTDOWN, "The device source was shut down.")
		Loop
		Dim totalFrames As Integer = _audio.Length \ Channels
		Dim result(packet * Channels - 1) As Short
		For i As Integer = 0 To packet - 1
			Array.Copy(_audio, CInt(_loopFrame) * Channels, result, i * Channels, Channels)
			_loopFrame = (_loopFrame + 1) Mod totalFrames
		Next
		_delivered += packet
		Return result
	End Function
End Class

''' <summary>
''' Reads the first audio stream of a stand-in source as 16-bit PCM at the channel count and rate
''' asked for, in 100 ms samples with timestamps in 100 ns units.
''' </summary>
Friend Class StandInSourceReader
	Implements IMFSourceReader

	Private ReadOnly _source As StandInMediaSource
	Private ReadOnly _lock As New Object
	Private _outChannels As Integer
	Private _outRate As Integer
	Private _srcFrame As Long
	Private _outFrame As Long

	Public Sub New(source As StandInMediaSource)
		_source = source
		_outChannels = source.Channels
		_outRate = source.SampleRate
	End Sub

	''' <summary>
	''' Stream selection is ignored; the reader always delivers the one audio stream, whatever index
	''' is selected here or passed to ReadSample.
	''' </summary>
	Public Sub SetStreamSelection(dwStreamIndex As Integer, fSelected As Boolean) Implements IMFSourceReader.SetStreamSelection
	End Sub

	Public Sub GetCurrentMediaType(dwStreamIndex As Integer, ByRef ppMediaType As IMFMediaType) Implements IMFSourceReader.GetCurrentMediaType
		Dim mediaType As New StandInAttributes
		mediaType.SetGUID(Guids.Attributes.MF_MT_MAJOR_TYPE, Guids.MediaTypes.MFMediaType_Audio)
		mediaType.SetGUID(Guids.Attributes.MF_MT_SUBTYPE, Guids.AudioFormats.MFAudioFormat_PCM)
		mediaType.SetUINT32(Guids.Attributes.MF_MT_AUDIO_NUM_CHANNELS, CUInt(_outChannels))
		mediaType.SetUINT32(Guids.Attributes.MF_MT_AUDIO_SAMPLES_PER_SECOND, CUInt(_outRate))
		mediaType.SetUINT32(Guids.Attributes.MF_MT_AUDIO_BITS_PER_SAMPLE, 16)
		mediaType.SetUINT32(Guids.Attributes.MF_MT_AUDIO_BLOCK_ALIGNMENT, CUInt(_outChannels * 2))
		mediaType.SetUINT32(Guids.Attributes.MF_MT_AUDIO_AVG_BYTES_PER_SECOND, CUInt(_outChannels * 2 * _outRate))
		ppMediaType = mediaType
	End Sub

	Public Sub SetCurrentMediaType(dwStreamIndex As Integer, pdwReserved As IntPtr, pMediaType As IMFMediaType) Implements IMFSourceReader.SetCurrentMediaType
		Dim mediaType As StandInAttributes = CType(pMediaType, StandInAttributes)
		Dim value As Object = Nothing
		Dim channels As UInteger, bits As UInteger
		pMediaType.GetUINT32(Guids.Attributes.MF_MT_AUDIO_NUM_CHANNELS, channels)
		pMediaType.GetUINT32(Guids.Attributes.MF_MT_AUDIO_BITS_PER_SAMPLE, bits)
		' The subtype is never read, so a type naming float with 16 bits passes as PCM; any other
		' bit depth or more than 8 channels fails, while Media Foundation's reader can also
		' deliver 32-bit float.
		If bits <> 16 OrElse channels < 1 OrElse channels > 8 Then Throw Fail(MF_E_INVALIDMEDIATYPE, "Only 16-bit PCM output is supported.")
		If mediaType.TryGet(Guids.Attributes.MF_MT_AUDIO_BLOCK_ALIGNMENT, value) AndAlso CUInt(value) <> channels * 2UI Then Throw Fail(MF_E_INVALIDMEDIATYPE, "The block alignment does not fit the channels.")
		SyncLock _lock
			_outChannels = CInt(channels)
			If mediaType.TryGet(Guids.Attributes.MF_MT_AUDIO_SAMPLES_PER_SECOND, value) Then _outRate = CInt(value)
			_outFrame = _srcFrame * _outRate \ _source.SampleRate
		End SyncLock
	End Sub

	Public Function SetCurrentPosition(ByRef guidTimeFormat As Guid, varPosition As IntPtr) As Integer Implements IMFSourceReader.SetCurrentPosition
		Dim position As PropVariant = Marshal.PtrToStructure(Of PropVariant)(varPosition)
		' guidTimeFormat and the PropVariant's vt are not checked; the value is always taken as
		' 100 ns units and rounded to the nearest source frame, so 1 s at 44100 Hz gives
		' (10,000,000 × 44100 + 5,000,000) \ 10,000,000 = 44100.
		Dim frame As Long = (position.hVal * _source.SampleRate + TimeSpan.TicksPerSecond \ 2) \ TimeSpan.TicksPerSecond
		SyncLock _lock
			Try
				_source.SeekFrame(frame)
			Catch ex As COMException
				Return ex.ErrorCode
			End Try
			_srcFrame = frame
			_outFrame = _srcFrame * _outRate \ _source.SampleRate
		End SyncLock
		Return 0
	End Function

	''' <summary>
	''' dwControlFlags is ignored, so a drain request reads as usual; the call is always
	''' synchronous, and each sample holds up to 100 ms of source frames, converted to the output
	''' rate.
	''' </summary>
	Public Function ReadSample(dwStreamIndex As Integer, dwControlFlags As Integer, ByRef pdwActualStreamIndex As UInteger, ByRef pdwStreamFlags As MF_SOURCE_READER_FLAG, ByRef pllTimestamp As Long, ByRef ppSample As IMFSample) As Integer Implements IMFSourceReader.ReadSample
		ppSample = Nothing
		pdwActualStreamIndex = 0
		SyncLock _lock
			pllTimestamp = _outFrame * TimeSpan.TicksPerSecond \ _outRate
			Dim frames As Short()
			Try
				frames = _source.ReadFrames(_source.SampleRate \ 10)
			Catch ex As Exception
				pdwStreamFlags = MF_SOURCE_READER_FLAG.MF_SOURCE_READERF_ERROR
				Return If(TypeOf ex Is COMException, ex.HResult, MF_E_SHUTDOWN)
			End Try
			If frames Is Nothing Then
				pdwStreamFlags = MF_SOURCE_READER_FLAG.MF_SOURCE_READERF_ENDOFSTREAM
				Return 0
			End If
			Dim output As Short() = Convert(frames)
			Dim count As Integer = output.Length \ _outChannels
			Dim bytes(output.Length * 2 - 1) As Byte
			Buffer.BlockCopy(output, 0, bytes, 0, bytes.Length)
			Dim sample As New StandInSample
			sample.AddBuffer(NativeMethods.MakeBuffer(bytes))
			sample.SetSampleTime(pllTimestamp)
			sample.SetSampleDuration((_outFrame + count) * TimeSpan.TicksPerSecond \ _outRate - pllTimestamp)
			_outFrame += count
			pdwStreamFlags = MF_SOURCE_READER_FLAG.None
			ppSample = sample
		End SyncLock
		Return 0
	End Function

	''' <summary>
	''' Channels are copied (mono to both sides) or averaged (stereo to mono); the rate is
	''' converted by linear interpolation, following the source's frame count across samples.
	''' </summary>
	Private Function Convert(frames As Short()) As Short()
		Dim inChannels As Integer = _source.Channels
		Dim inFrames As Integer = frames.Length \ inChannels
		Dim endFrame As Long = (_srcFrame + inFrames) * _outRate \ _source.SampleRate
		Dim count As Integer = CInt(Math.Max(0, endFrame - _outFrame))
		Dim result(count * _outChannels - 1) As Short
		For j As Integer = 0 To count - 1
			Dim x As Double = (_outFrame + j) * CDbl(_source.SampleRate) / _outRate - _srcFrame
			Dim i0 As Integer = Math.Max(0, Math.Min(CInt(Math.Floor(x)), inFrames - 1))
			Dim i1 As Integer = Math.Min(i0 + 1, inFrames - 1)
			Dim frac As Double = Math.Max(0, Math.Min(1, x - i0))
			For c As Integer = 0 To _outChannels - 1
				Dim value As Double
				If _outChannels = 1 AndAlso inChannels = 2 Then
					value = ((frames(i0 * 2) + CDbl(frames(i0 * 2 + 1))) * (1 - frac) + (frames(i1 * 2) + CDbl(frames(i1 * 2 + 1))) * frac) / 2
				Else
					Dim ic As Integer = Math.Min(c, inChannels - 1)
					value = frames(i0 * inChannels + ic) * (1 - frac) + frames(i1 * inChannels + ic) * frac
				End If
				result(j * _outChannels + c) = CShort(Math.Round(value))
			Next
		Next
		_srcFrame += inFrames
		Return result
	End Function

	''' <summary>
	''' Nothing is queued here, so a flush only waits for a read in progress to finish.
	''' </summary>
	Public Sub Flush(dwStreamIndex As Integer) Implements IMFSourceReader.Flush
		SyncLock _lock
		End SyncLock
	End Sub

	Public Function GetPresentationAttribute(dwStreamIndex As Integer, ByRef guidAttribute As Guid, ByRef pvarAttribute As PropVariant) As Integer Implements IMFSourceReader.GetPresentationAttribute
		pvarAttribute = New PropVariant
		If guidAttribute = Guids.Attributes.MF_PD_DURATION Then
			pvarAttribute.vt = VT_UI8
			' The line-in source reports a duration of 0 here, while Media Foundation gives a live
			' source no MF_PD_DURATION at all.
			pvarAttribute.uhVal = CULng(_source.TotalFrames * TimeSpan.TicksPerSecond \ _source.SampleRate)
		ElseIf guidAttribute = Guids.Attributes.MF_SOURCE_READER_MEDIASOURCE_CHARACTERISTICS Then
			pvarAttribute.vt = VT_UI4
			pvarAttribute.ulVal = _source.Characteristics
		Else
			Return MF_E_ATTRIBUTENOTFOUND
		End If
		Return 0
	End Function
End Class
