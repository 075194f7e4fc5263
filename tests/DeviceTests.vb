Imports GaldeLio.Smx5.CoreAudio
Imports GaldeLio.Smx5.MediaFoundation

Public Class DeviceTests

	<Fact>
	Public Sub RoutesToAChannelPairOfAMultichannelDevice()
		For Each pair As SmxTypes.SmxChannelsEnum In {SmxTypes.SmxChannelsEnum.Channel1, SmxTypes.SmxChannelsEnum.Channel3}
			Using run As New PlayerRun() With {.DeviceName = "Multichannel"}
				run.Player.SetVolume(0.5F)
				Assert.Equal(0, run.Open(WriteWav("pair.wav", 48000, 2, 0.5), channels:=pair).Result)
				run.PlayToEnd()
				Dim rate, channels As Integer
				Dim played As Short() = run.Played(rate, channels)
				Assert.Equal(8, channels)
				' Only the two interleaved channels at twice the pair's enum value may carry
				' signal out of the eight.
				Dim heard = Enumerable.Range(0, 8).Where(Function(c) Peak(played, 8, c) > 0).ToArray()
				Assert.Equal({pair * 2, pair * 2 + 1}, heard)
				Assert.InRange(Peak(played, 8, pair * 2), 4900, 5000)
			End Using
		Next
	End Sub

	<Fact>
	Public Sub RefusesAPairTheDeviceLacks()
		Using run As New PlayerRun()
			' The failed open surfaces as an AggregateException from the task and leaves the
			' player Closed.
			Dim refused = Assert.Throws(Of AggregateException)(Sub() run.Open(WriteWav("nopair.wav", 48000, 2, 0.5), channels:=SmxTypes.SmxChannelsEnum.Channel1).Wait())
			Assert.Contains("does not support SMX Channel", refused.InnerException.Message)
			Assert.Equal(Smx.PlayerStateEnum.Closed, run.Player.State)
		End Using
	End Sub

	<Fact>
	Public Sub EndsWhenTheDeviceIsUnplugged()
		Try
			Using run As New PlayerRun()
				run.Open(WriteWav("unplug.wav", 44100, 2, 3)).Wait()
				run.Start()
				Thread.Sleep(500)
				MMDeviceEnumerator.Unplug(Device(Smx.DeviceTypeEnum.Render, "Speakers").ID)
				' Any of three end reasons is accepted for the removal.
				Assert.Contains(run.WaitForEnd(seconds:=3), {"End DeviceRemoved", "End RenderDeviceError", "End DeviceInvalidated"})
				Assert.Equal(0, run.Player.Close())
				Assert.DoesNotContain(SmxDeviceEnumerator.EnumerateDevices(Smx.DeviceTypeEnum.Render), Function(d) d.Name = "Speakers")
			End Using
		Finally
			' Restarting the library afterwards is needed because the unplugged device no longer
			' appears in the enumerator, as the assertion above checks.
			Smx.TerminateLibrary()
			Smx.InitialiseLibrary(DebugMode.Normal)
		End Try
	End Sub

	<Fact>
	Public Sub EndsAfterTheSessionIsDisconnected()
		Using run As New PlayerRun()
			run.Open(WriteWav("session.wav", 44100, 2, 5)).Wait()
			run.Start()
			Thread.Sleep(300)
			MMDeviceEnumerator.DisconnectSessions(Device(Smx.DeviceTypeEnum.Render, "Speakers").ID, AudioSessionDisconnectReason.SessionDisconnected)
			Dim started As Date = Date.Now
			' The reported reason is "Session" followed by the disconnect reason's name.
			Assert.Equal("End SessionSessionDisconnected", run.WaitForEnd())
			' The end must come between 0.3 and 6 seconds after the disconnect.
			Assert.InRange((Date.Now - started).TotalSeconds, 0.3, 6)
		End Using
	End Sub
End Class
