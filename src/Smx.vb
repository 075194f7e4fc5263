' Shared, library-wide state for a Media Foundation audio player layer: error codes, player and
' loop enums, event delegates and tunable limits. InitialiseLibrary starts Media Foundation,
' creates the shared device enumerator, lets registry values replace the tunables and then
' enumerates render and capture devices. TerminateLibrary releases that enumerator and shuts Media
' Foundation down. Both calls report through the shared _isInitialised flag, which makes a
' repeated InitialiseLibrary, or a TerminateLibrary before initialisation, return 0 at once.
' Tunables are plain shared properties, so their values at the end of InitialiseLibrary are the
' ones other code sees.
Imports System.Runtime.InteropServices
Imports GaldeLio.Common5

Public Class Smx
	' Based on FW_EVENT_LOG_ID_SMX = FW_EVENT_LOG_MODULE_COUNT in smx5.mc
	Friend Const EventLogId As Integer = 350
	Public Shared Property EnableEventLogging As Boolean = True

	Public Const MinLoopRepeats As UInteger = 1
	Public Const MaxPlayers As UInteger = 64
	Public Const MaxDevices As UInteger = 200

	''' <summary>
	''' Nothing until InitialiseLibrary creates it after a successful MFStartup, and it is passed to
	''' FinalReleaseComObject in TerminateLibrary.
	''' </summary>
	Friend Shared Property MMDeviceEnumerator As MediaFoundation.IMMDeviceEnumerator

	' Based on SMX5_E_BASE in smx5.h
	Public Class Errors
		''' <summary>
		''' &amp;H3E8 is 1000, so SMX5_OK is 1000 and each error below is 1000 plus its offset, e.g.
		''' SMX5_E_INVALID_PLAYER = 1008.
		''' </summary>
		Const SMX5_E_BASE As Integer = &H3E8

		Public Const SMX5_OK As Integer = SMX5_E_BASE
		Public Const SMX5_E_NOT_UNLOCKED As Integer = SMX5_E_BASE + 1
		Public Const SMX5_E_INVALID_IN_SAFEMODE As Integer = SMX5_E_BASE + 2
		Public Const SMX5_E_UNEXPECTED As Integer = SMX5_E_BASE + 3
		Public Const SMX5_E_MF_E_BAD_STARTUP_VERSION As Integer = SMX5_E_BASE + 4
		Public Const SMX5_E_INVALID_KEY As Integer = SMX5_E_BASE + 5
		Public Const SMX5_E_INVALID_PATH As Integer = SMX5_E_BASE + 6
		Public Const SMX5_E_NO_MORE_PLAYERS As Integer = SMX5_E_BASE + 7
		Public Const SMX5_E_INVALID_PLAYER As Integer = SMX5_E_BASE + 8
		Public Const SMX5_E_PLAYER_NOT_INITIALISED As Integer = SMX5_E_BASE + 9
		Public Const SMX5_E_ALREADY_INITIALISED As Integer = SMX5_E_BASE + 10
		Public Const SMX5_E_INVALID_STATE As Integer = SMX5_E_BASE + 11
		Public Const SMX5_E_PLAYER_TERMINATED As Integer = SMX5_E_BASE + 12
		Public Const SMX5_E_PLAYER_CLOSED As Integer = SMX5_E_BASE + 13
		Public Const SMX5_E_PLAYER_CUED As Integer = SMX5_E_BASE + 14
		Public Const SMX5_E_PLAYER_STOPPED As Integer = SMX5_E_BASE + 15
		Public Const SMX5_E_PLAYER_PAUSED As Integer = SMX5_E_BASE + 16
		Public Const SMX5_E_LIBRARY_NOT_INITIALISED As Integer = SMX5_E_BASE + 17
		Public Const SMX5_E_NO_DEVICES As Integer = SMX5_E_BASE + 18
		Public Const SMX5_E_INVALID_DEVICE As Integer = SMX5_E_BASE + 19
		Public Const SMX5_E_DEVICE_STATE_INVALID As Integer = SMX5_E_BASE + 20
		Public Const SMX5_E_CHANNELS_NOT_AVAILABLE As Integer = SMX5_E_BASE + 22
		Public Const SMX5_E_HARDWARE_FORMAT As Integer = SMX5_E_BASE + 23
		Public Const SMX5_E_UNSUPPORTED_ARRAY_FORMAT As Integer = SMX5_E_BASE + 24
		Public Const SMX5_E_NO_DATA As Integer = SMX5_E_BASE + 25
		Public Const SMX5_E_BUFFER_TOO_SMALL As Integer = SMX5_E_BASE + 26
		Public Const SMX5_E_TOO_MANY_LOOPS As Integer = SMX5_E_BASE + 27
		Public Const SMX5_E_LOOP_DURATION_TOO_SMALL As Integer = SMX5_E_BASE + 28
		Public Const SMX5_E_LOOP_DURATION_TOO_LONG As Integer = SMX5_E_BASE + 29
		Public Const SMX5_E_LOOP_INVALID_CONTEXT As Integer = SMX5_E_BASE + 30
		Public Const SMX5_E_LOOP_OVERLAP_NOT_ALLOWED As Integer = SMX5_E_BASE + 31
		Public Const SMX5_E_LOOP_PARAM_OUT_OF_BOUNDS As Integer = SMX5_E_BASE + 32
		Public Const SMX5_E_BAD_POSITION As Integer = SMX5_E_BASE + 33
		Public Const SMX5_E_INVALID_SOURCE_TYPE As Integer = SMX5_E_BASE + 34
		Public Const SMX5_E_NOT_IN_LOOP As Integer = SMX5_E_BASE + 35
		Public Const SMX5_E_NOT_SEEKABLE As Integer = SMX5_E_BASE + 36
		Public Const SMX5_E_NOT_PAUSEABLE As Integer = SMX5_E_BASE + 37
		Public Const SMX5_E_LOOP_ALREADY_ENABLED As Integer = SMX5_E_BASE + 38
		Public Const SMX5_E_LOOP_ALREADY_DISABLED As Integer = SMX5_E_BASE + 39
		Public Const SMX5_E_EXIT_LOOP_TOO_LATE As Integer = SMX5_E_BASE + 40
		Public Const SMX5_E_LOOP_TOO_FEW_ITERATIONS As Integer = SMX5_E_BASE + 41
		Public Const SMX5_E_LOOP_TOO_MANY_ITERATIONS As Integer = SMX5_E_BASE + 42

		''' <summary>
		''' Not derived from SMX5_E_BASE, so it lies outside the 1000-based range of the other
		''' codes.
		''' </summary>
		Public Const SMX5_E_TIMEOUT As Integer = &H102
	End Class

#Region "Enumerations"

	Public Enum DeviceTypeEnum
		Render = 0
		Capture = 1
	End Enum

	''' <summary>
	''' Each member has an explicit value, so reordering members does not change the numbers they
	''' carry.
	''' </summary>
	Public Enum PlayerStateEnum
		Closed = 0
		Closing = 1
		Opening = 2
		Opened = 3
		Cuing = 4
		Cued = 5
		Playing = 6
		Pausing = 7
		Paused = 8
		Seeking = 9
	End Enum

	''' <summary>
	''' No explicit values, so None, ExitAtNextEnd and ExitNow are 0, 1 and 2 in declaration order.
	''' </summary>
	Public Enum ExitLoopEnum
		None
		ExitAtNextEnd
		ExitNow
	End Enum

	Public Enum LoopExitedType
		None
		PlayedToEnd
		ExitedEarly
		Disabled
	End Enum

#End Region ' Enumerations

#Region "Delegates"

	Public Delegate Sub OnBufferingEndedEventHandler(sender As Object, e As SmxBufferingEndedEventArgs)
	Public Delegate Sub OnBufferingStartedEventHandler(sender As Object, e As SmxBufferingStartedEventArgs)
	Public Delegate Sub OnConnectEndedEventHandler(sender As Object, e As SmxConnectEndedEventArgs)
	Public Delegate Sub OnConnectStartedEventHandler(sender As Object, e As SmxConnectStartedEventArgs)
	Public Delegate Sub OnLoopEndedEventHandler(sender As Object, e As SmxLoopEndedEventArgs)
	Public Delegate Sub OnLoopStartedEventHandler(sender As Object, e As SmxLoopStartedEventArgs)
	Public Delegate Sub OnMetadataChangedEventHandler(sender As Object, e As EventArgs)
	Public Delegate Sub OnPlayerAudioEndReachedEventHandler(sender As Object, e As SmxPlayerAudioEndReachedEventArgs)
	Public Delegate Sub OnPlayerClosedEventHandler(sender As Object, e As SmxPlayerClosedEventArgs)
	Public Delegate Sub OnPlayerCuedEventHandler(sender As Object, e As SmxPlayerCuedEventArgs)
	Public Delegate Sub OnPlayerOpenedEventHandler(sender As Object, e As SmxPlayerOpenedEventArgs)
	Public Delegate Sub OnPlayerPausedEventHandler(sender As Object, e As SmxPlayerPausedEventArgs)
	Public Delegate Sub OnPlayerSeekedEventHandler(sender As Object, e As SmxPlayerSeekedEventArgs)
	Public Delegate Sub OnPlayerStartedEventHandler(sender As Object, e As SmxPlayerStartedEventArgs)
	Public Delegate Sub OnPlayerStoppedEventHandler(sender As Object, e As SmxPlayerStoppedEventArgs)

#End Region ' Delegates

#Region "Builder options. See also Configuration.txt"

	Public Shared Property MaxLoopRepeats As UInteger = 1000000
	Public Shared Property OpenTimeout As TimeSpan = TimeSpan.FromSeconds(20)
	Public Shared Property MinLoopDuration As TimeSpan = TimeSpan.FromSeconds(1)
	Public Shared Property MaxLoopDuration As TimeSpan = TimeSpan.FromHours(1)
	Public Shared Property MinLoopStart As TimeSpan = TimeSpan.Zero
	''' <summary>
	''' TimeSpan is a value type, so this copies MinLoopDuration's value at type initialisation (1
	''' second); a later change or registry override of MinLoopDuration does not move it.
	''' </summary>
	Public Shared Property MinLoopEndBeforeAudioEnd As TimeSpan = MinLoopDuration
	Public Shared Property MaxSeekBeforeAudioEnd As TimeSpan = TimeSpan.FromSeconds(0.5)
	Public Shared Property MaxLoops As Integer = 32

	Public Shared Property CueBufferCount As Integer = 5
	Public Shared Property MaxQueueDuration As TimeSpan = TimeSpan.FromSeconds(8)

	Friend Shared Property SilenceFlushDuration As TimeSpan = TimeSpan.FromMilliseconds(50)
	Friend Shared Property PostRenderWait As TimeSpan = TimeSpan.Zero

	Private Shared _AudioClientBufferSize As TimeSpan = TimeSpan.FromSeconds(1)
	''' <summary>
	''' The setter stores any value, including zero or negative spans; ReadOverrides writes a
	''' registry value through it.
	''' </summary>
	Public Shared Property AudioClientBufferSize As TimeSpan
		Get
			Return _AudioClientBufferSize
		End Get
		Set(ByVal value As TimeSpan)
			_AudioClientBufferSize = value
		End Set
	End Property

	Friend Shared Property UseMMCSS As Boolean = True
	Friend Shared Property MMCSSClassName As String = "Audio"

	Friend Shared Property StarvationThreshold As TimeSpan = TimeSpan.FromSeconds(4)
	Public Shared Property EnableMfStreamMetadata As Boolean = True

	Friend Shared Property MFNETSOURCE_AUTORECONNECTLIMIT As Integer = 4
	Friend Shared Property MFNETSOURCE_BUFFERINGTIME As TimeSpan = TimeSpan.FromSeconds(10)
	Friend Shared Property MFNETSOURCE_MAXBUFFERTIMEMS As Integer = 30000
	Friend Shared Property MFNETSOURCE_ENABLE_PRIVATEMODE As Boolean = True
	Friend Shared Property MFNETSOURCE_THINNINGENABLED As Boolean = False

#End Region

	''' <summary>
	''' Must be called before any radio is used. It is essentially an alias to MFStartup.
	''' </summary>
	Public Shared Function InitialiseLibrary(debugMode As DebugMode) As Integer
		' A second call returns 0 at once, so ReadOverrides and device enumeration do not run
		' again.
		If _isInitialised Then
			Return 0
		End If

		Select Case debugMode
			Case DebugMode.Normal
				___BRDebug.InitDebug("", Environment.GetCommandLineArgs().ToList(), DebugMode.Normal)
			Case DebugMode.Maximum
				___BRDebug.InitDebug("", Environment.GetCommandLineArgs().ToList(), DebugMode.Maximum)
			Case Else
				___BRDebug.DebugMode = DebugMode.Off
		End Select

		___BRDebug.EnterMethod()
		' Starts at -1 so that if MFStartup itself throws, the Finally block leaves the library
		' marked not initialised.
		Dim ret As Integer = -1
		Try
			' MF_SDK_VERSION = &H2
			' MF_API_VERSION = &H70
			' MFSTARTUP_FULL = &H0

			ret = NativeMethods.MFStartup(&H20070, 0UI)
			' Throws only for failure HRESULTs; a non-zero success code passes here, but ret is
			' then not 0, so the Finally block still marks the library as not initialised.
			Marshal.ThrowExceptionForHR(ret)

			MMDeviceEnumerator = New MediaFoundation.MMDeviceEnumerator()

			' Runs before device enumeration, so values read from the registry are already in
			' place when the devices are enumerated; ReadOverrides logs and swallows its own
			' exceptions.
			ReadOverrides()

		Catch ex As Exception
			___BRDebug.AppendException2(ex)
			Throw
		Finally
			' The flag depends only on the MFStartup result, not on whether the enumerator
			' creation or ReadOverrides that follow it completed.
			_isInitialised = (ret = 0)
			If _isInitialised Then
				' Render and capture enumeration each have their own Try, so a failure listing
				' render devices is logged and capture devices are still enumerated; neither
				' failure reaches the caller.
				Try
					SmxDeviceEnumerator.EnumerateDevices(DeviceTypeEnum.Render)
				Catch ex As Exception
					___BRDebug.AppendException2(ex)
				End Try

				Try
					SmxDeviceEnumerator.EnumerateDevices(DeviceTypeEnum.Capture)
				Catch ex As Exception
					___BRDebug.AppendException2(ex)
				End Try
			End If
			___BRDebug.ExitMethod()
		End Try
		Return ret
	End Function

	''' <summary>
	''' Should be called when all radios have been disposed. Do not return until then.
	''' </summary>
	Public Shared Function TerminateLibrary() As Integer
		If Not IsInitialised Then
			Return 0
		End If

		___BRDebug.EnterMethod()
		' Starts at 1 so that if FinalReleaseComObject throws before MFShutdown runs, CBool(1) in
		' the Finally block keeps the library marked initialised.
		Dim ret As Integer = 1
		Try
			' Released before MFShutdown so the COM enumerator is gone before Media Foundation is
			' shut down.
			FinalReleaseComObject(MMDeviceEnumerator, "MMDeviceEnumerator")

			' Will call CoUninitialize on our behalf if MFStartup succeeded,
			' but won't shutdown the threading subsystem.
			ret = NativeMethods.MFShutdown()
			Marshal.ThrowExceptionForHR(ret)
		Catch ex As Exception
			___BRDebug.AppendException2(ex)
			Throw
		Finally
			' CBool maps 0 to False and any other value to True, so only a successful MFShutdown
			' clears the flag; a failing HRESULT such as a negative value leaves it True and the
			' exception is rethrown.
			_isInitialised = CBool(ret)
			___BRDebug.ExitMethod()
		End Try

		Return ret
	End Function

	''' <summary>
	''' Specifies if the MF library had been successfully initialised
	''' </summary>
	Private Shared _isInitialised As Boolean = False
	Public Shared ReadOnly Property IsInitialised As Boolean
		Get
			Return _isInitialised
		End Get
	End Property

	Private Shared Sub ReadOverrides()
		___BRDebug.EnterMethod()
		Try
			' Opens the key under HKEY_LOCAL_MACHINE read-only; when the key is absent, every
			' tunable keeps its current value, but the configuration is still logged below.
			Using key As Microsoft.Win32.RegistryKey = My.Computer.Registry.LocalMachine.OpenSubKey("SOFTWARE\GaldeLio\Smx5", False)
				If key IsNot Nothing Then
					Dim s As String
					Dim i As Integer
					Dim span As TimeSpan

					' Passing the current value as the GetValue default means a missing registry
					' value yields the current setting as text, which then parses back to itself.
					s = CStr(key.GetValue("CueBufferCount", CueBufferCount))
					i = CueBufferCount
					' Integer.TryParse sets i to 0 when parsing fails, so i has to be reset here,
					' or an unparsable value such as "abc" would set CueBufferCount to 0.
					If Not Integer.TryParse(s, i) Then i = CueBufferCount
					CueBufferCount = i

					span = MaxLoopDuration
					' TimeSpan.TryParse takes forms such as "01:00:00" for one hour; the default's
					' ToString produces the same form, so a missing value round-trips unchanged.
					If Not TimeSpan.TryParse(key.GetValue("MaxLoopDuration", MaxLoopDuration).ToString(), span) Then span = MaxLoopDuration
					MaxLoopDuration = span

					s = CStr(key.GetValue("MaxLoops", MaxLoops))
					i = MaxLoops
					If Not Integer.TryParse(s, i) Then i = MaxLoops
					MaxLoops = i

					s = CStr(key.GetValue("MaxLoopRepeats", MaxLoopRepeats))
					i = CInt(MaxLoopRepeats)
					' The stored value is parsed as a signed Integer; a negative one, e.g. "-1",
					' parses, and then CUInt throws an OverflowException, which the outer Catch
					' logs, skipping every setting after this one.
					If Not Integer.TryParse(s, i) Then i = CInt(MaxLoopRepeats)
					MaxLoopRepeats = CUInt(i)

					span = MaxQueueDuration
					If Not TimeSpan.TryParse(key.GetValue("MaxQueueDuration", MaxQueueDuration).ToString(), span) Then span = MaxQueueDuration
					MaxQueueDuration = span

					span = MinLoopDuration
					If Not TimeSpan.TryParse(key.GetValue("MinLoopDuration", MinLoopDuration).ToString(), span) Then span = MinLoopDuration
					MinLoopDuration = span

					span = MinLoopEndBeforeAudioEnd
					If Not TimeSpan.TryParse(key.GetValue("MinLoopEndBeforeAudioEnd", MinLoopEndBeforeAudioEnd).ToString(), span) Then span = MinLoopEndBeforeAudioEnd
					MinLoopEndBeforeAudioEnd = span

					span = MinLoopStart
					If Not TimeSpan.TryParse(key.GetValue("MinLoopStart", MinLoopStart).ToString(), span) Then span = MinLoopStart
					MinLoopStart = span

					span = MaxSeekBeforeAudioEnd
					If Not TimeSpan.TryParse(key.GetValue("MaxSeekBeforeAudioEnd", MaxSeekBeforeAudioEnd).ToString(), span) Then span = MaxSeekBeforeAudioEnd
					MaxSeekBeforeAudioEnd = span

					span = OpenTimeout
					If Not TimeSpan.TryParse(key.GetValue("OpenTimeout", OpenTimeout).ToString(), span) Then span = OpenTimeout
					OpenTimeout = span

					span = SilenceFlushDuration
					If Not TimeSpan.TryParse(key.GetValue("SilenceFlushDuration", SilenceFlushDuration).ToString(), span) Then span = SilenceFlushDuration
					SilenceFlushDuration = span

					span = PostRenderWait
					If Not TimeSpan.TryParse(key.GetValue("PostRenderWait", PostRenderWait).ToString(), span) Then span = PostRenderWait
					PostRenderWait = span

					span = AudioClientBufferSize
					If Not TimeSpan.TryParse(key.GetValue("AudioClientBufferSize", AudioClientBufferSize).ToString(), span) Then span = AudioClientBufferSize
					AudioClientBufferSize = span

					' Boolean.TryParse accepts only "True" or "False" in any letter case, so a
					' numeric registry value such as 1 fails to parse and the current setting is
					' kept.
					s = CStr(key.GetValue("UseMMCSS", UseMMCSS))
					Dim b As Boolean = UseMMCSS
					If Not Boolean.TryParse(s, b) Then b = UseMMCSS
					UseMMCSS = b

					' Unlike the other settings, this string is taken as stored with no parsing or
					' fallback, so any value present replaces the class name.
					MMCSSClassName = CStr(key.GetValue("MMCSSClassName", MMCSSClassName))

					span = StarvationThreshold
					If Not TimeSpan.TryParse(key.GetValue("StarvationThreshold", StarvationThreshold).ToString(), span) Then span = StarvationThreshold
					StarvationThreshold = span

					s = CStr(key.GetValue("EnableMfStreamMetadata", EnableMfStreamMetadata))
					b = EnableMfStreamMetadata
					If Not Boolean.TryParse(s, b) Then b = EnableMfStreamMetadata
					EnableMfStreamMetadata = b

					s = CStr(key.GetValue("MFNETSOURCE_AUTORECONNECTLIMIT", MFNETSOURCE_AUTORECONNECTLIMIT))
					i = MFNETSOURCE_AUTORECONNECTLIMIT
					If Not Integer.TryParse(s, i) Then i = MFNETSOURCE_AUTORECONNECTLIMIT
					MFNETSOURCE_AUTORECONNECTLIMIT = i

					span = MFNETSOURCE_BUFFERINGTIME
					If Not TimeSpan.TryParse(key.GetValue("MFNETSOURCE_BUFFERINGTIME", MFNETSOURCE_BUFFERINGTIME).ToString(), span) Then span = MFNETSOURCE_BUFFERINGTIME
					MFNETSOURCE_BUFFERINGTIME = span

					' Unlike MFNETSOURCE_BUFFERINGTIME, which is parsed as a TimeSpan, this value
					' is parsed as a plain integer count of milliseconds.
					s = CStr(key.GetValue("MFNETSOURCE_MAXBUFFERTIMEMS", MFNETSOURCE_MAXBUFFERTIMEMS))
					i = MFNETSOURCE_MAXBUFFERTIMEMS
					If Not Integer.TryParse(s, i) Then i = MFNETSOURCE_MAXBUFFERTIMEMS
					MFNETSOURCE_MAXBUFFERTIMEMS = i

					s = CStr(key.GetValue("MFNETSOURCE_ENABLE_PRIVATEMODE", MFNETSOURCE_ENABLE_PRIVATEMODE))
					b = MFNETSOURCE_ENABLE_PRIVATEMODE
					If Not Boolean.TryParse(s, b) Then b = MFNETSOURCE_ENABLE_PRIVATEMODE
					MFNETSOURCE_ENABLE_PRIVATEMODE = b

					s = CStr(key.GetValue("MFNETSOURCE_THINNINGENABLED", MFNETSOURCE_THINNINGENABLED))
					b = MFNETSOURCE_THINNINGENABLED
					If Not Boolean.TryParse(s, b) Then b = MFNETSOURCE_THINNINGENABLED
					MFNETSOURCE_THINNINGENABLED = b
				End If
			End Using
			' Built whether or not the key existed, so the log shows the settings in force after
			' overrides, defaults included.
			Dim [overrides] As New List(Of String)
			[overrides].Add($"CueBufferCount: {CueBufferCount}")
			[overrides].Add($"MaxLoopDuration: {MaxLoopDuration.ToString()}")
			[overrides].Add($"MaxLoops: {MaxLoops}")
			[overrides].Add($"MaxLoopRepeats: {MaxLoopRepeats}")
			[overrides].Add($"MaxQueueDuration: {MaxQueueDuration.ToString()}")
			[overrides].Add($"MinLoopDuration: {MinLoopDuration.ToString()}")
			[overrides].Add($"MinLoopEndBeforeAudioEnd: {MinLoopEndBeforeAudioEnd.ToString()}")
			[overrides].Add($"MinLoopStart: {MinLoopStart.ToString()}")
			[overrides].Add($"MaxSeekBeforeAudioEnd: {MaxSeekBeforeAudioEnd.ToString()}")
			[overrides].Add($"OpenTimeout: {OpenTimeout.ToString()}")
			[overrides].Add($"SilenceFlushDuration: {SilenceFlushDuration.ToString()}")
			[overrides].Add($"PostRenderWait: {PostRenderWait.ToString()}")
			[overrides].Add($"AudioClientBufferSize: {AudioClientBufferSize.ToString()}")
			[overrides].Add($"UseMMCSS: {UseMMCSS}")
			[overrides].Add($"MMCSSClassName: {MMCSSClassName}")
			[overrides].Add($"StarvationThreshold: {StarvationThreshold.ToString()}")
			[overrides].Add($"EnableMfStreamMetadata: {EnableMfStreamMetadata}")
			[overrides].Add($"MFNETSOURCE_AUTORECONNECTLIMIT: {MFNETSOURCE_AUTORECONNECTLIMIT}")
			[overrides].Add($"MFNETSOURCE_BUFFERINGTIME: {MFNETSOURCE_BUFFERINGTIME.ToString()}")
			[overrides].Add($"MFNETSOURCE_MAXBUFFERTIMEMS: {MFNETSOURCE_MAXBUFFERTIMEMS}")
			[overrides].Add($"MFNETSOURCE_ENABLE_PRIVATEMODE: {MFNETSOURCE_ENABLE_PRIVATEMODE}")
			[overrides].Add($"MFNETSOURCE_THINNINGENABLED: {MFNETSOURCE_THINNINGENABLED}")

			' Logged only at DebugMode.Maximum, as one message with each setting on its own line.
			___BRDebug.Append2(DebugMode.Maximum, "Configuration: " & Join([overrides].ToArray(), Environment.NewLine))

		Catch ex As Exception
			' Errors are logged but not rethrown, so InitialiseLibrary continues with whatever
			' settings had been applied before the failure.
			___BRDebug.AppendException2(ex)
		Finally
			___BRDebug.ExitMethod()
		End Try
	End Sub

End Class
