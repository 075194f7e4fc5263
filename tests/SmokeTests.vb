Public Class SmokeTests
	<Fact>
	Public Sub PlaysFile()
		Assert.Equal(0, Smx.InitialiseLibrary(DebugMode.Maximum))
		Dim folder = NewOutputFolder()
		Dim file = WriteWav("a.wav", 44100, 2, 2)
		Dim p As New SmxPlayer(1, "t")
		Dim reasons As New List(Of AudioEndReachedReasonEnum)
		AddHandler p.AudioEndReached, Sub(s, e) reasons.Add(e.Reason)
		Dim prm As New SmxOpenSourceParams With {.AudioSource = file, .SourceType = SmxTypes.AudioSourceTypeEnum.AudioFile, .OutputDevice = Device(Smx.DeviceTypeEnum.Render, "Speakers")}
		Assert.Equal(0, p.OpenAsync(prm).Result)
		Assert.Equal(Smx.PlayerStateEnum.Opened, p.State)
		p.Cue(TimeSpan.Zero)
		Assert.Equal(0, p.PlayAsync().Result)
		Assert.True(WaitFor(Function() reasons.Count > 0, 10))
		Console.WriteLine($"pos {p.Position} reason {reasons(0)} log {___BRDebug.LogFile}")
		p.Close()
		Dim rate, ch As Integer
		Dim samples = ReadWav(Path.Combine(folder, "Speakers.wav"), rate, ch)
		Console.WriteLine($"{rate} {ch} {samples.Length}")
		Assert.Equal(AudioEndReachedReasonEnum.EndOfSource, reasons(0))
	End Sub
End Class
