Imports Microsoft.Win32

''' <summary>
''' Checks the library's start and stop lifecycle, device listing, logging under each debug mode and
''' registry overrides of settings. Restart terminates the library, notes the current log length and
''' initialises again, so each test inspects only the log text written by that initialisation. Tests
''' that change shared settings or the registry key restore them and end with a Normal restart for
''' the tests that follow.
''' </summary>
Public Class LibraryTests

	Private Shared Function LogSince(start As Long) As String
		If Not File.Exists(___BRDebug.LogFile) Then Return ""
		' FileShare.ReadWrite lets the log be read while the library may still hold it open for
		' writing.
		Using fs As New FileStream(___BRDebug.LogFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
			' Clamped so a log shorter than the recorded start yields an empty read rather than a
			' position past its end.
			fs.Position = Math.Min(start, fs.Length)
			Return New StreamReader(fs).ReadToEnd()
		End Using
	End Function

	Private Shared Function LogLength() As Long
		Return If(File.Exists(___BRDebug.LogFile), New FileInfo(___BRDebug.LogFile).Length, 0)
	End Function

	Private Shared Function Restart(mode As DebugMode) As String
		Smx.TerminateLibrary()
		Dim start As Long = LogLength()
		Assert.Equal(0, Smx.InitialiseLibrary(mode))
		Return LogSince(start)
	End Function

	<Fact>
	Public Sub StartsAndStopsOnce()
		Smx.TerminateLibrary()
		' Terminating when already stopped still returns 0.
		Assert.Equal(0, Smx.TerminateLibrary())
		Assert.False(Smx.IsInitialised)
		Assert.Equal(0, Smx.InitialiseLibrary(DebugMode.Normal))
		Assert.True(Smx.IsInitialised)
		' A second initialise also returns 0 but keeps the first call's mode, as the next
		' assertion checks.
		Assert.Equal(0, Smx.InitialiseLibrary(DebugMode.Maximum))
		Assert.Equal(DebugMode.Normal, ___BRDebug.DebugMode)
		Assert.Equal(0, Smx.TerminateLibrary())
		Assert.False(Smx.IsInitialised)
	End Sub

	<Fact>
	Public Sub ListsRenderAndCaptureDevices()
		Restart(DebugMode.Normal)
		Dim render = SmxDeviceEnumerator.EnumerateDevices(Smx.DeviceTypeEnum.Render)
		Dim capture = SmxDeviceEnumerator.EnumerateDevices(Smx.DeviceTypeEnum.Capture)
		Assert.Equal({"Speakers", "Multichannel"}, render.Select(Function(d) d.Name).ToArray())
		Assert.Equal({"Line In"}, capture.Select(Function(d) d.Name).ToArray())
		Assert.All(render, Sub(d) Assert.Equal(Smx.DeviceTypeEnum.Render, d.Type))
		Assert.Equal(Smx.DeviceTypeEnum.Capture, capture(0).Type)
		' The two render devices and one capture device have three distinct IDs.
		Assert.Equal(3, render.Concat(capture).Select(Function(d) d.ID).Distinct().Count())
	End Sub

	<Fact>
	Public Sub LogsUnderTheChosenMode()
		Dim maximum As String = Restart(DebugMode.Maximum)
		' Maximum mode logs the configuration plus method entry (">") and exit ("<") markers;
		' Normal omits the configuration but lists the devices, and Off writes nothing.
		Assert.Contains("Configuration: CueBufferCount: 5", maximum)
		Assert.Contains("> InitialiseLibrary", maximum)
		Assert.Contains("< EnumerateDevices", maximum)
		Dim normal As String = Restart(DebugMode.Normal)
		Assert.DoesNotContain("Configuration:", normal)
		Assert.Contains("Render devices: Speakers, Multichannel", normal)
		Assert.Equal("", Restart(DebugMode.Off))
		Restart(DebugMode.Normal)
	End Sub

	<Fact>
	Public Sub RegistryOverridesReplaceSettings()
		Dim saved = (Smx.MaxLoops, Smx.OpenTimeout, Smx.CueBufferCount, Smx.MaxLoopRepeats, Smx.MaxQueueDuration)
		Try
			Using key As RegistryKey = Registry.LocalMachine.CreateSubKey("SOFTWARE\GaldeLio\Smx5")
				key.SetValue("MaxLoops", "8")
				key.SetValue("OpenTimeout", "00:00:05")
				key.SetValue("UseMMCSS", "False")
				' An unparsable value leaves CueBufferCount at its saved value, as asserted below.
				key.SetValue("CueBufferCount", "many")
			End Using
			Dim log As String = Restart(DebugMode.Maximum)
			Assert.Equal(8, Smx.MaxLoops)
			Assert.Equal(TimeSpan.FromSeconds(5), Smx.OpenTimeout)
			Assert.Equal(saved.CueBufferCount, Smx.CueBufferCount)
			Assert.Contains("UseMMCSS: False", log)

			' A negative repeat count is logged, and the settings read after it keep their values.
			Using key As RegistryKey = Registry.LocalMachine.CreateSubKey("SOFTWARE\GaldeLio\Smx5")
				key.SetValue("MaxLoopRepeats", "-1")
				key.SetValue("MaxQueueDuration", "00:00:03")
			End Using
			log = Restart(DebugMode.Normal)
			Assert.Contains("OverflowException", log)
			Assert.Equal(saved.MaxLoopRepeats, Smx.MaxLoopRepeats)
			Assert.Equal(saved.MaxQueueDuration, Smx.MaxQueueDuration)
		Finally
			Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE\GaldeLio\Smx5", False)
			' These two were changed in memory by the registry values, so they are set back by
			' hand before the final restart.
			Smx.MaxLoops = saved.MaxLoops
			Smx.OpenTimeout = saved.OpenTimeout
			Restart(DebugMode.Normal)
		End Try
	End Sub
End Class
