''' <summary>
''' How a player stretches time: Rate is the speed; with PreservePitch the tempo changes and the
''' pitch stays, without it the playback rate changes and the pitch follows.
''' </summary>
Friend Class SoundTouchProfile
	Public ReadOnly Property PreservePitch As Boolean
	Public ReadOnly Property UseQuickSeek As Boolean
	Public ReadOnly Property Rate As Single

	Public Sub New(preservePitch As Boolean, useQuickSeek As Boolean, rate As Single)
		Me.PreservePitch = preservePitch
		Me.UseQuickSeek = useQuickSeek
		Me.Rate = rate
	End Sub
End Class

''' <summary>
''' Time stretching of interleaved stereo float audio through SoundTouch's C API. Every count here
''' is of interleaved values (two a stereo frame), as SmxBufferQueue pushes and pops them.
''' </summary>
Friend Class SmxTimeStretchFilter
	Implements IDisposable

	Private Const Channels As Integer = 2
	Private Const SETTING_USE_QUICKSEEK As Integer = 2
	Private _handle As IntPtr

	Private Declare Function soundtouch_createInstance Lib "SoundTouchDll" () As IntPtr
	Private Declare Sub soundtouch_destroyInstance Lib "SoundTouchDll" (h As IntPtr)
	Private Declare Sub soundtouch_setRate Lib "SoundTouchDll" (h As IntPtr, newRate As Single)
	Private Declare Sub soundtouch_setTempo Lib "SoundTouchDll" (h As IntPtr, newTempo As Single)
	Private Declare Function soundtouch_setChannels Lib "SoundTouchDll" (h As IntPtr, numChannels As UInteger) As Integer
	Private Declare Function soundtouch_setSampleRate Lib "SoundTouchDll" (h As IntPtr, srate As UInteger) As Integer
	Private Declare Function soundtouch_setSetting Lib "SoundTouchDll" (h As IntPtr, settingId As Integer, value As Integer) As Integer
	Private Declare Function soundtouch_putSamples Lib "SoundTouchDll" (h As IntPtr, samples As Single(), numSamples As UInteger) As Integer
	Private Declare Function soundtouch_receiveSamples Lib "SoundTouchDll" (h As IntPtr, <Out> outBuffer As Single(), maxSamples As UInteger) As UInteger
	Private Declare Function soundtouch_numSamples Lib "SoundTouchDll" (h As IntPtr) As UInteger
	Private Declare Function soundtouch_numUnprocessedSamples Lib "SoundTouchDll" (h As IntPtr) As UInteger
	Private Declare Function soundtouch_flush Lib "SoundTouchDll" (h As IntPtr) As Integer
	Private Declare Sub soundtouch_clear Lib "SoundTouchDll" (h As IntPtr)

	Public Sub New(profile As SoundTouchProfile, sampleRate As Integer)
		_handle = soundtouch_createInstance()
		soundtouch_setChannels(_handle, Channels)
		soundtouch_setSampleRate(_handle, CUInt(sampleRate))
		soundtouch_setSetting(_handle, SETTING_USE_QUICKSEEK, If(profile.UseQuickSeek, 1, 0))
		If profile.PreservePitch Then
			soundtouch_setTempo(_handle, profile.Rate)
		Else
			soundtouch_setRate(_handle, profile.Rate)
		End If
	End Sub

	Public Sub PushSamples(samples As Single(), count As Integer)
		soundtouch_putSamples(_handle, samples, CUInt(count \ Channels))
	End Sub

	''' <summary>
	''' Fills samples with count values and returns 0, or returns 1 and takes nothing while fewer
	''' are ready.
	''' </summary>
	Public Function PopSamples(samples As Single(), count As Integer) As Integer
		If NumberOfSamplesAvailable < count Then
			Return 1
		End If
		soundtouch_receiveSamples(_handle, samples, CUInt(count \ Channels))
		Return 0
	End Function

	Public ReadOnly Property NumberOfSamplesAvailable As Integer
		Get
			Return CInt(soundtouch_numSamples(_handle)) * Channels
		End Get
	End Property

	Public ReadOnly Property NumberOfUnprocessedSamples As Integer
		Get
			Return CInt(soundtouch_numUnprocessedSamples(_handle)) * Channels
		End Get
	End Property

	Public Sub Flush()
		soundtouch_flush(_handle)
	End Sub

	Public Sub Clear()
		soundtouch_clear(_handle)
	End Sub

	Public Sub Dispose() Implements IDisposable.Dispose
		If _handle <> IntPtr.Zero Then
			soundtouch_destroyInstance(_handle)
			_handle = IntPtr.Zero
		End If
	End Sub
End Class
