''' <summary>
''' One loop of a file player: the segment from Start to End is played RepeatCount times.
''' </summary>
Friend Class SmxLoop
	Public Property Reference As Integer
	Public Property Start As TimeSpan
	Public Property [End] As TimeSpan
	Public Property RepeatCount As UInteger
	Public Property IsEnabled As Boolean
	Public Property ExitedType As LoopExitedType
	' Repeats heard, repeats read by the source, and repeats cancelled by an early exit.
	Public Property RepeatsDone As UInteger
	Public Property RepeatsRead As UInteger
	Public Property RepeatsAdditional As UInteger
	Public Property CurrentIteration As UInteger
	Public Property HavePeaks As Boolean
End Class
