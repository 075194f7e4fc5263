Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' Tests network streams served by a one-shot local HttpListener, the starvation end of a stream
''' that goes silent, a URL nothing answers, and Line In capture.
''' </summary>
Public Class SourceTests

	Private Shared Function FreePort() As Integer
		' Port 0 lets the system pick a free loopback port; the listener is stopped so the port
		' can be used again.
		Dim listener As New TcpListener(IPAddress.Loopback, 0)
		listener.Start()
		Dim port As Integer = CType(listener.LocalEndpoint, IPEndPoint).Port
		listener.Stop()
		Return port
	End Function

	''' <summary>
	''' Serves the bytes once on 127.0.0.1; with holdAfter the connection stays open, silent, after
	''' that many bytes until released.
	''' </summary>
	Private Shared Function Serve(bytes As Byte(), release As ManualResetEvent, Optional holdAfter As Integer = -1) As String
		Dim url As String = $"http://127.0.0.1:{FreePort()}/stream.wav"
		Dim listener As New HttpListener()
		' HttpListener prefixes must end with "/", so the file name is removed, leaving the server
		' root.
		listener.Prefixes.Add(url.Replace("stream.wav", ""))
		listener.Start()
		Dim server As New Thread(
			Sub()
				' Only one request is answered; GetContext blocks until it arrives.
				Dim context As HttpListenerContext = listener.GetContext()
				Dim sent As Integer = If(holdAfter < 0, bytes.Length, holdAfter)
				Try
					context.Response.OutputStream.Write(bytes, 0, sent)
					context.Response.OutputStream.Flush()
					' Holding the connection open with no data until release is set (or 30 s pass)
					' makes the stream stall rather than end.
					If holdAfter >= 0 Then release.WaitOne(30000)
					context.Response.Close()
				Catch ex As Exception
				End Try
				listener.Stop()
			End Sub) With {.IsBackground = True}
		server.Start()
		Return url
	End Function

	<Fact>
	Public Sub PlaysAStreamWithItsTags()
		Using release As New ManualResetEvent(False), run As New PlayerRun()
			Dim bytes As Byte() = WavBytes(44100, 2, 1, {New String() {"INAM", "Stream title"}, New String() {"IART", "Stream artist"}}, Function(s) 440)
			Assert.Equal(0, run.Open(Serve(bytes, release), SmxTypes.AudioSourceTypeEnum.AudioStream).Result)
			Assert.False(run.Player.CanSeek)
			run.Player.AcquireMetadataAsync().Wait()
			' The INFO tags INAM and IART come back as Title and Artist, in the order written.
			Assert.Equal({"Title:Stream title", "Artist:Stream artist"}, run.Player.Metadata.Select(Function(t) t.Item1 & ":" & t.Item2).ToArray())
			run.Start()
			' A stream can't seek, so Seek returns a non-zero code instead of 0.
			Assert.Equal(1036, run.Player.Seek(TimeSpan.FromSeconds(0.5)))
			Assert.Equal("End EndOfSource", run.WaitForEnd())
			Assert.Equal(1, run.Events.Count(Function(e) e = "MetadataChanged"))
			' The tone is 440 Hz throughout, so any stretch of the 1 s play will do.
			run.AssertPlayed(0.95, 1.1, 430, 450, 2000, 40000)
		End Using
	End Sub

	<Fact>
	Public Sub EndsAStreamThatStopsSendingWithStarvation()
		' StarvationThreshold is set the way a site sets it, through the registry.
		Using key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("SOFTWARE\GaldeLio\Smx5")
			key.SetValue("StarvationThreshold", "00:00:01")
		End Using
		' Restarting the library makes it start with the value just written.
		Smx.TerminateLibrary()
		Smx.InitialiseLibrary(DebugMode.Normal)
		Try
			Using release As New ManualResetEvent(False), run As New PlayerRun()
				Dim bytes As Byte() = WavBytes(44100, 2, 3)
				' Sends the 44-byte header and one second of 16-bit stereo (44100 × 4 bytes), then
				' nothing.
				run.Open(Serve(bytes, release, 44 + 44100 * 4), SmxTypes.AudioSourceTypeEnum.AudioStream).Wait()
				Dim started As Date = Date.Now
				Assert.Equal("End Starvation", run.PlayToEnd())
				' About 1 s of audio plus the 1 s threshold gives at least 1.9 s.
				Assert.InRange((Date.Now - started).TotalSeconds, 1.9, 5)
				' Frees the server thread before the event is disposed.
				release.Set()
			End Using
		Finally
			' Deleting the key and restarting again puts later tests back on the default settings.
			Microsoft.Win32.Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE\GaldeLio\Smx5", False)
			Smx.TerminateLibrary()
			Smx.InitialiseLibrary(DebugMode.Normal)
		End Try
	End Sub

	<Fact>
	Public Sub FailsOnAUrlThatNothingAnswers()
		Dim saved As TimeSpan = Smx.OpenTimeout
		Smx.OpenTimeout = TimeSpan.FromSeconds(1)
		Try
			Using run As New PlayerRun()
				Dim started As Date = Date.Now
				' Nothing listens on the fresh port, so the open fails after about the 1 s
				' OpenTimeout and leaves the player Closed.
				Assert.Throws(Of AggregateException)(Sub() run.Open($"http://127.0.0.1:{FreePort()}/none.wav", SmxTypes.AudioSourceTypeEnum.AudioStream).Wait())
				Assert.True(Date.Now - started >= TimeSpan.FromSeconds(0.9))
				Assert.Equal(Smx.PlayerStateEnum.Closed, run.Player.State)
			End Using
		Finally
			Smx.OpenTimeout = saved
		End Try
	End Sub

	<Fact>
	Public Sub PlaysWhatTheLineInHears()
		' The variable names a 0.5 s, 660 Hz WAV, the tone that the final check expects from Line
		' In.
		Environment.SetEnvironmentVariable("SMX5_STANDIN_LINEIN", WriteWav("linein.wav", 48000, 2, 0.5, tone:=Function(s) 660))
		Try
			Using run As New PlayerRun()
				Dim lineIn As SmxDeviceInfo = Device(Smx.DeviceTypeEnum.Capture, "Line In")
				Assert.Equal(0, run.Open(lineIn.ID, SmxTypes.AudioSourceTypeEnum.LineIn).Result)
				Assert.Equal(48000UI, run.Player.SourceFrequency)
				run.Start()
				Thread.Sleep(1500)
				Assert.InRange(run.Player.Position.TotalSeconds, 1.0, 1.6)
				Assert.Equal(0, run.Player.PauseAsync().Result)
				Thread.Sleep(300)
				Assert.Equal(0, run.Player.PlayAsync().Result)
				Thread.Sleep(300)
				Assert.Equal(0, run.Player.Close())
				' About 1.5 s before the pause and 0.3 s after it, with the pause adding nothing,
				' hence 1.2–2.0 s.
				run.AssertPlayed(1.2, 2.0, 650, 670, 0, 48000)
			End Using
		Finally
			Environment.SetEnvironmentVariable("SMX5_STANDIN_LINEIN", Nothing)
		End Try
	End Sub
End Class
