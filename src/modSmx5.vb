Imports GaldeLio.Smx5.COM
Imports GaldeLio.Smx5.MediaFoundation

''' <summary>
''' Sample conversions and time arithmetic shared by the players and readers.
''' </summary>
Friend Module modSmx5

	''' <summary>
	''' Each Int32 holds one 16-bit stereo pair, so the result has two values per element, scaled
	''' to -1..1.
	''' </summary>
	Public Function Convert16BitToFloat(frames As Integer()) As Single()
		Dim result(frames.Length * 2 - 1) As Single
		Dim sample As New Sample32(0)
		For i As Integer = 0 To frames.Length - 1
			sample.Sample = frames(i)
			result(i * 2) = sample.Left / 32768.0F
			result(i * 2 + 1) = sample.Right / 32768.0F
		Next
		Return result
	End Function

	''' <summary>
	''' The reverse of Convert16BitToFloat: interleaved stereo values back into one Int32 a pair.
	''' </summary>
	Public Function ConvertFloatTo16Bit(samples As Single()) As Integer()
		Dim result(samples.Length \ 2 - 1) As Integer
		Dim sample As New Sample32(0)
		For i As Integer = 0 To result.Length - 1
			sample.Left = ClampShort(CInt(samples(i * 2) * 32768.0F))
			sample.Right = ClampShort(CInt(samples(i * 2 + 1) * 32768.0F))
			result(i) = sample.Sample
		Next
		Return result
	End Function

	Public Function AudioDuration(frames As Integer(), format As WAVEFORMATEX) As TimeSpan
		Return TimeSpan.FromTicks(frames.Length * TimeSpan.TicksPerSecond \ format.nSamplesPerSec)
	End Function

	''' <summary>
	''' Whole frames in a stretch of 100 ns ticks, rounded down.
	''' </summary>
	Public Function TicksToFrames(ticks As Long, samplesPerSec As UInteger, blockAlign As UShort) As Long
		Return ticks * samplesPerSec \ TimeSpan.TicksPerSecond
	End Function

	Public Function AlignDownLong(value As Long, alignment As Long) As Long
		Return value - value Mod alignment
	End Function

	Public Function SafeAbs(value As Short) As Short
		Return CShort(Math.Min(Math.Abs(CInt(value)), Short.MaxValue))
	End Function

	Public Function ClampShort(value As Integer) As Short
		Return CShort(Math.Max(Math.Min(value, Short.MaxValue), Short.MinValue))
	End Function

	Public Function IsTimeNear(time As TimeSpan, target As TimeSpan, toleranceSeconds As Double) As Boolean
		Return Math.Abs((time - target).TotalSeconds) <= toleranceSeconds
	End Function

	Public Sub AddProperty(store As IPropertyStore, fmtid As Guid, pid As Integer, vt As VarEnum, value As Integer)
		Dim key As New PropertyKey(fmtid, pid)
		Dim var As New PropVariant
		var.vt = CUShort(vt)
		var.lVal = value
		store.SetValue(key, var)
	End Sub

	Public Function GetAudioSubTypeDescription(subType As Guid) As String
		If subType = Guids.AudioFormats.MFAudioFormat_PCM Then Return "PCM"
		If subType = Guids.AudioFormats.MFAudioFormat_Opus Then Return "Opus"
		Return subType.ToString()
	End Function

End Module
