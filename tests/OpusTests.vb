''' <summary>
''' Tests Opus decoding both through SmxPlayer and directly through SmxAudioFile3, using a
''' two-second tone from the test data folder, and that a WAV renamed to .opus is refused by both.
''' </summary>
Public Class OpusTests

	Private Shared ReadOnly Opus As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", "tone.opus")

	<Fact>
	Public Sub PlaysAnOpusFile()
		Using run As New PlayerRun()
			Assert.Equal(0, run.Open(Opus).Result)
			Assert.InRange(run.Player.Duration.TotalSeconds, 1.95, 2.05)
			Assert.Equal(48000UI, run.Player.SourceFrequency)
			Assert.True(run.Player.CanSeek AndAlso run.Player.CanPause)
			Assert.Equal("End EndOfSource", run.PlayToEnd())
			' Measures one second of the last channel, frames 4800 to 52800 at 48000 Hz, expecting
			' about 440 Hz.
			run.AssertPlayed(1.9, 2.1, 430, 450, 4800, 48000)

			run.Player.Close()
			run.Open(Opus).Wait()
			run.Player.Cue(TimeSpan.Zero)
			run.Player.Seek(TimeSpan.FromSeconds(1.5))
			Assert.Equal(0, run.Player.PlayAsync().Result)
			' The event log spans both opens, so WaitForEnd is told one End is already there.
			Assert.Equal("End EndOfSource", run.WaitForEnd(1))
			Assert.InRange(run.Player.Position.TotalSeconds, 1.9, 2.1)
		End Using
	End Sub

	<Fact>
	Public Sub DecodesAnOpusFile()
		Smx.InitialiseLibrary(DebugMode.Normal)
		Using file As New SmxAudioFile3()
			file.OpenFileAsync(Opus).Wait()
			Assert.Equal(1S, file.Status)
			Assert.Equal(48000UI, file.Frequency)
			Assert.Equal(2UI, file.nChannels)
			Assert.InRange(file.nSamples, 95000, 97000)
			Assert.InRange(file.Duration, 1980, 2020)
			Assert.Equal("Opus; 48000 Hz; 2", file.FormatString)
			' Counts passed to ReadFileAsync are frames; with 2 channels the samples come back
			' interleaved, twice as many.
			Dim start As Short() = file.ReadFileAsync(3000).Result
			Assert.Equal(6000, start.Length)
			Dim rest As New List(Of Short)
			Do
				Dim part As Short() = file.ReadFileAsync(7000).Result
				rest.AddRange(part)
				' A read shorter than the 7000 frames asked for marks the end of the data.
				If part.Length < 14000 Then Exit Do
			Loop
			Assert.Equal(file.nSamples * 2 - 6000, rest.Count)
			Assert.Empty(file.ReadFileAsync(10).Result)
			' 2500 frames of 2 channels is 5000 samples, the offset used below to line up with the
			' first decode.
			Assert.Equal(2500, file.SeekFile(2500))
			' Opus is lossy, so audio decoded after a seek is near, not equal, to the first decode.
			Dim again As Short() = file.ReadFileAsync(500).Result
			Assert.Equal(1000, again.Length)
			Assert.All(again.Zip(start.Skip(5000), Function(a, b) Math.Abs(a - CInt(b))), Sub(d) Assert.InRange(d, 0, 100))
			file.CloseFile()
			Assert.Equal(0, file.nSamples)
			Assert.Equal("", file.FormatString)
		End Using
	End Sub

	<Fact>
	Public Sub RefusesAFileThatIsNotOpus()
		Dim fake As String = Path.Combine(TempFolder, "fake.opus")
		' Unlike WriteWav, WavBytes doesn't create TempFolder.
		Directory.CreateDirectory(TempFolder)
		File.WriteAllBytes(fake, WavBytes(48000, 2, 0.2))
		Using reader As New SmxAudioFile3()
			reader.OpenFileAsync(fake).Wait()
			Assert.Equal(0S, reader.Status)
			Assert.Equal(SmxAudioFile3.ErrorConstants.FORMATNOTSUPPORT, reader.LastErrorNum)
		End Using
		Using run As New PlayerRun()
			Assert.Throws(Of AggregateException)(Sub() run.Open(fake).Wait())
			Assert.Equal(Smx.PlayerStateEnum.Closed, run.Player.State)
		End Using
	End Sub
End Class
