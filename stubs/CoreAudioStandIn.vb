' STAND-IN for Windows Core Audio (MMDevAPI, WASAPI), which does not exist here. Three endpoints:
' a stereo render device "Speakers", an 8-channel render device "Multichannel" (both 48000 Hz mix
' format) and a capture device "Line In". Audio clients play in real time: the clock advances with
' the frames played, and with SMX5_STANDIN_OUTPUT set each render device writes what it plays, its
' channel volumes applied, to [folder]/[device name].wav. MMDeviceEnumerator.Unplug and
' MMDeviceEnumerator.DisconnectSessions are the stand-in's own calls for tests and examples.
Imports System.IO
Imports System.Threading
Imports GaldeLio.Smx5.COM
Imports GaldeLio.Smx5.CoreAudio

Namespace MediaFoundation

	Public Class MMDeviceEnumerator
		Implements IMMDeviceEnumerator

		Private Shared _current As MMDeviceEnumerator
		Friend ReadOnly Devices As New List(Of StandInDevice)
		Private ReadOnly _clients As New List(Of IMMNotificationClient)

		Public Sub New()
			Devices.Add(New StandInDevice("{0.0.0.00000000}.{standin-speakers}", "Speakers", DataFlow.Render, 2))
			Devices.Add(New StandInDevice("{0.0.0.00000000}.{standin-multichannel}", "Multichannel", DataFlow.Render, 8))
			Devices.Add(New StandInDevice("{0.0.1.00000000}.{standin-line-in}", "Line In", DataFlow.Capture, 2))
			_current = Me
		End Sub

		Friend Shared Function Find(id As String) As StandInDevice
			Return _current?.Devices.FirstOrDefault(Function(d) String.Equals(d.Id, id, StringComparison.OrdinalIgnoreCase))
		End Function

		Public Sub EnumAudioEndpoints(dataFlow As DataFlow, stateMask As DeviceState, ByRef devices As IMMDeviceCollection) Implements IMMDeviceEnumerator.EnumAudioEndpoints
			' Only endpoints whose flow equals dataFlow are listed, so a flow value meaning all
			' directions lists none here, while Windows lists render and capture endpoints
			' together for it.
			devices = New StandInDeviceCollection(Me.Devices.Where(Function(d) d.Flow = dataFlow AndAlso (d.State And stateMask) <> 0).ToList())
		End Sub

		Public Sub GetDevice(id As String, ByRef device As IMMDevice) Implements IMMDeviceEnumerator.GetDevice
			device = Find(id)
			If device Is Nothing Then Throw Fail(StandInErrors.E_NOTFOUND, $"No audio endpoint '{id}'.")
		End Sub

		Public Function RegisterEndpointNotificationCallback(client As IMMNotificationClient) As Integer Implements IMMDeviceEnumerator.RegisterEndpointNotificationCallback
			SyncLock _clients
				_clients.Add(client)
			End SyncLock
			Return 0
		End Function

		Public Function UnregisterEndpointNotificationCallback(client As IMMNotificationClient) As Integer Implements IMMDeviceEnumerator.UnregisterEndpointNotificationCallback
			SyncLock _clients
				_clients.Remove(client)
			End SyncLock
			Return 0
		End Function

		''' <summary>
		''' Unplugs an endpoint as Windows does: its audio clients become invalid, their sessions
		''' are disconnected, and the registered clients hear of the new state. A new enumerator
		''' (the next InitialiseLibrary) has it plugged in again.
		''' </summary>
		Public Shared Sub Unplug(deviceId As String)
			Dim device As StandInDevice = Find(deviceId)
			device.State = DeviceState.DEVICE_STATE_UNPLUGGED
			For Each client As StandInAudioClient In device.Clients.ToArray()
				client.Invalidate()
			Next
			DisconnectSessions(deviceId, AudioSessionDisconnectReason.DeviceRemoval)
			Dim clients As IMMNotificationClient()
			SyncLock _current._clients
				clients = _current._clients.ToArray()
			End SyncLock
			For Each client As IMMNotificationClient In clients
				client.OnDeviceStateChanged(device.Id, DeviceState.DEVICE_STATE_UNPLUGGED)
			Next
		End Sub

		''' <summary>
		''' Tells every session on the endpoint that it was disconnected, for the given reason.
		''' </summary>
		Public Shared Sub DisconnectSessions(deviceId As String, reason As AudioSessionDisconnectReason)
			For Each client As StandInAudioClient In Find(deviceId).Clients.ToArray()
				For Each handler As IAudioSessionEvents In client.SessionHandlers.ToArray()
					handler.OnSessionDisconnected(reason)
				Next
			Next
		End Sub
	End Class

End Namespace

Friend Class StandInDeviceCollection
	Implements IMMDeviceCollection

	Private ReadOnly _devices As List(Of StandInDevice)

	Public Sub New(devices As List(Of StandInDevice))
		_devices = devices
	End Sub

	Public Sub GetCount(ByRef count As UInteger) Implements IMMDeviceCollection.GetCount
		count = CUInt(_devices.Count)
	End Sub

	Public Sub Item(index As UInteger, ByRef device As IMMDevice) Implements IMMDeviceCollection.Item
		device = _devices(CInt(index))
	End Sub
End Class

Friend Class StandInDevice
	Implements IMMDevice

	Public ReadOnly Id As String
	Public ReadOnly Name As String
	Public ReadOnly Flow As DataFlow
	Public ReadOnly Channels As Integer
	Public State As DeviceState = DeviceState.DEVICE_STATE_ACTIVE
	Public ReadOnly Clients As New List(Of StandInAudioClient)

	Public Sub New(id As String, name As String, flow As DataFlow, channels As Integer)
		Me.Id = id
		Me.Name = name
		Me.Flow = flow
		Me.Channels = channels
	End Sub

	Public Sub Activate(ByRef iid As Guid, clsCtx As CLS_CTX, activationParams As IntPtr, ByRef [interface] As Object) Implements IMMDevice.Activate
		' Only IAudioClient can be activated here; Windows also activates other interfaces on an
		' endpoint, such as its endpoint volume and session manager, which this stub refuses with
		' E_NOINTERFACE.
		If iid <> MediaFoundation.Guids.IID_IAudioClient Then Throw Fail(StandInErrors.E_NOINTERFACE, "No such interface.")
		If State <> DeviceState.DEVICE_STATE_ACTIVE Then Throw Fail(HResult.AUDCLNT_E_DEVICE_INVALIDATED, "The device is not active.")
		Dim client As New StandInAudioClient(Me)
		SyncLock Clients
			Clients.Add(client)
		End SyncLock
		[interface] = client
	End Sub

	Public Sub OpenPropertyStore(stgmAccess As Integer, ByRef properties As IPropertyStore) Implements IMMDevice.OpenPropertyStore
		Dim store As New StandInPropertyStore()
		' The store holds only the friendly name and stgmAccess is ignored; any other key reads
		' back as an empty PropVariant, whereas a Windows endpoint store holds many more device
		' properties.
		store.Add(MediaFoundation.Guids.PKEY_Device_FriendlyName, Name)
		properties = store
	End Sub

	Public Sub GetId(ByRef id As String) Implements IMMDevice.GetId
		id = Me.Id
	End Sub
End Class

''' <summary>
''' A shared-mode audio client that is also its render client, clock, stream volume and session
''' control. What is written waits in a ring of the asked-for length and is played in real time.
''' </summary>
Friend Class StandInAudioClient
	Implements IAudioClient, IAudioRenderClient, IAudioClock, IAudioStreamVolume, IAudioSessionControl

	Private Const AUDCLNT_E_NOT_INITIALIZED As Integer = &H88890001
	Private Const AUDCLNT_E_ALREADY_INITIALIZED As Integer = &H88890002
	Private Const AUDCLNT_E_NOT_STOPPED As Integer = &H88890005
	Private Const AUDCLNT_E_UNSUPPORTED_FORMAT As Integer = &H88890008

	Private ReadOnly _device As StandInDevice
	Private ReadOnly _lock As New Object
	Public ReadOnly SessionHandlers As New List(Of IAudioSessionEvents)
	Private _invalid As Boolean
	Private _format As WAVEFORMATEX
	Private _ring As Short()
	Private _bufferFrames As Integer
	Private _readFrame As Integer
	Private _queued As Integer
	Private _played As Long
	Private _volumes As Single()
	Private _scratch As IntPtr
	Private _scratchFrames As Integer
	Private _player As Thread
	Private _started As Boolean
	Private _output As FileStream

	Public Sub New(device As StandInDevice)
		_device = device
	End Sub

	Public Sub Invalidate()
		_invalid = True
		[Stop]()
	End Sub

	Private Function Check() As Integer
		If _invalid Then Return HResult.AUDCLNT_E_DEVICE_INVALIDATED
		If _ring Is Nothing Then Return AUDCLNT_E_NOT_INITIALIZED
		Return 0
	End Function

	Public Function Initialize(shareMode As AUDCLNT_SHAREMODE, streamFlags As UInteger, bufferDuration As Long, periodicity As Long, ByRef format As WAVEFORMATEX, ByRef audioSessionGuid As Guid) As Integer Implements IAudioClient.Initialize
		If _invalid Then Return HResult.AUDCLNT_E_DEVICE_INVALIDATED
		If _ring IsNot Nothing Then Return AUDCLNT_E_ALREADY_INITIALIZED
		' Only 16-bit PCM is accepted, even though GetMixFormat reports 32-bit float, which
		' Windows takes in shared mode; share mode, periodicity and session GUID are ignored, and
		' the stream plays at its own rate instead of being converted to the mix rate.
		If format.wBitsPerSample <> 16 OrElse format.nChannels > _device.Channels OrElse
			(format.nChannels <> _device.Channels AndAlso (streamFlags And AudioClientStreamFlags.AutoConvertPcm) = 0) Then
			Return AUDCLNT_E_UNSUPPORTED_FORMAT
		End If
		_format = format
		_bufferFrames = CInt(bufferDuration * format.nSamplesPerSec \ TimeSpan.TicksPerSecond)
		_ring = New Short(_bufferFrames * format.nChannels - 1) {}
		_volumes = Enumerable.Repeat(1.0F, format.nChannels).ToArray()
		Dim folder As String = Environment.GetEnvironmentVariable("SMX5_STANDIN_OUTPUT")
		If Not String.IsNullOrEmpty(folder) Then
			Directory.CreateDirectory(folder)
			_output = New FileStream(Path.Combine(folder, _device.Name & ".wav"), FileMode.Create, FileAccess.Write, FileShare.ReadWrite)
			WriteWavHeader()
		End If
		Return 0
	End Function

	Private Sub WriteWavHeader()
		Dim dataBytes As Long = _output.Length - 44
		Dim header As New MemoryStream()
		Dim w As New BinaryWriter(header)
		w.Write("RIFF".ToCharArray()) : w.Write(CInt(Math.Max(0, dataBytes) + 36)) : w.Write("WAVEfmt ".ToCharArray())
		w.Write(16) : w.Write(1S) : w.Write(CShort(_format.nChannels)) : w.Write(CInt(_format.nSamplesPerSec))
		w.Write(CInt(_format.nSamplesPerSec * _format.nChannels * 2)) : w.Write(CShort(_format.nChannels * 2)) : w.Write(16S)
		w.Write("data".ToCharArray()) : w.Write(CInt(Math.Max(0, dataBytes)))
		_output.Position = 0
		_output.Write(header.ToArray(), 0, 44)
		_output.Position = _output.Length
		_output.Flush()
	End Sub

	Public Sub GetMixFormat(ByRef deviceFormatPointer As IntPtr) Implements IAudioClient.GetMixFormat
		' Every endpoint reports a fixed 48000 Hz 32-bit float format as a plain WAVEFORMATEX with
		' cbSize 0, where Windows reports the format set for that endpoint.
		Dim mix As New WAVEFORMATEX With {.wFormatTag = 3, .nChannels = CUShort(_device.Channels), .nSamplesPerSec = 48000, .wBitsPerSample = 32}
		mix.nBlockAlign = CUShort(mix.nChannels * 4)
		mix.nAvgBytesPerSec = mix.nSamplesPerSec * mix.nBlockAlign
		deviceFormatPointer = Marshal.AllocCoTaskMem(Marshal.SizeOf(mix))
		Marshal.StructureToPtr(mix, deviceFormatPointer, False)
	End Sub

	Public Function GetCurrentPadding(ByRef currentPadding As UInteger) As Integer Implements IAudioClient.GetCurrentPadding
		Dim hr As Integer = Check()
		If hr = 0 Then currentPadding = CUInt(_queued)
		Return hr
	End Function

	Public Function Start() As Integer Implements IAudioClient.Start
		Dim hr As Integer = Check()
		If hr <> 0 Then Return hr
		If _started Then Return AUDCLNT_E_NOT_STOPPED
		_started = True
		_player = New Thread(AddressOf Play) With {.IsBackground = True}
		_player.Start()
		Return 0
	End Function

	Public Function [Stop]() As Integer Implements IAudioClient.Stop
		If Not _started Then Return If(_invalid, HResult.AUDCLNT_E_DEVICE_INVALIDATED, 1)
		_started = False
		If Thread.CurrentThread IsNot _player Then _player.Join()
		Return 0
	End Function

	Public Function Reset() As Integer Implements IAudioClient.Reset
		Dim hr As Integer = Check()
		If hr <> 0 Then Return hr
		If _started Then Return AUDCLNT_E_NOT_STOPPED
		SyncLock _lock
			_queued = 0
			_played = 0
		End SyncLock
		Return 0
	End Function

	Public Sub GetService(ByRef interfaceId As Guid, ByRef interfacePointer As Object) Implements IAudioClient.GetService
		' Any interfaceId gets this same object, where Windows returns E_NOINTERFACE for a service
		' the client does not offer.
		If Check() <> 0 Then Throw Fail(Check(), "The audio client is not usable.")
		interfacePointer = Me
	End Sub

	''' <summary>
	''' Plays what is queued as the wall clock advances, in 5 ms steps. When the queue runs dry
	''' the clock waits for more rather than counting the gap.
	''' </summary>
	Private Sub Play()
		Dim clock As Stopwatch = Stopwatch.StartNew()
		Dim owed As Double = 0
		While _started
			Thread.Sleep(5)
			SyncLock _lock
				owed += clock.Elapsed.TotalSeconds * _format.nSamplesPerSec
				clock.Restart()
				Dim frames As Integer = CInt(Math.Min(_queued, Math.Floor(owed)))
				owed = If(frames = _queued, 0, owed - frames)
				Dim channels As Integer = _format.nChannels
				Dim played(frames * channels - 1) As Short
				For f As Integer = 0 To frames - 1
					Dim r As Integer = (_readFrame + f) Mod _bufferFrames
					For c As Integer = 0 To channels - 1
						played(f * channels + c) = CShort(_ring(r * channels + c) * _volumes(c))
					Next
				Next
				_readFrame = (_readFrame + frames) Mod _bufferFrames
				_queued -= frames
				_played += frames
				If _output IsNot Nothing AndAlso frames > 0 Then
					Dim bytes(played.Length * 2 - 1) As Byte
					Buffer.BlockCopy(played, 0, bytes, 0, bytes.Length)
					_output.Write(bytes, 0, bytes.Length)
					WriteWavHeader()
				End If
			End SyncLock
		End While
	End Sub

	Public Function GetBuffer(numFramesRequested As UInteger, ByRef dataBufferPointer As IntPtr) As Integer Implements IAudioRenderClient.GetBuffer
		Dim hr As Integer = Check()
		If hr <> 0 Then Return hr
		' Unlike Windows, a second GetBuffer before ReleaseBuffer is not refused with
		' AUDCLNT_E_OUT_OF_ORDER, and ReleaseBuffer does not check numFramesWritten against the
		' frames requested.
		If numFramesRequested > _bufferFrames - _queued Then Return HResult.AUDCLNT_E_BUFFER_TOO_LARGE
		If numFramesRequested > _scratchFrames Then
			Marshal.FreeHGlobal(_scratch)
			_scratch = Marshal.AllocHGlobal(CInt(numFramesRequested) * _format.nBlockAlign)
			_scratchFrames = CInt(numFramesRequested)
		End If
		dataBufferPointer = _scratch
		Return 0
	End Function

	Public Function ReleaseBuffer(numFramesWritten As UInteger, bufferFlags As AudioClientBufferFlags) As Integer Implements IAudioRenderClient.ReleaseBuffer
		Dim hr As Integer = Check()
		If hr <> 0 Then Return hr
		Dim channels As Integer = _format.nChannels
		Dim data(CInt(numFramesWritten) * channels - 1) As Short
		If (bufferFlags And AudioClientBufferFlags.AUDCLNT_BUFFERFLAGS_SILENT) = 0 Then
			Marshal.Copy(_scratch, data, 0, data.Length)
		End If
		SyncLock _lock
			Dim writeFrame As Integer = (_readFrame + _queued) Mod _bufferFrames
			For f As Integer = 0 To CInt(numFramesWritten) - 1
				Array.Copy(data, f * channels, _ring, ((writeFrame + f) Mod _bufferFrames) * channels, channels)
			Next
			_queued += CInt(numFramesWritten)
		End SyncLock
		Return 0
	End Function

	Public Function GetFrequency(ByRef frequency As ULong) As Integer Implements IAudioClock.GetFrequency
		frequency = _format.nSamplesPerSec
		Return Check()
	End Function

	Public Function GetPosition(ByRef devicePosition As ULong, ByRef qpcPosition As ULong) As Integer Implements IAudioClock.GetPosition
		SyncLock _lock
			devicePosition = CULng(_played)
		End SyncLock
		' This is raw Stopwatch ticks, whereas Windows gives qpcPosition in 100 ns units; the two
		' agree only when Stopwatch.Frequency is 10,000,000.
		qpcPosition = CULng(Stopwatch.GetTimestamp())
		Return Check()
	End Function

	Public Function SetChannelVolume(index As UInteger, level As Single) As Integer Implements IAudioStreamVolume.SetChannelVolume
		Dim hr As Integer = Check()
		If hr <> 0 Then Return hr
		If index >= _volumes.Length OrElse level < 0 OrElse level > 1 Then Return StandInErrors.E_INVALIDARG
		_volumes(CInt(index)) = level
		Return 0
	End Function

	Public Function RegisterAudioSessionNotification(client As IAudioSessionEvents) As Integer Implements IAudioSessionControl.RegisterAudioSessionNotification
		SyncLock SessionHandlers
			SessionHandlers.Add(client)
		End SyncLock
		Return 0
	End Function

	Public Function UnregisterAudioSessionNotification(client As IAudioSessionEvents) As Integer Implements IAudioSessionControl.UnregisterAudioSessionNotification
		SyncLock SessionHandlers
			SessionHandlers.Remove(client)
		End SyncLock
		Return 0
	End Function
End Class
