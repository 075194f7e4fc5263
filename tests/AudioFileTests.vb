''' <summary>
''' Exercises SmxAudioFile3 end to end against WAV files written by the test helpers: opening with
''' format properties and tags, sequential and seeking reads, channel and rate conversion, and error
''' codes and reset on close. By default reads come back as interleaved 16-bit stereo at 44100 Hz,
''' so a request for n frames yields 2n values. Tests that change the shared OpenTimeout restore it
''' before leaving.
''' </summary>
Public Class AudioFileTests

	Private Shared ReadOnly Tags As String()() = {New String() {"INAM", "Test title"}, New String() {"IART", "Test artist"}}

	''' <summary>
	''' Reads 1000 stereo frames (2000 values) at a time; a shorter part means the end was reached,
	''' and an empty part also ends the loop.
	''' </summary>
	Private Shared Function ReadAll(file As SmxAudioFile3) As List(Of Short)
		Dim all As New List(Of Short)
		Do
			Dim part As Short() = file.ReadFileAsync(1000).Result
			all.AddRange(part)
			If part.Length < 2000 Then Exit Do
		Loop
		Return all
	End Function

	<Fact>
	Public Sub OpensAWavWithItsPropertiesAndTags()
		Smx.InitialiseLibrary(DebugMode.Normal)
		Using file As New SmxAudioFile3()
			' 44101 frames at 44100 Hz is about 1000.02 ms, which the Duration assertion below
			' expects as 1001, so partial milliseconds round up.
			file.OpenFileAsync(WriteWav("tagged.wav", 44100, 2, 44101 / 44100, Tags)).Wait()
			Assert.Equal(1S, file.Status)
			Assert.Equal(44100UI, file.Frequency)
			Assert.Equal(2UI, file.nChannels)
			Assert.Equal(16UI, file.BitsPerSample)
			Assert.Equal(1001, file.Duration)
			Assert.Equal("PCM; 44100 Hz; 2", file.FormatString)
			' The RIFF INAM and IART tags surface as Title and Artist, in the order written.
			Assert.Equal({"Title=Test title", "Artist=Test artist"}, file.Metadata.Select(Function(kv) kv.Key & "=" & kv.Value).ToArray())
		End Using
	End Sub

	<Fact>
	Public Sub ReadsSeeksAndConverts()
		Smx.InitialiseLibrary(DebugMode.Normal)
		Dim path As String = WriteWav("read.wav", 44100, 2, 0.5)
		Dim source As Short() = ReadWav(path, 0, 0)
		Using file As New SmxAudioFile3()
			' Seeking before any file is open gives -18, and a negative position on an open file
			' gives -20.
			Assert.Equal(-18, file.SeekFile(0))
			file.OpenFileAsync(path).Wait()
			Assert.Equal(-20, file.SeekFile(-1))
			Dim first As Short() = file.ReadFileAsync(1024).Result
			Assert.Equal(source.Take(2048), first)
			Assert.Equal(source.Skip(2048).Take(2048), file.ReadFileAsync(1024).Result)
			' Seek positions count frames: frame 1000 is value 2000 of the interleaved stereo
			' source, which is where the next read starts.
			Assert.Equal(1000, file.SeekFile(1000))
			Assert.Equal(source.Skip(2000).Take(200), file.ReadFileAsync(100).Result)
			Dim rest As List(Of Short) = ReadAll(file)
			' After the seek and a 100-frame read, 2200 values are behind the position, so
			' whatever remains of the source is still returned.
			Assert.Equal(source.Length - 2200, rest.Count)
			Assert.Empty(file.ReadFileAsync(10).Result)
		End Using
		Using monoOut As New SmxAudioFile3(nChannels:=SmxAudioFile3.ChannelsConstants.MONO)
			monoOut.OpenFileAsync(path).Wait()
			' With mono output, each returned value matches the even-indexed (first-channel)
			' sample of the stereo source.
			Assert.Equal(source.Where(Function(v, i) i Mod 2 = 0).Take(1000), monoOut.ReadFileAsync(1000).Result)
		End Using
		Using mono As New SmxAudioFile3()
			mono.OpenFileAsync(WriteWav("mono22.wav", 22050, 1, 0.5)).Wait()
			Assert.Equal(22050UI, mono.Frequency)
			Assert.Equal(1UI, mono.nChannels)
			Dim converted As List(Of Short) = ReadAll(mono)
			' Half a second of 22050 Hz mono becomes about 22050 frames at 44100 Hz, so about
			' 44100 stereo values, with slack for resampling at the edges.
			Assert.InRange(converted.Count, 44090, 44110)
			' Values 1000 and 1001 are the two channels of one frame, so the mono input is copied
			' to both sides.
			Assert.Equal(converted(1000), converted(1001))
			' The tone measured in the first channel stays between 430 and 450 Hz, so resampling
			' kept the pitch.
			Assert.InRange(Frequency(converted.ToArray(), 2, 0, 44100, 0, 22000), 430, 450)
		End Using
	End Sub

	<Fact>
	Public Sub ReportsErrorsAndResetsOnClose()
		Smx.InitialiseLibrary(DebugMode.Normal)
		Dim saved As TimeSpan = Smx.OpenTimeout
		' Shortened so the failing opens below give up within a second; the Finally block restores
		' the shared value.
		Smx.OpenTimeout = TimeSpan.FromSeconds(1)
		Try
			Dim wav As String = WriteWav("errors.wav", 44100, 2, 0.2)
			Using file As New SmxAudioFile3()
				' A blank path sets FILEACCESS without throwing, whereas a missing or non-audio
				' file fails the task and leaves Status at 0.
				file.OpenFileAsync("  ").Wait()
				Assert.Equal(SmxAudioFile3.ErrorConstants.FILEACCESS, file.LastErrorNum)
				Assert.Throws(Of AggregateException)(Sub() file.OpenFileAsync(Path.Combine(TempFolder, "missing.wav")).Wait())
				Assert.Equal(0S, file.Status)
				Dim text As String = Path.Combine(TempFolder, "text.wav")
				IO.File.WriteAllText(text, "this is not audio")
				Assert.Throws(Of AggregateException)(Sub() file.OpenFileAsync(text).Wait())
				Assert.Equal(0S, file.Status)
				Assert.Throws(Of NotImplementedException)(Sub() file.CreateFile())

				file.OpenFileAsync(wav).Wait()
				' A second open while a file is open is refused with BUSY, and the first file
				' stays open.
				file.OpenFileAsync(wav).Wait()
				Assert.Equal(SmxAudioFile3.ErrorConstants.BUSY, file.LastErrorNum)
				Assert.Equal(1S, file.Status)
				file.CloseFile()
				Assert.Equal(0S, file.Status)
				Assert.Equal(0UI, file.Frequency)
				Assert.Equal(0UI, file.nChannels)
				Assert.Equal(0, file.Duration)
				Assert.Equal("", file.FormatString)
				Assert.Equal(SmxAudioFile3.ErrorConstants.NOERRORS, file.LastErrorNum)
				file.OpenFileAsync(wav).Wait()
				Assert.Equal(1S, file.Status)
			End Using
		Finally
			Smx.OpenTimeout = saved
		End Try
	End Sub
End Class
