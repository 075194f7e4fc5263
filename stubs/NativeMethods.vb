' STAND-IN for the Windows DLL entry points the library calls (mfplat, mfreadwrite, propsys, avrt,
' ole32). Each hands out the managed stand-ins in this folder.
Imports GaldeLio.Smx5.COM
Imports GaldeLio.Smx5.MediaFoundation

Friend NotInheritable Class NativeMethods

	Private Const MF_VERSION As Integer = &H20070
	Private Const MF_E_BAD_STARTUP_VERSION As Integer = &HC00D36E3
	Private Shared _mmcssHandles As Integer

	Public Shared Function MFStartup(version As Integer, dwFlags As UInteger) As Integer
		Return If(version = MF_VERSION, 0, MF_E_BAD_STARTUP_VERSION)
	End Function

	Public Shared Function MFShutdown() As Integer
		Return 0
	End Function

	Public Shared Function MFCreateSourceResolver(ByRef ppISourceResolver As IMFSourceResolver) As Integer
		ppISourceResolver = New StandInSourceResolver()
		Return 0
	End Function

	Public Shared Function MFCreateMediaType(ByRef ppMFType As IMFMediaType) As Integer
		ppMFType = New StandInAttributes()
		Return 0
	End Function

	Public Shared Function MFCreateAttributes(ByRef ppMFAttributes As IMFAttributes, cInitialSize As UInteger) As Integer
		ppMFAttributes = New StandInAttributes()
		Return 0
	End Function

	Public Shared Function MFCreateSourceReaderFromMediaSource(pMediaSource As IMFMediaSource, pAttributes As IMFAttributes, ByRef ppSourceReader As IMFSourceReader) As Integer
		Dim source As StandInMediaSource = TryCast(pMediaSource, StandInMediaSource)
		If source Is Nothing Then Return StandInErrors.E_INVALIDARG
		ppSourceReader = New StandInSourceReader(source)
		Return 0
	End Function

	''' <summary>
	''' Opens the audio capture endpoint named by MF_DEVSOURCE_ATTRIBUTE_SOURCE_TYPE_AUDCAP_ENDPOINT_ID.
	''' </summary>
	Public Shared Function MFCreateDeviceSource(pAttributes As IMFAttributes, ByRef ppSource As IMFMediaSource) As Integer
		Dim attributes As StandInAttributes = CType(pAttributes, StandInAttributes)
		Dim id As Object = Nothing
		If Not attributes.TryGet(Guids.Attributes.MF_DEVSOURCE_ATTRIBUTE_SOURCE_TYPE_AUDCAP_ENDPOINT_ID, id) Then Return StandInErrors.MF_E_ATTRIBUTENOTFOUND
		Dim device As StandInDevice = MMDeviceEnumerator.Find(CStr(id))
		If device Is Nothing OrElse device.Flow <> CoreAudio.DataFlow.Capture OrElse device.State <> CoreAudio.DeviceState.DEVICE_STATE_ACTIVE Then Return StandInErrors.E_NOTFOUND
		ppSource = New LineInMediaSource()
		Return 0
	End Function

	Public Shared Function MFGetService(punkObject As Object, ByRef guidService As Guid, ByRef riid As Guid, ByRef ppvObject As Object) As Integer
		' The riid argument is ignored and the object itself is returned, whereas the real call
		' asks the object's own service provider for the requested interface.
		If guidService = Guids.Services.MF_METADATA_PROVIDER_SERVICE AndAlso TypeOf punkObject Is IMFMetadataProvider Then
			ppvObject = punkObject
			Return 0
		End If
		Return StandInErrors.MF_E_UNSUPPORTED_SERVICE
	End Function

	Public Shared Function MFCreateSample(ByRef ppIMFSample As IMFSample) As Integer
		ppIMFSample = New StandInSample()
		Return 0
	End Function

	Public Shared Function MFCreateMemoryBuffer(cbMaxLength As Integer, ByRef ppBuffer As IMFMediaBuffer) As Integer
		ppBuffer = New StandInMediaBuffer(cbMaxLength)
		Return 0
	End Function

	Friend Shared Function MakeBuffer(bytes As Byte()) As IMFMediaBuffer
		Dim buffer As IMFMediaBuffer = Nothing
		MFCreateMemoryBuffer(bytes.Length, buffer)
		Dim p As IntPtr, max As Integer, length As Integer
		buffer.Lock(p, max, length)
		Marshal.Copy(bytes, 0, p, bytes.Length)
		buffer.Unlock()
		buffer.SetCurrentLength(bytes.Length)
		Return buffer
	End Function

	Public Shared Function PSCreateMemoryPropertyStore(ByRef riid As Guid, ByRef ppv As IntPtr) As Integer
		ppv = Marshal.GetComInterfaceForObject(New StandInPropertyStore(), GetType(IPropertyStore))
		Return 0
	End Function

	''' <summary>
	''' The multimedia class scheduler: any task name is accepted and a new handle returned.
	''' </summary>
	Public Shared Function AvSetMmThreadCharacteristics(taskName As String, ByRef taskIndex As UInteger) As IntPtr
		taskIndex = CUInt(Threading.Interlocked.Increment(_mmcssHandles))
		Return New IntPtr(&H7F0000000000L + taskIndex)
	End Function

	''' <summary>
	''' Always reports success whatever the handle, unlike the real call, which can fail.
	''' </summary>
	Public Shared Function AvRevertMmThreadCharacteristics(avrtHandle As IntPtr) As Boolean
		Return True
	End Function

End Class

Namespace COM
	Friend NotInheritable Class NativeMethods
		''' <summary>
		''' Frees the strings and string vectors the stand-ins hand out, and empties the value.
		''' </summary>
		Public Shared Function PropVariantClear(ByRef pvar As PropVariant) As Integer
			If pvar.vt = StandInErrors.VT_LPWSTR Then
				Marshal.FreeHGlobal(pvar.pointerValue)
			ElseIf pvar.vt = (StandInErrors.VT_VECTOR Or StandInErrors.VT_LPWSTR) Then
				For i As Integer = 0 To pvar.blobVal.Length - 1
					Marshal.FreeHGlobal(Marshal.ReadIntPtr(pvar.blobVal.Data, i * IntPtr.Size))
				Next
				Marshal.FreeHGlobal(pvar.blobVal.Data)
			End If
			pvar = New PropVariant
			Return 0
		End Function
	End Class
End Namespace
