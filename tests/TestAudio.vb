<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Helpers: WAV files made for a run, what the stand-in devices played, and waiting.
''' </summary>
Friend Module TestAudio

	Public ReadOnly Property TempFolder As String = Path.Combine(Path.GetTempPath(), "smx5-tests-" & Guid.NewGuid().ToString("N"))

	''' <summary>
	''' 16-bit PCM; each second has its own tone, 440 Hz + 220 Hz × the second's index.
	''' </summary>
	Public Function WavBytes(rate As Integer, channels As Integer, seconds As Double, Optional tags As String()() = Nothing, Optional tone As Func(Of Integer, Double) = Nothing) As Byte()
		If tone Is Nothing Then tone = Function(s) 440 + 220 * s
		Dim frames As Integer = CInt(rate * seconds)
		Dim ms As New MemoryStream()
		Dim w As New BinaryWriter(ms)
		w.Write("RIFF".ToCharArray()) : w.Write(0) : w.Write("WAVEfmt ".ToCharArray())
		w.Write(16) : w.Write(1S) : w.Write(CShort(channels)) : w.Write(rate) : w.Write(rate * channels * 2) : w.Write(CShort(channels * 2)) : w.Write(16S)
		If tags IsNot Nothing Then
			Dim info As New MemoryStream()
			Dim iw As New BinaryWriter(info)
			iw.Write("INFO".ToCharArray())
			For Each tag As String() In tags
				Dim value As Byte() = System.Text.Encoding.UTF8.GetBytes(tag(1) & ChrW(0))
				iw.Write(tag(0).ToCharArray()) : iw.Write(value.Length) : iw.Write(value)
				If value.Length Mod 2 = 1 Then iw.Write(CByte(0))
			Next
			w.Write("LIST".ToCharArray()) : w.Write(CInt(info.Length)) : w.Write(info.ToArray())
		End If
		w.Write("data".ToCharArray()) : w.Write(frames * channels * 2)
		Dim phase As Double = 0
		For i As Integer = 0 To frames - 1
			phase += 2 * Math.PI * tone(i \ rate) / rate
			Dim value As Short = CShort(10000 * Math.Sin(phase))
			For c As Integer = 1 To channels
				w.Write(value)
			Next
		Next
		w.Flush()
		Dim bytes As Byte() = ms.ToArray()
		BitConverter.GetBytes(bytes.Length - 8).CopyTo(bytes, 4)
		Return bytes
	End Function

	Public Function WriteWav(name As String, rate As Integer, channels As Integer, seconds As Double, Optional tags As String()() = Nothing, Optional tone As Func(Of Integer, Double) = Nothing) As String
		Directory.CreateDirectory(TempFolder)
		Dim file As String = Path.Combine(TempFolder, name)
		IO.File.WriteAllBytes(file, WavBytes(rate, channels, seconds, tags, tone))
		Return file
	End Function

	''' <summary>
	''' The samples of a WAV written by the stand-in or by WavBytes, interleaved.
	''' </summary>
	Public Function ReadWav(file As String, ByRef rate As Integer, ByRef channels As Integer) As Short()
		Dim bytes As Byte()
		Using fs As New FileStream(file, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
			bytes = New Byte(CInt(fs.Length) - 1) {}
			fs.Read(bytes, 0, bytes.Length)
		End Using
		channels = BitConverter.ToInt16(bytes, 22)
		rate = BitConverter.ToInt32(bytes, 24)
		Dim samples((bytes.Length - 44) \ 2 - 1) As Short
		Buffer.BlockCopy(bytes, 44, samples, 0, samples.Length * 2)
		Return samples
	End Function

	''' <summary>
	''' Gives each render device a fresh folder to write what it plays to.
	''' </summary>
	Public Function NewOutputFolder() As String
		Dim folder As String = Path.Combine(TempFolder, "out-" & Guid.NewGuid().ToString("N"))
		Environment.SetEnvironmentVariable("SMX5_STANDIN_OUTPUT", folder)
		Return folder
	End Function

	Public Function Device(type As Smx.DeviceTypeEnum, name As String) As SmxDeviceInfo
		Return SmxDeviceEnumerator.EnumerateDevices(type).Single(Function(d) d.Name = name)
	End Function

	Public Function WaitFor(condition As Func(Of Boolean), seconds As Double) As Boolean
		Dim until As Date = Date.Now.AddSeconds(seconds)
		While Not condition()
			If Date.Now > until Then Return False
			Thread.Sleep(10)
		End While
		Return True
	End Function

	''' <summary>
	''' The tone of a stretch of one channel, from its zero crossings.
	''' </summary>
	Public Function Frequency(samples As Short(), channels As Integer, channel As Integer, rate As Integer, startFrame As Integer, frames As Integer) As Double
		Dim crossings As Integer = 0
		For f As Integer = startFrame + 1 To startFrame + frames - 1
			If (samples((f - 1) * channels + channel) < 0) <> (samples(f * channels + channel) < 0) Then crossings += 1
		Next
		Return crossings / 2.0 / (frames / rate)
	End Function

	Public Function Peak(samples As Short(), channels As Integer, channel As Integer) As Integer
		Dim max As Integer = 0
		For i As Integer = channel To samples.Length - 1 Step channels
			max = Math.Max(max, Math.Abs(CInt(samples(i))))
		Next
		Return max
	End Function
End Module

''' <summary>
''' A player with its events recorded as text, and the folder its device writes to.
''' </summary>
Friend Class PlayerRun
	Implements IDisposable

	Public ReadOnly Player As New SmxPlayer(1, "tests")
	Public ReadOnly Output As String = NewOutputFolder()
	Private ReadOnly _events As New List(Of String)
	Public DeviceName As String = "Speakers"

	Public Sub New()
		If Not Smx.IsInitialised Then Smx.InitialiseLibrary(DebugMode.Normal)
		AddHandler Player.Opened, Sub(s, e) Add($"Opened {e.Duration}")
		AddHandler Player.Started, Sub(s, e) Add("Started")
		AddHandler Player.Paused, Sub(s, e) Add("Paused")
		AddHandler Player.Stopped, Sub(s, e) Add($"Stopped")
		AddHandler Player.Closed, Sub(s, e) Add("Closed")
		AddHandler Player.AudioEndReached, Sub(s, e) Add($"End {e.Reason}")
		AddHandler Player.LoopStarted, Sub(s, e) Add($"LoopStarted {e.Reference}")
		AddHandler Player.LoopEnded, Sub(s, e) Add($"LoopEnded {e.Reference} {e.ExitedType}")
		AddHandler Player.MetadataChanged, Sub(s, e) Add("MetadataChanged")
	End Sub

	Private Sub Add(text As String)
		SyncLock _events
			_events.Add(text)
		End SyncLock
	End Sub

	Public ReadOnly Property Events As String()
		Get
			SyncLock _events
				Return _events.ToArray()
			End SyncLock
		End Get
	End Property

	Public Function Open(source As String, Optional type As SmxTypes.AudioSourceTypeEnum = SmxTypes.AudioSourceTypeEnum.AudioFile, Optional rate As Single = 1, Optional preservePitch As Boolean = False, Optional channels As SmxTypes.SmxChannelsEnum = 0) As Task(Of Integer)
		Return Player.OpenAsync(New SmxOpenSourceParams With {.AudioSource = source, .SourceType = type, .OutputDevice = Device(Smx.DeviceTypeEnum.Render, DeviceName), .Rate = rate, .PreservePitch = preservePitch, .Channels = channels})
	End Function

	''' <summary>
	''' Waits for AudioEndReached (one more than the given count) and returns the last one.
	''' </summary>
	Public Function WaitForEnd(Optional seen As Integer = 0, Optional seconds As Double = 15) As String
		Dim ends = Function() Events.Where(Function(e) e.StartsWith("End ")).ToArray()
		Assert.True(WaitFor(Function() ends().Length > seen, seconds), String.Join(", ", Events))
		Return ends().Last()
	End Function

	''' <summary>
	''' Cues at the start, plays to the end and returns the end's reason.
	''' </summary>
	Public Function PlayToEnd() As String
		Dim seen As Integer = Events.Count(Function(e) e.StartsWith("End "))
		Start()
		Return WaitForEnd(seen)
	End Function

	Public Sub Start()
		Player.Cue(TimeSpan.Zero)
		Assert.Equal(0, Player.PlayAsync().Result)
	End Sub

	''' <summary>
	''' What the device played, from its first sound on.
	''' </summary>
	Public Function Played(ByRef rate As Integer, ByRef channels As Integer) As Short()
		Dim samples As Short() = ReadWav(Path.Combine(Output, DeviceName & ".wav"), rate, channels)
		Dim first As Integer = Array.FindIndex(samples, Function(v) v <> 0)
		Return samples.Skip(Math.Max(0, first - first Mod channels)).ToArray()
	End Function

	''' <summary>
	''' Checks how long the device played and the tone heard in a stretch of it; a negative
	''' startFrame counts from the end.
	''' </summary>
	Public Sub AssertPlayed(minSeconds As Double, maxSeconds As Double, minHertz As Double, maxHertz As Double, startFrame As Integer, frames As Integer)
		Dim rate, channels As Integer
		Dim samples As Short() = Played(rate, channels)
		Assert.InRange(samples.Length / channels / rate, minSeconds, maxSeconds)
		If startFrame < 0 Then startFrame += samples.Length \ channels
		Assert.InRange(Frequency(samples, channels, channels - 1, rate, startFrame, frames), minHertz, maxHertz)
	End Sub

	Public Sub Dispose() Implements IDisposable.Dispose
		Player.Close()
		Player.Dispose()
	End Sub
End Class
