' Wraps a Media Foundation source reader that decodes the first audio stream of a media source to
' 16-bit stereo PCM and buffers the decoded samples for a player. OpenSource configures the
' reader, records the format, the duration and whether the source can seek or pause, and starts a
' background read thread. That thread reads only while ReadingEnabled is set, which Start and Stop
' toggle, and it fills the queue up to MaxQueueDuration while GetSample drains it. SetPosition and
' DoFlush pause reading, flush the reader and empty the queue, and Close ends the thread before
' releasing the queue and the reader.
Imports System.Runtime.InteropServices
Imports System.Threading
Imports GaldeLio.Smx5.COM
Imports GaldeLio.Smx5.MediaFoundation
Imports GaldeLio.Smx5.SmxTypes

Friend Class SmxSourceReaderWrapper
	Implements IDisposable
	Private Enum StateEnum

		Stopped
		Started
		Closed
	End Enum
	Private _Errored As Boolean

	Private _CanSeek As Boolean
	Private _CanPause As Boolean
	Private _WaveFormat As WAVEFORMATEX
	Private _Duration As TimeSpan
	Private _sourceReaderInterface As MediaFoundation.IMFSourceReader
	Private _samples As New SmxSampleCollection
	Private _readThread As Thread
	''' <summary>
	''' True only while ReadSample is running on the read thread, so Close knows whether the thread
	''' has to be aborted.
	''' </summary>
	Private _awaitingSample As Boolean
	Private _readSampleMutex As New Mutex(False)
	''' <summary>
	''' A pending seek target; any negative value means no seek is pending, and the read thread acts
	''' on it only while reading is enabled.
	''' </summary>
	Private _seekTo As TimeSpan
	''' <summary>
	''' While set, a sample returned by an in-flight ReadSample is released instead of queued, so
	''' nothing read before the flush reaches the player.
	''' </summary>
	Private _doFlush As Boolean
	Private _state As StateEnum = StateEnum.Closed
	''' <summary>
	''' Set at end of stream or on a read error, and it stops further ReadSample calls until a seek
	''' clears it.
	''' </summary>
	Private _eof As Boolean
	Friend ReadingEnabled As Boolean
	Private _MaxQueueDuration As TimeSpan

	Public Property Errored As Boolean
		Get
			Return Me._Errored
		End Get
		Set(value As Boolean)
			Me._Errored = value
		End Set
	End Property

	ReadOnly Property CanSeek As Boolean
		Get
			Return _CanSeek
		End Get
	End Property

	ReadOnly Property CanPause As Boolean
		Get
			Return _CanPause
		End Get
	End Property

	ReadOnly Property WaveFormat As WAVEFORMATEX
		Get
			Return _WaveFormat
		End Get
	End Property

	ReadOnly Property Duration As TimeSpan
		Get
			Return _Duration
		End Get
	End Property

	Public Property MaxQueueDuration As TimeSpan
		Get
			Return _MaxQueueDuration
		End Get
		Set(value As TimeSpan)
			_MaxQueueDuration = value
		End Set
	End Property

	Public Sub New()
		MaxQueueDuration = Smx.MaxQueueDuration
	End Sub

	Public Function OpenSource(name As String, mediaSource As MediaFoundation.IMFMediaSource,
							   sourceType As SmxTypes.AudioSourceTypeEnum, ByRef attributes As MediaFoundation.IMFAttributes) As Integer
		Dim attributeValue As UInteger
		Dim lineInSampleRate As UInteger
		Dim hr As Integer = 1
		Dim outputMediaType As MediaFoundation.IMFMediaType = Nothing
		Dim mediaType As MediaFoundation.IMFMediaType = Nothing
		Dim var As COM.PropVariant

		' Outside Mono, eager cleanup of COM wrappers on this thread is turned off; Close later
		' frees unused ones with CleanupUnusedObjectsInCurrentContext.
		If Type.GetType("Mono.Runtime") Is Nothing Then Thread.CurrentThread.DisableComObjectEagerCleanup()

		Try
			' Create the source reader.
			hr = NativeMethods.MFCreateSourceReaderFromMediaSource(mediaSource, attributes, _sourceReaderInterface)
			Marshal.ThrowExceptionForHR(hr)

			' Configure the source reader to give us Stereo (2-channel) PCM.
			' Deselect all of the streams.
			_sourceReaderInterface.SetStreamSelection(MediaFoundation.SourceReaderConst.MF_SOURCE_READER_ALL_STREAMS, False)

			' Select the first audio stream and configure it for PCM output.
			_sourceReaderInterface.SetStreamSelection(MediaFoundation.SourceReaderConst.MF_SOURCE_READER_FIRST_AUDIO_STREAM, True)
			_sourceReaderInterface.GetCurrentMediaType(MediaFoundation.SourceReaderConst.MF_SOURCE_READER_FIRST_AUDIO_STREAM, mediaType)
			With mediaType
				.GetUINT32(MediaFoundation.Guids.Attributes.MF_MT_AUDIO_SAMPLES_PER_SECOND, lineInSampleRate)
			End With


			' Set up an uncompressed PCM audio output type
			hr = NativeMethods.MFCreateMediaType(outputMediaType)

			With outputMediaType
				.SetGUID(MediaFoundation.Guids.Attributes.MF_MT_MAJOR_TYPE, MediaFoundation.Guids.MediaTypes.MFMediaType_Audio)
				.SetGUID(MediaFoundation.Guids.Attributes.MF_MT_SUBTYPE, MediaFoundation.Guids.AudioFormats.MFAudioFormat_PCM)
				.SetUINT32(MediaFoundation.Guids.Attributes.MF_MT_AUDIO_NUM_CHANNELS, 2)
				.SetUINT32(MediaFoundation.Guids.Attributes.MF_MT_AUDIO_BITS_PER_SAMPLE, 16)
				' For line-in the full format is spelled out: 16-bit stereo gives a block
				' alignment of 2 × 2 = 4 bytes, and at 48000 Hz an average of 192000 bytes per
				' second. Other sources leave the rate unset here.
				If sourceType = SmxTypes.AudioSourceTypeEnum.LineIn Then
					.SetUINT32(MediaFoundation.Guids.Attributes.MF_MT_AUDIO_SAMPLES_PER_SECOND, lineInSampleRate)
					.SetUINT32(MediaFoundation.Guids.Attributes.MF_MT_AUDIO_BLOCK_ALIGNMENT, 4)
					.SetUINT32(MediaFoundation.Guids.Attributes.MF_MT_AUDIO_AVG_BYTES_PER_SECOND, lineInSampleRate * 4)
				End If
			End With

			_sourceReaderInterface.SetCurrentMediaType(MediaFoundation.SourceReaderConst.MF_SOURCE_READER_FIRST_AUDIO_STREAM, IntPtr.Zero, outputMediaType)
			FinalReleaseComObject(mediaType, "mediaType")

			' The type is read back after it is set, so the WaveFormat fields below reflect the
			' type the reader reports, including fields the request left unset.
			_sourceReaderInterface.GetCurrentMediaType(MediaFoundation.SourceReaderConst.MF_SOURCE_READER_FIRST_AUDIO_STREAM, mediaType)

			Me._CanSeek = False
			Me._CanPause = False
			Me._Duration = TimeSpan.Zero

			With _sourceReaderInterface
				.GetPresentationAttribute(MediaFoundation.SourceReaderConst.MF_SOURCE_READER_MEDIASOURCE, MediaFoundation.Guids.Attributes.MF_PD_DURATION, var)
			End With

			If sourceType = SmxTypes.AudioSourceTypeEnum.AudioFile Then
				' MF_PD_DURATION is in 100-nanosecond units, the same as TimeSpan ticks, so
				' 1,800,000,000 becomes exactly 3 minutes; other source types keep a zero
				' duration.
				Me._Duration = TimeSpan.FromTicks(var.uhVal)
			End If

			With mediaType
				.GetUINT32(MediaFoundation.Guids.Attributes.MF_MT_AUDIO_NUM_CHANNELS, attributeValue)
				_WaveFormat.nChannels = attributeValue

				.GetUINT32(MediaFoundation.Guids.Attributes.MF_MT_AUDIO_SAMPLES_PER_SECOND, attributeValue)
				_WaveFormat.nSamplesPerSec = attributeValue

				.GetUINT32(MediaFoundation.Guids.Attributes.MF_MT_AUDIO_BLOCK_ALIGNMENT, attributeValue)
				_WaveFormat.nBlockAlign = attributeValue

				.GetUINT32(MediaFoundation.Guids.Attributes.MF_MT_AUDIO_AVG_BYTES_PER_SECOND, attributeValue)
				_WaveFormat.nAvgBytesPerSec = attributeValue

				.GetUINT32(MediaFoundation.Guids.Attributes.MF_MT_AUDIO_BITS_PER_SAMPLE, attributeValue)
				_WaveFormat.wBitsPerSample = attributeValue
			End With

			hr = _sourceReaderInterface.GetPresentationAttribute(MediaFoundation.SourceReaderConst.MF_SOURCE_READER_MEDIASOURCE, MediaFoundation.Guids.Attributes.MF_SOURCE_READER_MEDIASOURCE_CHARACTERISTICS, var)
			If hr = 0 Then
				' Flag value 2 in the source characteristics marks a seekable source and 4 a
				' pausable one; if the query fails, both stay False.
				_CanSeek = (var.ulVal And 2UL) = 2UL
				_CanPause = (var.ulVal And 4UL) = 4UL
			End If

			Errored = False
			_state = StateEnum.Started
			_seekTo = TimeSpan.FromSeconds(-1)

			' The thread starts at once but reads nothing until Start sets ReadingEnabled.
			_readThread = New Thread(Sub() ReadThread())
			_readThread.Name = name
			_readThread.IsBackground = True
			_readThread.Start()
			Return hr
		Finally
			FinalReleaseComObject(outputMediaType, "outputMediaType")
			FinalReleaseComObject(mediaType, "mediaType")
		End Try
	End Function

	Public Sub Start()
		ReadingEnabled = True
	End Sub
	Public Sub [Stop]()
		ReadingEnabled = False
	End Sub

	''' <summary>
	''' Returns the oldest queued sample, or Nothing when the queue is empty; an entry with a null
	''' MFSample can carry an error or end-of-stream flags.
	''' </summary>
	Public Function GetSample() As SmxSampleInfo
		Return _samples.GetNext()
	End Function

	Private Sub ReadThread()
		Dim streamIndex As UInteger
		Dim flags As MF_SOURCE_READER_FLAG
		Dim tsEntry As Long
		___BRDebug.EnterMethod2(DebugMode.Normal, "")
		Dim pSample As IMFSample = Nothing
		Dim hr As Integer = 1

		Try
			Do
				If ReadingEnabled AndAlso Not Errored Then
					If _seekTo >= TimeSpan.Zero Then
						SeekInternal()
					End If

					' Reading pauses once the queue holds MaxQueueDuration of audio and resumes as
					' GetSample drains it.
					If _samples.TotalDuration < MaxQueueDuration AndAlso ReadingEnabled Then
						If Not _eof Then
							_awaitingSample = True
							hr = _sourceReaderInterface.ReadSample(SourceReaderConst.MF_SOURCE_READER_FIRST_AUDIO_STREAM, 0, streamIndex, flags, tsEntry, pSample)
							_awaitingSample = False

							If hr < 0 OrElse (flags And MF_SOURCE_READER_FLAG.MF_SOURCE_READERF_ERROR) = MF_SOURCE_READER_FLAG.MF_SOURCE_READERF_ERROR Then
								Errored = True
								_eof = True
								' The failure is queued for the player, which ends with SourceError.
								_samples.Add(New SmxSampleInfo(hr, CInt(flags), Nothing, TimeSpan.FromTicks(tsEntry), TimeSpan.Zero))
								' Exit Try ends the thread after the error entry is queued; the
								' Finally block still runs.
								Exit Try
							End If

							If (flags And MF_SOURCE_READER_FLAG.MF_SOURCE_READERF_ENDOFSTREAM) = MF_SOURCE_READER_FLAG.MF_SOURCE_READERF_ENDOFSTREAM Then
								' The end-of-stream read is still queued below with its flags,
								' even when pSample is Nothing, so the player sees the end.
								_eof = True
							End If
							Errored = False

							If ReadingEnabled AndAlso Not _doFlush Then
								Dim sampleDuration As Long
								If pSample IsNot Nothing Then
									pSample.GetSampleDuration(sampleDuration)
								End If

								' Persist the sample
								Dim sampleInfo As New SmxSampleInfo(hr, CInt(flags), pSample,
																	TimeSpan.FromTicks(tsEntry), TimeSpan.FromTicks(sampleDuration))

								_samples.Add(sampleInfo)
							Else
								' A sample read while stopping or flushing is released here,
								' because no queue entry will own it.
								FinalReleaseComObject(pSample, "pSample")
							End If
						End If
					End If
				End If

				If Errored = False Then
					' Each pass sleeps 10 ms, which keeps the loop from spinning while the queue
					' is full or reading is disabled.
					Thread.Sleep(10)
				End If
			Loop Until Errored Or _state = StateEnum.Closed
		Catch endThread As Threading.ThreadAbortException
			' Eat this as it can only be thrown by Close()
			Return
		Catch ex As Exception
			___BRDebug.AppendException(DebugMode.Normal, ex)
		Finally
			_awaitingSample = False
			___BRDebug.ExitMethod2(DebugMode.Normal, "")
		End Try
	End Sub

	Public Sub DoFlush()
		___BRDebug.EnterMethod2(DebugMode.Normal, "")
		' Reading stays disabled after the flush, so the caller must call Start to resume.
		ReadingEnabled = False
		_doFlush = True

		Dim flushThread As New Thread(
			Sub()
				Try
					_sourceReaderInterface.Flush(SourceReaderConst.MF_SOURCE_READER_FIRST_AUDIO_STREAM)
					___BRDebug.Append2(DebugMode.Info, "Flushed source reader")
				Catch ex As Exception
					___BRDebug.Append2(___BRDebug.DebugMode, $"Failed to flush source reader wrapper: {ex.Message}")
				End Try
			End Sub)

		' Flush runs on a new MTA thread that the caller joins, so it finishes before the queue is
		' cleared.
		flushThread.SetApartmentState(ApartmentState.MTA)

		___BRDebug.Append2(DebugMode.Info, "Start DoFlush thread")
		flushThread.Start()
		flushThread.Join()
		___BRDebug.Append2(DebugMode.Info, "DoFlush thread finished")

		ClearSamples()
		_doFlush = False
		___BRDebug.ExitMethod2(DebugMode.Normal, "")
	End Sub

	Private Sub SeekInternal()
		___BRDebug.EnterMethod2(DebugMode.Normal, _seekTo.ToString())
		Dim hglobal As IntPtr = IntPtr.Zero
		Try
			' Guid.Empty as the time format means the position is given in 100-nanosecond units,
			' which is why TimeSpan ticks are passed unchanged.
			Dim propvar As PropVariant = PropVariant.FromLong(_seekTo.Ticks)

			hglobal = Marshal.AllocHGlobal(Marshal.SizeOf(Of PropVariant)(propvar))
			Marshal.StructureToPtr(Of PropVariant)(propvar, hglobal, False)
			_sourceReaderInterface.SetCurrentPosition(Guid.Empty, hglobal)

			_eof = False
		Catch ex As Exception
			___BRDebug.AppendException2(ex)
		Finally
			' The target is reset even when the seek fails, so a failed seek is not retried on
			' every pass.
			_seekTo = TimeSpan.FromSeconds(-1)
			Marshal.FreeHGlobal(hglobal)
			___BRDebug.ExitMethod2(DebugMode.Normal, "")
		End Try
	End Sub

	Public Sub SetPosition(ByRef position As TimeSpan)
		___BRDebug.EnterMethod(DebugMode.Maximum, position.ToString())
		' Only the target is stored here; the seek runs on the read thread once Start re-enables
		' reading, and DoFlush empties the queue in the meantime.
		_seekTo = position
		DoFlush()
		___BRDebug.ExitMethod(DebugMode.Maximum)
	End Sub

	Public Sub ClearSamples()
		If _samples IsNot Nothing Then
			_samples.Clear()
		End If
	End Sub

	Public Sub Close()
		___BRDebug.EnterMethod2(DebugMode.Normal, "")
		ReadingEnabled = False
		_state = StateEnum.Closed

		If _awaitingSample Then
			Try
				' A thread blocked inside ReadSample cannot reach the loop check, so it is
				' aborted; ReadThread catches the ThreadAbortException.
				_readThread.Abort()
			Catch ex As Exception
				' Ignored
			End Try
		End If

		' The read thread ends on its next pass, before the queue and the reader are released.
		_readThread?.Join()

		If _samples IsNot Nothing Then
			_samples.Clear()
		End If

		If _samples IsNot Nothing Then
			_samples.Dispose()
		End If

		If _readSampleMutex IsNot Nothing Then
			_readSampleMutex.Dispose()
		End If

		_awaitingSample = False
		FinalReleaseComObject(_sourceReaderInterface, "_sourceReaderInterface")
		Marshal.CleanupUnusedObjectsInCurrentContext()
		___BRDebug.ExitMethod2(DebugMode.Normal, "")
		' Marking the object disposed keeps a later Dispose from calling Close a second time.
		Me.disposedValue = True
	End Sub

	Private disposedValue As Boolean ' To detect redundant calls

	' IDisposable
	Protected Overridable Sub Dispose(disposing As Boolean)
		If Not Me.disposedValue Then
			If disposing Then
				Close()
			End If
		End If
		Me.disposedValue = True
	End Sub

	' This code added by Visual Basic to correctly implement the disposable pattern.
	Public Sub Dispose() Implements IDisposable.Dispose
		' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
		Dispose(True)
	End Sub

End Class
