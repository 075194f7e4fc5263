' Windows COM declarations (propsys, ole32) that the library calls. On Windows these are served by
' the system; here the calls land in the stand-in in stubs/.
Namespace COM

	Public Enum HResult As Integer
		S_OK = 0
		E_NOTIMPL = &H80004001
		AUDCLNT_E_DEVICE_INVALIDATED = &H88890004
		AUDCLNT_E_BUFFER_TOO_LARGE = &H88890006
	End Enum

	Public Module ComConstants
		Public Const E_NOTIMPL As Integer = HResult.E_NOTIMPL
	End Module

	Public Enum CLS_CTX As Integer
		INPROC_SERVER = 1
	End Enum

	<StructLayout(LayoutKind.Sequential)>
	Public Structure Blob
		Public Length As Integer
		Public Data As IntPtr
	End Structure

	''' <summary>
	''' PROPVARIANT: the value sits 8 bytes in, after the type and three reserved words.
	''' </summary>
	<StructLayout(LayoutKind.Explicit)>
	Public Structure PropVariant
		<FieldOffset(0)> Public vt As UShort
		<FieldOffset(8)> Public lVal As Integer
		<FieldOffset(8)> Public ulVal As UInteger
		<FieldOffset(8)> Public hVal As Long
		<FieldOffset(8)> Public uhVal As ULong
		<FieldOffset(8)> Public pointerValue As IntPtr
		<FieldOffset(8)> Public blobVal As Blob

		Public Shared Function FromLong(value As Long) As PropVariant
			Dim result As New PropVariant
			result.vt = CUShort(VarEnum.VT_I8)
			result.hVal = value
			Return result
		End Function

		''' <summary>
		''' The value as text: a string as it is, an integer in decimal, any other type Nothing.
		''' </summary>
		Public Function ToText() As String
			Select Case CType(vt, VarEnum)
				Case VarEnum.VT_LPWSTR : Return Marshal.PtrToStringAuto(pointerValue)
				Case VarEnum.VT_I4 : Return lVal.ToString()
				Case VarEnum.VT_UI4 : Return ulVal.ToString()
				Case VarEnum.VT_I8 : Return hVal.ToString()
				Case VarEnum.VT_UI8 : Return uhVal.ToString()
				Case Else : Return Nothing
			End Select
		End Function
	End Structure

	<StructLayout(LayoutKind.Sequential)>
	Public Structure PropertyKey
		Public fmtid As Guid
		Public pid As Integer

		Public Sub New(fmtid As Guid, pid As Integer)
			Me.fmtid = fmtid
			Me.pid = pid
		End Sub
	End Structure

	<ComImport, Guid("886d8eeb-8cf2-4446-8d02-cdba1dbdcf99"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
	Public Interface IPropertyStore
		Sub GetValue(ByRef key As PropertyKey, ByRef pv As PropVariant)
		Sub SetValue(ByRef key As PropertyKey, ByRef pv As PropVariant)
	End Interface

End Namespace
