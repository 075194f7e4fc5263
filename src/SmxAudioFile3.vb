Imports System.Runtime.InteropServices
Imports System.Threading
Imports GaldeLio.Common5
Imports GaldeLio.Multimedia5
Imports GaldeLio.Smx5.COM
Imports GaldeLio.Smx5.MediaFoundation
Imports GaldeLio.Smx5.MediaFoundation.Guids
Imports GaldeLio.Smx5.MediaFoundation.Guids.Attributes
Imports GaldeLio.Smx5.MediaFoundation.Guids.AudioFormats
Imports GaldeLio.Smx5.MediaFoundation.Guids.MediaTypes
Imports GaldeLio.Smx5.MediaFoundation.Guids.Services

Public Class SmxAudioFile3
	Implements IMFAsyncCallback, IDisposable

	''' <summary>
	''' Predefined frequency constants.
	''' </summary>
	Public Enum FrequencyConstants
		FQ_96_KHZ = 96000
		FQ_88_KHZ = 88200
		FQ_48_KHZ = 48000
		FQ_44_KHZ = 44100
		FQ_32_KHZ = 32000
		FQ_24_KHZ = 24000
		FQ_22_KHZ = 22050
		FQ_16_KHZ = 16000
		FQ_12_KHZ = 12000
		FQ_11_KHZ = 11025
		FQ_8_KHZ = 8000
		FQ_6_KHZ = 6000
	End Enum

	''' <summary>
	''' Number of channels
	''' </summary>
	Public Enum ChannelsConstants
		MONO = 1
		STEREO = 2
	End Enum

	''' <summary>
	''' BitsPerSample
	''' </summary>
	Public Enum BitsPerSampleConstants
		BPS_2_BIT = 2
		BPS_3_BIT = 3
		BPS_4_BIT = 4
		BPS_5_BIT = 5
		BPS_8_BIT = 8
		BPS_16_BIT = 16
		BPS_24_BIT = 24
		BPS_32_BIT = 32
	End Enum

	''' <summary>
	''' Error Codes
	''' </summary>
	Public Enum ErrorConstants
		NOERRORS = 0
		BUSY = -10
		MEMORY = -11
		FORMATFILE = -12
		FORMATNOTSUPPORT = -13
		OUTDRIVER = -14
		INPDRIVER = -15
		MIXERDRIVER = -16
		ACMDRIVER = -17
		FILEACCESS = -18
		INVALIDOPERATION = -19
		INVALIDPARAM = -20
		ASPIDRIVER = -21
		CONTROLNOTINSTALLED = -22
		INDEXOUTOFRANGE = -23
		STREAM = -24
		UNEXPECTED = -40
	End Enum

	Private _Bitrate As Integer

	Public ReadOnly Property Bitrate As Integer
		Get
			Return _Bitrate
		End Get
	End Property

	Private _BitsPerSample As UInt32

	Public ReadOnly Property BitsPerSample As UInt32
		Get
			Return _BitsPerSample
		End Get
	End Property

	Private _Duration As Integer

	Public ReadOnly Property Duration As Integer
		Get
			Return _Duration
		End Get
	End Property

	Private _FormatTag As Integer

	Public ReadOnly Property FormatTag As Integer
		Get
			Return _FormatTag
		End Get
	End Property

	Private _Frequency As UInt32

	Public ReadOnly Property Frequency As UInt32
		Get
			Return _Frequency
		End Get
	End Property

	Private _LastErrorNum As ErrorConstants = ErrorConstants.NOERRORS

	Public ReadOnly Property LastErrorNum As ErrorConstants
		Get
			Return _LastErrorNum
		End Get
	End Property

	Private _nChannels As UInt32

	Public ReadOnly Property nChannels As UInt32
		Get
			Return _nChannels
		End Get
	End Property

	''' <summary>
	''' Set only for Opus files. Files opened through Media Foundation leave it at 0.
	''' </summary>
	Private _nSamples As Integer

	Public ReadOnly Property nSamples As Integer
		Get
			Return _nSamples
		End Get
	End Property

	Private _Status As Short

	Public ReadOnly Property Status As Short
		Get
			Return _Status
		End Get
	End Property

	Private _WmaFormatEnabled As Boolean = True

	Public ReadOnly Property WmaFormatEnabled As Boolean
		Get
			Return _WmaFormatEnabled
		End Get
	End Property

	Private _Metadata As List(Of KeyValuePair(Of String, String)) = New List(Of KeyValuePair(Of String, String))

	Public ReadOnly Property Metadata As List(Of KeyValuePair(Of String, String))
		Get
			Return _Metadata
		End Get
	End Property

	Public ReadOnly Property FormatString As String
		Get
			Dim result As String = ""
			' Empty unless a file is open. The trailing number is the channel count.
			If (_Status = 1) Then
				result = GetAudioSubTypeDescription(_sourceSubTypeGuid)
				result = $"{result}; {CInt(_Frequency)} Hz; {CInt(_nChannels)}"
			End If
			Return result
		End Get
	End Property

	Public Sub New(Optional frequency As FrequencyConstants = FrequencyConstants.FQ_44_KHZ, Optional nChannels As ChannelsConstants = ChannelsConstants.STEREO, Optional bitsPerSample As BitsPerSampleConstants = BitsPerSampleConstants.BPS_16_BIT)
		_outFormat.SampleRate = frequency
		_outFormat.Channels = nChannels
		_outFormat.BitsPerSample = CInt(bitsPerSample)
	End Sub

	Public Sub CloseFile()
		FinalReleaseComObject(_reader, "_reader")
		FinalReleaseComObject(_resolver, "_resolver")
		FinalReleaseComObject(_sourceMediaType, "_sourceMediaType")
		FinalReleaseComObject(_mediaSource, "_mediaSource")
		_sourceSubTypeGuid = Guid.Empty
		_Bitrate = 0
		_BitsPerSample = 0
		_Duration = 0
		_FormatTag = 0
		_Frequency = 0
		_nChannels = 0
		_nSamples = 0
		_Status = 0
		' Discards leftover decoded shorts so they cannot appear in reads of another file.
		_cache.Clear()
		_fileIsOpus = False
		_opusReader?.Dispose()

		_LastErrorNum = ErrorConstants.NOERRORS
	End Sub

	''' <summary>
	''' Not supported by SmxAudioFile3
	''' </summary>
	Public Sub CreateFile()
		Throw New NotImplementedException($"{NameOf(SmxAudioFile3)} cannot create audio files.")
	End Sub

	' IMFSourceReader *_reader
	Private _reader As IMFSourceReader

	' IMFSourceResolver *_resolver
	Private _resolver As IMFSourceResolver

	Private _sourceMediaType As IMFMediaType

	' IMFMediaSource* _mediaSource
	Private _mediaSource As IMFMediaSource

	' MF_RESOLUTION_FLAG _resolverFlags
	Private _resolverFlags As UInt32 = CUInt(MF_RESOLUTION_FLAG.MF_RESOLUTION_MEDIASOURCE Or MF_RESOLUTION_FLAG.MF_RESOLUTION_CONTENT_DOES_NOT_HAVE_TO_MATCH_EXTENSION_OR_MIME_TYPE Or MF_RESOLUTION_FLAG.MF_RESOLUTION_READ)

	' CString _sourceSubType
	Private _sourceSubTypeGuid As Guid

	' HANDLE _openSourceWaitEvent
	Private _openSourceWaitEvent As ManualResetEvent = New ManualResetEvent(True)
	Private _fileIsOpus As Boolean
	Private _opusReader As SmxOpusReader

	''' <summary>
	''' This class will only open one file.
	''' Create a new instance of this class to open a new file.
	''' </summary>
	''' <param name="fileName">A valid file name</param>
	Public Function OpenFileAsync(fileName As String) As Task
		' Only one file is open per instance. A second call leaves the open file untouched and
		' only records BUSY.
		If (_Status = 1) Then
			_LastErrorNum = ErrorConstants.BUSY
			Return Task.CompletedTask
		End If

		' Create a sourcereader with filename
		If String.IsNullOrWhiteSpace(fileName) Then
			_LastErrorNum = ErrorConstants.FILEACCESS
			Return Task.CompletedTask
		End If

		' Opus files are chosen by extension, case-insensitively. Failures in CreateOpusReader
		' are caught inside it, so they show only in Status and LastErrorNum, never as a
		' faulted task.
		If (fileName.ToLower().EndsWith(".opus")) Then
			Return CreateOpusReader(fileName)
		End If

		_fileIsOpus = False

		Dim tcs = New TaskCompletionSource(Of Task)()

		' Opening runs on its own thread so the caller is not blocked by the wait in
		' CreateSourceReader. The task faults if the open throws.
		Dim creator = New Thread(Sub()
			Try
				CreateSourceReader(fileName, SmxTypes.AudioSourceTypeEnum.AudioFile, Smx.OpenTimeout)
				_Status = 1
				_LastErrorNum = ErrorConstants.NOERRORS
				tcs.SetResult(Nothing)
			Catch ex As Exception
				_Status = 0
				_LastErrorNum = ErrorConstants.FORMATNOTSUPPORT
				AppendException2(ex)
				tcs.SetException(ex)
			End Try
		End Sub)
		creator.Priority = ThreadPriority.AboveNormal
		creator.Start()

		Return tcs.Task
	End Function

	' output format (may be different from source type)
	Private ReadOnly _outFormat As AudioFormat =
		New AudioFormat(AudioFormat.FormatTypeEnum.FormatTypeWav, AudioFormat.SamplerateEnum.Sr44100, AudioFormat.ChannelsEnum.Stereo)

	Private ReadOnly _cache As List(Of Short) = New List(Of Short)

	''' <summary>
	''' Read PCM data from FileName with WaveFormat in nFrames.
	''' Return an empty array if not successfull.
	''' </summary>
	''' <param name="nFrames">Number of frames to read</param>
	''' <returns>An array of shorts or an empty array</returns>
	Public Function ReadFileAsync(nFrames As Integer) As Task(Of Short())
		Dim tcs = New TaskCompletionSource(Of Short())()

		Dim readThread = New Thread(Sub()
			Try
				' ReadFile catches its own failures into _LastErrorNum, so this task usually
				' completes with a result, possibly an empty array.
				tcs.SetResult(ReadFile(nFrames))
			Catch ex As Exception
				AppendException2(ex)
				tcs.SetException(ex)
			End Try
		End Sub)
		readThread.Priority = ThreadPriority.AboveNormal
		readThread.Start()

		Return tcs.Task
	End Function

	Private Function ReadFile(nFrames As Integer) As Short()
		Dim dwFlags As UInt32
		Dim streamFlags As MF_SOURCE_READER_FLAG
		Dim timestamp As Long
		Dim pSample As IMFSample = Nothing
		Dim pMediaBuffer As IMFMediaBuffer = Nothing
		Dim iCache As New List(Of Short)
		' Counts 16-bit values, not frames: each frame holds one value per output channel, so
		' 1024 stereo frames ask for 2048 shorts.
		Dim samples As Integer = nFrames * CInt(_outFormat.Channels)

		Try
			' Agregar elementos del caché a la cola
			' Add cached elements to the iCache list
			If (_cache.Count > 0) Then
				iCache.AddRange(_cache)
				_cache.Clear()
			End If

			While iCache.Count < samples
				' Returns a sample from the media source
				If _fileIsOpus Then
					Dim r = _opusReader.GetSample
					streamFlags = r.StreamFlags
					pSample = r.MFSample
				Else
					_reader.ReadSample(MF_SOURCE_READER_FIRST_AUDIO_STREAM, 0, dwFlags, streamFlags, timestamp, pSample)
				End If

				' Check for eof.
				If ((streamFlags And MF_SOURCE_READER_FLAG.MF_SOURCE_READERF_ERROR) <> 0) Then
					_LastErrorNum = ErrorConstants.UNEXPECTED
					' Leaving the Try on an error or end-of-stream flag returns whatever was
					' gathered so far, so the array may be shorter than requested or empty.
					' The Finally still releases the current sample.
					Exit Try
				End If
				If ((streamFlags And MF_SOURCE_READER_FLAG.MF_SOURCE_READERF_ENDOFSTREAM) <> 0) Then
					' Ocurre cuando se está leyendo después del final del archivo, 
					' entonces se deja de leer.
					Exit Try
				End If

				' Add data to iCache and lpBuffer (iCache and lpBuffer will be the same)
				' Introducir datos en iCache y lpBuffer (iCache y lpBuffer serán iguales)
				Dim ppBuffer As IntPtr = IntPtr.Zero
				Dim pdwLength As Integer = 0
				pSample.ConvertToContiguousBuffer(pMediaBuffer)
				pMediaBuffer.Lock(ppBuffer, Nothing, pdwLength)
				' pdwLength is in bytes and the output is 16-bit PCM, so 4096 bytes give 2048
				' shorts.
				Dim lpBuffer(pdwLength \ 2 - 1) As Short
				Marshal.Copy(ppBuffer, lpBuffer, 0, pdwLength / 2)

				pMediaBuffer.Unlock()

				' Añadir los datos decodificados a la lista resultado
				iCache.AddRange(lpBuffer)

				FinalReleaseComObject(pSample, NameOf(pSample))
				FinalReleaseComObject(pMediaBuffer, NameOf(pMediaBuffer))
			End While

			' Decoded samples rarely end exactly on the requested size, so the surplus is kept
			' for the next call. Asking for 2048 with 3000 gathered returns 2048 and leaves
			' 952 in _cache.
			If (iCache.Count > samples) Then
				' Needed iCache snippet to return to the caller.
				Dim t = iCache.Take(samples).ToList
				' Remove needed iCache from lpBuffer
				iCache.RemoveRange(0, samples)
				' Save the rest of the lpBuffer sample in the cache for the next call.
				_cache.AddRange(iCache)
				' Set completed iCache to the lpBuffer list.
				iCache = t
			End If
			_LastErrorNum = ErrorConstants.NOERRORS
		Catch ex As Exception
			_LastErrorNum = ErrorConstants.FILEACCESS
		Finally
			FinalReleaseComObject(pSample, NameOf(pSample))
			FinalReleaseComObject(pMediaBuffer, NameOf(pMediaBuffer))
		End Try

		Return iCache.ToArray
	End Function

	Public Function SeekFile(nSamples As Integer) As Integer
		Dim newpos As Integer
		Dim lpBuffer As IntPtr

		' _LastErrorNum is left unchanged here. _Status 0 means no file is open.
		If _Status = 0 Then Return ErrorConstants.FILEACCESS
		If nSamples < 0 Then Return ErrorConstants.INVALIDPARAM

		EnterMethod(DebugMode.Maximum)
		' Implementación del método con control de errores. visual basic funciona raro.
		' 1) Reserva memoria para almacenar una estructura PropVariant
		' 2) Rellena el PropVariant con la posición actual multiplicado por 1000
		' 3) Estable la nueva posición con contenida en el PropVariant
		' 4) Es MUY importante limpiar el caché de lectura.
		lpBuffer = IntPtr.Zero
		Try
			If nSamples < 0 Then
				nSamples = 0
			End If

			If (_fileIsOpus) Then
				' From samples to seconds
				Dim position = TimeSpan.FromTicks(CLng(nSamples * TimeSpan.TicksPerSecond / _opusReader.WaveFormat.nSamplesPerSec))
				_opusReader.Seek(position)
			Else
				Dim pv = PropVariant.FromLong(CLng(nSamples / Frequency * TimeSpan.TicksPerSecond))

				' setup the VARIANT structure to seek the time request.
				lpBuffer = Marshal.AllocHGlobal(Marshal.SizeOf(pv))
				Marshal.StructureToPtr(pv, lpBuffer, False)

				' Guid.Empty selects the default time format, which is 100-nanosecond units.
				Marshal.ThrowExceptionForHR(_reader.SetCurrentPosition(Guid.Empty, lpBuffer))
			End If


			' Cached shorts belong to the old position. Keeping them would return audio from
			' before the seek.
			_cache.Clear()
			newpos = nSamples
			_LastErrorNum = ErrorConstants.NOERRORS
		Catch ex As Exception
			newpos = -1
			_LastErrorNum = ErrorConstants.FILEACCESS
			AppendException(DebugMode.Normal, ex)
		Finally
			' FreeHGlobal on a zero pointer does nothing, which covers the Opus path and
			' failures before allocation.
			Marshal.FreeHGlobal(lpBuffer)
			ExitMethod(DebugMode.Maximum)
		End Try

		Return newpos
	End Function

	Private Sub SetOutputFormat()
		' The output format of the file.
		Dim pMediaType As IMFMediaType = Nothing

		Try
			Marshal.ThrowExceptionForHR(NativeMethods.MFCreateMediaType(pMediaType))
			pMediaType.SetGUID(MF_MT_MAJOR_TYPE, MFMediaType_Audio)
			pMediaType.SetGUID(MF_MT_SUBTYPE, MFAudioFormat_PCM)
			pMediaType.SetUINT32(MF_MT_AUDIO_NUM_CHANNELS, CInt(_outFormat.Channels))
			' The output is always 16-bit, whatever the constructor received. ReadFile relies
			' on this when it halves the byte count.
			pMediaType.SetUINT32(MF_MT_AUDIO_BITS_PER_SAMPLE, 16)
			pMediaType.SetUINT32(MF_MT_AUDIO_SAMPLES_PER_SECOND, CInt(_outFormat.SampleRate))
			' 2 bytes per channel: stereo frames take 4 bytes, mono frames 2.
			pMediaType.SetUINT32(MF_MT_AUDIO_BLOCK_ALIGNMENT, CInt(_outFormat.Channels) * 2)

			' Esto es lo mas importante dle código original. Especifica que la salida del SourceReader
			' es PCM stereo 16 bits a 44100.
			' Le pide al source reader que decodifique el audio automaticamente.
			_reader.SetCurrentMediaType(MF_SOURCE_READER_FIRST_AUDIO_STREAM, IntPtr.Zero, pMediaType)
		Catch ex As Exception
			AppendException2(ex)
			Throw
		Finally
			FinalReleaseComObject(pMediaType, NameOf(pMediaType))
		End Try
	End Sub

	''' <summary>
	''' Returning E_NOTIMPL lets Media Foundation use its default flags and work queue for this
	''' callback.
	''' </summary>
	Public Function GetParameters(ByRef pdwFlags As UIntPtr, ByRef pdwQueue As UIntPtr) As Integer Implements IMFAsyncCallback.GetParameters
		pdwFlags = Nothing
		pdwQueue = Nothing
		Return E_NOTIMPL
	End Function

	''' <summary>
	''' This runs on a Media Foundation worker thread. The filters map each failure to an error
	''' code, and in every failure case the wait event stays unset.
	''' </summary>
	Public Sub Invoke(<[In], MarshalAs(UnmanagedType.Interface)> pAsyncResult As IMFAsyncResult) Implements IMFAsyncCallback.Invoke
		' Esta llamada se realiza en hilo diferente, no es el hilo principal, 
		' por lo cual finalmente se libera el objeto IMFAsyncResult.
		Dim result As Integer
		If (pAsyncResult Is Nothing) Then
			Exit Sub
		End If

		EnterMethod()
		Try

			Marshal.ThrowExceptionForHR(pAsyncResult.GetStatus())

			Dim comObject As Object = Nothing

			' Obtain the Media Source of the IMFMediaEngineMediaSourceExtension
			If (_resolver IsNot Nothing) Then
				Marshal.ThrowExceptionForHR(_resolver.EndCreateObjectFromURL(pAsyncResult, result, comObject))
				' Only a zero result stores the source and wakes CreateSourceReader.
				If (result = 0) Then
					_mediaSource = CType(comObject, IMFMediaSource)
					_openSourceWaitEvent.Set()
				End If
			End If
		Catch ex As Exception When ex.HResult = &HC00D36C4
			' If there is no media source is blank copy/cast
			' Bad media type
			' Después de ingresar esta excepción no es necesario el Finally del Try
			_Status = 0
			_LastErrorNum = ErrorConstants.FORMATNOTSUPPORT
			Append2(DebugMode, $"ERROR: IMFAsyncCallback::Invoke: Failed to acquire Media Source: {ex.Message}")
		Catch ex As Exception When ex.HResult = &H80070002
			_Status = 0
			_LastErrorNum = ErrorConstants.FILEACCESS
			Append2(DebugMode, $"ERROR: IMFAsyncCallback::Invoke: Failed to acquire Media Source: {ex.Message}")
		Catch ex As Exception
			_Status = 0
			_LastErrorNum = ErrorConstants.UNEXPECTED
			Append2(DebugMode, $"ERROR: IMFAsyncCallback::Invoke: Failed to acquire Media Source: {ex.Message}")
		Finally
			FinalReleaseComObject(pAsyncResult, NameOf(pAsyncResult))
		End Try
		ExitMethod()
	End Sub

	Private Sub CreateSourceReader(url As String, sourceType As SmxTypes.AudioSourceTypeEnum, openTimeout As TimeSpan)
		EnterMethod()

		' the startPosition should be set before opening the source sor 
		' doesn't affect the IMFSourceResolver.BeginCreateObjectFromURL call.

		Dim pStorePtr As IntPtr
		Dim pStore As IPropertyStore = Nothing
		Dim pAttr As IMFAttributes = Nothing
		Dim pMediaType As IMFMediaType = Nothing
		' GetComInterfaceForObject adds a reference to the callback interface. The Finally
		' releases it on every path.
		Dim pIAsyncCallback As IntPtr = Marshal.GetComInterfaceForObject(Me, GetType(IMFAsyncCallback))
		Dim pCancelCookie As Object = Nothing

		' A zero or negative timeout falls back to Smx.OpenTimeout.
		If openTimeout <= TimeSpan.Zero Then
			openTimeout = Smx.OpenTimeout
		End If

		Try
			''Just create a blank property store and pass it along. The MF caller API requires it.
			Marshal.ThrowExceptionForHR(NativeMethods.PSCreateMemoryPropertyStore(IID_IPropertyStore, pStorePtr))

			pStore = TryCast(Marshal.GetObjectForIUnknown(pStorePtr), IPropertyStore)

			Marshal.ThrowExceptionForHR(NativeMethods.MFCreateSourceResolver(_resolver))

			' Reset before starting resolution so the initially signaled event, or a signal
			' left from an earlier open, cannot end the wait at once.
			_openSourceWaitEvent.Reset()

			' The _resolver is exclusive to each instance of SmxAudioFile3
			' so each instance will but able to open one file.
			_resolver.BeginCreateObjectFromURL(url, _resolverFlags, pStore, pCancelCookie, pIAsyncCallback, IntPtr.Zero)

			' Invoke sets the event only when it obtains a media source. If resolution fails
			' there, this wait runs until the timeout and then cancels.
			If _openSourceWaitEvent.WaitOne(openTimeout) = False Then
				' The wait timed out.  Cancel the open request.										
				_resolver.CancelObjectCreation(pCancelCookie)
				Throw New TimeoutException($"A timeout occurred ({openTimeout.ToString()}) while attempting to open the Media '{url}'")
			End If

			' The _mediaSource is exclusive to each instance of SmxAudioFile3
			' so each instance will but able to open one file.

			' Once we have the media source, we create a source reader from it.
			Marshal.ThrowExceptionForHR(NativeMethods.MFCreateSourceReaderFromMediaSource(_mediaSource, Nothing, _reader))

			' Set the Source Reader to only read audio stream.
			_reader.SetStreamSelection(MF_SOURCE_READER_ALL_STREAMS, False)
			_reader.SetStreamSelection(MF_SOURCE_READER_FIRST_AUDIO_STREAM, True)

			' Get Source Reader media information
			_reader.GetCurrentMediaType(MF_SOURCE_READER_FIRST_AUDIO_STREAM, pMediaType)
			' These reads come before SetOutputFormat, so they describe the file's own format,
			' not the decoded PCM.
			pMediaType.GetUINT32(MF_MT_AUDIO_NUM_CHANNELS, _nChannels)
			pMediaType.GetUINT32(MF_MT_AUDIO_SAMPLES_PER_SECOND, _Frequency)
			' Compressed formats may not carry bits per sample. 0 then means unknown, and the
			' open does not fail.
			Try
				pMediaType.GetUINT32(MF_MT_AUDIO_BITS_PER_SAMPLE, _BitsPerSample)
			Catch ex As Exception
				_BitsPerSample = 0
			End Try
			pMediaType.GetGUID(MF_MT_SUBTYPE, _sourceSubTypeGuid)

			' Set the media type of the output audio stream.
			' The audio stream is converted to PCM 16 bit stereo 44100 it only need to be muted.
			SetOutputFormat()

			Dim v As PropVariant
			_reader.GetPresentationAttribute(MF_SOURCE_READER_MEDIASOURCE, MF_PD_DURATION, v)
			GetMetadata()
			' MF_PD_DURATION is in 100-nanosecond units, which equal TimeSpan ticks. Rounding
			' up, 30,000,001 ticks become 3001 ms.
			_Duration = CInt(Math.Ceiling(TimeSpan.FromTicks(v.uhVal).TotalMilliseconds))

		Catch ex As Exception
			AppendException2(ex)
			FinalReleaseComObject(_reader, NameOf(_reader))
			FinalReleaseComObject(_resolver, NameOf(_resolver))
			FinalReleaseComObject(_mediaSource, NameOf(_mediaSource))
			Throw
		Finally
			If pStorePtr <> IntPtr.Zero Then
				Marshal.Release(pStorePtr)
			End If
			Marshal.Release(pIAsyncCallback)

			FinalReleaseComObject(pAttr, NameOf(pAttr))
			FinalReleaseComObject(pStore, NameOf(pStore))
			FinalReleaseComObject(pMediaType, NameOf(pMediaType))

			ExitMethod()
		End Try
	End Sub

	Private Sub GetMetadata()
		Dim presDescriptor As IMFPresentationDescriptor = Nothing
		Dim metadataProvider As IMFMetadataProvider = Nothing
		Dim pMetadata As IMFMetadata = Nothing
		' se agrega matadata.
		Dim pPropNames As PropVariant = Nothing
		Dim pValue As PropVariant
		Dim propNamePtr As Long
		Dim propName As String
		Dim propValue As String
		Dim mdLst As New List(Of KeyValuePair(Of String, String))

		' Obtiene el presentation descriptor del mediasource.
		' Y si este ofrece propiedades de metadata.
		' Solo hay que preguntar lo que nos interesa.
		' Hay también propiedades de mp3 de mas bajo nivel.
		Try
			_mediaSource.CreatePresentationDescriptor(presDescriptor)
			Marshal.ThrowExceptionForHR(NativeMethods.MFGetService(_mediaSource, MF_METADATA_PROVIDER_SERVICE, IID_IMFMetadataProvider, metadataProvider))
			pValue = New PropVariant()
			metadataProvider.GetMFMetadata(presDescriptor, 0, 0, pMetadata)
			pMetadata.GetAllPropertyNames(pPropNames)

			' Bucle por las propiedades
			propNamePtr = pPropNames.blobVal.Data.ToInt64
			Dim i = 0
			While i <= pPropNames.blobVal.Length - 1
				' El puntero tiene que ser alento y deferencial desde y hasta un apuntador por cada elm.
				' ilmt: Los blob son los arreglos de propiedad.Esta rara opción da acceso directo a la fuente
				propName = Marshal.PtrToStringAuto(Marshal.ReadIntPtr(CType(propNamePtr, IntPtr)))
				pMetadata.GetProperty(propName, pValue)
				propValue = pValue.ToText()

				mdLst.Add(New KeyValuePair(Of String, String)(propName, propValue))

				propNamePtr += Marshal.SizeOf(GetType(IntPtr))
				' Frees the value before the next GetProperty reuses pValue.
				COM.NativeMethods.PropVariantClear(pValue)
				i += 1
			End While
		Catch ex As Exception
		Finally
			COM.NativeMethods.PropVariantClear(pPropNames)
			FinalReleaseComObject(pMetadata, NameOf(pMetadata))
			FinalReleaseComObject(metadataProvider, NameOf(metadataProvider))
			FinalReleaseComObject(presDescriptor, NameOf(presDescriptor))
		End Try

		' Failures above are swallowed, so the list may be partial or empty while the file
		' still opens.
		_Metadata = mdLst
	End Sub

#Region "IDisposable Support"
	Private disposedValue As Boolean ' To detect redundant calls

	Protected Overridable Sub Dispose(disposing As Boolean)
		' disposedValue makes repeated Dispose calls do nothing.
		If (disposedValue = False) Then
			If (disposing) Then
				CloseFile()
				_openSourceWaitEvent?.Dispose()
			End If
		End If
		disposedValue = True
	End Sub

	Public Sub Dispose() Implements IDisposable.Dispose
		' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
		Dispose(True)
	End Sub
#End Region

	Private Async Function CreateOpusReader(fileName As String) As Task
		Try
			_opusReader = Await SmxOpusReader.CreateFromUrlAsync(fileName, Smx.OpenTimeout)

			_Duration = CInt(_opusReader.Duration.TotalMilliseconds)
			_Bitrate = 0
			_BitsPerSample = _opusReader.WaveFormat.wBitsPerSample
			_FormatTag = 0
			_Frequency = _opusReader.WaveFormat.nSamplesPerSec
			_nChannels = _opusReader.WaveFormat.nChannels
			' This is a frame count. For example, 10 s at 48000 Hz gives 480000.
			_nSamples = CInt((_opusReader.Duration.TotalSeconds * _opusReader.WaveFormat.nSamplesPerSec))
			_Status = 1
			_fileIsOpus = True
			' Opus output is fixed at 48 kHz stereo, overriding the constructor's choice.
			_outFormat.SampleRate = AudioFormat.SamplerateEnum.Sr48000
			_outFormat.Channels = AudioFormat.ChannelsEnum.Stereo

			_sourceSubTypeGuid = MFAudioFormat_Opus

			_LastErrorNum = ErrorConstants.NOERRORS
		Catch ex As Exception
			_fileIsOpus = False
			_Status = 0
			_LastErrorNum = ErrorConstants.FORMATNOTSUPPORT
		End Try
	End Function

End Class
