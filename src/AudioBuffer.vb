''' <summary>
''' A block of 16-bit PCM audio: each Int32 of Data holds one stereo pair.
''' </summary>
Friend Class AudioBuffer
	Public Property Timestamp As TimeSpan
	Public Property Duration As TimeSpan
	Public Property Data As Integer()
	Public Property LoopIteration As Integer
	Public Property LoopIndex As Integer

	Public Sub New()
	End Sub

	Public Sub New(duration As TimeSpan, timestamp As TimeSpan, loopIteration As Integer, loopIndex As Integer, data As Integer())
		Me.Duration = duration
		Me.Timestamp = timestamp
		Me.LoopIteration = loopIteration
		Me.LoopIndex = loopIndex
		Me.Data = data
	End Sub
End Class

''' <summary>
''' One stereo frame of 16-bit PCM seen both as a whole and as its left and right samples.
''' </summary>
<StructLayout(LayoutKind.Explicit)>
Friend Structure Sample32
	<FieldOffset(0)> Public Sample As Integer
	<FieldOffset(0)> Public Left As Short
	<FieldOffset(2)> Public Right As Short

	Public Sub New(sample As Integer)
		Me.Sample = sample
	End Sub
End Structure

''' <summary>
''' The peak levels of a stretch of audio ending at Timestamp.
''' </summary>
Friend Structure SMX5Peak
	Public Timestamp As TimeSpan
	Public PeakLeft As Short
	Public PeakRight As Short
	Public LoopIndex As Integer

	Public Sub New(timestamp As TimeSpan, peakLeft As Short, peakRight As Short, loopIndex As Integer)
		Me.Timestamp = timestamp
		Me.PeakLeft = peakLeft
		Me.PeakRight = peakRight
		Me.LoopIndex = loopIndex
	End Sub
End Structure
