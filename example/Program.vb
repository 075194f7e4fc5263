Imports GaldeLio.Common5
Imports GaldeLio.Smx5

' Plays a WAV (or .opus) file to a render device and prints the player's events.
' Usage: Example.exe <file> [device name, default Speakers]
Module Program
	Function Main(args As String()) As Integer
		If args.Length < 1 Then
			Console.WriteLine("Usage: Example.exe <file> [device name]")
			Return 2
		End If
		Smx.InitialiseLibrary(DebugMode.Normal)
		Dim devices = SmxDeviceEnumerator.EnumerateDevices(Smx.DeviceTypeEnum.Render)
		For Each d In devices
			Console.WriteLine($"Render device: {d.Name} ({d.ID})")
		Next
		Dim deviceName As String = If(args.Length > 1, args(1), "Speakers")
		Dim ended As New Threading.ManualResetEvent(False)
		Using player As New SmxPlayer(1, "Example")
			AddHandler player.Opened, Sub(s, e) Console.WriteLine($"Opened {e.Source}, {e.Duration}")
			AddHandler player.Cued, Sub(s, e) Console.WriteLine("Cued")
			AddHandler player.Started, Sub(s, e) Console.WriteLine("Started")
			AddHandler player.AudioEndReached, Sub(s, e)
												   Console.WriteLine($"AudioEndReached: {e.Reason} at {e.Position}")
												   ended.Set()
											   End Sub
			AddHandler player.Stopped, Sub(s, e) Console.WriteLine($"Stopped after {e.PlayedDuration}")
			AddHandler player.Closed, Sub(s, e) Console.WriteLine("Closed")
			Dim params As New SmxOpenSourceParams With {
				.AudioSource = args(0),
				.SourceType = SmxTypes.AudioSourceTypeEnum.AudioFile,
				.OutputDevice = devices.First(Function(d) d.Name = deviceName)}
			player.OpenAsync(params).Wait()
			player.Cue(TimeSpan.Zero)
			player.PlayAsync().Wait()
			ended.WaitOne()
			player.Close()
		End Using
		Smx.TerminateLibrary()
		Return 0
	End Function
End Module
