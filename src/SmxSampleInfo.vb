''' <summary>
''' Holds one read result: a status code, stream flags, the sample object, its timestamp and its
''' duration, and the debugger view shows the timestamp and duration. Only Timestamp can change
''' after construction; the constructor fixes the other values.
''' </summary>
<Diagnostics.DebuggerDisplay("T: {Timestamp}, D: {Duration}")>
Friend Class SmxSampleInfo
	Private _HResult As Integer
	Private _StreamFlags As MediaFoundation.MF_SOURCE_READER_FLAG
	Private _Timestamp As TimeSpan
	Public ReadOnly Duration As TimeSpan
	Private _MFSample As MediaFoundation.IMFSample

	Public ReadOnly Property HResult As Integer
		Get
			Return _HResult
		End Get
	End Property

	Public ReadOnly Property StreamFlags As MediaFoundation.MF_SOURCE_READER_FLAG
		Get
			Return _StreamFlags
		End Get
	End Property

	Public Property Timestamp As TimeSpan
		Get
			Return _Timestamp
		End Get
		Set(value As TimeSpan)
			_Timestamp = value
		End Set
	End Property

	Public ReadOnly Property MFSample As MediaFoundation.IMFSample
		Get
			Return _MFSample
		End Get
	End Property

	Public Sub New(hr As Integer, flags As Integer,
				   pSample As MediaFoundation.IMFSample, timestamp As TimeSpan, duration As TimeSpan)
		_HResult = hr
		_StreamFlags = flags
		_MFSample = pSample
		' Me is needed here and below because the timestamp and duration parameters hide the
		' members with the same names.
		Me.Timestamp = timestamp
		Me.Duration = duration
	End Sub
End Class
