''' <summary>
''' Tests playback rate: 1.5 with pitch kept turns a 3 s file into a 2 s render still at 440 Hz, and
''' 0.75 without it turns 2 s into about 2.67 s at 330 Hz. A seek in a stretched file plays the rest
''' at that rate, while line-in stretching and loops on a stretched source are refused.
''' </summary>
Public Class StretchTests

	<Fact>
	Public Sub SpeedsUpKeepingThePitch()
		Using run As New PlayerRun()
			run.Open(WriteWav("fast.wav", 44100, 2, 3, tone:=Function(s) 440), rate:=1.5F, preservePitch:=True).Wait()
			Assert.Equal(TimeSpan.FromSeconds(2), run.Player.RenderDuration)
			run.Start()
			Thread.Sleep(1000)
			Assert.InRange(run.Player.Position.TotalSeconds, 1.0, 1.7)
			Assert.Equal("End EndOfSource", run.WaitForEnd())
			run.AssertPlayed(1.9, 2.15, 430, 450, 10000, 44100)
		End Using
	End Sub

	<Fact>
	Public Sub SlowsDownLoweringThePitch()
		Using run As New PlayerRun()
			run.Open(WriteWav("slow.wav", 44100, 2, 2, tone:=Function(s) 440), rate:=0.75F).Wait()
			Assert.Equal("End EndOfSource", run.PlayToEnd())
			run.AssertPlayed(2.55, 2.8, 320, 340, 10000, 44100)
		End Using
	End Sub

	<Fact>
	Public Sub SeeksWhileStretching()
		Using run As New PlayerRun()
			run.Open(WriteWav("stretchseek.wav", 44100, 2, 4), rate:=1.5F, preservePitch:=True).Wait()
			run.Start()
			Thread.Sleep(300)
			run.Player.Seek(TimeSpan.FromSeconds(3))
			run.WaitForEnd()
			' About 0.3 s of play, then the last source second (1100 Hz) in 1/1.5 ≈ 0.67 s,
			' roughly 0.97 s in all.
			run.AssertPlayed(0.8, 1.4, 1080, 1120, -20000, 15000)
		End Using
	End Sub

	<Fact>
	Public Sub RefusesStretchingWhereItCannot()
		Using run As New PlayerRun()
			Dim lineIn As String = Device(Smx.DeviceTypeEnum.Capture, "Line In").ID
			Dim refused = Assert.Throws(Of AggregateException)(Sub() run.Open(lineIn, SmxTypes.AudioSourceTypeEnum.LineIn, 1.5F).Wait())
			Assert.IsType(Of ArgumentException)(refused.InnerException)
			run.Open(WriteWav("noloops.wav", 44100, 2, 4), rate:=1.5F).Wait()
			Dim reference As Integer
			Assert.Throws(Of InvalidOperationException)(Sub() run.Player.AddLoop(TimeSpan.FromSeconds(1), TimeSpan.FromSeconds(1), 2, reference))
		End Using
	End Sub
End Class
