''' <summary>
''' Holds media samples in a first-in, first-out queue and keeps a running total of their durations,
''' so a producer can stop filling it once enough audio is buffered. Add, GetNext and Clear each
''' lock the list, so one thread can fill it while another drains it.
''' </summary>
<Diagnostics.DebuggerDisplay("{Count} samples, D: {TotalDuration}")>
Friend Class SmxSampleCollection
	Implements IDisposable

	Private _TotalDuration As TimeSpan
	Private _samples As List(Of SmxSampleInfo)

	Public ReadOnly Property TotalDuration As TimeSpan
		Get
			Return Me._TotalDuration
		End Get
	End Property

	Public Sub New()
		MyBase.New
		_samples = New List(Of SmxSampleInfo)()
	End Sub

	ReadOnly Property Count
		Get
			Return _samples.Count
		End Get
	End Property

	Public Sub Add(sample As SmxSampleInfo)
		If sample Is Nothing Then
			Return
		End If

		SyncLock _samples
			_samples.Add(sample)
			Me._TotalDuration += sample.Duration
		End SyncLock
	End Sub

	Public Sub Clear()
		SyncLock _samples
			For i = _samples.Count - 1 To 0 Step -1
				' Every sample still queued has its MFSample COM object released here; samples
				' already taken by GetNext are not, so whoever received them must release them.
				FinalReleaseComObject(_samples(i).MFSample, "MFSample")
			Next

			_samples.Clear()
			Me._TotalDuration = TimeSpan.Zero
		End SyncLock
	End Sub

	Private disposedValue As Boolean ' To detect redundant calls

	' IDisposable
	Protected Overridable Sub Dispose(disposing As Boolean)
		If Not Me.disposedValue Then
			If disposing Then
				Clear()
			End If
		End If
		Me.disposedValue = True
	End Sub

	' This code added by Visual Basic to correctly implement the disposable pattern.
	Public Sub Dispose() Implements IDisposable.Dispose
		' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
		Dispose(True)
	End Sub

	Public Function GetNext() As SmxSampleInfo
		Dim sample As SmxSampleInfo = Nothing

		SyncLock _samples
			If _samples.Any Then
				sample = _samples.Item(0)
				' Index 0 is the oldest sample; with three 10 ms samples queued the total drops
				' from 30 ms to 20 ms.
				_samples.RemoveAt(0)

				If sample IsNot Nothing Then
					Me._TotalDuration -= sample.Duration
				End If
			End If
		End SyncLock

		Return sample
	End Function

End Class
