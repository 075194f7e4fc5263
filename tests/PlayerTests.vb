''' <summary>
''' Tests SmxPlayer from open to dispose: what an open reports, refused and timed-out opens and
''' recovery, output checked against the device's recorded file, pause, seek and its clamping, close
''' events, volume, source levels and MaxDuration. Every test drives the player through PlayerRun,
''' which logs events as text and reads back what the device wrote. Library-wide settings such as
''' OpenTimeout are saved and restored in Finally.
''' </summary>
Public Class PlayerTests

	<Fact>
	Public Sub OpensAFileAndReportsIt()
		Using run As New PlayerRun()
			Dim file As String = WriteWav("open.wav", 44100, 2, 2)
			Assert.Equal(0, run.Open(file).Result)
			' The Opened event carries the duration, logged as 00:00:02.
			Assert.Equal({"Opened 00:00:02"}, run.Events)
			With run.Player
				Assert.Equal(Smx.PlayerStateEnum.Opened, .State)
				Assert.Equal(TimeSpan.FromSeconds(2), .Duration)
				Assert.Equal(44100UI, .SourceFrequency)
				Assert.Equal(44100UI, .OutputFrequency)
				Assert.True(.CanSeek)
				Assert.True(.CanPause)
				Assert.Equal(file, .Source)
				Assert.Equal(SmxTypes.AudioSourceTypeEnum.AudioFile, .SourceType)
			End With
			' Opening an already open player returns 1 rather than throwing.
			Assert.Equal(1, run.Open(file).Result)
		End Using
	End Sub

	<Fact>
	Public Sub RefusesBadOpensAndRecovers()
		Dim saved As TimeSpan = Smx.OpenTimeout
		Try
			' A one-second timeout keeps the missing-file opens short; it is library-wide, hence
			' the Finally.
			Smx.OpenTimeout = TimeSpan.FromSeconds(1)
			Using run As New PlayerRun()
				Dim file As String = WriteWav("recover.wav", 44100, 2, 1)
				' Goes around PlayerRun.Open so a blank source, a Nothing device or a capture
				' device can be passed.
				Dim open = Function(source As String, device As SmxDeviceInfo) run.Player.OpenAsync(New SmxOpenSourceParams With {.AudioSource = source, .OutputDevice = device})
				Dim speakers As SmxDeviceInfo = Device(Smx.DeviceTypeEnum.Render, "Speakers")
				Assert.IsType(Of ArgumentException)(Assert.Throws(Of AggregateException)(Sub() open(" ", speakers).Wait()).InnerException)
				Assert.IsType(Of ArgumentException)(Assert.Throws(Of AggregateException)(Sub() open(file, Nothing).Wait()).InnerException)
				Assert.IsType(Of ArgumentException)(Assert.Throws(Of AggregateException)(Sub() open(file, Device(Smx.DeviceTypeEnum.Capture, "Line In")).Wait()).InnerException)
				Dim started As Date = Date.Now
				' The missing file fails only after about the timeout; the player is left Closed,
				' yet a good file opens afterwards.
				Assert.Throws(Of AggregateException)(Sub() open(Path.Combine(TempFolder, "missing.wav"), speakers).Wait())
				Assert.True(Date.Now - started >= TimeSpan.FromSeconds(0.9))
				Assert.Equal(Smx.PlayerStateEnum.Closed, run.Player.State)
				Assert.Equal(0, open(file, speakers).Result)

				' Handlers that throw fail their call, yet an open still holds a close off until it ends.
				AddHandler run.Player.Opened, Sub(s, e) Throw New InvalidOperationException()
				AddHandler run.Player.Closed, Sub(s, e) Throw New InvalidOperationException()
				run.Player.Close()
				Assert.Throws(Of AggregateException)(Sub() open(file, speakers).Wait())
				run.Player.Close()
				Dim pending As Task(Of Integer) = open(Path.Combine(TempFolder, "missing.wav"), speakers)
				started = Date.Now
				' Close returns 1 here and takes about the 1 s timeout, since it waits for the
				' pending open to fail.
				Assert.Equal(1, run.Player.Close())
				Assert.True(Date.Now - started >= TimeSpan.FromSeconds(0.8))
				Assert.Throws(Of AggregateException)(Sub() pending.Wait())
			End Using
		Finally
			Smx.OpenTimeout = saved
		End Try
	End Sub

	<Fact>
	Public Sub PlaysTheWholeFileToTheDevice()
		Using run As New PlayerRun()
			Dim file As String = WriteWav("mono.wav", 48000, 1, 1.5)
			run.Open(file).Wait()
			run.Player.Cue(TimeSpan.Zero)
			Assert.Equal(Smx.PlayerStateEnum.Cued, run.Player.State)
			Assert.Equal(0, run.Player.PlayAsync().Result)
			Assert.Equal(Smx.PlayerStateEnum.Playing, run.Player.State)
			Thread.Sleep(700)
			Dim position As TimeSpan = run.Player.Position
			Assert.InRange(position.TotalSeconds, 0.4, 1.0)
			Assert.Equal("End EndOfSource", run.WaitForEnd())
			Assert.True(run.Player.Position > position)

			Dim rate, channels As Integer
			Dim played As Short() = run.Played(rate, channels)
			' Literals passed ByRef go through temporaries, so the source's rate and channels are
			' discarded.
			Dim source As Short() = ReadWav(file, 0, 0)
			Assert.Equal(48000, rate)
			Assert.Equal(2, channels)
			' The device writes stereo, so each mono sample must fill both channels of its frame;
			' Played drops leading silence, and the first source sample is non-zero (10000 ×
			' sin(2π·440/48000) ≈ 576), so frame 0 lines up.
			Assert.True(played.Length >= source.Length * 2)
			For i As Integer = 0 To source.Length - 1
				If played(i * 2) <> source(i) OrElse played(i * 2 + 1) <> source(i) Then Assert.True(False, $"differs at frame {i}")
			Next
		End Using
	End Sub

	<Fact>
	Public Sub PausesAndResumesWhereItWas()
		Using run As New PlayerRun()
			run.Open(WriteWav("pause.wav", 44100, 2, 1.5)).Wait()
			run.Start()
			Thread.Sleep(500)
			Assert.Equal(0, run.Player.PauseAsync().Result)
			Assert.Equal(Smx.PlayerStateEnum.Paused, run.Player.State)
			Dim held As TimeSpan = run.Player.Position
			Thread.Sleep(400)
			' The position must stay frozen while paused.
			Assert.Equal(held, run.Player.Position)
			Assert.Equal(0, run.Player.PlayAsync().Result)
			Assert.Equal("End EndOfSource", run.WaitForEnd())
			' With the pause in between, the position still ends near the file's 1.5 s.
			Assert.InRange(run.Player.Position.TotalSeconds, 1.4, 1.6)
			Assert.Contains("Paused", run.Events)
		End Using
	End Sub

	<Fact>
	Public Sub SeeksWhilePlayingAndClampsBeforeTheEnd()
		Using run As New PlayerRun()
			run.Open(WriteWav("seek.wav", 44100, 2, 3)).Wait()
			run.Start()
			Thread.Sleep(300)
			Assert.Equal(0, run.Player.Seek(TimeSpan.FromSeconds(2)))
			Assert.True(WaitFor(Function() run.Player.Position >= TimeSpan.FromSeconds(2.2), 2))
			run.WaitForEnd()
			' About 0.3 s before the seek plus the last 1 s gives 1.2–1.5 s played; the final
			' 22050 frames are second 2, at 880 Hz.
			run.AssertPlayed(1.2, 1.5, 860, 900, -22050, 22050)

			' A target past the end is moved back to MaxSeekBeforeAudioEnd before it.
			run.Player.Cue(TimeSpan.Zero)
			Assert.Equal(0, run.Player.Seek(TimeSpan.FromSeconds(10)))
			Assert.InRange(run.Player.Position.TotalSeconds, 2.49, 2.5)
		End Using
	End Sub

	<Fact>
	Public Sub ClosesAndDisposes()
		' Not in a Using block: the test disposes the player itself and then checks it refuses
		' use.
		Dim run As New PlayerRun()
		run.Open(WriteWav("close.wav", 44100, 2, 2)).Wait()
		Dim stopped As TimeSpan
		AddHandler run.Player.Stopped, Sub(s, e) stopped = e.PlayedDuration
		run.Start()
		Thread.Sleep(500)
		Assert.Equal(0, run.Player.Close())
		' Skips Opened and Started; closing while playing raises the end, Stopped and Closed in
		' that order.
		Assert.Equal({"End FromCloseMethod", "Stopped", "Closed"}, run.Events.Skip(2).ToArray())
		Assert.InRange(stopped.TotalSeconds, 0.3, 1.0)
		Assert.Equal(Smx.PlayerStateEnum.Closed, run.Player.State)
		Assert.Equal(TimeSpan.Zero, run.Player.Duration)
		run.Player.Dispose()
		' The ObjectDisposedException comes straight from the call, not from a faulted task.
		Assert.Throws(Of ObjectDisposedException)(Sub() run.Open(WriteWav("disposed.wav", 44100, 2, 2)))
	End Sub

	<Fact>
	Public Sub AppliesVolumeToTheDeviceAndScalesSamples()
		Using run As New PlayerRun()
			Dim file As String = WriteWav("volume.wav", 44100, 2, 0.5)
			' Before an open SetVolume returns -1, yet the value is kept and applies once the file
			' opens.
			Assert.Equal(-1, run.Player.SetVolume(0.5F))
			run.Open(file).Wait()
			Assert.Equal(0.5F, run.Player.LastSetVolume)
			run.PlayToEnd()
			Dim rate, channels As Integer
			' Half volume halves the tone's 10000 peak on channel 1.
			Assert.InRange(Peak(run.Played(rate, channels), 2, 1), 4900, 5000)

			run.Player.Close()
			run.Open(file).Wait()
			' 7 is accepted but held at 1.0; VolumeScale then scales the samples, 10000 × 1.0 ×
			' 0.25 = 2500.
			Assert.Equal(0, run.Player.SetVolume(7))
			Assert.Equal(1.0F, run.Player.LastSetVolume)
			run.Player.VolumeScale = 0.25F
			run.PlayToEnd()
			Assert.InRange(Peak(run.Played(rate, channels), 2, 0), 2450, 2500)
		End Using
	End Sub

	<Fact>
	Public Sub GivesSourceLevelsWhilePlaying()
		Using run As New PlayerRun()
			run.Open(WriteWav("levels.wav", 44100, 2, 1.5)).Wait()
			Dim left, right As Single
			run.Player.GetSourceLevels(left, right)
			Assert.Equal(0F, left)
			run.Start()
			Thread.Sleep(600)
			run.Player.GetSourceLevels(left, right)
			' A 10000 peak out of 32768 is about 0.305 of full scale, hence 0.29–0.31.
			Assert.InRange(left, 0.29F, 0.31F)
			Assert.InRange(right, 0.29F, 0.31F)
		End Using
	End Sub

	<Fact>
	Public Sub EndsAtMaxDuration()
		Using run As New PlayerRun()
			run.Open(WriteWav("max.wav", 44100, 2, 3)).Wait()
			run.Player.MaxDuration = TimeSpan.FromSeconds(1)
			' Setting MaxDuration also cuts Duration and RenderDuration to 1 s.
			Assert.Equal(TimeSpan.FromSeconds(1), run.Player.Duration)
			Assert.Equal(TimeSpan.FromSeconds(1), run.Player.RenderDuration)
			Assert.Equal("End MaxDuration", run.PlayToEnd())
			Assert.InRange(run.Player.Position.TotalSeconds, 1.0, 1.2)
		End Using
	End Sub
End Class
