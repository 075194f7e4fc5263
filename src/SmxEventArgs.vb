Public Enum AudioEndReachedReasonEnum
	None
	EndOfSource
	FromCloseMethod
	MaxDuration
	Starvation
	SourceError
	UserRequest
	RenderDeviceError
	DeviceRemoved
	DeviceInvalidated
	SessionDeviceRemoval
	SessionExclusiveModeOverride
	SessionFormatChanged
	SessionServerShutdown
	SessionSessionDisconnected
	SessionSessionLogoff
End Enum

Public Class SmxBufferingStartedEventArgs : Inherits EventArgs
End Class

Public Class SmxBufferingEndedEventArgs : Inherits EventArgs
End Class

Public Class SmxConnectStartedEventArgs : Inherits EventArgs
End Class

Public Class SmxConnectEndedEventArgs : Inherits EventArgs
End Class

Public Class SmxPlayerClosedEventArgs : Inherits EventArgs
End Class

Public Class SmxPlayerCuedEventArgs : Inherits EventArgs
End Class

Public Class SmxPlayerPausedEventArgs : Inherits EventArgs
End Class

Public Class SmxPlayerSeekedEventArgs : Inherits EventArgs
End Class

Public Class SmxPlayerStartedEventArgs : Inherits EventArgs
End Class

Public Class SmxPlayerOpenedEventArgs : Inherits EventArgs
	Public ReadOnly Property Source As String
	Public ReadOnly Property Duration As TimeSpan

	Public Sub New(source As String, duration As TimeSpan)
		Me.Source = source
		Me.Duration = duration
	End Sub
End Class

Public Class SmxPlayerStoppedEventArgs : Inherits EventArgs
	Public ReadOnly Property PlayedDuration As TimeSpan

	Public Sub New(playedDuration As TimeSpan)
		Me.PlayedDuration = playedDuration
	End Sub
End Class

Public Class SmxPlayerAudioEndReachedEventArgs : Inherits EventArgs
	Public ReadOnly Property Reason As AudioEndReachedReasonEnum
	Public ReadOnly Property Description As String
	Public ReadOnly Property Position As TimeSpan

	Public Sub New(reason As AudioEndReachedReasonEnum, description As String, position As TimeSpan)
		Me.Reason = reason
		Me.Description = description
		Me.Position = position
	End Sub
End Class

Public Class SmxLoopStartedEventArgs : Inherits EventArgs
	Public ReadOnly Property Reference As Integer
	Public ReadOnly Property Position As TimeSpan
	Public ReadOnly Property RepeatsDone As UInteger

	Public Sub New(reference As Integer, position As TimeSpan, repeatsDone As UInteger)
		Me.Reference = reference
		Me.Position = position
		Me.RepeatsDone = repeatsDone
	End Sub
End Class

Public Class SmxLoopEndedEventArgs : Inherits SmxLoopStartedEventArgs
	Public ReadOnly Property ExitedType As LoopExitedType

	Public Sub New(reference As Integer, position As TimeSpan, repeatsDone As UInteger, exitedType As LoopExitedType)
		MyBase.New(reference, position, repeatsDone)
		Me.ExitedType = exitedType
	End Sub
End Class
