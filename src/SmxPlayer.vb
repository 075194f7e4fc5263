' Plays one audio source, which may be a file, a network stream or a capture endpoint, through a
' shared-mode WASAPI client, and can route the stereo signal to one channel pair of a multichannel
' device. OpenAsync runs OpenInternal on its own thread. That method builds the source reader (or
' the Opus reader) through CreateSourceReaderAsync, opens the render device at the source's sample
' rate, creates the buffer queue and starts PlayerThread. PlayerThread waits 10 ms between passes;
' while Playing it reads one sample through ReadBuffer and EnqueueSample, writes the next queued
' buffer in RenderNextBuffer, tracks loops and decides once when audio has ended. Public commands
' move _state only along pairs marked in _validStateChange, and Seek, Cue and loop exits rebase
' Position through _startPosition and _ClockOffset. Device and session callbacks set _IsEOF and
' _endReachedReason, which the player thread turns into a single AudioEndReached event.
Imports System.Runtime.InteropServices
Imports System.Threading
Imports GaldeLio.Common5
Imports GaldeLio.Smx5.COM
Imports GaldeLio.Smx5.CoreAudio
Imports GaldeLio.Smx5.MediaFoundation

<System.Diagnostics.DebuggerDisplay("{Position} ({State}) ({Source})")>
Public NotInheritable Class SmxPlayer
	Implements IDisposable
	Implements IMFAsyncCallback
	Implements IMMNotificationClient
	Implements IAudioSessionEvents

#Region "Events"
	Public Event BufferingStarted As OnBufferingStartedEventHandler
	Public Event BufferingEnded As OnBufferingEndedEventHandler
	Public Event ConnectStarted As OnConnectStartedEventHandler
	Public Event ConnectEnded As OnConnectEndedEventHandler
	''' <summary>
	''' LoopStarted comes from EnterLoop, and LoopEnded comes from CheckLoops or LeaveLoop. They
	''' fire on the player thread, or on the thread that called Seek or ExitLoop, so a slow handler
	''' delays the next render pass.
	''' </summary>
	Public Event LoopStarted As OnLoopStartedEventHandler
	Public Event LoopEnded As OnLoopEndedEventHandler

	''' <summary>
	''' Occurs when the player has been successfully opened.
	''' </summary>
	''' <seealso cref="OpenAsync(SmxOpenSourceParams)"/>
	''' <seealso cref="SmxPlayerOpenedEventArgs"/>
	Public Event Opened As OnPlayerOpenedEventHandler

	''' <summary>
	''' RaiseEvent calls handlers synchronously on the thread that finished the work, with no
	''' marshalling. Cued fires on the caller of Cue, Started and Paused on their worker threads,
	''' AudioEndReached on the player thread, Stopped inside CloseInternal, Closed on the caller of
	''' Close, and MetadataChanged on the metadata thread.
	''' </summary>
	Public Event Cued As OnPlayerCuedEventHandler
	Public Event Started As OnPlayerStartedEventHandler
	Public Event AudioEndReached As OnPlayerAudioEndReachedEventHandler
	Public Event Paused As OnPlayerPausedEventHandler
	Public Event Seeked As OnPlayerSeekedEventHandler
	Public Event Stopped As OnPlayerStoppedEventHandler
	Public Event Closed As OnPlayerClosedEventHandler
	Public Event MetadataChanged As OnMetadataChangedEventHandler
#End Region

#Region "Fields"
	''' <summary>
	''' Length of one source frame in TimeSpan ticks, rounded to a whole tick in
	''' CreateSourceReaderAsync; SeekInternal aligns seek targets to it.
	''' </summary>
	Private _ticksPerSample As Long
	Private _lastBufferDuration As TimeSpan
	''' <summary>
	''' Held for the whole of an open or a close, so OpenAsync and Close never overlap. OpenAsync
	''' waits at most OpenTimeout for it; Close waits without limit.
	''' </summary>
	Private ReadOnly _FileChangeInProgressSemaphore As New SemaphoreSlim(1)
	Private _openParams As New SmxOpenSourceParams
	''' <summary>
	''' Source frames per level peak. It is one twentieth of the source sample rate, so each peak
	''' covers about 50 ms of audio.
	''' </summary>
	Private _framesPerPeak As Integer
	Private _IsUsingOpusReader As Boolean
	Private _lastBufferRenderTime As Date
	''' <summary>
	''' Int32 slots per output frame. Each Int32 carries one 16-bit left/right pair, so a stereo
	''' output gives 1 and an eight-channel output gives 4.
	''' </summary>
	Private _outputIntsPerFrame As Integer
	''' <summary>
	''' Holds buffers between the reader and the device. It is created at the end of a successful
	''' open and cleared, disposed and set to Nothing in CloseInternal.
	''' </summary>
	Private _bufferQueue As SmxBufferQueue
	Private _AudioClient As IAudioClient
	Private _AudioRenderClient As IAudioRenderClient
	Private _AudioClock As IAudioClock
	Private _SourceResolver As IMFSourceResolver
	Private _MetadataProvider As IMFMetadataProvider
	Private _PresentationDescriptor As IMFPresentationDescriptor
	Private _MediaSource As IMFMediaSource
	Private _AudioStreamVolume As IAudioStreamVolume
	Private _OpusReader As SmxOpusReader
	Private _SourceReaderWrapper As SmxSourceReaderWrapper
	Private _UseSmx As Boolean
	''' <summary>
	''' Device buffer length passed to IAudioClient.Initialize in 100 ns units; RenderNextBuffer
	''' also uses it to work out how many frames the device can still take.
	''' </summary>
	Private _BufferDuration As TimeSpan = Smx.AudioClientBufferSize
	Private _QueuedDuration As TimeSpan
	Private _MMTaskId As UInteger
	Private _AudioClockFrequency As ULong
	''' <summary>
	''' Set when the source has nothing more to give: end of stream, a reader or source error,
	''' device loss, session disconnect or close. EnqueueSample ignores samples while it is set, and
	''' the player thread treats it as the start of the drain-and-finish wait.
	''' </summary>
	Private _IsEOF As Boolean
	Private _Loops As New List(Of SmxLoop)
	''' <summary>
	''' Source position, in ticks, that device clock zero stands for. GetPosition adds device time
	''' to it. SeekInternal sets it to the target, and EnqueueSample then replaces it with the first
	''' sample's own timestamp.
	''' </summary>
	Private _startPosition As PropVariant
	Private _sourceWaveFormat As WAVEFORMATEX
	Private _outputWaveFormat As WAVEFORMATEXTENSIBLE
	''' <summary>
	''' When True, the next enqueued sample's timestamp becomes _startPosition. CheckLoops does
	''' nothing while it is set, so loops are never judged against a position that is still being
	''' rebased.
	''' </summary>
	Private _setStartTime As Boolean
	Private _playedDuration As TimeSpan
	Private _sourceDuration As TimeSpan
	Private _renderDuration As TimeSpan
	Private _state As PlayerStateEnum
	''' <summary>
	''' Written by device and session callbacks, EnqueueSample and CloseInternal, and read by the
	''' player thread to choose the AudioEndReached reason.
	''' </summary>
	Private _endReachedReason As AudioEndReachedReasonEnum
	Private _endReachedDescription As String = ""
	Private _commandLockObj As New Object
	Private _playerNumber As Integer = 1
	Private _appName As String = "GaldeLio Smx 5 Library"
	Private _maxQueueDuration As TimeSpan = Smx.MaxQueueDuration
	Private _audioEndReached As Boolean
	Private _stretch As Boolean
	''' <summary>
	''' _RequestedVolume keeps the last clamped request even while no device is open, so
	''' OpenRenderDevice can apply it. _LastSetVolume changes only after the device accepts the
	''' first channel of the pair.
	''' </summary>
	Private _LastSetVolume As Single = 1.0F
	Private _RequestedVolume As Single = 1.0F
	Private _CanSeek As Boolean
	Private _CanPause As Boolean
	Private _MaxDuration As TimeSpan
#End Region

	''' <summary>
	''' Limit on buffered audio: ReadBuffer stops reading once the queue holds this much. The value
	''' is also forwarded to an open reader wrapper, so a later set replaces the 200 ms that a
	''' line-in wrapper gets at open.
	''' </summary>
	Public Property MaxQueueDuration As TimeSpan
		Get
			Return _maxQueueDuration
		End Get
		Set(value As TimeSpan)
			_maxQueueDuration = value
			If _SourceReaderWrapper IsNot Nothing Then
				_SourceReaderWrapper.MaxQueueDuration = value
			End If
		End Set
	End Property

#Region "Constructor"
	''' <summary>
	''' Fills the transition table, indexed (from, to). OpenAsync, Cue, PauseAsync, PlayAsync, Seek
	''' and Close return without doing anything for unmarked pairs, for example Cued to Pausing,
	''' Cued to Cuing, or Closed to anything but Opening. CueInternal and SeekInternal enter Cuing
	''' and Seeking directly, without consulting the table.
	''' </summary>
	Public Sub New(playerNumber As Integer, appName As String)
		_validStateChange(PlayerStateEnum.Closed, PlayerStateEnum.Opening) = True
		_validStateChange(PlayerStateEnum.Opened, PlayerStateEnum.Cuing) = True
		_validStateChange(PlayerStateEnum.Opened, PlayerStateEnum.Playing) = True
		_validStateChange(PlayerStateEnum.Opened, PlayerStateEnum.Pausing) = True
		_validStateChange(PlayerStateEnum.Opened, PlayerStateEnum.Seeking) = True
		_validStateChange(PlayerStateEnum.Opened, PlayerStateEnum.Closing) = True
		_validStateChange(PlayerStateEnum.Playing, PlayerStateEnum.Cuing) = True
		_validStateChange(PlayerStateEnum.Playing, PlayerStateEnum.Pausing) = True
		_validStateChange(PlayerStateEnum.Playing, PlayerStateEnum.Seeking) = True
		_validStateChange(PlayerStateEnum.Playing, PlayerStateEnum.Closing) = True
		_validStateChange(PlayerStateEnum.Paused, PlayerStateEnum.Closing) = True
		_validStateChange(PlayerStateEnum.Paused, PlayerStateEnum.Cuing) = True
		_validStateChange(PlayerStateEnum.Paused, PlayerStateEnum.Seeking) = True
		_validStateChange(PlayerStateEnum.Paused, PlayerStateEnum.Playing) = True
		_validStateChange(PlayerStateEnum.Cued, PlayerStateEnum.Closing) = True
		_validStateChange(PlayerStateEnum.Cued, PlayerStateEnum.Playing) = True
		_validStateChange(PlayerStateEnum.Cued, PlayerStateEnum.Seeking) = True
		_playerNumber = playerNumber
		If Not String.IsNullOrWhiteSpace(appName) Then
			_appName = appName
		End If

		' cbSize is the extra byte count that the extensible part adds after the basic header,
		' taken from the two marshalled sizes. Tag FFFE marks an extensible format, and mask 3
		' selects front left and front right. Channel count, block alignment and rates are filled
		' in later by OpenRenderDevice.
		_outputWaveFormat.Format.cbSize = CUShort(Marshal.SizeOf(GetType(WAVEFORMATEXTENSIBLE)) - Marshal.SizeOf(GetType(WAVEFORMATEX)))
		_outputWaveFormat.Format.wBitsPerSample = 16
		_outputWaveFormat.wValidBitsPerSample = 16
		_outputWaveFormat.Format.wFormatTag = &HFFFEUS
		_outputWaveFormat.dwChannelMask = 3UI
		_outputWaveFormat.SubFormat = Guids.KSDATAFORMAT_SUBTYPE_PCM
	End Sub
#End Region

#Region "Open"
	''' <summary>
	''' Attempts to open the specified audio source and the output device.
	''' </summary>
	''' <param name="params">An <see cref="SmxOpenSourceParams"/> object containing the parameters for opening the audio sources and setting up the player.</param>
	''' <exception cref="ArgumentException">Thrown if <see cref="SmxOpenSourceParams.AudioSource"/> is a null or empty string.
	''' <para>-or-</para>
	''' <para>Thrown if <see cref="SmxOpenSourceParams.OutputDevice"/> is a null reference.</para>
	''' <para>-or-</para>
	''' <para>Thrown if <see cref="SmxOpenSourceParams.OutputDevice"/> does not specify a render device.</para>
	''' <para>-or-</para>
	''' <para>Thrown if <see cref="SmxOpenSourceParams.SourceType"/> is not a valid <see cref="AudioSourceTypeEnum"/> value.</para>
	''' </exception>
	''' <exception cref="TimeoutException">Thrown if opening the audio source exceeds the open timeout.</exception>
	''' <exception cref="System.ComponentModel.Win32Exception">Thrown if the audio soure could not be opened, but an underlying error occurred
	''' when attempting to open the audio source and/or when accessing the output device.</exception>
	Private Sub OpenInternal(params As SmxOpenSourceParams)
		' Runs on OpenAsync's worker thread with the semaphore already held. The order matters:
		' the source opens first because OpenRenderDevice takes the output sample rate from
		' _sourceWaveFormat, and the channel check needs the device mix format. Any failure closes
		' both source and device and returns _state to its entry value.
		___BRDebug.EnterMethod2(___BRDebug.DebugMode, $"({_playerNumber})")
		Dim entryState As PlayerStateEnum = _state
		Try
			If String.IsNullOrWhiteSpace(params.AudioSource) Then
				Throw New ArgumentException("The Audio Source for the Media was not specified.")
			End If

			If params.OutputDevice Is Nothing Then
				Throw New ArgumentException("No Output Device was specified.")
			End If

			If params.OutputDevice.Type <> Smx.DeviceTypeEnum.Render Then
				Throw New ArgumentException($"The Output Device specified ({params.OutputDevice.Name}) is not a render device.")
			End If

			If Not [Enum].IsDefined(GetType(AudioSourceTypeEnum), params.SourceType) Then
				Throw New ArgumentException($"The source type of the audio ({params.SourceType}) is not supported.")
			End If

			' A Rate other than 1 means time stretching, and only AudioFile sources accept it.
			' AddLoop likewise refuses loops whenever Rate is not 1.
			If params.SourceType <> AudioSourceTypeEnum.AudioFile AndAlso params.Rate <> 1 Then
				Throw New ArgumentException($"Time stretching is not available on a source type of {params.SourceType}.")
			End If

			_state = PlayerStateEnum.Opening
			___BRDebug.Append($"OpenInternal: Changed state to  '{_state}'")
			_openParams = params

			' The Opus reader is chosen by file extension alone, compared in lower case, so
			' "Song.OPUS" qualifies but Opus content under another extension goes through Media
			' Foundation.
			_IsUsingOpusReader = (params.SourceType = AudioSourceTypeEnum.AudioFile AndAlso New IO.FileInfo(params.AudioSource).Extension.ToLower = ".opus")

			' call CreateSourceReader asynchronously
			Dim createSourceReaderTask = CreateSourceReaderAsync(params)
			' WaitAll returns False on timeout. If the task faulted, WaitAll throws an
			' AggregateException instead, and the Catch below rethrows it as a Win32Exception
			' carrying the inner HResult. A TimeoutException built from a task that has not
			' faulted has no inner exception and is rethrown unchanged.
			If Not Task.WaitAll(New Task() {createSourceReaderTask}, CInt(Smx.OpenTimeout.TotalMilliseconds)) Then
				AddEventToEventLog($"Player {_playerNumber} timed out after {Smx.OpenTimeout} opening the audio source '{params.AudioSource}'.")
				Throw New TimeoutException("Failed to open Media.", createSourceReaderTask.Exception)
			End If

			'If rendering through SMx, open the render device now

			OpenRenderDevice(params.OutputDevice, params.Channels)

			' SMX channel n uses device channels 2n and 2n+1, so channel 2 needs at least six
			' device channels. Channel 0 needs two and passes on any stereo device.
			If (CInt(params.Channels) + 1) * 2 > _renderDeviceWaveFormat.nChannels Then
				Throw New ArgumentException($"The Output Device ""{params.OutputDevice.Name}"" does not support SMX Channel {params.Channels}.")
			End If

			_endReachedReason = AudioEndReachedReasonEnum.None
			_IsEOF = False
			_audioEndReached = False
			' Clears the clock origin so Position starts from zero until EnqueueSample or
			' SeekInternal sets it. For line-in, _setStartTime makes the first captured sample's
			' timestamp the origin.
			_startPosition.hVal = 0
			_startPosition.vt = 0
			If params.SourceType = AudioSourceTypeEnum.LineIn Then
				_setStartTime = True
			End If

			_outputDevice = params.OutputDevice
			_stretch = (params.Rate <> 1)

			Try
				' Any failure building the profile or the queue is wrapped in a new exception, so
				' the outer Catch sees an InnerException and reports its HResult as a
				' Win32Exception.
				Dim profile As New SoundTouchProfile(_openParams.PreservePitch, True, _openParams.Rate)
				_bufferQueue = New SmxBufferQueue(Me, profile, AudioClientBufferSize, _sourceWaveFormat, _outputWaveFormat.Format)
			Catch ex As Exception
				___BRDebug.ReportError("initialising the SoundTouchProfile", ex, True)
				Throw New Exception("Error initialising Time Stretch", ex)
			End Try

			_state = PlayerStateEnum.Opened
			___BRDebug.Append($"OpenInternal: Changed state to  '{_state}'")

			' The player thread is a background thread, so it never keeps the process alive on its
			' own. It starts only after the queue exists and _state is Opened.
			' AcquireMetadataAsync returns a completed task for anything other than a stream with
			' a metadata provider.
			_playerThread = New Thread(AddressOf PlayerThread) With {.IsBackground = True}
			_playerThread.Start()
			AcquireMetadataAsync()
		Catch ex As Exception
			___BRDebug.Append2(DebugMode.Normal, $"({_playerNumber}) " & ex.Message)

			' Release device resource on failure
			CloseAudioSource()
			CloseRenderDevice()
			_state = entryState
			___BRDebug.Append($"OpenInternal: Exception: Changed state to  '{_state}'")

			' If there was an InnerException then it should be the cause of it all
			If ex.InnerException IsNot Nothing Then
				' Throw the inner exception as it probably contains more information, and is previously an unhandled exception
				' since it resulted in the creation of the containing exception.
				Throw New System.ComponentModel.Win32Exception(ex.InnerException.HResult, "The audio source or audio render device could not be opened")
			Else
				Throw
			End If
		Finally
			___BRDebug.ExitMethod2(___BRDebug.DebugMode, $"({_playerNumber})")
		End Try
	End Sub

	''' <summary>
	''' Asynchronously opens the specified audio source and the output device.
	''' </summary>
	''' <param name="params">An <see cref="SmxOpenSourceParams"/> object containing the parameters for opening the audio source and setting up the player.</param>
	''' <returns>A <see cref="Task(Of Int32)"/> containing 0 when the audio source was opened, or 1 if the player's state does not allow opening.</returns>
	''' <exception cref="ArgumentException">Thrown when another Open or Close operation is already in progress.</exception>
	''' <exception cref="ObjectDisposedException">Thrown when the <see cref="SmxPlayer"/> is disposed and this method is called.</exception>
	''' <remarks>The audio source is opened on a separate thread. Errors that occur while opening are returned through the
	''' returned <see cref="Task(Of Int32)"/>, and the <see cref="Opened"/> event is raised on success.</remarks>
	Public Function OpenAsync(params As SmxOpenSourceParams) As Task(Of Integer)
		' Returns at once with a task. Validation, device work and the Opened event happen on an
		' AboveNormal worker thread. The semaphore is taken here on the caller's thread and
		' released by the worker, so a second OpenAsync or a Close waits until this open finishes.
		___BRDebug.EnterMethod2(___BRDebug.DebugMode, $"({_playerNumber}, state:{_state})")
		If Not _FileChangeInProgressSemaphore.Wait(Smx.OpenTimeout) Then
			___BRDebug.ExitMethod2(DebugMode.Normal, "Failed - File operation already in progress")
			Throw New ArgumentException("There is already a file operation in progress")
		End If

		Dim res As New TaskCompletionSource(Of Int32)

		' Each early exit here, a disallowed transition or a disposed player, releases the
		' semaphore before returning or throwing, because no worker will run to release it. A
		' disallowed transition completes the task with 1 and raises nothing.
		If Not _validStateChange(_state, PlayerStateEnum.Opening) Then
			___BRDebug.ExitMethod2(___BRDebug.DebugMode, $"not valid State change from {_state} to {PlayerStateEnum.Opening} ({_playerNumber})")
			_FileChangeInProgressSemaphore.Release()
			res.SetResult(1)
			Return res.Task
		End If

		If disposedValue Then
			_FileChangeInProgressSemaphore.Release()
			Throw New ObjectDisposedException("SmxPlayer5.OpenAsync() called on a Disposed instance", "SmxPlayer")
		End If

		Dim sb As New System.Text.StringBuilder
		sb.Append($"Source:{params.AudioSource} ")
		sb.Append($"SourceType:{params.SourceType}, ")
		sb.Append($"Channels:{params.Channels}, ")
		sb.Append($"OpenTimeout:{params.OpenTimeout}, ")
		sb.Append($"Device:{params.OutputDevice?.Name}, ")
		sb.Append($"Rate:{params.Rate}, ")
		sb.Append($"PreservePitch:{params.PreservePitch}")

		___BRDebug.Append2(___BRDebug.DebugMode, $"Params: {sb.ToString()}")

		' The semaphore is released before Opened is raised, so a handler that calls Close or
		' OpenAsync does not block on a semaphore this thread still holds. The released flag stops
		' the Catch from releasing it twice if a handler throws; such an exception faults the task
		' even though the open succeeded.
		Dim openThread As New Thread(Sub()
										 Dim released As Boolean = False
										 Try
											 OpenInternal(params)
											 _FileChangeInProgressSemaphore.Release()
											 released = True
											 RaiseEvent Opened(Me, New SmxPlayerOpenedEventArgs(params.AudioSource, Duration))
											 res.SetResult(0)
										 Catch ex As Exception
											 If Not released Then _FileChangeInProgressSemaphore.Release()
											 ___BRDebug.AppendException2(ex)
											 res.SetException(ex)
										 End Try
									 End Sub) With {.Priority = ThreadPriority.AboveNormal}
		openThread.Start()
		___BRDebug.ExitMethod2(___BRDebug.DebugMode, $"({_playerNumber})")
		Return res.Task
	End Function
#End Region

#Region "Opening the Output Device and IAudioClient"
	''' <summary>
	''' _renderDeviceOpen gates GetPosition. _renderDeviceWaveFormat holds the device mix format
	''' read at open and zeroed on close.
	''' </summary>
	Private _renderDeviceOpen As Boolean
	Private _renderDeviceWaveFormat As WAVEFORMATEX

	''' <summary>
	''' Activates an IAudioClient on the chosen endpoint and initialises it in shared mode. The
	''' output format uses the source sample rate and either the device's channel count or stereo.
	''' Example, an eight-channel device with SMX channel 1 at 44100 Hz: nChannels 8, nBlockAlign
	''' 16, nAvgBytesPerSec 705600, _outputIntsPerFrame 4. It then fetches the render, clock, volume
	''' and session services, reapplies the requested volume and registers for endpoint
	''' notifications.
	''' </summary>
	Private Sub OpenRenderDevice(outputDevice As SmxDeviceInfo, channels As SmxChannelsEnum)
		Dim hr As Integer
		___BRDebug.EnterMethod2(___BRDebug.DebugMode, $"({_playerNumber})")
		Dim audioClientObject As Object = Nothing
		Dim pDevice As IMMDevice = Nothing
		Dim pMixFormat As IntPtr = IntPtr.Zero
		Try
			Dim streamFlags As AudioClientStreamFlags
			Smx.MMDeviceEnumerator.GetDevice(outputDevice.ID, pDevice)
			Dim serviceObject As Object
			pDevice.Activate(Guids.IID_IAudioClient, CLS_CTX.INPROC_SERVER, IntPtr.Zero, audioClientObject)
			_AudioClient = TryCast(audioClientObject, IAudioClient)
			If _AudioClient Is Nothing Then
				Throw New InvalidOperationException($"Could not acquire the render device '{outputDevice.Name}'")
			End If

			_AudioClient.GetMixFormat(pMixFormat)
			_renderDeviceWaveFormat = CType(Marshal.PtrToStructure(pMixFormat, GetType(WAVEFORMATEX)), WAVEFORMATEX)

			' SMX routing is used only when the device has more than two channels and a non-zero
			' SMX channel was asked for. Otherwise PostProcessBuffer writes one Int32 per frame,
			' densely.
			_UseSmx = _renderDeviceWaveFormat.nChannels > 2 AndAlso CInt(channels) > 0

			_outputWaveFormat.Format.nSamplesPerSec = _sourceWaveFormat.nSamplesPerSec
			' Channel 0 always outputs plain stereo. Any other channel takes the device's full
			' channel count, so the selected pair can be placed among the others.
			_outputWaveFormat.Format.nChannels = CUShort(If(CInt(channels) <> 0, CInt(_renderDeviceWaveFormat.nChannels), 2))
			_outputWaveFormat.Format.nBlockAlign = CUShort(_outputWaveFormat.Format.nChannels * (_outputWaveFormat.Format.wBitsPerSample / 8))
			_outputWaveFormat.Format.nAvgBytesPerSec = _outputWaveFormat.Format.nSamplesPerSec * _outputWaveFormat.Format.nBlockAlign
			' Each Int32 holds two 16-bit samples, so the frame's bytes are divided by four.
			' Example: six channels give 12 bytes and 3 slots.
			_outputIntsPerFrame = CInt(_outputWaveFormat.Format.nBlockAlign / 4)

			serviceObject = Nothing
			streamFlags = AudioClientStreamFlags.SrcDefaultQuality Or AudioClientStreamFlags.AutoConvertPcm

			' hr is captured by the lambda, so the Initialize result reaches ThrowExceptionForHR
			' below whether the call ran here or on the helper thread.
			Dim initialiseAudioClient = Sub()
											' The duration is in 100 ns units, the same unit as
											' TimeSpan ticks.
											' AutoConvertPcm lets the source rate differ from the
											' device mix rate.
											hr = _AudioClient.Initialize(AUDCLNT_SHAREMODE.AUDCLNT_SHAREMODE_SHARED, CUInt(streamFlags), _BufferDuration.Ticks, 0, _outputWaveFormat.Format, Guid.Empty)
										End Sub

			' Initialize is always made from an STA thread. If the caller is not STA, a
			' short-lived STA thread runs it and is joined, so the method still behaves
			' synchronously.
			If Thread.CurrentThread.GetApartmentState() <> ApartmentState.STA Then
				___BRDebug.Append2(___BRDebug.DebugMode, "Initialising AudioClient on a new STA thread.")
				Dim initThread As New Thread(AddressOf initialiseAudioClient.Invoke)
				initThread.SetApartmentState(ApartmentState.STA)
				initThread.Start()
				initThread.Join()
			Else
				initialiseAudioClient()
			End If
			Marshal.ThrowExceptionForHR(hr)

			' The same serviceObject variable is reused for each GetService call; each result is
			' cast before the next call overwrites it.
			_AudioClient.GetService(Guids.IID_IAudioRenderClient, serviceObject)
			_AudioRenderClient = DirectCast(serviceObject, IAudioRenderClient)
			_AudioClient.GetService(Guids.IID_IAudioClock, serviceObject)
			_AudioClock = DirectCast(serviceObject, IAudioClock)
			_AudioClient.GetService(Guids.IID_IAudioStreamVolume, serviceObject)
			_AudioStreamVolume = DirectCast(serviceObject, IAudioStreamVolume)

			' The session control is optional. If it cannot be obtained or registered, the error
			' is ignored and session-disconnect notifications never arrive.
			Try
				_AudioClient.GetService(Guids.IID_IAudioSessionControl, serviceObject)
				_AudioSessionControl = DirectCast(serviceObject, IAudioSessionControl)
				_AudioSessionControl.RegisterAudioSessionNotification(Me)
			Catch ex As Exception
			End Try

			' The clock frequency is the divisor GetPosition uses to turn device position units
			' into seconds.
			_AudioClock.GetFrequency(_AudioClockFrequency)
			' The state is Opening here, so SetVolume goes past its closed check and applies the
			' volume requested before the device existed.
			SetVolume(_RequestedVolume)

			' A failed registration is logged but not fatal; device removal and state changes then
			' go unreported to this player.
			hr = Smx.MMDeviceEnumerator.RegisterEndpointNotificationCallback(Me)
			_mmNotificationRegistered = (hr = 0)
			If Not _mmNotificationRegistered Then
				___BRDebug.Append2(___BRDebug.DebugMode, $"Failed to register rendering device for notification callback: 0x{hr.ToString("X8")} {Marshal.GetExceptionForHR(hr).Message}")
			End If

			_renderDeviceOpen = True
		Catch ex As Exception
			___BRDebug.AppendException2(ex)
			CloseRenderDevice()
			Throw
		Finally
			' Runs on success and on failure: frees the mix-format memory returned by GetMixFormat
			' and releases the device object. Only the client and its services are kept.
			Marshal.FreeCoTaskMem(pMixFormat)
			FinalReleaseComObject(pDevice, "pDevice")
			___BRDebug.ExitMethod2(___BRDebug.DebugMode, $"({_playerNumber})")
		End Try
	End Sub

	''' <summary>
	''' Releases every device-side COM object and unregisters both kinds of notification, then
	''' zeroes the mix format and the output-derived fields. It is called on open failure as well as
	''' on close, so it runs against whatever subset OpenRenderDevice had created. _RequestedVolume
	''' and _outputWaveFormat are kept for the next open.
	''' </summary>
	Private Sub CloseRenderDevice()
		___BRDebug.EnterMethod2(___BRDebug.DebugMode, $"({_playerNumber})")

		FinalReleaseComObject(_AudioClient, "_AudioClient")
		FinalReleaseComObject(_AudioRenderClient, "_AudioRenderClient")
		FinalReleaseComObject(_AudioClock, "_AudioClock")
		FinalReleaseComObject(_AudioStreamVolume, "_AudioStreamVolume")

		' Unregistering the endpoint callback stops the IMMNotificationClient calls that read
		' _outputDevice, which is set to Nothing below.
		If _mmNotificationRegistered Then
			If Smx.MMDeviceEnumerator IsNot Nothing Then
				Smx.MMDeviceEnumerator.UnregisterEndpointNotificationCallback(Me)
			End If
			_mmNotificationRegistered = False
		End If

		If _AudioSessionControl IsNot Nothing Then
			Try
				_AudioSessionControl.UnregisterAudioSessionNotification(Me)
			Catch ex As Exception
				___BRDebug.Append2(___BRDebug.DebugMode, $"Did not unregister for Audio Session notifications: {ex.Message}")
			End Try
			FinalReleaseComObject(_AudioSessionControl, "_AudioSessionControl")
		End If

		_mmNotificationRegistered = False
		_AudioClockFrequency = 0
		_renderDeviceWaveFormat.cbSize = 0
		_renderDeviceWaveFormat.nAvgBytesPerSec = 0
		_renderDeviceWaveFormat.nBlockAlign = 0
		_renderDeviceWaveFormat.nChannels = 0
		_renderDeviceWaveFormat.nSamplesPerSec = 0
		_renderDeviceWaveFormat.wBitsPerSample = 0
		_renderDeviceWaveFormat.wFormatTag = 0
		_outputIntsPerFrame = 0
		_outputDevice = Nothing
		_renderDeviceOpen = False
		_MMTaskId = 0

		___BRDebug.ExitMethod2(___BRDebug.DebugMode, $"({_playerNumber})")
	End Sub

	Private Sub CreateThreadAffineComObjects()
	End Sub

	Private Sub FreeThreadAffineComObjects()
	End Sub
#End Region

#Region "Cue"

	''' <summary>
	''' Prepares playback from cueToTime. The player is restarted through PlayAsync only if it was
	''' Playing. The call returns silently when the table disallows Cuing, which includes calling it
	''' again from Cued.
	''' </summary>
	Public Sub Cue(cueToTime As TimeSpan)
		___BRDebug.EnterMethod2(___BRDebug.DebugMode, $"({_playerNumber}) cueToTime: {cueToTime}, state:{_state}")
		If Not _validStateChange(_state, PlayerStateEnum.Cuing) Then
			___BRDebug.ExitMethod2(___BRDebug.DebugMode, $"not valid State change from {_state} to {PlayerStateEnum.Cuing} ({_playerNumber})")
			Exit Sub
		End If

		CueInternal(cueToTime)

		___BRDebug.ExitMethod2(___BRDebug.DebugMode, $"({_playerNumber})")
	End Sub

	''' <summary>
	''' Negative times clamp to zero. Because _state is already Cuing when SeekInternal records its
	''' entry state, SeekInternal leaves the audio client stopped; CueBufferCount reads then prefill
	''' the queue. The final state follows the entry state: Paused stays Paused, Playing becomes
	''' Cued and is restarted by PlayAsync, and anything else becomes Cued. On failure _state
	''' reverts and the exception propagates.
	''' </summary>
	Private Sub CueInternal(cueToTime As TimeSpan)
		___BRDebug.EnterMethod2(___BRDebug.DebugMode, $"({_playerNumber}) cueToTime: {cueToTime}")
		If cueToTime < TimeSpan.Zero Then
			cueToTime = TimeSpan.Zero
		End If

		Dim entryState As PlayerStateEnum = _state
		Try
			_state = PlayerStateEnum.Cuing
			___BRDebug.Append($"Changed state to  '{_state}'")

			If Not _IsUsingOpusReader AndAlso _SourceReaderWrapper IsNot Nothing Then
				_SourceReaderWrapper.DoFlush()
			End If

			SeekInternal(cueToTime)

			If Not _IsUsingOpusReader Then
				_SourceReaderWrapper.Start()
			End If

			For index As Integer = 1 To Smx.CueBufferCount
				ReadBuffer()
			Next

			If entryState = PlayerStateEnum.Paused Then
				_state = PlayerStateEnum.Paused
				___BRDebug.Append($"Changed state to  '{_state}'")
			ElseIf entryState = PlayerStateEnum.Playing Then
				_state = PlayerStateEnum.Cued
				___BRDebug.Append($"Changed state to  '{_state}'")
				PlayAsync()
			Else
				_state = PlayerStateEnum.Cued
				___BRDebug.Append($"Changed state to  '{_state}'")
			End If

			RaiseEvent Cued(Me, New SmxPlayerCuedEventArgs())
		Catch ex As Exception
			_state = entryState
			___BRDebug.Append($"Changed state to  '{_state}'")
			___BRDebug.AppendException2(ex)
			Throw
		Finally
			___BRDebug.ExitMethod2(___BRDebug.DebugMode, $"({_playerNumber})")
		End Try
	End Sub

#End Region

#Region "Play"

	''' <summary>
	''' Runs for the life of one open and drives rendering. While Playing it reads a sample, renders
	''' one queued buffer and checks loops and end conditions on each pass. While Paused it only
	''' reads. It exits when the state becomes Closing or Closed or an end condition clears
	''' keepThreadAlive. AudioEndReached is raised at most once per thread, with the reason chosen
	''' below.
	''' </summary>
	Private Sub PlayerThread()
		___BRDebug.EnterMethod2(___BRDebug.DebugMode, $"({_playerNumber})")

		Dim keepThreadAlive As Boolean = True
		Dim metRenderEvent As New ManualResetEvent(False)
		Dim avAudioTaskIndex As UInteger
		Dim mmcssHandle As IntPtr
		Dim useMMCSS As Boolean = Smx.UseMMCSS
		Dim endReached As Boolean = False
		Dim endReachedRaised As Boolean = False
		Dim audioEndReason As AudioEndReachedReasonEnum = AudioEndReachedReasonEnum.None

		_lastBufferRenderTime = DateAndTime.Now

		' Eager COM cleanup is turned off for this thread, except under Mono, where the call is
		' skipped.
		If Type.GetType("Mono.Runtime") Is Nothing Then Thread.CurrentThread.DisableComObjectEagerCleanup()

		' BeginThreadAffinity pins the managed thread to its OS thread for MMCSS. The three
		' handled return values are the failures named in their messages; after any of them
		' affinity is released again. Any other value is kept as the handle and reverted when the
		' thread ends.
		If useMMCSS Then
			Thread.BeginThreadAffinity()
			mmcssHandle = NativeMethods.AvSetMmThreadCharacteristics(Smx.MMCSSClassName, avAudioTaskIndex)

			Select Case mmcssHandle.ToInt64()
				Case 1550
					___BRDebug.Append2(___BRDebug.DebugMode, $"Renderer: Not using MMCSS as Task Name '{Smx.MMCSSClassName}' is invalid.")
					useMMCSS = False
				Case 1314
					___BRDebug.Append2(___BRDebug.DebugMode, $"Renderer: Not using MMCSS as privilege not held.")
					useMMCSS = False
				Case 1551
					___BRDebug.Append2(___BRDebug.DebugMode, $"Renderer: Not using MMCSS as Task Index is invalid.")
					useMMCSS = False
				Case Else
					___BRDebug.Append2(___BRDebug.DebugMode, $"Renderer: Using MMCSS Task Name '{Smx.MMCSSClassName}'")
			End Select

			If Not useMMCSS Then
				Thread.EndThreadAffinity()
			End If
		Else
			___BRDebug.Append2(___BRDebug.DebugMode, $"Renderer: Not using MMCSS as UseMMCSS is not set.")
		End If

		Do While keepThreadAlive
			' While ExitLoop is rearranging the loop and the queue, the whole state handling is
			' skipped for that pass, so nothing is read or rendered until _dumpingLoop clears.
			If Not _dumpingLoop Then

				Select Case _state

					' Closing is the normal way out. An AudioEndReached event is produced here
					' only when the stored reason is FromCloseMethod and no event was raised
					' earlier in this thread; otherwise the thread ends without one.
					Case PlayerStateEnum.Closed, PlayerStateEnum.Closing
						If _endReachedReason = AudioEndReachedReasonEnum.FromCloseMethod Then
							audioEndReason = _endReachedReason
							_endReachedDescription = "Player is being closed"
							endReached = True

						End If

						keepThreadAlive = False

					Case PlayerStateEnum.Playing
						endReached = False

						Dim pos As TimeSpan

						' Position is sampled once per pass and shared by CheckLoops and the
						' MaxDuration test, so both judge the same instant.
						pos = Position

						CheckLoops(pos)

						Dim renderResult As Integer

						ReadBuffer()

						renderResult = RenderNextBuffer()
						' A device invalidation reported by the render call raises the event but,
						' unlike the error branches below, does not clear keepThreadAlive.
						If renderResult = CInt(HResult.AUDCLNT_E_DEVICE_INVALIDATED) Then
							audioEndReason = AudioEndReachedReasonEnum.DeviceInvalidated
							_endReachedDescription = "Render Device Invalidated"
							endReached = True

						ElseIf _MaxDuration > TimeSpan.Zero AndAlso pos >= _MaxDuration Then
							audioEndReason = AudioEndReachedReasonEnum.MaxDuration
							_endReachedDescription = "MaxDuration reached"
							endReached = True
						Else
							' RenderDeviceError and DeviceRemoved come from the endpoint
							' callbacks. They end the thread at once, without waiting for queued
							' audio to drain.
							Select Case _endReachedReason
								Case AudioEndReachedReasonEnum.RenderDeviceError
									audioEndReason = _endReachedReason
									_endReachedDescription = "Render Device Error (0x" & renderResult.ToString("X8") & ")"
									endReached = True
									keepThreadAlive = False
								Case AudioEndReachedReasonEnum.DeviceRemoved
									audioEndReason = _endReachedReason
									_endReachedDescription = "Render Device Removed"
									endReached = True
									keepThreadAlive = False
								Case Else

									' This handles the following AudioEndReachedReason members:
									' AudioEndReachedReasonEnum.EndOfSource
									' AudioEndReachedReasonEnum.SessionDeviceRemoval
									' AudioEndReachedReasonEnum.SessionExclusiveModeOverride
									' AudioEndReachedReasonEnum.SessionFormatChanged
									' AudioEndReachedReasonEnum.SessionServerShutdown
									' AudioEndReachedReasonEnum.SessionSessionDisconnected
									' AudioEndReachedReasonEnum.SessionSessionLogoff
									' AudioEndReachedReasonEnum.SourceError
									' AudioEndReachedReasonEnum.UserRequest
									' AudioEndReachedReasonEnum.None
									If Smx.StarvationThreshold > TimeSpan.Zero AndAlso (_lastBufferRenderTime + Smx.StarvationThreshold + Smx.AudioClientBufferSize < DateAndTime.Now) Then
										' Starvation means no buffer has reached the device for
										' longer than StarvationThreshold plus one device buffer.
										' Example: a 2 s threshold with a 100 ms buffer ends
										' playback 2.1 s after the last successful write. A
										' threshold of zero disables the check.
										audioEndReason = AudioEndReachedReasonEnum.Starvation
										_endReachedDescription = "Starvation"
										endReached = True
										keepThreadAlive = False
									ElseIf _IsEOF Then
										' note: we will be here constantly once we have reached the EOF.
										Dim paddingFrames As UInteger
										' Once the source is exhausted, each pass asks how much
										' audio the device still holds. The end is declared only
										' when padding reaches zero, so everything already written
										' is heard first.
										Dim hrQuery As Integer = _AudioClient.GetCurrentPadding(paddingFrames)

										If hrQuery = CInt(HResult.AUDCLNT_E_DEVICE_INVALIDATED) Then
											audioEndReason = AudioEndReachedReasonEnum.DeviceInvalidated
											_endReachedDescription = "Render Device Invalidated"
											endReached = True
											keepThreadAlive = False
										ElseIf paddingFrames <= 0 Then
											' there are no queued render buffers in the audio device.  
											Thread.Sleep(CInt(_lastBufferDuration.TotalMilliseconds))

											' The sleep above lets the last buffer finish. For a
											' true end of source, PostRenderWait adds a further
											' delay; metRenderEvent is a local event that nothing
											' sets, so the delay is a plain timed wait.
											If _endReachedReason = AudioEndReachedReasonEnum.EndOfSource Then
												If Smx.PostRenderWait > TimeSpan.Zero Then

													___BRDebug.Append2(___BRDebug.DebugMode, $"Renderer: PostRenderWait is set, waiting for {Smx.PostRenderWait}")

													metRenderEvent.WaitOne(Smx.PostRenderWait)

												End If
											End If

											' The reason is whatever _endReachedReason holds, for
											' example EndOfSource, SourceError or a session
											' reason. _endReachedDescription keeps whatever was
											' last written to it.
											audioEndReason = _endReachedReason
											endReached = True
											keepThreadAlive = False
										End If
									End If
							End Select
						End If

					' While Paused the source keeps being read into the queue, up to
					' MaxQueueDuration. For line-in, EnqueueSample clears the queue on every such
					' read, leaving only the newest sample.
					Case PlayerStateEnum.Paused
						endReached = False
						ReadBuffer()
				End Select
			End If

			' endReachedRaised makes the event fire once per thread. _audioEndReached stays True
			' until SeekInternal, the next open or CloseAudioSource clears it.
			If endReached AndAlso Not endReachedRaised Then
				_audioEndReached = True
				endReached = False
				endReachedRaised = True

				___BRDebug.Append2(___BRDebug.DebugMode, $"Raising AudioEndReached event {audioEndReason} ({_playerNumber})")

				RaiseEvent AudioEndReached(Me, New SmxPlayerAudioEndReachedEventArgs(audioEndReason, _endReachedDescription, Position))
			End If

			If keepThreadAlive Then
				' The wait never ends early because metRenderEvent is never set; it works as a 10
				' ms pacing sleep.
				metRenderEvent.WaitOne(10)
			End If
		Loop

		If useMMCSS Then
			NativeMethods.AvRevertMmThreadCharacteristics(mmcssHandle)
			Thread.EndThreadAffinity()
		End If

		metRenderEvent.Dispose()

		___BRDebug.ExitMethod2(___BRDebug.DebugMode, $"({_playerNumber})")
	End Sub

	''' <summary>
	''' Returns 1 when the queue is empty and AUDCLNT_E_BUFFER_TOO_LARGE when the device lacks room.
	''' Otherwise it returns the GetBuffer HRESULT (0 on success) or the HResult of any thrown call.
	''' The front buffer is removed only after a successful copy, so a full device simply delays it
	''' to a later pass. Example: a 100 ms device buffer at 48000 Hz holds 4800 frames; with 3000
	''' padded, 1800 are free, so a 1024-frame buffer goes in and a 2048-frame buffer waits.
	''' </summary>
	Private Function RenderNextBuffer() As Integer
		Dim hr As Integer = 1
		Dim abuffer As AudioBuffer = Nothing

		Try
			abuffer = _bufferQueue.GetNext()
			If abuffer Is Nothing Then
				Return hr
			End If

			Dim numFramesPadding As UInteger
			hr = _AudioClient.GetCurrentPadding(numFramesPadding)
			Marshal.ThrowExceptionForHR(hr)

			' Data is an Int32 array, so its byte length is four times its count. Example: 3000
			' slots of a six-channel output (nBlockAlign 12) are 12000 bytes, or 1000 frames.
			Dim numFramesAvailable As UInteger = CUInt((abuffer.Data.Length * 4) / _outputWaveFormat.Format.nBlockAlign)
			Dim numFramesFree As Double = _BufferDuration.TotalSeconds * _outputWaveFormat.Format.nSamplesPerSec - numFramesPadding

			If numFramesFree < numFramesAvailable Then
				Return CInt(HResult.AUDCLNT_E_BUFFER_TOO_LARGE)
			End If

			Dim pData As IntPtr
			hr = _AudioRenderClient.GetBuffer(numFramesAvailable, pData)
			If hr = 0 Then
				Marshal.Copy(abuffer.Data, 0, pData, abuffer.Data.Length)

				_AudioRenderClient.ReleaseBuffer(numFramesAvailable, AudioClientBufferFlags.None)

				_lastBufferRenderTime = DateAndTime.Now

				_bufferQueue.RemoveFront()
				_lastBufferDuration = abuffer.Duration
			End If
		Catch ex As Exception
			hr = ex.HResult
			___BRDebug.Append2(DebugMode.Maximum, $"RenderNextBuffer: 0x{ex.HResult.ToString("X8")}: {ex.Message}")

		End Try

		Return hr
	End Function

	''' <summary>
	''' Pulls at most one sample from the active reader and hands it to EnqueueSample. At Rate 1 it
	''' stops at EOF. When stretching, the early exit applies only once the queue also has no
	''' unprocessed samples and no queued audio. It never reads past MaxQueueDuration, and
	''' exceptions are logged and swallowed so the player thread keeps running.
	''' </summary>
	Private Sub ReadBuffer()
		Try
			If _openParams.Rate.Equals(1.0F) Then
				If _IsEOF Then
					Exit Sub
				End If
			Else
				If _IsEOF AndAlso (_bufferQueue.UnprocessedSamples = 0) AndAlso (_bufferQueue.Queued = TimeSpan.Zero) Then
					Exit Sub
				End If
			End If

			If _bufferQueue.Queued >= MaxQueueDuration Then
				Exit Sub
			End If

			If _IsUsingOpusReader Then
				If _OpusReader IsNot Nothing Then
					EnqueueSample(_OpusReader.GetSample())
				End If
			ElseIf _SourceReaderWrapper IsNot Nothing Then
				Dim sampleInfo As SmxSampleInfo = _SourceReaderWrapper.GetSample()
				If sampleInfo IsNot Nothing Then
					EnqueueSample(sampleInfo)
				End If
			End If
		Catch ex As Exception
			___BRDebug.Append2(DebugMode.Maximum, $"ReadBuffer: {ex.Message}")
		End Try
	End Sub

	''' <summary>
	''' Stops the audio client on a worker thread. The device keeps its queued audio unless the
	''' source is line-in, where Reset discards it. The task completes with 1 for a disallowed
	''' transition, 0 on success, or faults if Stop fails. It completes with SMX5_E_INVALID_STATE if
	''' the state is not Playing when the worker runs, which also happens from Opened even though
	''' the table allows that transition.
	''' </summary>
	Public Function PauseAsync() As Task(Of Integer)
		___BRDebug.EnterMethod2(___BRDebug.DebugMode, $"({_playerNumber})")
		Dim res As New TaskCompletionSource(Of Int32)
		If Not _validStateChange(_state, PlayerStateEnum.Pausing) Then
			res.SetResult(1)
			___BRDebug.ExitMethod2(___BRDebug.DebugMode, $"not valid State change from {_state} to {PlayerStateEnum.Pausing} ({_playerNumber})")
			Return res.Task
		End If

		Dim result As Integer = 0
		Dim pauseThread As New Thread(Sub()
										   Try
											   ' The state is checked again on the worker thread
											   ' because it may have changed since the transition
											   ' check. Anything other than Playing completes with
											   ' SMX5_E_INVALID_STATE.
											   If _state = PlayerStateEnum.Playing Then
												   result = _AudioClient.Stop()
												   Marshal.ThrowExceptionForHR(result)
												   _state = PlayerStateEnum.Paused
												   ___BRDebug.Append($"PauseAsync thread: Changed state to  '{_state}'")

												   System.Threading.Thread.SpinWait(1)
												   If _openParams.SourceType = AudioSourceTypeEnum.LineIn Then
													   _AudioClient.Reset()
												   End If
												   RaiseEvent Paused(Me, New SmxPlayerPausedEventArgs)
											   Else
												   result = Errors.SMX5_E_INVALID_STATE
											   End If
											   res.SetResult(result)
										   Catch ex As Exception
											   ___BRDebug.Append2(DebugMode.Maximum, $"0x{ex.HResult.ToString("X8")} : {ex.Message}")
											   res.SetException(ex)
										   End Try
									   End Sub)
		pauseThread.Start()
		___BRDebug.ExitMethod2(___BRDebug.DebugMode, $"({_playerNumber})")
		Return res.Task
	End Function

	''' <summary>
	''' Starts the device from Cued or Paused on a worker thread and sets Playing only when
	''' IAudioClient.Start returns 0; otherwise the task carries that HRESULT and the state is
	''' unchanged. Any other state completes with 0 without starting. A paused line-in source drops
	''' its queue first. _lastBufferRenderTime is reset before Start, so time spent stopped does not
	''' count as starvation.
	''' </summary>
	Public Function PlayAsync() As Task(Of Integer)
		Dim res As New TaskCompletionSource(Of Int32)
		If Not _validStateChange(_state, PlayerStateEnum.Playing) Then
			res.SetResult(1)
			Return res.Task
		End If
		Dim playResult As Integer = 0
		Dim playThread As New Thread(Sub()
										 Try
											 Select Case _state
												 Case PlayerStateEnum.Cued, PlayerStateEnum.Paused
													 If _state = PlayerStateEnum.Paused AndAlso _openParams.SourceType = AudioSourceTypeEnum.LineIn Then
														 _bufferQueue.Clear()
													 End If
													 Thread.SpinWait(2)
													 _SourceReaderWrapper?.Start()
													 _lastBufferRenderTime = DateAndTime.Now
													 playResult = _AudioClient.Start()
													 If playResult = 0 Then
														 _state = PlayerStateEnum.Playing
														 ___BRDebug.Append($"PlayAsync thread: Changed state to  '{_state}'")

														 RaiseEvent Started(Me, New SmxPlayerStartedEventArgs())
													 End If
											 End Select
											 res.SetResult(playResult)
										 Catch ex As Exception
											 ___BRDebug.Append2(DebugMode.Maximum, $"0x{ex.HResult.ToString("X8")} : {ex.Message}")
											 res.SetException(ex)
										 End Try
									 End Sub)
		playThread.Start()
		___BRDebug.ExitMethod2(___BRDebug.DebugMode, $"({_playerNumber})")
		Return res.Task
	End Function
#End Region

#Region "Volume"
	''' <summary>
	''' Clamps to 0..1 and stores the request before anything else, so a value set while no device
	''' is open is applied by the next OpenRenderDevice. It sets the two device channels of the
	''' selected pair: channel 0 sets 0 and 1, channel 1 sets 2 and 3. Returns -1 while closing or
	''' closed and 1 when no volume interface exists. Otherwise it returns the last SetChannelVolume
	''' HRESULT; an exception leaves the result as it was.
	''' </summary>
	Public Function SetVolume(newVolume As Single) _
	 As Integer

		' Clamp the new volume level to values from 0 to 1.
		newVolume = Math.Max(Math.Min(newVolume, 1.0F), 0F)

		_RequestedVolume = newVolume

		Select Case _state

			Case PlayerStateEnum.Closing, PlayerStateEnum.Closed
				Return -1
			Case Else
				Dim result As Integer = 1
				Dim openParams As SmxOpenSourceParams = _openParams
				Try
					If _AudioStreamVolume IsNot Nothing AndAlso openParams IsNot Nothing Then
						Dim channel As UInteger = CUInt(CInt(openParams.Channels) * 2)
						result = _AudioStreamVolume.SetChannelVolume(channel, newVolume)
						If result = 0 Then
							result = _AudioStreamVolume.SetChannelVolume(channel + 1, newVolume)
							_LastSetVolume = newVolume
						End If
					End If
				Catch ex As Exception
				End Try
				Return result
		End Select
	End Function

	''' <summary>
	''' Gets the last volume level successfully set with a <see cref="SetVolume(Single)"/> method call.
	''' </summary>
	''' <value>A <see cref="Single"/> containing the last volume level set with a <see cref="SetVolume(Single)"/> method call.
	''' Valid values are between 0.0 and 1.0, though 1.0 can represent 100% or more volume.</value>
	Public ReadOnly Property LastSetVolume As Single
		Get
			Return _LastSetVolume
		End Get
	End Property
#End Region

#Region "Loops"
	''' <summary>
	''' Defines a segment of the audio to be played more than once.
	''' </summary>
	''' <param name="loopStart">A <see cref="TimeSpan"/> containing the start of the loop, relative to the start of the audio.
	''' If the loop would end too close to the end of the audio, <paramref name="loopStart"/> is moved earlier during this method call
	''' so that the loop ends at least the minimum distance before the end of the audio.</param>
	''' <param name="loopDuration">A <see cref="TimeSpan"/> containing the duration of the loop.</param>
	''' <param name="repeats">An <see cref="UInt32"/> containing the number of times the loop should be repeated.</param>
	''' <param name="reference">An <see cref="Int32"/> to receive the reference number of the loop.</param>
	''' <exception cref="InvalidOperationException"></exception>
	Public Sub AddLoop(ByRef loopStart As TimeSpan, loopDuration As TimeSpan, repeats As UInteger, ByRef reference As Integer)
		' Only AudioFile sources at Rate 1 in the Opened or Cued state accept loops, within the
		' count, duration and repeat limits. loopStart is ByRef and is moved earlier when the loop
		' would end within MinLoopEndBeforeAudioEnd of the end. Example: a 180 s source with a 5 s
		' gap and a 10 s loop asked at 170 s would end at 180 s, so its start becomes 165 s.
		' References are Count + 1 at insertion, so they start at 1 and stay unique until
		' ClearLoops.
		___BRDebug.EnterMethod2(___BRDebug.DebugMode, $"({_playerNumber})")
		Try
			Select Case _state
				Case PlayerStateEnum.Opened, PlayerStateEnum.Cued
					If _openParams.SourceType <> AudioSourceTypeEnum.AudioFile Then
						Throw New InvalidOperationException("Loops cannot be added to this audio source type.")
					End If
					If _Loops.Count = MaxLoops Then
						Throw New InvalidOperationException($"There are already {MaxLoops} loops in this audio.")
					End If
					If loopDuration < MinLoopDuration Then
						Throw New InvalidOperationException($"The loop is shorter than the minimum duration of {MinLoopDuration}.")
					End If
					If loopDuration > MaxLoopDuration Then
						Throw New InvalidOperationException($"The loop is longer than the maximum duration of {MaxLoopDuration}.")
					End If
					If repeats < 1 Then
						Throw New InvalidOperationException($"The loop must have at least one iteration.")
					End If
					If repeats > MaxLoopRepeats Then
						Throw New InvalidOperationException($"The loop cannot have more than {MaxLoopRepeats} iterations.")
					End If
					If _openParams.Rate <> 1 Then
						Throw New InvalidOperationException("Cannot add loops if time stretching.")
					End If

					If (loopStart + loopDuration) > _sourceDuration - MinLoopEndBeforeAudioEnd Then
						loopStart = _sourceDuration - MinLoopEndBeforeAudioEnd - loopDuration
					End If

					Dim index As Integer = _Loops.Count + 1
					Dim loop_ As New SmxLoop
					loop_.ExitedType = LoopExitedType.None
					loop_.RepeatsAdditional = 0
					loop_.RepeatsDone = 0
					loop_.RepeatsRead = 0
					loop_.HavePeaks = False
					loop_.Start = loopStart
					loop_.End = loopStart + loopDuration
					loop_.RepeatCount = repeats
					loop_.Reference = index
					loop_.IsEnabled = True
					_Loops.Add(loop_)

					___BRDebug.Append2(___BRDebug.DebugMode, $"Added loop from {loopStart} to {loopDuration} with {repeats} iterations.")
					reference = index
				Case Else
					Throw New InvalidOperationException($"Loops cannot be added while the player is in the {_state} state.")
			End Select
		Catch ex As Exception
			___BRDebug.Append2(DebugMode.Normal, $"Failed to add loop:{ex.Message}")
			Throw
		Finally
			___BRDebug.ExitMethod2(___BRDebug.DebugMode, $"({_playerNumber})")
		End Try
	End Sub

	''' <summary>
	''' Indexed by the numeric values of PlayerStateEnum as (from, to), with ten entries per side.
	''' Every pair not set in the constructor is False.
	''' </summary>
	Private _validStateChange(9, 9) As Boolean

	''' <summary>
	''' Toggles the first loop with the given reference. Disabled loops are skipped by CheckLoops,
	''' EnqueueSample, ExitLoop and LeaveLoop.
	''' </summary>
	Public Function EnableLoop(loopReference As Integer, enable As Boolean) As Integer
		For i As Integer = 0 To _Loops.Count - 1
			If _Loops(i).Reference = loopReference Then
				_Loops(i).IsEnabled = enable
				Exit For
			End If
		Next
	End Function

	''' <summary>
	''' Runs on the player thread with the rate-adjusted position. A loop is entered when no loop is
	''' active, the loop is not yet exited and the position lies inside it. When the position
	''' reaches the active loop's end, one repeat is counted. If more repeats remain, the loop
	''' length is added to _ClockOffset, because the device clock keeps counting while EnqueueSample
	''' has already rewound the reader. Example: for a loop from 10 s to 14 s at position 14 s, the
	''' offset grows by 4 s and Position reads 10 s.
	''' </summary>
	Private Sub CheckLoops(currentPosition As TimeSpan)
		If _state = PlayerStateEnum.Seeking OrElse _setStartTime OrElse _dumpingLoop Then
			Exit Sub
		End If

		For index As Integer = 0 To _Loops.Count - 1
			Dim Loop_ As SmxLoop = _Loops(index)
			If Not Loop_.IsEnabled Then Continue For

			If (_ActiveLoop = -1) AndAlso (Loop_.ExitedType = LoopExitedType.None) AndAlso (currentPosition >= Loop_.Start) AndAlso (currentPosition < Loop_.End) Then
				EnterLoop(index)
				Continue For
			End If

			If (currentPosition >= Loop_.End) AndAlso (_ActiveLoop = index) Then
				' note: Instead of raising an event with each iteration, maybe hold off until the final pass is completed.
				' Then the whole loop can be counted as an OPS (or PPM) addition.
				Loop_.RepeatsDone += 1UI
				' RepeatsAdditional is counted together with RepeatsDone, so an early exit that
				' sets it to RepeatCount prevents any further repeat here.
				If (Loop_.ExitedType = LoopExitedType.None) AndAlso (Loop_.RepeatsDone + Loop_.RepeatsAdditional < Loop_.RepeatCount) Then
					Loop_.CurrentIteration += 1UI
					_ClockOffset += (Loop_.End - Loop_.Start).Ticks
					RaiseEvent LoopEnded(Me, New SmxLoopEndedEventArgs(Loop_.Reference, currentPosition, Loop_.RepeatsDone, Loop_.ExitedType))
					Exit For
				End If

				' The full count of specified loop iterations have been completed.
				If Loop_.RepeatsDone = Loop_.RepeatCount Then
					' An ExitedEarly mark is kept; PlayedToEnd is used only when the completed
					' repeats equal RepeatCount, and then the loop is left.
					Loop_.ExitedType = LoopExitedType.PlayedToEnd
				End If

				LeaveLoop(index, Loop_.ExitedType)
			End If

		Next
	End Sub


	''' <summary>
	''' Removes all specifed loops
	''' </summary>
	Public Sub ClearLoops()
		' Removing all loops also clears the active index and the dump flag, so the player thread
		' and CheckLoops resume at once.
		___BRDebug.EnterMethod(DebugMode.Maximum)

		_Loops.Clear()
		_ActiveLoop = -1
		_dumpingLoop = False

		___BRDebug.ExitMethod(DebugMode.Maximum)
	End Sub

	''' <summary>
	''' Specifies the index of the loop that is currently playing.
	''' </summary>
	Private _ActiveLoop As Integer = -1

	''' <summary>
	''' _ActiveLoop (above) holds an index into _Loops, not a Reference, with -1 meaning none.
	''' _dumpingLoop is True for the whole of ExitLoop; CheckLoops and the player thread's state
	''' handling skip while it is set.
	''' </summary>
	Private _dumpingLoop As Boolean

	''' <summary>
	''' Tells the player to exit the loop.
	''' </summary>
	''' <param name="exitType">A <see cref="ExitLoopEnum"/> value equalling <see cref="ExitLoopEnum.ExitAtNextEnd"/> or <see cref="ExitLoopEnum.ExitNow"/></param>
	Public Function ExitLoop(exitType As ExitLoopEnum) As Integer
		' ExitLoop returns SMX5_E_NOT_IN_LOOP with no active loop, SMX5_E_EXIT_LOOP_TOO_LATE when
		' too close to the loop end, and 0 otherwise.
		If _ActiveLoop = -1 Then
			Return Errors.SMX5_E_NOT_IN_LOOP
		End If

		Dim result As Integer

		' From here on, loop checking and rendering on the player thread pause while the loop
		' entry is changed, until the flag is cleared at the end.
		_dumpingLoop = True

		Dim currentPosition As TimeSpan = Position

		' find the loop
		For index As Integer = 0 To _Loops.Count - 1
			' The loop is found by position among enabled loops, with both bounds inclusive,
			' rather than by _ActiveLoop. ExitNow marks it and seeks 1 ms past its end through
			' SeekInternal, which also resets every loop's counters.
			Dim Loop_ As SmxLoop = _Loops(index)
			If (Not Loop_.IsEnabled) OrElse (currentPosition < Loop_.Start) OrElse (currentPosition > Loop_.End) Then
				Continue For
			End If

			If exitType = ExitLoopEnum.ExitNow Then
				' exit immediately
				Loop_.ExitedType = LoopExitedType.ExitedEarly
				Dim seekPosition As TimeSpan = Loop_.End + TimeSpan.FromMilliseconds(1)

				SeekInternal(seekPosition)

			ElseIf exitType = ExitLoopEnum.ExitAtNextEnd Then
				' exit after this loop
				If (Loop_.CurrentIteration = Loop_.RepeatCount) OrElse (Loop_.RepeatsRead = Loop_.RepeatCount) Then
					' already exiting at the end, do nothing
					Exit For
				ElseIf Loop_.RepeatsRead = 0 Then
					' not read past the first iteration yet, exit after this one
					Loop_.ExitedType = LoopExitedType.ExitedEarly
					' RepeatsRead 0 means the reader has not yet reached the loop end. ExitedEarly
					' stops EnqueueSample from seeking back and CheckLoops from counting another
					' repeat, and RepeatsAdditional equal to RepeatCount makes the repeat sum
					' reach its limit.
					Loop_.RepeatsAdditional = Loop_.RepeatCount
					Exit For
				Else
					' check if reading too close to the end of the loop
					If currentPosition + AudioClientBufferSize >= Loop_.End Then
						' Refused when less than one device buffer remains before the loop end.
						' Example: a 100 ms AudioClientBufferSize at Position 13.95 s in a loop
						' ending at 14 s returns SMX5_E_EXIT_LOOP_TOO_LATE.
						result = Errors.SMX5_E_EXIT_LOOP_TOO_LATE
						Exit For
					Else
						Loop_.ExitedType = LoopExitedType.ExitedEarly
						' Otherwise buffers queued for later passes are dropped and the reader
						' moves on. RepeatsRead is set to RepeatCount so later reads of the loop
						' end cannot seek back.
						DumpLoop(index, Loop_.RepeatsDone + 1UI)
						Loop_.RepeatsAdditional = Loop_.RepeatCount
						Loop_.RepeatsRead = Loop_.RepeatCount
					End If
				End If
			Else
				Continue For
			End If

		Next

		_dumpingLoop = False
		Return result
	End Function

	''' <summary>
	''' Dumps the loop.
	''' </summary>
	''' <param name="loopIndex">Index of the loop.</param>
	''' <param name="currentIteration">The current iteration.</param>
	Private Sub DumpLoop(loopIndex As Integer, currentIteration As UInteger)
		' Passes the loop index and the next pass number (RepeatsDone + 1) to the queue's
		' DumpLoop. It then moves the reader to just after the last buffer still queued, or to the
		' loop end when the queue is empty. _ActiveLoop is cleared here, so CheckLoops does not
		' call LeaveLoop for this loop. The seek runs on a new thread that is joined, so the
		' caller waits for it.
		_bufferQueue.DumpLoop(loopIndex, currentIteration)

		Dim ab As AudioBuffer = Nothing
		_bufferQueue.GetBack(ab)
		_ActiveLoop = -1

		Dim seekPosition As TimeSpan
		If ab IsNot Nothing Then
			seekPosition = ab.Timestamp + ab.Duration
		Else
			seekPosition = _Loops(loopIndex).End
		End If

		Dim seekThread As New Thread(Sub()
										   SetSourceReaderPosition(seekPosition)
									   End Sub)
		seekThread.Start()
		seekThread.Join()
	End Sub

	''' <summary>
	''' An out-of-range index returns 1. Otherwise the loop's pass counters are reset, it becomes
	''' the active loop and LoopStarted is raised with a repeat count of 0. RepeatsRead is left
	''' alone because EnqueueSample counts reads of the loop ahead of playback.
	''' </summary>
	Private Function EnterLoop(index As Integer) As Integer
		If index < 0 Or index > _Loops.Count - 1 Then
			Return 1
		End If

		Dim currentPosition As TimeSpan = Position
		_Loops(index).CurrentIteration = 1
		_Loops(index).ExitedType = LoopExitedType.None
		_Loops(index).HavePeaks = False
		_Loops(index).RepeatsAdditional = 0
		_Loops(index).RepeatsDone = 0
		_ActiveLoop = index
		RaiseEvent LoopStarted(Me, New SmxLoopStartedEventArgs(_Loops(index).Reference, currentPosition, _Loops(index).RepeatsDone))
		Return 0
	End Function

	''' <summary>
	''' Does nothing for an out-of-range or disabled loop. Otherwise it raises LoopEnded with the
	''' repeats completed, then zeroes RepeatsDone and CurrentIteration and clears _ActiveLoop. An
	''' early exit also sets RepeatsAdditional to RepeatCount so no further pass is counted.
	''' </summary>
	Private Sub LeaveLoop(index As Integer, exitType As LoopExitedType)
		If Not (index < 0 Or index > _Loops.Count - 1) AndAlso _Loops(index).IsEnabled Then
			Dim currentPosition As TimeSpan = Position
			_Loops(index).CurrentIteration = 0
			_Loops(index).ExitedType = exitType
			_Loops(index).HavePeaks = False
			If exitType = LoopExitedType.ExitedEarly Then
				_Loops(index).RepeatsAdditional = _Loops(index).RepeatCount
			End If
			RaiseEvent LoopEnded(Me, New SmxLoopEndedEventArgs(_Loops(index).Reference, currentPosition, _Loops(index).RepeatsDone, exitType))
			_Loops(index).RepeatsDone = 0
			_ActiveLoop = -1
		End If
	End Sub

	''' <summary>
	''' Taken from the reader at open (always True for Opus) and cleared by CloseAudioSource.
	''' SeekInternal refuses to seek while it is False.
	''' </summary>
	Public ReadOnly Property CanSeek As Boolean
		Get
			Return _CanSeek
		End Get
	End Property

	Public ReadOnly Property CanPause As Boolean
		Get
			Return _CanPause
		End Get
	End Property

	''' <summary>
	''' A positive value caps playback: Duration and RenderDuration report it instead of the source
	''' length, and the player thread ends playback once Position reaches it. Zero disables the cap,
	''' and CloseAudioSource resets it to zero.
	''' </summary>
	Public Property MaxDuration As TimeSpan
		Get
			Return _MaxDuration
		End Get
		Set(value As TimeSpan)
			_MaxDuration = value
		End Set
	End Property
#End Region

#Region "Player Thread"
	' Create a class wide thread safe collection.
	Dim _Peaks As New List(Of SMX5Peak)

	''' <summary>
	''' Guards every access to _Peaks. PostProcessBuffer adds peaks on the thread processing
	''' buffers, and GetSourceLevels reads them on callers' threads.
	''' </summary>
	Private ReadOnly _PeaksLockObject As New Object

	Private Sub ClearPeaks()
		___BRDebug.EnterMethod(DebugMode.Maximum)
		SyncLock _PeaksLockObject
			_Peaks.Clear()
		End SyncLock
		___BRDebug.ExitMethod(DebugMode.Maximum)
	End Sub

	''' <summary>
	''' Drops peaks more than 5 s behind the unadjusted position. It scans backwards so each removal
	''' does not shift the indexes still to visit. Peaks tagged with the active loop are kept while
	''' that loop is active. Nothing is removed during the first 5 s.
	''' </summary>
	Private Sub RemovePeaks()
		Dim threshold As TimeSpan = PositionNoRateAdjust - TimeSpan.FromSeconds(5)
		If threshold > TimeSpan.Zero Then
			SyncLock _PeaksLockObject
				For index As Integer = _Peaks.Count - 1 To 0 Step -1
					Dim peak As SMX5Peak = _Peaks(index)
					If peak.LoopIndex = -1 OrElse peak.LoopIndex <> _ActiveLoop Then
						If peak.Timestamp < threshold Then
							_Peaks.RemoveAt(index)
						End If
					End If
				Next
			End SyncLock
		End If
	End Sub

	''' <summary>
	''' Returns zero levels unless Playing. Of the peaks that IsTimeNear accepts against the
	''' unadjusted position with 0.05, the one with the earliest timestamp is used. No match yields
	''' the default structure with a zero timestamp, which leaves both levels at 0. Example: a left
	''' peak of 16384 gives about 0.5.
	''' </summary>
	Public Sub GetSourceLevels(ByRef leftLevel As Single, ByRef rightLevel As Single)
		leftLevel = 0
		rightLevel = 0
		If _state = PlayerStateEnum.Playing Then
			Dim currentPosition As TimeSpan = Position
			Dim peakPosition As TimeSpan = PositionNoRateAdjust
			Dim peak As SMX5Peak
			SyncLock _PeaksLockObject
				peak = _Peaks.OrderBy(Function(pk As SMX5Peak) pk.Timestamp).Where(Function(pk As SMX5Peak) IsTimeNear(pk.Timestamp, peakPosition, 0.05)).FirstOrDefault()
			End SyncLock
			If peak.Timestamp.Ticks > 0 Then
				' 16-bit peaks are scaled to 0..1.
				leftLevel = CSng(peak.PeakLeft / Short.MaxValue)
				rightLevel = CSng(peak.PeakRight / Short.MaxValue)
			End If
		End If
	End Sub
#End Region

#Region "Seek"
	''' <summary>
	''' Returns 0 without seeking when the table disallows Seeking; otherwise it returns
	''' SeekInternal's result.
	''' </summary>
	Public Function Seek(newPosition As TimeSpan) As Integer
		If Not _validStateChange(_state, PlayerStateEnum.Seeking) Then
			Return 0
		End If
		Return SeekInternal(newPosition)
	End Function

	''' <summary>
	''' Stops the reader and device, resets the device clock and offset, flushes with silence,
	''' clears peaks and the queue, and clamps and aligns the target. It then repositions queue and
	''' reader, resets loop counters, restarts the reader and, if the entry state was Playing, the
	''' device. seekPosition is ByRef and returns the target actually used. Errors are logged and
	''' swallowed. The result is the last IAudioClient HRESULT, or an SMX5 code for an unseekable
	''' source or a seek already running.
	''' </summary>
	Private Function SeekInternal(ByRef seekPosition As TimeSpan, Optional fromLoopEvent As Boolean = False, Optional flushReader As Boolean = True) As Integer
		___BRDebug.EnterMethod(DebugMode.Maximum, $"seekPosition:{seekPosition}, fromLoopEvent:{fromLoopEvent}, flushReader:{flushReader}")
		Dim result As Integer = 0
		Dim entryState As PlayerStateEnum = _state
		Try
			' SeekInternal returns SMX5_E_NOT_SEEKABLE when the source cannot seek and
			' SMX5_E_INVALID_STATE when a seek is already running.
			If Not _CanSeek Then
				Return Errors.SMX5_E_NOT_SEEKABLE
			End If

			If _state = PlayerStateEnum.Seeking Then
				Return Errors.SMX5_E_INVALID_STATE
			End If

			_state = PlayerStateEnum.Seeking
			___BRDebug.Append($"Changed state to  '{_state}'")

			If Not _IsUsingOpusReader Then
				_SourceReaderWrapper.Stop()
			End If

			Dim currentPosition As TimeSpan = Position

			result = _AudioClient.Stop()
			result = _AudioClient.Reset()
			' Reset returns the device position to zero, so _ClockOffset is cleared to match and
			' Position becomes _startPosition plus new device time.
			_ClockOffset = 0

			RollSilence(Smx.SilenceFlushDuration)
			ClearPeaks()

			' Applied only when the duration is known. Example: for a 200 s source with a 2 s
			' MaxSeekBeforeAudioEnd, a seek to 199.5 s becomes 198 s.
			If _sourceDuration > TimeSpan.Zero AndAlso seekPosition >= _sourceDuration - Smx.MaxSeekBeforeAudioEnd Then
				seekPosition = _sourceDuration - Smx.MaxSeekBeforeAudioEnd
			End If

			_bufferQueue.Clear()

			' The target is passed through AlignDownLong with the per-sample tick count, and any
			' negative result is clamped to zero afterwards.
			seekPosition = TimeSpan.FromTicks(AlignDownLong(seekPosition.Ticks, _ticksPerSample))
			If seekPosition < TimeSpan.Zero Then
				seekPosition = TimeSpan.Zero
			End If

			_bufferQueue.SetPosition(seekPosition)

			___BRDebug.Append2(___BRDebug.DebugMode, $"Seeking to {seekPosition}")

			' The target becomes the clock origin, and _setStartTime lets the first sample read
			' after the seek replace it with that sample's own timestamp.
			_startPosition.hVal = seekPosition.Ticks
			_setStartTime = True
			SetSourceReaderPosition(seekPosition)

			' Seeks made for a loop event keep their counters. Any other seek starts every loop
			' afresh and leaves the active loop, raising LoopEnded, when the target lies outside
			' it.
			If Not fromLoopEvent Then
				For index As Integer = 0 To _Loops.Count - 1
					_Loops(index).RepeatsAdditional = 0
					_Loops(index).RepeatsRead = 0
					_Loops(index).RepeatsDone = 0
					_Loops(index).CurrentIteration = 0
					_Loops(index).ExitedType = LoopExitedType.None
				Next

				If _ActiveLoop <> -1 Then
					_Loops(_ActiveLoop).RepeatsRead = 0
					_Loops(_ActiveLoop).RepeatsDone = 0
					If seekPosition < _Loops(_ActiveLoop).Start OrElse seekPosition > _Loops(_ActiveLoop).End Then
						LeaveLoop(_ActiveLoop, LoopExitedType.ExitedEarly)
					End If
				End If
			End If

			_IsEOF = False
			_audioEndReached = False

			If Not _IsUsingOpusReader Then
				_SourceReaderWrapper.Start()
			End If

			If entryState = PlayerStateEnum.Playing Then
				result = _AudioClient.Start()
			End If

			' A close that began during the seek is not overwritten by restoring the entry state.
			If _state <> PlayerStateEnum.Closed AndAlso _state <> PlayerStateEnum.Closing Then
				_state = entryState
				___BRDebug.Append($"Changed state to  '{_state}'")
			End If
		Catch ex As Exception
			_state = entryState
			___BRDebug.AppendException(DebugMode.Maximum, ex)
			___BRDebug.Append($"SeekInternal Exception Changed state to  '{_state}'")
		Finally
			___BRDebug.ExitMethod(DebugMode.Maximum)
		End Try

		Return result
	End Function

	''' <summary>
	''' Moves whichever reader is active; the Media Foundation reader is started again after
	''' repositioning. Failures are only logged, so callers see no error.
	''' </summary>
	Private Sub SetSourceReaderPosition(sourcePosition As TimeSpan)
		___BRDebug.EnterMethod(DebugMode.Maximum, $"Seeking source to {sourcePosition}")
		Try
			If _IsUsingOpusReader Then
				_OpusReader.Seek(sourcePosition)
			Else
				_SourceReaderWrapper.SetPosition(sourcePosition)
				_SourceReaderWrapper.Start()
			End If
		Catch ex As Exception
			___BRDebug.AppendException2(ex)
		Finally
			___BRDebug.ExitMethod(DebugMode.Maximum)
		End Try
	End Sub

	''' <summary>
	''' Starts the device, submits one block of frames flagged silent, then stops and resets the
	''' device, leaving it stopped with its position back at zero. Does nothing for zero or negative
	''' durations. A failed GetBuffer skips the write, and exceptions are swallowed.
	''' </summary>
	Private Sub RollSilence(silenceDuration As TimeSpan)
		Dim pData As IntPtr
		If silenceDuration > TimeSpan.Zero Then
			Dim numFrames As Integer = CInt(TicksToFrames(silenceDuration.Ticks, _outputWaveFormat.Format.nSamplesPerSec, _outputWaveFormat.Format.nBlockAlign))
			Try
				_AudioClient.Start()
				If _AudioRenderClient.GetBuffer(CUInt(numFrames), pData) = 0 Then
					_AudioRenderClient.ReleaseBuffer(CUInt(numFrames), AudioClientBufferFlags.AUDCLNT_BUFFERFLAGS_SILENT)
				End If
				_AudioClient.Stop()
				_AudioClient.Reset()
			Catch ex As Exception
			End Try
		End If
	End Sub
#End Region

#Region "Close"
	''' <summary>
	''' Waits with no timeout for any open in progress, then closes with reason FromCloseMethod,
	''' which lets the player thread raise AudioEndReached before exiting. Closed is raised after
	''' the semaphore is released, so its handler can reopen. Returns 1 for a disallowed transition
	''' and 0 on success; an exception is caught and its HResult returned.
	''' </summary>
	Public Function Close() As Integer
		___BRDebug.EnterMethod2(___BRDebug.DebugMode, $"({_playerNumber})")
		_FileChangeInProgressSemaphore.Wait()

		If Not _validStateChange(_state, PlayerStateEnum.Closing) Then
			___BRDebug.ExitMethod2(___BRDebug.DebugMode, $"not valid State change from {_state} to {PlayerStateEnum.Closing} ({_playerNumber})")
			_FileChangeInProgressSemaphore.Release()
			Return 1
		End If

		Dim released As Boolean = False
		Try
			Dim result As Integer = CloseInternal(AudioEndReachedReasonEnum.FromCloseMethod, True)
			_FileChangeInProgressSemaphore.Release()
			released = True
			___BRDebug.Append2(___BRDebug.DebugMode, "Raising Closed event")
			RaiseEvent Closed(Me, New SmxPlayerClosedEventArgs())
			Return result
		Catch ex As Exception
			___BRDebug.AppendException2(ex)
			Dim hr As Integer = ex.HResult
			If Not released Then _FileChangeInProgressSemaphore.Release()
			Return hr
		Finally
			___BRDebug.ExitMethod2(___BRDebug.DebugMode, $"({_playerNumber})")
		End Try
	End Function

	''' <summary>
	''' Nothing happens when already Closing or Closed. The reason and the Closing state are set
	''' first so the player thread sees them and exits. The played duration is captured while the
	''' clock is still valid, and the thread is joined for up to 4 s before the device, queue and
	''' source it uses are released. StopInternal always takes its stopping branch here because the
	''' state is already Closing, so Stopped is raised on each close.
	''' </summary>
	Private Function CloseInternal(reason As AudioEndReachedReasonEnum, joinPlayerThread As Boolean) As Integer
		___BRDebug.EnterMethod(DebugMode.Normal, $"Close reason: {reason} ({_playerNumber})")

		If _state <> PlayerStateEnum.Closed AndAlso _state <> PlayerStateEnum.Closing Then
			_endReachedReason = reason
			_state = PlayerStateEnum.Closing
			___BRDebug.Append($"Changed state to  '{_state}'")

			_playedDuration = Position
			___BRDebug.Append2(___BRDebug.DebugMode, $"Played : {_playedDuration.ToString}")

			___BRDebug.Append2(___BRDebug.DebugMode, "Joining render thread")
			If joinPlayerThread AndAlso _playerThread IsNot Nothing Then
				_playerThread.Join(TimeSpan.FromSeconds(4))
			End If
			___BRDebug.Append2(___BRDebug.DebugMode, "Render thread joined")

			StopInternal()

			If _bufferQueue IsNot Nothing Then
				_bufferQueue.Clear()
				_bufferQueue.Dispose()
				_bufferQueue = Nothing
			End If

			ClearPeaks()
			ClearLoops()
			CloseAudioSource()
			CloseRenderDevice()

			_state = PlayerStateEnum.Closed
			___BRDebug.Append($"Changed state to  '{_state}'")
		End If

		___BRDebug.ExitMethod2(___BRDebug.DebugMode, $"({_playerNumber})")
		Return 0
	End Function

	''' <summary>
	''' Writes a warning under the configured application name only when event logging is on and the
	''' message has text; any failure to write is ignored.
	''' </summary>
	Private Sub AddEventToEventLog(msg As String)
		If Smx.EnableEventLogging AndAlso Not String.IsNullOrWhiteSpace(msg) Then
			Try
				Using appEventLog As New EventLog("Application", ".", _appName)
					appEventLog.WriteEntry(msg, EventLogEntryType.Warning, EventLogId)
				End Using
			Catch ex As Exception
			End Try
		End If
	End Sub

	''' <summary>
	''' Disposes whichever reader is in use, shuts down a line-in media source, releases the Media
	''' Foundation objects and returns every source-derived field to its idle value. _IsEOF is left
	''' True, so EnqueueSample discards any sample that arrives afterwards. _openParams is replaced,
	''' so Source and SourceType then read from a fresh instance.
	''' </summary>
	Private Sub CloseAudioSource()
		___BRDebug.EnterMethod2(___BRDebug.DebugMode, $"({_playerNumber})")

		If _IsUsingOpusReader Then
			_OpusReader?.Dispose()
			_OpusReader = Nothing
		Else
			_SourceReaderWrapper?.Dispose()
			_SourceReaderWrapper = Nothing
		End If

		' Only the capture source gets an explicit Shutdown; the media sources of files and
		' streams are released without one.
		If _openParams.SourceType = AudioSourceTypeEnum.LineIn Then
			Try
				_MediaSource?.Shutdown()
			Catch ex As Exception
			End Try
		End If

		___BRDebug.Append2(___BRDebug.DebugMode, $"Releasing media source and resolver ({_playerNumber})")
		FinalReleaseComObject(_MediaSource, "_MediaSource")
		FinalReleaseComObject(_SourceResolver, "_SourceResolver")
		FinalReleaseComObject(_MetadataProvider, "_MetadataProvider")
		FinalReleaseComObject(_PresentationDescriptor, "_PresentationDescriptor")

		_startPosition.hVal = 0
		Duration = TimeSpan.Zero
		_renderDuration = TimeSpan.Zero
		_MaxDuration = TimeSpan.Zero
		_framesPerPeak = 0
		_CanSeek = False
		_CanPause = False
		_UseSmx = False
		_IsEOF = True
		_metadata?.Clear()
		_stretch = False
		_setStartTime = True
		_ClockOffset = 0
		_audioEndReached = False
		_lastBufferRenderTime = Date.MinValue
		_lastBufferDuration = TimeSpan.Zero
		_ticksPerSample = 0
		_IsUsingOpusReader = False
		_openParams = New SmxOpenSourceParams()

		_sourceWaveFormat.cbSize = 0
		_sourceWaveFormat.nAvgBytesPerSec = 0
		_sourceWaveFormat.nBlockAlign = 0
		_sourceWaveFormat.nChannels = 0
		_sourceWaveFormat.nSamplesPerSec = 0
		_sourceWaveFormat.wBitsPerSample = 0
		_sourceWaveFormat.wFormatTag = 0

		Marshal.CleanupUnusedObjectsInCurrentContext()

		___BRDebug.ExitMethod2(___BRDebug.DebugMode, $"({_playerNumber})")
	End Sub

	''' <summary>
	''' Does nothing in Closed or Opened. In any other state it stops and resets the device, closes
	''' the Media Foundation reader, marks EOF and raises Stopped with the duration captured by
	''' CloseInternal.
	''' </summary>
	Private Sub StopInternal()
		___BRDebug.EnterMethod2(___BRDebug.DebugMode, $"({_playerNumber})")

		Select Case _state
			Case PlayerStateEnum.Closed
				___BRDebug.ExitMethod("Already closed")
				Exit Sub
			Case PlayerStateEnum.Opened
				___BRDebug.ExitMethod("Already stopped")
				Exit Sub
			Case Else
				If _AudioClient IsNot Nothing Then
					_AudioClient.Stop()
					_AudioClient.Reset()
				End If

				_setStartTime = True

				If Not _IsUsingOpusReader Then
					_SourceReaderWrapper?.Close()
				End If

				_IsEOF = True

				RaiseEvent Stopped(Me, New SmxPlayerStoppedEventArgs(_playedDuration))

				___BRDebug.ExitMethod2(___BRDebug.DebugMode, $"({_playerNumber})")
		End Select
	End Sub
#End Region

#Region "Position and Duration"
	''' <summary>
	''' Setting the duration also recomputes the render length by dividing by Rate. Example: 120 s
	''' at Rate 1.25 gives a RenderDuration of 96 s. The getter returns MaxDuration instead whenever
	''' one is set.
	''' </summary>
	Public Property Duration As TimeSpan
		Get
			If MaxDuration > TimeSpan.Zero Then
				Return MaxDuration
			End If
			Return _sourceDuration
		End Get
		Friend Set(value As TimeSpan)
			_sourceDuration = value
			RenderDuration = TimeSpan.FromTicks(CLng(_sourceDuration.Ticks * (1.0F / _openParams.Rate)))
		End Set
	End Property

	Public Property RenderDuration As TimeSpan
		Get
			If MaxDuration > TimeSpan.Zero Then
				Return MaxDuration
			End If
			Return _renderDuration
		End Get
		Private Set(value As TimeSpan)
			_renderDuration = value
		End Set
	End Property

	Public ReadOnly Property SourceFrequency As UInteger
		Get
			Return _sourceWaveFormat.nSamplesPerSec
		End Get
	End Property

	Public ReadOnly Property OutputFrequency As UInteger
		Get
			Return _outputWaveFormat.Format.nSamplesPerSec
		End Get
	End Property

	Public ReadOnly Property Position As TimeSpan
		Get
			Return GetPosition(True)
		End Get
	End Property

	Private ReadOnly Property PositionNoRateAdjust As TimeSpan
		Get
			Return GetPosition(False)
		End Get
	End Property

	''' <summary>
	''' Device position divided by the clock frequency gives seconds of device time. For files and
	''' streams, that time is scaled by Rate when rateAdjust is True, added to _startPosition, and
	''' _ClockOffset is subtracted. Example: frequency 48000, device position 96000, Rate 1.5, start
	''' 10 s and no offset turn 2 s into 3 s, so Position is 13 s. Line-in returns device time times
	''' Rate, which is always 1 there. A closed device or any failure yields zero.
	''' </summary>
	Private Function GetPosition(rateAdjust As Boolean) As TimeSpan
		Dim result As TimeSpan
		Dim devicePosition As ULong
		Dim qpcPosition As ULong
		Try
			If Not _renderDeviceOpen Then
				Return TimeSpan.Zero
			End If

			If _AudioClock Is Nothing Then
				Return TimeSpan.Zero
			End If

			If _AudioClock.GetPosition(devicePosition, qpcPosition) = 0 Then
				Dim currentPosition As TimeSpan
				Dim clockPosition As TimeSpan = TimeSpan.FromSeconds(devicePosition / _AudioClockFrequency)
				If _openParams.SourceType = AudioSourceTypeEnum.LineIn Then
					currentPosition = TimeSpan.FromTicks(CLng(clockPosition.Ticks * _openParams.Rate))
				Else
					Dim startPosition As TimeSpan = TimeSpan.FromTicks(_startPosition.hVal)
					Dim clockOffset As TimeSpan = TimeSpan.FromTicks(_ClockOffset)
					clockPosition = TimeSpan.FromTicks(CLng(clockPosition.Ticks * If(rateAdjust, _openParams.Rate, 1.0)))
					currentPosition = startPosition + clockPosition - clockOffset
				End If
				result = currentPosition
			End If
		Catch ex As Exception
		End Try

		Return result
	End Function

	Public ReadOnly Property State As PlayerStateEnum
		Get
			Return _state
		End Get
	End Property

	Public ReadOnly Property Rate As Single
		Get
			Return _openParams.Rate
		End Get
	End Property
#End Region

#Region "Source Reader Wrapper"

	''' <summary>
	''' Reset before each BeginCreateObjectFromURL and set by Invoke only when a media source
	''' arrives, so a failed resolution shows up as an open timeout.
	''' </summary>
	Private _OpenSourceWaitEvent As New System.Threading.ManualResetEvent(True)

	''' <summary>
	''' Opens the source by type. Streams and non-Opus files go through the resolver's asynchronous
	''' URL call, which is awaited for up to OpenTimeout. Line-in uses a capture device source, and
	''' Opus files use SmxOpusReader. Media Foundation sources are then wrapped in
	''' SmxSourceReaderWrapper, which supplies format, seek and pause support, and duration. It ends
	''' by deriving the peak block size and ticks per sample from the source rate. On failure seek,
	''' pause and duration are cleared and the exception is rethrown.
	''' </summary>
	Private Async Function CreateSourceReaderAsync(params As SmxOpenSourceParams) As Task
		___BRDebug.EnterMethod2(___BRDebug.DebugMode, $"({_playerNumber})")

		Dim url As Object = Nothing

		Dim pStore As IPropertyStore = Nothing
		Dim pAttr As IMFAttributes = Nothing

		' A COM callback pointer for this object is handed to the resolver so Invoke receives the
		' result; the pointer is released in Finally.
		Dim hCallBack As IntPtr = Marshal.GetComInterfaceForObject(Me, GetType(IMFAsyncCallback))

		If Smx.OpenTimeout <= TimeSpan.Zero Then
			Smx.OpenTimeout = Smx.OpenTimeout
		End If

		Dim pIPropStore As IntPtr

		Try
			' CoCreate the memory based property store in STA mode
			Marshal.ThrowExceptionForHR(NativeMethods.PSCreateMemoryPropertyStore(Guids.IID_IPropertyStore, pIPropStore))
			pStore = TryCast(Marshal.GetObjectForIUnknown(pIPropStore), IPropertyStore)

			' Only network streams get the network-source properties. The two Boolean settings go
			' through Math.Abs because CInt(True) is -1 in VB, so they arrive as 0 or 1.
			If params.SourceType = AudioSourceTypeEnum.AudioStream Then
				' add properties
				AddProperty(pStore, Guids.Attributes.MFNETSOURCE_AUTORECONNECTLIMIT, 0, VarEnum.VT_I4, Smx.MFNETSOURCE_AUTORECONNECTLIMIT)
				AddProperty(pStore, Guids.Attributes.MFNETSOURCE_BUFFERINGTIME, 0, VarEnum.VT_I4, CInt(Smx.MFNETSOURCE_BUFFERINGTIME.TotalSeconds))
				AddProperty(pStore, Guids.Attributes.MFNETSOURCE_MAXBUFFERTIMEMS, 0, VarEnum.VT_I4, Smx.MFNETSOURCE_MAXBUFFERTIMEMS)
				AddProperty(pStore, Guids.Attributes.MFNETSOURCE_ENABLE_PRIVATEMODE, 0, VarEnum.VT_I4, Math.Abs(CInt(Smx.MFNETSOURCE_ENABLE_PRIVATEMODE)))
				AddProperty(pStore, Guids.Attributes.MFNETSOURCE_THINNINGENABLED, 0, VarEnum.VT_I4, Math.Abs(CInt(Smx.MFNETSOURCE_THINNINGENABLED)))

				' Create the source resolver.
				Marshal.ThrowExceptionForHR(NativeMethods.MFCreateSourceResolver(_SourceResolver))

				' Create the media source for the URL.
				' this needs an STA thread to work on a Shoutcast stream.
				_OpenSourceWaitEvent.Reset()
				_SourceResolver.BeginCreateObjectFromURL(params.AudioSource, _resolverFlags, pStore, url, hCallBack, IntPtr.Zero)
				' The wait ends when Invoke signals a media source or after OpenTimeout. On
				' timeout the pending creation is cancelled before throwing.
				If Not _OpenSourceWaitEvent.WaitOne(Smx.OpenTimeout) Then
					_SourceResolver.CancelObjectCreation(url)
					Throw New TimeoutException($"A timeout occurred ({Smx.OpenTimeout.ToString}) while attempting to open the Media '{params.AudioSource}'")
				End If
				' retrieve presentation descriptor for DMO initialization
				' note: I don't think that this does what I think it is supposed to do. Rather it resets the currently loaded presentation descriptor to the default, rather than the current position.
				' Therefore seek needs to be called after CreateSourceReader to set the new presentation descriptor's crrent position.
				_MediaSource.CreatePresentationDescriptor(_PresentationDescriptor)

				Dim o As Object = Nothing
				' The metadata provider is optional; without it AcquireMetadataAsync returns at
				' once.
				If NativeMethods.MFGetService(_MediaSource, Guids.Services.MF_METADATA_PROVIDER_SERVICE, Guids.IID_IMFMetadataProvider, o) = HResult.S_OK Then
					_MetadataProvider = DirectCast(o, IMFMetadataProvider)
				End If

			ElseIf params.SourceType = AudioSourceTypeEnum.AudioFile Then
				If _IsUsingOpusReader Then
					' The rest of this method resumes after the Opus reader exists. OpenInternal's
					' WaitAll still bounds the whole open by OpenTimeout.
					_OpusReader = Await SmxOpusReader.CreateFromUrlAsync(params.AudioSource, Smx.OpenTimeout)

					_CanSeek = True
					_CanPause = True

					Duration = _OpusReader.Duration
					_sourceWaveFormat = _OpusReader.WaveFormat
				Else
					Marshal.ThrowExceptionForHR(NativeMethods.MFCreateSourceResolver(_SourceResolver))
					_OpenSourceWaitEvent.Reset()
					_SourceResolver.BeginCreateObjectFromURL(params.AudioSource, _resolverFlags, pStore, url, hCallBack, IntPtr.Zero)
					If Not _OpenSourceWaitEvent.WaitOne(Smx.OpenTimeout) Then
						_SourceResolver.CancelObjectCreation(url)
						Throw New TimeoutException($"A timeout occurred ({Smx.OpenTimeout.ToString}) while attempting to open the Media '{params.AudioSource}'")
					End If
				End If
			ElseIf params.SourceType = AudioSourceTypeEnum.LineIn Then
				' Line-in uses a device source for the given capture endpoint ID, with QPC
				' hardware timestamps requested. EnqueueSample later rebases its sample
				' timestamps.
				Marshal.ThrowExceptionForHR(NativeMethods.MFCreateAttributes(pAttr, 2))
				pAttr.SetGUID(Guids.Attributes.MF_DEVSOURCE_ATTRIBUTE_SOURCE_TYPE, Guids.Attributes.MF_DEVSOURCE_ATTRIBUTE_SOURCE_TYPE_AUDCAP_GUID)
				pAttr.SetString(Guids.Attributes.MF_DEVSOURCE_ATTRIBUTE_SOURCE_TYPE_AUDCAP_ENDPOINT_ID, params.AudioSource)
				pAttr.SetUINT32(Guids.Attributes.MFT_HW_TIMESTAMP_WITH_QPC_Attribute, 1)

				Marshal.ThrowExceptionForHR(NativeMethods.MFCreateDeviceSource(pAttr, _MediaSource))
				_MediaSource.CreatePresentationDescriptor(_PresentationDescriptor)
			End If

			If Not _IsUsingOpusReader Then
				_SourceReaderWrapper = New SmxSourceReaderWrapper()
				' This is already done here, since these things couldn't be done before the source was opened.

				If params.SourceType = AudioSourceTypeEnum.LineIn Then
					' The line-in reader queue is fixed at 200 ms; other sources use
					' MaxQueueDuration.
					_SourceReaderWrapper.MaxQueueDuration = TimeSpan.FromMilliseconds(200)
				Else
					_SourceReaderWrapper.MaxQueueDuration = MaxQueueDuration
				End If

				Dim name As String = ""
				If params.SourceType = AudioSourceTypeEnum.AudioFile Then
					' The reader name joins the current local time with the file name, the last 15
					' characters of the stream URL, or the capture endpoint ID.
					name = $"{DateAndTime.Now.ToLocalTime}_{IO.Path.GetFileName(params.AudioSource)}"
				ElseIf params.SourceType = AudioSourceTypeEnum.AudioStream Then
					name = $"{DateAndTime.Now.ToLocalTime}_{Microsoft.VisualBasic.Right(params.AudioSource, 15)}"
				ElseIf params.SourceType = AudioSourceTypeEnum.LineIn Then
					name = $"{DateAndTime.Now.ToLocalTime}_LineIn_{params.AudioSource}"
				End If
				Marshal.ThrowExceptionForHR(_SourceReaderWrapper.OpenSource(name, _MediaSource, params.SourceType, Nothing))
				_sourceWaveFormat = _SourceReaderWrapper.WaveFormat
				_CanSeek = _SourceReaderWrapper.CanSeek
				_CanPause = _SourceReaderWrapper.CanPause

				Duration = _SourceReaderWrapper.Duration
			End If

			' Example at 44100 Hz: _framesPerPeak is 2205 (50 ms) and _ticksPerSample is
			' CLng(226.76) = 227. At 48000 Hz they are 2400 and 208.
			_framesPerPeak = CInt(Math.Round(_sourceWaveFormat.nSamplesPerSec / 20))
			_ticksPerSample = CLng(TimeSpan.TicksPerSecond / _sourceWaveFormat.nSamplesPerSec)
			_playedDuration = TimeSpan.Zero

		Catch ex As Exception
			_CanSeek = False
			_CanPause = False
			Duration = TimeSpan.Zero
			___BRDebug.AppendException2(ex)
			Throw

		Finally
			' Releases the temporary property store, attributes, callback pointer and resolver on
			' every path. The media source and presentation descriptor are kept for the open
			' player.
			If pIPropStore <> IntPtr.Zero Then
				Marshal.Release(pIPropStore)
			End If

			Marshal.Release(hCallBack)
			FinalReleaseComObject(pAttr, "pAttr")
			FinalReleaseComObject(pStore, "pStore")
			FinalReleaseComObject(_SourceResolver, "_SourceResolver")
			___BRDebug.ExitMethod2(___BRDebug.DebugMode, $"({_playerNumber})")
		End Try
	End Function

#End Region

	''' <summary>
	''' Ticks of device time added by repeated loop passes. GetPosition subtracts it so Position
	''' stays within the loop. SeekInternal and CloseAudioSource reset it to zero.
	''' </summary>
	Private _ClockOffset As Long

#Region "Renderer"
	''' <summary>
	''' Negative values become 0. PostProcessBuffer scales only when the value is above 0 and not 1,
	''' so 0 (the initial value) and 1 both leave samples untouched. Scaled samples are clamped to
	''' the 16-bit range.
	''' </summary>
	Public Property VolumeScale As Single
		Get
			Return _VolumeScale
		End Get
		Set(value As Single)
			_VolumeScale = Math.Max(0F, value)
		End Set
	End Property

	Private _VolumeScale As Single

	Private _AudioBuffers As New List(Of AudioBuffer)
#End Region

#Region "Source Resolver"

	''' <summary>
	''' Asks the resolver for a media source opened for reading, which may be created even when the
	''' file extension or MIME type does not match the content.
	''' </summary>
	Private _resolverFlags As UInteger = CUInt(MF_RESOLUTION_FLAG.MF_RESOLUTION_MEDIASOURCE Or MF_RESOLUTION_FLAG.MF_RESOLUTION_CONTENT_DOES_NOT_HAVE_TO_MATCH_EXTENSION_OR_MIME_TYPE Or MF_RESOLUTION_FLAG.MF_RESOLUTION_READ)

#End Region

#Region "Media Foundation AutoThread"

	Private _playerThread As Thread

#End Region

#Region "Metadata"
	''' <summary>
	''' Only streams with a metadata provider are read; other sources get a completed task. Names
	''' and values are collected on an STA thread and stored through Metadata even after a failure,
	''' so a partial list can replace the old one and raise MetadataChanged while the returned task
	''' faults.
	''' </summary>
	Public Function AcquireMetadataAsync() As Task
		If _openParams.SourceType <> AudioSourceTypeEnum.AudioStream OrElse _MetadataProvider Is Nothing Then
			Return Task.CompletedTask
		End If

		___BRDebug.EnterMethod(DebugMode.Maximum)
		Dim res As New TaskCompletionSource(Of Task)

		Dim metadataThread As New Thread(Sub()
											 Dim pMetadata As IMFMetadata = Nothing
											 Dim propertyNames As PropVariant = Nothing
											 Dim values As New List(Of Tuple(Of String, String))
											 Dim failure As Exception = Nothing
											 Try
												 Dim propertyName As String
												 Dim propertyValue As PropVariant = Nothing
												 _MetadataProvider.GetMFMetadata(_PresentationDescriptor, 0, 0, pMetadata)
												 pMetadata.GetAllPropertyNames(propertyNames)
												 ' The names property is walked as a block of string
												 ' pointers: blobVal.Length is the name count and
												 ' each step moves one pointer size. Each value is
												 ' converted to text and cleared before the next.
												 Dim pName As Long = propertyNames.blobVal.Data.ToInt64()
												 For index As Integer = 0 To propertyNames.blobVal.Length - 1
													 propertyName = Marshal.PtrToStringAuto(Marshal.ReadIntPtr(New IntPtr(pName)))
													 pMetadata.GetProperty(propertyName, propertyValue)
													 Dim propertyText As String = propertyValue.ToText()
													 values.Add(New Tuple(Of String, String)(propertyName, propertyText))
													 pName += Marshal.SizeOf(GetType(IntPtr))
													 COM.NativeMethods.PropVariantClear(propertyValue)
												 Next
											 Catch ex As Exception
												 ___BRDebug.AppendException(DebugMode.Maximum, ex)
												 failure = ex
											 Finally
												 COM.NativeMethods.PropVariantClear(propertyNames)
												 FinalReleaseComObject(pMetadata, "pMetadata")
												 ___BRDebug.ExitMethod(DebugMode.Maximum)
											 End Try
											 Metadata = values
											 If failure Is Nothing Then res.SetResult(Nothing) Else res.SetException(failure)
										 End Sub)
		metadataThread.SetApartmentState(ApartmentState.STA)
		metadataThread.Start()
		___BRDebug.ExitMethod2(___BRDebug.DebugMode, $"({_playerNumber})")
		Return res.Task
	End Function

	Property Metadata As List(Of Tuple(Of String, String))
		Get
			Return _metadata
		End Get
		Friend Set(value As List(Of Tuple(Of String, String)))
			' MetadataChanged is raised only when the "name:value" lines, joined by new lines,
			' differ from before. Replacing a list with equal content raises nothing. The compare
			' and the assignment are one step, so two reads that overlap raise it once.
			SyncLock _metadataLock
				Dim oldValue As String = Nothing
				If _metadata IsNot Nothing Then
					oldValue = Join(_metadata.Select(Function(sp As Tuple(Of String, String)) sp.Item1 & ":" & sp.Item2).ToArray, System.Environment.NewLine)
				End If
				Dim newValue As String = Nothing
				If value IsNot Nothing Then
					newValue = Join(value.Select(Function(sp As Tuple(Of String, String)) sp.Item1 & ":" & sp.Item2).ToArray, System.Environment.NewLine)
				End If
				_metadata = value
				If Object.Equals(oldValue, newValue) Then Return
			End SyncLock
			' raise event
			RaiseEvent MetadataChanged(Me, EventArgs.Empty)
		End Set
	End Property

	Private _metadata As List(Of Tuple(Of String, String))
	Private ReadOnly _metadataLock As New Object

#End Region

#Region "Dispose"

	''' <summary>
	''' Releases all unmanaged and optionally managed resources used by the current instance of the <see cref="SmxPlayer"/>.
	''' </summary>
	Public Sub Dispose() _
	 Implements IDisposable.Dispose

		Dispose(True)
	End Sub

#End Region

#Region "Source Properties"
	''' <summary>
	''' Gets the string used to open the audio source.
	''' </summary>
	''' <value>
	''' A <see cref="String"/> containing the audio source passed to <see cref="OpenAsync(SmxOpenSourceParams)"/>.
	'''  </value>
	''' <remarks>The value is correct once a successful <see cref="OpenAsync(SmxOpenSourceParams)">OpenAsync()</see> call has been made.</remarks>
	Public ReadOnly Property Source() As String
		Get
			' After a close this reads the fresh SmxOpenSourceParams put in place by
			' CloseAudioSource, not the last source opened.
			Return _openParams.AudioSource
		End Get
	End Property

	''' <summary>
	''' Gets the <see cref="AudioSourceTypeEnum"/> of the audio source.  This will be one of the values specified in the <see cref="SmxOpenSourceParams.SourceType"/> parameter
	''' when the audio source was opened.
	''' </summary>
	''' <value>An <see cref="AudioSourceTypeEnum"/>  </value>
	''' <remarks>The value is correct once a successful <see cref="OpenAsync(SmxOpenSourceParams)">OpenAsync()</see> call has been made.</remarks>
	Public ReadOnly Property SourceType() As AudioSourceTypeEnum
		Get
			Return _openParams.SourceType
		End Get
	End Property

#End Region

#Region "Sample Queue"
	''' <summary>
	''' Turns one reader sample into an AudioBuffer on the queue, handling end of stream, errors,
	''' clock rebasing and loop rewinding. Every error path sets _IsEOF with a reason instead of
	''' throwing. The Finally unlocks the media buffer and releases the sample and buffer on every
	''' path. Source frames are read as one Int32 each, that is four bytes per frame.
	''' </summary>
	Private Sub EnqueueSample(pSample As SmxSampleInfo)
		Dim pMediaBuffer As IMFMediaBuffer = Nothing
		Dim sampleDurationM100NS As Long
		Dim sampleDuration As TimeSpan
		Dim sampleTime As Long

		Try
			If _state = PlayerStateEnum.Closed Then
				___BRDebug.Append2(___BRDebug.DebugMode, "Player is closed.")
				Return
			End If

			If (pSample Is Nothing) Then
				___BRDebug.Append2(___BRDebug.DebugMode, "Sample is null.")
				Return
			End If

			If _IsEOF Then
				Return
			End If

			' A failed read ends the source as SourceError, with the system message for that
			' HRESULT as the description.
			If pSample.HResult <> 0 Then
				_IsEOF = True
				_endReachedReason = AudioEndReachedReasonEnum.SourceError
				_endReachedDescription = New System.ComponentModel.Win32Exception(pSample.HResult).Message

				___BRDebug.Append2(___BRDebug.DebugMode, $"Source Reader returned 0x{pSample.HResult.ToString("X8")}")
				Return
			End If

			' Partial buffers can be encountered from MF_SOURCE_READER_ALL_STREAMS stream index
			If (pSample.StreamFlags And MF_SOURCE_READER_FLAG.MF_SOURCE_READERF_ERROR) = MF_SOURCE_READER_FLAG.MF_SOURCE_READERF_ERROR Then
				Me._IsEOF = True
				Me._endReachedReason = AudioEndReachedReasonEnum.SourceError
				Me._endReachedDescription = "MF_SOURCE_READERF_ERROR"
				___BRDebug.Append2(___BRDebug.DebugMode, "Source Reader returned error in Stream Flags.")
				Return
			End If

			' Only a flag word that is exactly STREAMTICK is skipped; a tick combined with other
			' flags falls through to the checks below.
			If pSample.StreamFlags = MF_SOURCE_READER_FLAG.MF_SOURCE_READERF_STREAMTICK Then
				___BRDebug.Append2(___BRDebug.DebugMode, "Source Reader returned Stream Tick in Stream Flags.")
				Return
			End If

			If (pSample.StreamFlags And MF_SOURCE_READER_FLAG.MF_SOURCE_READERF_ENDOFSTREAM) = MF_SOURCE_READER_FLAG.MF_SOURCE_READERF_ENDOFSTREAM Then
				' The queue is told to Flush and EOF is set; the player thread then waits for the
				' device to drain before declaring EndOfSource.
				_bufferQueue.Flush()
				_IsEOF = True
				Me._endReachedReason = AudioEndReachedReasonEnum.EndOfSource
				___BRDebug.Append2(___BRDebug.DebugMode, "Source Reader reached end of source.")
				Return
			End If

			If pSample.MFSample Is Nothing Then
				Me._IsEOF = True
				Me._endReachedReason = AudioEndReachedReasonEnum.SourceError
				Me._endReachedDescription = "Null buffer"
				___BRDebug.Append2(___BRDebug.DebugMode, "Source Reader returned null sample.")
				Return
			End If

			' The first sample after an open or a seek sets the clock origin to its own timestamp.
			If _setStartTime Then
				_startPosition = PropVariant.FromLong(pSample.Timestamp.Ticks)
				_setStartTime = False
			End If

			' While a line-in source is paused, everything already buffered is discarded on each
			' new sample, so resuming starts from current capture.
			If (_openParams.SourceType = AudioSourceTypeEnum.LineIn) AndAlso (_state = PlayerStateEnum.Paused) Then
				_SourceReaderWrapper.ClearSamples()
				_bufferQueue.Clear()
			End If

			If _openParams.SourceType = AudioSourceTypeEnum.LineIn Then
				' Line-in timestamps are made relative to the first captured sample, so the first
				' buffer starts at zero.
				pSample.Timestamp -= TimeSpan.FromTicks(_startPosition.hVal)
			End If

			sampleDurationM100NS = 0
			Dim bufferLength As Integer = 0
			Dim mustLoop As Boolean = False
			Dim enteredLoop As Integer = -1
			Dim exitedLoop As Integer = -1
			Dim seekPosition As TimeSpan = TimeSpan.FromSeconds(-1)
			Dim sampleCount As Integer = 0

			pSample.MFSample.GetSampleDuration(sampleDurationM100NS)
			sampleDuration = TimeSpan.FromTicks(sampleDurationM100NS)

			pSample.MFSample.GetSampleTime(sampleTime)

			' Combine the buffers into one contiguous buffer
			pSample.MFSample.ConvertToContiguousBuffer(pMediaBuffer)

			' Retrieve the pointer to the buffer
			Dim data As System.IntPtr
			pMediaBuffer.Lock(data, Nothing, bufferLength)

			' bufferLength is in bytes, and dividing it by nBlockAlign gives the frame count.
			' Example: 4096 bytes of 16-bit stereo are 1024 frames, copied as 1024 Int32 values.
			Dim buffer(CInt(bufferLength / _sourceWaveFormat.nBlockAlign - 1)) As Int32
			Marshal.Copy(data, buffer, 0, CInt(bufferLength / _sourceWaveFormat.nBlockAlign))

			sampleCount = CInt(bufferLength / _sourceWaveFormat.nBlockAlign)

			If sampleCount <= 0 Then
				Exit Sub
			End If

			If _openParams.SourceType = AudioSourceTypeEnum.AudioFile Then
				For index As Integer = 0 To _Loops.Count - 1

					Dim Loop_ As SmxLoop
					Loop_ = _Loops(index)

					If Not Loop_.IsEnabled Then Continue For

					' does the buffer fall into this loop?
					If (pSample.Timestamp < Loop_.End) AndAlso (pSample.Timestamp + sampleDuration >= Loop_.Start) Then
						' yes, set the read iteration
						enteredLoop = CInt(Loop_.RepeatsRead + 1UI)
						' A buffer overlapping an enabled loop is tagged with that loop's index
						' and with the pass it belongs to (RepeatsRead + 1); both travel with the
						' AudioBuffer.
						exitedLoop = index
					End If

					' A buffer ending exactly at the loop end counts one read. If passes remain
					' and the loop was not exited, the reader is sent back to the loop start after
					' this buffer is queued.
					If (pSample.Timestamp + sampleDuration = Loop_.End) Then
						Loop_.RepeatsRead += 1UI
						If (Loop_.RepeatsRead < Loop_.RepeatCount) AndAlso (Loop_.ExitedType = LoopExitedType.None) Then
							seekPosition = Loop_.Start
						End If
					ElseIf (pSample.Timestamp < Loop_.End) AndAlso (pSample.Timestamp + sampleDuration > Loop_.End) Then

						' A buffer that straddles the loop end also counts a read. mustLoop asks
						' for the buffer to be cut at the loop end before rewinding, and the scan
						' stops at that loop.
						Loop_.RepeatsRead += 1UI
						' reached the end of the loop

						If (Loop_.RepeatsRead < Loop_.RepeatCount) AndAlso (Loop_.ExitedType = LoopExitedType.None) Then
							mustLoop = True
							seekPosition = Loop_.Start
						End If

						If exitedLoop > -1 Then
							Exit For
						End If
					End If

				Next
			End If

			' end of loop segment, loop back
			If mustLoop Then
				' The cut happens only when more than 1 ms lies before the loop end and at least 1
				' ms would be cut. Example: loop end 10.000 s, buffer at 9.990 s lasting 20 ms
				' leaves 10 ms, so the buffer is shortened to the frames TicksToFrames gives for
				' 10 ms (about 441 at 44100 Hz).
				Dim beforeEndTicks As Long = _Loops(exitedLoop).End.Ticks - pSample.Timestamp.Ticks

				If (beforeEndTicks > TimeSpan.TicksPerMillisecond) AndAlso (beforeEndTicks + TimeSpan.TicksPerMillisecond <= sampleDuration.Ticks) Then
					Dim numFrames As Long = TicksToFrames(beforeEndTicks, _sourceWaveFormat.nSamplesPerSec, _sourceWaveFormat.nBlockAlign)
					bufferLength = CInt(numFrames * _sourceWaveFormat.nBlockAlign)
					sampleDuration = TimeSpan.FromTicks(beforeEndTicks)
					sampleCount = CInt(numFrames)
				End If


			End If
			' Take keeps only the first sampleCount frames, which applies any cut made above.
			buffer = buffer.Take(sampleCount).ToArray
			' Nothing is queued during a seek. Audio read past the end of a loop that is still
			' repeating is dropped, since the reader is being sent back to the loop start.
			If _state <> PlayerStateEnum.Seeking Then
				If (exitedLoop > -1) AndAlso (_Loops(exitedLoop).ExitedType = LoopExitedType.None) AndAlso (pSample.Timestamp > _Loops(exitedLoop).End) Then
					' the buffer lies beyond the end of the current loop, skip it
				ElseIf (buffer IsNot Nothing) Then
					_bufferQueue.Add(New AudioBuffer(sampleDuration, pSample.Timestamp, enteredLoop, exitedLoop, buffer))
				End If
			End If
			' seekPosition starts at -1 s, so the reader is moved here only for a loop rewind.
			If seekPosition >= TimeSpan.Zero Then
				SetSourceReaderPosition(seekPosition)
			End If

			' A sample that reaches this point was handled, so EOF is cleared; the Catch below
			' sets it again for any exception.
			_IsEOF = False

		Catch ex As Exception
			_IsEOF = True
			_endReachedReason = AudioEndReachedReasonEnum.SourceError
			_endReachedDescription = ex.Message
			___BRDebug.AppendException2(ex)

		Finally
			If pMediaBuffer IsNot Nothing Then
				pMediaBuffer.Unlock()
			End If

			' The sample's COM object is released here on every path, including the early returns
			' above.
			FinalReleaseComObject(pSample?.MFSample, "sample")
			FinalReleaseComObject(pMediaBuffer, "pMediaBuffer")

		End Try

	End Sub

#End Region

#Region "Render Next Buffer"
	''' <summary>
	''' Adds the peak under the lock, then prunes old peaks; RemovePeaks takes the lock itself.
	''' </summary>
	Private Sub InsertPeak(timestamp As TimeSpan, left As Short, right As Short, loopIndex As Integer)
		SyncLock _PeaksLockObject
			_Peaks.Add(New SMX5Peak(timestamp, left, right, loopIndex))
		End SyncLock

		RemovePeaks()
	End Sub

	''' <summary>
	''' Expands a buffer of one Int32 per frame into the output layout. The new array has
	''' _outputIntsPerFrame slots per frame, and every slot not written stays zero, so only the
	''' selected pair carries sound.
	''' </summary>
	Friend Sub PostProcessBuffer(ByRef buffer As AudioBuffer)
		Dim outputData(buffer.Data.Length * _outputIntsPerFrame - 1) As Integer
		PostProcessBuffer(buffer.Data, outputData, buffer.LoopIndex, _outputIntsPerFrame, buffer.Timestamp.Ticks)
		buffer.Data = outputData
	End Sub

	''' <summary>
	''' Scans each frame once for left and right peaks, measured before VolumeScale is applied, and
	''' writes the frame either to its SMX pair slot or densely. Example at 44100 Hz with 2205-frame
	''' blocks: 4410 frames give peaks at +50 ms and +100 ms, 3000 frames give only the +50 ms peak,
	''' and 1000 frames give one peak at about +22.7 ms. Line-in buffers get a single peak at their
	''' midpoint.
	''' </summary>
	Private Sub PostProcessBuffer(ByRef pSrc As Integer(), ByRef pDest As Integer(), loopIndex As Integer, outputIntsPerFrame As Integer, timestamp As Long)
		Dim peakLeft As Short
		Dim peakRight As Short
		Dim sample As New Sample32(0)
		Dim ticksPerFrame As Double = TimeSpan.TicksPerSecond / _sourceWaveFormat.nSamplesPerSec
		Dim frameCount As Integer = pSrc.Length

		For frame As Integer = 1 To frameCount
			sample.Sample = pSrc(frame - 1)

			Dim level As Short = SafeAbs(sample.Left)
			If level > peakLeft Then
				peakLeft = level
			End If
			level = SafeAbs(sample.Right)
			If level > peakRight Then
				peakRight = level
			End If

			If _VolumeScale > 0 AndAlso Not _VolumeScale.Equals(1.0) Then
				sample.Left = ClampShort(CInt(sample.Left * _VolumeScale))
				sample.Right = ClampShort(CInt(sample.Right * _VolumeScale))
			End If

			If _UseSmx Then
				' With SMX routing the pair goes into slot Channels of its frame. Example: eight
				' output channels give 4 slots per frame, and channel 2 writes frame k to index 4k
				' + 2, which holds device channels 4 and 5.
				pDest((frame - 1) * outputIntsPerFrame + CInt(_openParams.Channels)) = sample.Sample
			Else
				pDest(frame - 1) = sample.Sample
			End If

			' For files and streams a peak is recorded every _framesPerPeak frames, with the
			' timestamp at the end of that block, and the running maximum is then reset.
			If _openParams.SourceType <> AudioSourceTypeEnum.LineIn AndAlso frame >= _framesPerPeak AndAlso frame Mod _framesPerPeak = 0 Then
				Dim peakTime As TimeSpan = TimeSpan.FromTicks(CLng(timestamp + frame * ticksPerFrame))
				InsertPeak(peakTime, peakLeft, peakRight, loopIndex)
				peakLeft = 0
				peakRight = 0
			End If
		Next

		If _openParams.SourceType = AudioSourceTypeEnum.LineIn Then
			Dim lineInPeakTime As TimeSpan = TimeSpan.FromTicks(CLng(timestamp + frameCount / 2 * ticksPerFrame))
			InsertPeak(lineInPeakTime, peakLeft, peakRight, loopIndex)
			Exit Sub
		End If

		If frameCount < _framesPerPeak Then
			Dim lastPeakTime As TimeSpan = TimeSpan.FromTicks(CLng(timestamp + frameCount * ticksPerFrame))
			InsertPeak(lastPeakTime, peakLeft, peakRight, loopIndex)
		End If
	End Sub

#End Region

#Region "IMFAsyncCallback"
	''' <summary>
	''' Returning E_NOTIMPL lets Media Foundation use its default work queue and flags for this
	''' callback.
	''' </summary>
	Private Function GetParameters(ByRef pdwFlags As UIntPtr, ByRef pdwQueue As UIntPtr) As Integer Implements IMFAsyncCallback.GetParameters
		pdwFlags = UIntPtr.Zero
		pdwQueue = UIntPtr.Zero
		Return CInt(HResult.E_NOTIMPL)
	End Function

	' Async callback arrives after BeginCreateObjectFromURL
	Private Sub Invoke(pAsyncResult As IMFAsyncResult) Implements IMFAsyncCallback.Invoke
		' Completes the resolver's URL call. Only a media source result (object type 0) is stored
		' and signals the waiting open. A failed status, a missing resolver or another object type
		' leaves the event unset, so the open times out. The async result is released on every
		' path.
		Dim objectType As Integer
		' Get the IUnknown pointer from pResult
		If pAsyncResult IsNot Nothing Then
			___BRDebug.EnterMethod2(___BRDebug.DebugMode, $"({_playerNumber})")
			Try
				Marshal.ThrowExceptionForHR(pAsyncResult.GetStatus)
				Dim pUnk As Object = Nothing
				If _SourceResolver IsNot Nothing Then
					Marshal.ThrowExceptionForHR(_SourceResolver.EndCreateObjectFromURL(pAsyncResult, objectType, pUnk))
					If objectType = 0 Then
						' Set the Media Source for the Source Reader
						_MediaSource = DirectCast(pUnk, IMFMediaSource)
						_OpenSourceWaitEvent.Set()
					End If
				End If
			Catch ex As Exception
				___BRDebug.Append2(___BRDebug.DebugMode, $"ERROR: IMFAsyncCallback::Invoke: Failed to acquire Media Source: {ex.Message}")
			Finally
				FinalReleaseComObject(pAsyncResult, NameOf(pAsyncResult))
			End Try
			___BRDebug.ExitMethod2(___BRDebug.DebugMode, $"({_playerNumber})")
		End If
	End Sub

#End Region

#Region "IMMNotificationClient"
	Private _AudioSessionControl As IAudioSessionControl
	Private _outputDevice As SmxDeviceInfo

	Private _mmNotificationRegistered As Boolean

	''' <summary>
	''' Matches the open output device by case-insensitive ID. Becoming absent, unplugged or
	''' disabled sets EOF with RenderDeviceError, which the player thread acts on in its next
	''' Playing pass. Other states are ignored.
	''' </summary>
	Private Sub IMMNotificationClient_OnDeviceStateChanged(<MarshalAs(UnmanagedType.LPWStr)> deviceId As String, newState As DeviceState) Implements IMMNotificationClient.OnDeviceStateChanged
		If String.Compare(deviceId, _outputDevice.ID, True) = 0 Then
			Select Case newState
				Case DeviceState.DEVICE_STATE_NOTPRESENT, DeviceState.DEVICE_STATE_UNPLUGGED, DeviceState.DEVICE_STATE_DISABLED
					_IsEOF = True
					_endReachedReason = AudioEndReachedReasonEnum.RenderDeviceError
					___BRDebug.Append2(___BRDebug.DebugMode, $"ERROR: The audio rendering device's state changed to {newState.ToString}")
			End Select
		End If
	End Sub

	Private Sub IMMNotificationClient_OnDeviceAdded(<MarshalAs(UnmanagedType.LPWStr)> pwstrDeviceId As String) Implements IMMNotificationClient.OnDeviceAdded
	End Sub

	''' <summary>
	''' Removal of the output device sets EOF with DeviceRemoved, which ends playback on the player
	''' thread's next Playing pass.
	''' </summary>
	Private Sub IMMNotificationClient_OnDeviceRemoved(<MarshalAs(UnmanagedType.LPWStr)> deviceId As String) Implements IMMNotificationClient.OnDeviceRemoved
		If String.Compare(deviceId, _outputDevice.ID, True) = 0 Then
			_IsEOF = True
			_endReachedReason = AudioEndReachedReasonEnum.DeviceRemoved
			___BRDebug.Append2(___BRDebug.DebugMode, $"ERROR: The audio rendering device was removed")
		End If
	End Sub

	Private Sub IMMNotificationClient_OnDefaultDeviceChanged(<[In]> flow As DataFlow, <[In]> role As Role, <MarshalAs(UnmanagedType.LPWStr)> defaultDeviceId As String) Implements IMMNotificationClient.OnDefaultDeviceChanged
	End Sub

	Private Sub IMMNotificationClient_OnPropertyValueChanged(<MarshalAs(UnmanagedType.LPWStr)> pwstrDeviceId As String, key As PropertyKey) Implements IMMNotificationClient.OnPropertyValueChanged
	End Sub

	Private Sub IAudioSessionEvents_OnDisplayNameChanged(<[In], MarshalAs(UnmanagedType.LPWStr)> displayName As String, <[In], MarshalAs(UnmanagedType.Struct)> ByRef eventContext As Guid) Implements IAudioSessionEvents.OnDisplayNameChanged
	End Sub

	Private Sub IAudioSessionEvents_OnIconPathChanged(<[In], MarshalAs(UnmanagedType.LPWStr)> iconPath As String, <[In], MarshalAs(UnmanagedType.Struct)> ByRef eventContext As Guid) Implements IAudioSessionEvents.OnIconPathChanged
	End Sub

	Private Sub IAudioSessionEvents_OnSimpleVolumeChanged(<[In]> volume As Single, <[In], MarshalAs(UnmanagedType.Bool)> isMuted As Boolean, <[In], MarshalAs(UnmanagedType.Struct)> ByRef eventContext As Guid) Implements IAudioSessionEvents.OnSimpleVolumeChanged
	End Sub

	Private Sub IAudioSessionEvents_OnChannelVolumeChanged(<[In]> channelCount As UInteger, <[In]> newVolumes As IntPtr, <[In], MarshalAs(UnmanagedType.U4)> channelIndex As UInteger, <[In], MarshalAs(UnmanagedType.Struct)> ByRef eventContext As Guid) Implements IAudioSessionEvents.OnChannelVolumeChanged
	End Sub

	Private Sub IAudioSessionEvents_OnGroupingParamChanged(<[In], MarshalAs(UnmanagedType.Struct)> ByRef groupingId As Guid, <[In], MarshalAs(UnmanagedType.Struct)> ByRef eventContext As Guid) Implements IAudioSessionEvents.OnGroupingParamChanged
	End Sub

	Private Sub IAudioSessionEvents_OnStateChanged(sessionState As AudioSessionState) Implements IAudioSessionEvents.OnStateChanged
		Select Case sessionState
			Case AudioSessionState.AudioSessionStateInactive
			Case AudioSessionState.AudioSessionStateActive
			Case AudioSessionState.AudioSessionStateExpired
		End Select
	End Sub

	''' <summary>
	''' Each listed disconnect reason maps to a session reason; an unlisted one keeps the previous
	''' reason. EOF is set either way, and the player thread ends playback once the device has
	''' drained, using the reason's name as the description.
	''' </summary>
	Private Sub IAudioSessionEvents_OnSessionDisconnected(disconnectReason As AudioSessionDisconnectReason) Implements IAudioSessionEvents.OnSessionDisconnected
		Select Case disconnectReason
			Case AudioSessionDisconnectReason.DeviceRemoval
				_endReachedReason = AudioEndReachedReasonEnum.SessionDeviceRemoval
			Case AudioSessionDisconnectReason.ExclusiveModeOverride
				_endReachedReason = AudioEndReachedReasonEnum.SessionExclusiveModeOverride
			Case AudioSessionDisconnectReason.FormatChanged
				_endReachedReason = AudioEndReachedReasonEnum.SessionFormatChanged
			Case AudioSessionDisconnectReason.ServerShutdown
				_endReachedReason = AudioEndReachedReasonEnum.SessionServerShutdown
			Case AudioSessionDisconnectReason.SessionDisconnected
				_endReachedReason = AudioEndReachedReasonEnum.SessionSessionDisconnected
			Case AudioSessionDisconnectReason.SessionLogoff
				_endReachedReason = AudioEndReachedReasonEnum.SessionSessionLogoff
		End Select
		_endReachedDescription = _endReachedReason.ToString
		_IsEOF = True
	End Sub
#End Region

#Region "IDisposable Support"
	Private disposedValue As Boolean

	' IDisposable
	Protected Sub Dispose(disposing As Boolean)
		' A player that is not Closed is closed here with the stored reason, so Stopped is raised
		' and the player thread is joined during Dispose, but Closed is not raised. disposedValue
		' is set even when disposing is False.
		If Not disposedValue Then
			If disposing Then
				If _state <> PlayerStateEnum.Closed Then
					CloseInternal(_endReachedReason, True)
				End If
				' free managed resources when explicitly called.

				_OpenSourceWaitEvent.Dispose()
				FinalReleaseComObject(_AudioStreamVolume, NameOf(_AudioStreamVolume))
				Marshal.CleanupUnusedObjectsInCurrentContext()

			End If

		End If

		disposedValue = True
	End Sub
#End Region
End Class
