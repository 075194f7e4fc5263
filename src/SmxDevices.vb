Imports GaldeLio.Smx5.COM
Imports GaldeLio.Smx5.CoreAudio
Imports GaldeLio.Smx5.MediaFoundation

''' <summary>
''' An audio endpoint: its ID opens it, as an output device or as a line-in source.
''' </summary>
Public Class SmxDeviceInfo
	Public ReadOnly Property ID As String
	Public ReadOnly Property Name As String
	Public ReadOnly Property Type As DeviceTypeEnum

	Public Sub New(id As String, name As String, type As DeviceTypeEnum)
		Me.ID = id
		Me.Name = name
		Me.Type = type
	End Sub

	Public Overrides Function ToString() As String
		Return Name
	End Function
End Class

Public NotInheritable Class SmxDeviceEnumerator

	''' <summary>
	''' Lists the active endpoints of one kind, at most Smx.MaxDevices of them.
	''' </summary>
	Public Shared Function EnumerateDevices(deviceType As DeviceTypeEnum) As List(Of SmxDeviceInfo)
		___BRDebug.EnterMethod(DebugMode.Maximum, deviceType.ToString())
		Dim result As New List(Of SmxDeviceInfo)
		Dim devices As IMMDeviceCollection = Nothing
		Try
			Smx.MMDeviceEnumerator.EnumAudioEndpoints(CType(deviceType, DataFlow), DeviceState.DEVICE_STATE_ACTIVE, devices)
			Dim count As UInteger
			devices.GetCount(count)
			For index As Integer = 0 To CInt(Math.Min(count, Smx.MaxDevices)) - 1
				Dim device As IMMDevice = Nothing
				Dim store As IPropertyStore = Nothing
				Dim id As String = Nothing
				Dim name As New PropVariant
				Try
					devices.Item(CUInt(index), device)
					device.GetId(id)
					device.OpenPropertyStore(0, store)
					store.GetValue(Guids.PKEY_Device_FriendlyName, name)
					result.Add(New SmxDeviceInfo(id, Marshal.PtrToStringAuto(name.pointerValue), deviceType))
				Finally
					COM.NativeMethods.PropVariantClear(name)
					FinalReleaseComObject(store, "store")
					FinalReleaseComObject(device, "device")
				End Try
			Next
			___BRDebug.Append2(DebugMode.Normal, $"{deviceType} devices: {String.Join(", ", result)}")
		Finally
			FinalReleaseComObject(devices, "devices")
			___BRDebug.ExitMethod(DebugMode.Maximum)
		End Try
		Return result
	End Function

End Class
