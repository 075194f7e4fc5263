''' <summary>
''' Checks the player's loops by what the output device recorded: each generated second carries its
''' own tone (440 Hz, then 660, 880, 1100 and so on), so the list from Tones shows which seconds
''' played and how often. Each test opens a file and adds loops with AddLoop, which hands back a
''' reference number through its last argument. It then plays and compares the Loop events that
''' PlayerRun logged, and that tone list, with what the loops should do.
''' </summary>
Public Class LoopTests

	''' <summary>
	''' The tone of each half second the device played, rounded to 10 Hz.
	''' </summary>
	Private Shared Function Tones(run As PlayerRun) As Integer()
		Dim rate, channels As Integer
		Dim played As Short() = run.Played(rate, channels)
		' Frames are samples over channels, and a partial half second at the end is dropped: 4 s
		' of 44100 Hz stereo is 352800 samples, 176400 frames and 8 halves.
		Dim halves As Integer = played.Length \ channels \ (rate \ 2)
		' Each half second is measured in a window that skips 2000 frames at both ends, so a tone
		' change or loop jump on the boundary doesn't blend two tones; at 44100 Hz that is 18050
		' of the 22050 frames.
		Return Enumerable.Range(0, halves).Select(Function(h) CInt(Math.Round(Frequency(played, channels, 0, rate, h * (rate \ 2) + 2000, rate \ 2 - 4000) / 10)) * 10).ToArray()
	End Function

	''' <summary>
	''' Waits for the open, so the 4 s file's seconds sound 440, 660, 880 and 1100 Hz before any
	''' loop is added.
	''' </summary>
	Private Shared Function OpenFourSeconds(run As PlayerRun) As String
		Dim file As String = WriteWav("loops.wav", 44100, 2, 4)
		run.Open(file).Wait()
		Return file
	End Function

	<Fact>
	Public Sub RepeatsTheSegment()
		Using run As New PlayerRun()
			OpenFourSeconds(run)
			Dim reference As Integer
			' The second TimeSpan is the loop's length; with 3 repeats second 1 sounds three times
			' in all, which the six 660 Hz halves below confirm.
			run.Player.AddLoop(TimeSpan.FromSeconds(1), TimeSpan.FromSeconds(1), 3, reference)
			Assert.Equal(1, reference)
			Dim positions As New List(Of Double)
			AddHandler run.Player.LoopEnded, Sub(s, e) positions.Add(run.Player.Position.TotalSeconds)
			Assert.Equal("End EndOfSource", run.PlayToEnd())
			' LoopEnded comes once per pass, the last one with PlayedToEnd.
			Assert.Equal({"LoopStarted 1", "LoopEnded 1 None", "LoopEnded 1 None", "LoopEnded 1 PlayedToEnd"}, run.Events.Where(Function(e) e.StartsWith("Loop")).ToArray())
			' At the first two LoopEnded events the position has already gone back near the loop's
			' 1 s start.
			Assert.All(positions.Take(2), Sub(p) Assert.InRange(p, 0.95, 1.2))
			Assert.Equal({440, 440, 660, 660, 660, 660, 660, 660, 880, 880, 1100, 1100}, Tones(run))
		End Using
	End Sub

	<Fact>
	Public Sub RefusesLoopsItCannotPlay()
		Dim reference As Integer
		Dim start As TimeSpan = TimeSpan.FromSeconds(1)
		Dim second As TimeSpan = TimeSpan.FromSeconds(1)
		Using run As New PlayerRun()
			' Refused while no source is open.
			Assert.Throws(Of InvalidOperationException)(Sub() run.Player.AddLoop(start, second, 1, reference))
			OpenFourSeconds(run)
			' Lengths of 0.5 s and 2 h, 0 repeats and one more than MaxLoopRepeats are each
			' refused.
			Assert.Throws(Of InvalidOperationException)(Sub() run.Player.AddLoop(start, TimeSpan.FromSeconds(0.5), 1, reference))
			Assert.Throws(Of InvalidOperationException)(Sub() run.Player.AddLoop(start, TimeSpan.FromHours(2), 1, reference))
			Assert.Throws(Of InvalidOperationException)(Sub() run.Player.AddLoop(start, second, 0, reference))
			Assert.Throws(Of InvalidOperationException)(Sub() run.Player.AddLoop(start, second, Smx.MaxLoopRepeats + 1UI, reference))
			Dim late As TimeSpan = TimeSpan.FromSeconds(3.5)
			' A 3.5 s start with a 1 s length would run past the 4 s end; the call is accepted and
			' writes the start back through the ByRef argument as 2 s.
			run.Player.AddLoop(late, second, 1, reference)
			Assert.Equal(TimeSpan.FromSeconds(2), late)
			Dim saved As Integer = Smx.MaxLoops
			' MaxLoops is library-wide, so the loop already added reaches a limit of 1; the
			' Finally restores it for later tests.
			Smx.MaxLoops = 1
			Try
				Assert.Throws(Of InvalidOperationException)(Sub() run.Player.AddLoop(start, second, 1, reference))
			Finally
				Smx.MaxLoops = saved
			End Try
		End Using
	End Sub

	<Fact>
	Public Sub PassesDisabledLoopsByAndClearsThem()
		Using run As New PlayerRun()
			OpenFourSeconds(run)
			Dim reference As Integer
			run.Player.AddLoop(TimeSpan.FromSeconds(1), TimeSpan.FromSeconds(1), 3, reference)
			' ClearLoops restarts the numbering, so the next loop gets reference 1 again.
			run.Player.ClearLoops()
			run.Player.AddLoop(TimeSpan.FromSeconds(1), TimeSpan.FromSeconds(1), 3, reference)
			Assert.Equal(1, reference)
			run.Player.AddLoop(TimeSpan.FromSeconds(2), TimeSpan.FromSeconds(1), 3, reference)
			Assert.Equal(2, reference)
			' With both loops disabled, play passes through with no Loop events and only the 8
			' plain halves.
			run.Player.EnableLoop(1, False)
			run.Player.EnableLoop(2, False)
			run.PlayToEnd()
			Assert.DoesNotContain(run.Events, Function(e) e.StartsWith("Loop"))
			Assert.Equal({440, 440, 660, 660, 880, 880, 1100, 1100}, Tones(run))
		End Using
	End Sub

	<Fact>
	Public Sub ExitsAtTheNextEndUnlessTooLate()
		Using run As New PlayerRun()
			run.Open(WriteWav("exit.wav", 44100, 2, 5)).Wait()
			Dim reference As Integer
			' The loop covers 1–3 s of a 5 s file with 20 repeats.
			run.Player.AddLoop(TimeSpan.FromSeconds(1), TimeSpan.FromSeconds(2), 20, reference)
			' Before play starts, ExitLoop gives a non-zero code instead of 0.
			Assert.Equal(1035, run.Player.ExitLoop(Smx.ExitLoopEnum.ExitNow))
			run.Start()
			Assert.True(WaitFor(Function() run.Player.Position.TotalSeconds >= 2.3, 5))
			' At 2.3 s, 0.7 s before the first pass ends, ExitAtNextEnd also gives a non-zero code
			' and the loop goes round again.
			Assert.Equal(1040, run.Player.ExitLoop(Smx.ExitLoopEnum.ExitAtNextEnd))
			Assert.True(WaitFor(Function() run.Events.Contains("LoopEnded 1 None"), 5))
			' Waiting for 1.2 s after LoopEnded puts the position early in the second pass, where
			' the request returns 0.
			Assert.True(WaitFor(Function() run.Player.Position.TotalSeconds >= 1.2, 5))
			Assert.Equal(0, run.Player.ExitLoop(Smx.ExitLoopEnum.ExitAtNextEnd))
			run.WaitForEnd()
			Assert.Equal({"LoopStarted 1", "LoopEnded 1 None"}, run.Events.Where(Function(e) e.StartsWith("Loop")).ToArray())
			' Second 0, two passes of seconds 1–2, then seconds 3 and 4, with no further LoopEnded
			' once the exit is taken.
			Assert.Equal({440, 440, 660, 660, 880, 880, 660, 660, 880, 880, 1100, 1100, 1320, 1320}, Tones(run))
		End Using
	End Sub

	<Fact>
	Public Sub ExitsNow()
		Using run As New PlayerRun()
			run.Open(WriteWav("exitnow.wav", 44100, 2, 5)).Wait()
			Dim reference As Integer
			run.Player.AddLoop(TimeSpan.FromSeconds(1), TimeSpan.FromSeconds(2), 20, reference)
			run.Start()
			Assert.True(WaitFor(Function() run.Player.Position.TotalSeconds >= 1.5, 5))
			' Exiting at 1.5 s jumps straight to the loop's 3 s end: the half at 1.0–1.5 s still
			' sounds 660 Hz, the next one 1100 Hz.
			Assert.Equal(0, run.Player.ExitLoop(Smx.ExitLoopEnum.ExitNow))
			run.WaitForEnd()
			Assert.Equal({"LoopStarted 1", "LoopEnded 1 ExitedEarly"}, run.Events.Where(Function(e) e.StartsWith("Loop")).ToArray())
			Assert.Equal({440, 440, 660, 1100, 1100, 1320, 1320}, Tones(run))
		End Using
	End Sub

	<Fact>
	Public Sub SeekingOutOfTheLoopLeavesIt()
		Using run As New PlayerRun()
			OpenFourSeconds(run)
			Dim reference As Integer
			run.Player.AddLoop(TimeSpan.FromSeconds(1), TimeSpan.FromSeconds(1), 20, reference)
			run.Start()
			Assert.True(WaitFor(Function() run.Events.Contains("LoopStarted 1"), 5))
			' 3 s lies past the 2 s loop end; the ExitedEarly event is already logged when Seek
			' returns, without waiting.
			run.Player.Seek(TimeSpan.FromSeconds(3))
			Assert.Contains("LoopEnded 1 ExitedEarly", run.Events)
			' The counters are reset, so seeking back before the loop enters it again.
			run.Player.Seek(TimeSpan.FromSeconds(0.5))
			Assert.True(WaitFor(Function() run.Events.Count(Function(e) e = "LoopStarted 1") = 2, 5))
		End Using
	End Sub
End Class
