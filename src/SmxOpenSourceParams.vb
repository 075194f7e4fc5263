' Plain settings object carrying what is needed to open an audio source: where the audio comes
' from, which device plays it, the channel layout and the timing and speed options. Every property
' is a simple get/set over a backing field with no validation, so callers must supply sensible
' values themselves.
Imports GaldeLio.Common5

''' <summary>
''' Parameters for opening a source
''' </summary>
Public Class SmxOpenSourceParams

  Private _AudioSource As String

  Public Property AudioSource As String
    Get
      Return Me._AudioSource
    End Get
    Set(value As String)
      Me._AudioSource = value
    End Set
  End Property

  Private _SourceType As SmxTypes.AudioSourceTypeEnum
  Public Property SourceType As SmxTypes.AudioSourceTypeEnum
    Get
      Return Me._SourceType
    End Get
    Set(value As SmxTypes.AudioSourceTypeEnum)
      Me._SourceType = value
    End Set
  End Property

  Private _OutputDevice As SmxDeviceInfo
  Public Property OutputDevice As SmxDeviceInfo
    Get
      Return Me._OutputDevice
    End Get
    Set(value As SmxDeviceInfo)
      Me._OutputDevice = value
    End Set
  End Property

  Private _Channels As SmxTypes.SmxChannelsEnum
  Public Property Channels As SmxTypes.SmxChannelsEnum
    Get
      Return Me._Channels
    End Get
    Set(value As SmxTypes.SmxChannelsEnum)
      Me._Channels = value
    End Set
  End Property

  Private _OpenTimeout As TimeSpan
  Public Property OpenTimeout As TimeSpan
    Get
      Return Me._OpenTimeout
    End Get
    Set(value As TimeSpan)
      Me._OpenTimeout = value
    End Set
  End Property

  ''' <summary>
  ''' Starts at 1.0F, while every other field keeps its type default (Nothing, zero, False or
  ''' TimeSpan.Zero), so an unset OpenTimeout is zero.
  ''' </summary>
  Private _Rate As Single = 1.0F
  Public Property Rate As Single
    Get
      Return Me._Rate
    End Get
    Set(value As Single)
      Me._Rate = value
    End Set
  End Property

  Private _PreservePitch As Boolean
  Public Property PreservePitch As Boolean
    Get
      Return Me._PreservePitch
    End Get
    Set(value As Boolean)
      Me._PreservePitch = value
    End Set
  End Property

End Class
