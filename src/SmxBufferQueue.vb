''' <summary>
''' Buffers audio between a producer and a consumer and time-stretches it when the profile rate is
''' not 1. In stretch mode, Add parks incoming buffers in an unprocessed list. GetNext then converts
''' them to floats, pushes them through the stretch filter, pops a block once enough samples have
''' built up (or all that remain after Flush), and slices the 16-bit result into the output queue
''' with running timestamps. At rate 1, Add slices buffers straight into the output queue. Consumers
''' peek with GetNext and consume with RemoveFront, and every queued buffer first goes through the
''' player's PostProcessBuffer.
''' </summary>
Friend Class SmxBufferQueue : Implements IDisposable

  ''' <summary>
  ''' Threshold on available plus unprocessed filter samples; below it, GetNext pops nothing from
  ''' the filter unless the queue is drained.
  ''' </summary>
  Private Const MIN_SOUNDTOUCH_SAMPLES As Integer = 22050

  Private _Profile As SoundTouchProfile
  Private _Stretch As Boolean
  Private _BufferDuration As TimeSpan

  ' Queue containing output buffers
  Private ReadOnly _Queue As New List(Of AudioBuffer)
  Private ReadOnly _QueueLock As New Object()
  ' List of unprocessed buffers
  Private ReadOnly _Unprocessed As New List(Of AudioBuffer)
  Private ReadOnly _UnprocessedLock As New Object()
  ' Stretch filter
  Private _StretchFilter As SmxTimeStretchFilter

  Private _SourceFormat As SmxTypes.WAVEFORMATEX
  Private _DestFormat As SmxTypes.WAVEFORMATEX

  Private _IsDrained As Boolean
  Private _Player As SmxPlayer
  Private _CurrentTime As TimeSpan

  Public Sub New(player As SmxPlayer, profile As SoundTouchProfile, bufferDuration As TimeSpan, sourceFormat As SmxTypes.WAVEFORMATEX, destFormat As SmxTypes.WAVEFORMATEX)
    Me._Player = player
    Me._Profile = profile
    ' Stretch mode is fixed at construction, so the filter exists only when the rate differs from
    ' 1, and every later filter use is guarded by _Stretch.
    Me._Stretch = Me._Profile.Rate <> 1.0F
    Me._SourceFormat = sourceFormat
    Me._DestFormat = destFormat
    Me._BufferDuration = bufferDuration
    If Me._Stretch Then
      Me._StretchFilter = New SmxTimeStretchFilter(Me._Profile, CInt(sourceFormat.nSamplesPerSec))
    End If
  End Sub

  ''' <summary>
  ''' Clear everything
  ''' </summary>
  Public Sub Clear()
    ' Each list is only touched under its own lock, here and in every other member.
    SyncLock Me._UnprocessedLock
      Me._Unprocessed.Clear()
    End SyncLock
    SyncLock Me._QueueLock
      Me._Queue.Clear()
    End SyncLock
    If Me._Stretch Then
      Me._StretchFilter.Clear()
    End If

    ' Resetting the drained flag lets Add accept input again after a Flush.
    Me._IsDrained = False
    Me._CurrentTime = TimeSpan.Zero
  End Sub

  ''' <summary>
  ''' Flush everything
  ''' </summary>
  Public Sub Flush()
    If Me._Stretch Then

      SyncLock Me._UnprocessedLock

        ' Pending input is pushed into the filter before flushing, so Flush loses no buffered
        ' audio.
        For i As Integer = 0 To Me._Unprocessed.Count - 1
          Dim floats As Single() = modSmx5.Convert16BitToFloat(Me._Unprocessed(i).Data)
          Me._StretchFilter.PushSamples(floats, floats.Length)
        Next

        Me._Unprocessed.Clear()
      End SyncLock

      Me._StretchFilter?.Flush()

    End If
    ' Once drained, Add ignores new buffers until Clear, and GetNext pops whatever the filter
    ' still holds.
    Me._IsDrained = True
  End Sub

  Public ReadOnly Property UnprocessedSamples As Integer
    Get
      If Not Me._Stretch Then
        Return 0
      End If
      Return Me._StretchFilter.NumberOfUnprocessedSamples
    End Get
  End Property

  Public ReadOnly Property AvailableSamples As Integer
    Get
      If Me._Stretch Then
        Dim available As Integer = Me._StretchFilter.NumberOfSamplesAvailable
        ' A lone leftover sample with nothing unprocessed is reported as zero, so GetNext does not
        ' pop a fragment smaller than two samples.
        If Me._StretchFilter.NumberOfUnprocessedSamples = 0 AndAlso available < 2 Then
          available = 0
        End If
        Return available
      End If
      SyncLock Me._QueueLock
        ' Seconds are turned into samples at a fixed 44100 per second; 0.5 s queued gives 22050.
        Return CInt(Me._Queue.Select(Function(b) b.Duration.TotalSeconds).Sum * 44100)
      End SyncLock
    End Get
  End Property

  Public ReadOnly Property Queued As TimeSpan
    Get
      SyncLock Me._QueueLock
        Return TimeSpan.FromSeconds(Me._Queue.Select(Function(b) b.Duration.TotalSeconds).Sum)
      End SyncLock
    End Get
  End Property

  Public Function GetNext() As AudioBuffer
    Dim toQueue As AudioBuffer = Nothing

    If Me._Stretch Then

      SyncLock Me._UnprocessedLock

        ' Same transfer as in Flush: each pending 16-bit buffer becomes floats fed into the
        ' filter, then the list is emptied.
        For i As Integer = 0 To Me._Unprocessed.Count - 1
          Dim floats As Single() = modSmx5.Convert16BitToFloat(Me._Unprocessed(i).Data)
          Me._StretchFilter.PushSamples(floats, floats.Length)
        Next

        Me._Unprocessed.Clear()
      End SyncLock

      Dim sampleCount As Integer
      If Me._IsDrained Then
        sampleCount = Me.AvailableSamples
      Else
        ' Until enough samples accumulate, sampleCount stays 0 and nothing is popped.
        If Me.AvailableSamples + Me.UnprocessedSamples < MIN_SOUNDTOUCH_SAMPLES Then
          sampleCount = 0
        Else
          ' One buffer's worth at the source rate, e.g. 0.5 s at 44100 samples per second gives
          ' 22050.
          sampleCount = CInt(Me._BufferDuration.TotalSeconds * Me._SourceFormat.nSamplesPerSec)
        End If
      End If

      ' When drained, this also runs with fewer than two samples, but output is produced only if
      ' the pop succeeds (err 0) and sampleCount is above zero.
      If Me._IsDrained OrElse sampleCount >= 2 Then
        ' Get samples from stretch filter
        Dim samples As Single() = New Single(sampleCount - 1) {}
        Dim err As Integer = Me._StretchFilter.PopSamples(samples, sampleCount)
        If err = 0 AndAlso sampleCount > 0 Then
          ' Process buffer
          Dim frames As Integer() = modSmx5.ConvertFloatTo16Bit(samples)
          Dim duration As TimeSpan = modSmx5.AudioDuration(frames, Me._SourceFormat)
          ' If duration yields zero here, it means something is wrong
          If duration > TimeSpan.Zero Then
            ' Stretched output is stamped from _CurrentTime, which SetPosition can move, and
            ' carries loop index and iteration 0.
            Me.SliceBuffer(frames, Me._CurrentTime, duration, 0, 0)
            ' Update timecode
            Me._CurrentTime += duration
          End If
        End If
      End If

    End If

    SyncLock Me._QueueLock
      If Me._Queue.Count <> 0 Then
        ' Only peeks at the front; the caller must call RemoveFront to advance, and gets Nothing
        ' when the queue is empty.
        toQueue = Me._Queue(0)
      End If
    End SyncLock

    Return toQueue
  End Function

  Private Sub SliceBuffer(frames As Integer(), timestamp As TimeSpan, bufferDuration As TimeSpan, loopIteration As Integer, loopIndex As Integer)
    If bufferDuration <= TimeSpan.Zero Then
      Return
    End If

    ' Buffers up to half the audio client buffer are queued whole; longer ones are cut into
    ' chunks.
    If bufferDuration.TotalSeconds <= Smx.AudioClientBufferSize.TotalSeconds / 2 Then
      ' Buffer duration is the same or shorter than half the audio client buffer size:
      ' then, no need to split it
      Dim buffer As New AudioBuffer()
      buffer.Timestamp = timestamp
      buffer.Data = frames
      buffer.Duration = bufferDuration
      buffer.LoopIndex = loopIndex
      buffer.LoopIteration = loopIteration
      Me.AddToQueue(buffer)
    Else
      ' Buffer duration is longer than half the audio client buffer size:
      ' split into chunks this time
      Dim numFrames As Integer = CInt(CInt(Me._SourceFormat.nSamplesPerSec * (Smx.AudioClientBufferSize.TotalSeconds / 2) / Me._SourceFormat.nChannels) * (Me._DestFormat.nBlockAlign / 4))
      Dim ts As TimeSpan = timestamp
      For i As Integer = 0 To frames.Length - 1 Step numFrames
        Dim buffer As New AudioBuffer()
        buffer.Timestamp = ts
        Dim length As Integer = Math.Min(numFrames, frames.Length - i)
        buffer.Data = New Integer(length - 1) {}
        Array.Copy(frames, i, buffer.Data, 0, length)
        ' Each element is counted as 4 bytes, so the chunk duration follows from the source byte
        ' rate, and the next timestamp advances by it.
        buffer.Duration = TimeSpan.FromSeconds((buffer.Data.Length * 4) / Me._SourceFormat.nAvgBytesPerSec)
        buffer.LoopIteration = loopIteration
        buffer.LoopIndex = loopIndex
        Me.AddToQueue(buffer)
        ts += buffer.Duration
      Next
    End If
  End Sub

  ''' <summary>
  ''' Set the current playing time to be associated with the next output buffer
  ''' </summary>
  ''' <param name="time"></param>
  Public Sub SetPosition(time As TimeSpan)
    Me._CurrentTime = time
  End Sub

  ''' <summary>
  ''' Adds the given buffer to the list of unprocessed buffers
  ''' </summary>
  ''' <param name="buffer"></param>
  ''' <remarks>
  ''' If output format is boring, enqueue directly
  ''' </remarks>
  Public Sub Add(buffer As AudioBuffer)
    If Not Me._IsDrained Then

      If Me._Stretch Then
        SyncLock Me._UnprocessedLock
          Me._Unprocessed.Add(buffer)
        End SyncLock
      Else
        ' Without stretching, the buffer keeps its own timestamp and loop tags, and _CurrentTime
        ' is not used.
        Me.SliceBuffer(buffer.Data, buffer.Timestamp, buffer.Duration, buffer.LoopIteration, buffer.LoopIndex)
      End If

    End If
  End Sub

  Public Sub GetBack(ByRef buffer As AudioBuffer)
    SyncLock Me._QueueLock
      If Me._Queue.Count <> 0 Then
        buffer = Me._Queue(Me._Queue.Count - 1)
      End If
    End SyncLock
  End Sub

  Public Sub RemoveFront()
    SyncLock Me._QueueLock
      If Me._Queue.Count <> 0 Then
        Me._Queue.RemoveAt(0)
      End If
    End SyncLock
  End Sub

  Public Sub DumpLoop(loopIndex As Integer, currentIteration As UInteger)

    If Me._Stretch Then
      Return
    End If

    SyncLock Me._QueueLock
      ' Walking backwards keeps indexes valid while removing queued buffers of this loop that
      ' belong to any other iteration.
      For i As Integer = Me._Queue.Count - 1 To 0 Step -1
        Dim b As AudioBuffer = Me._Queue(i)
        If b.LoopIndex = loopIndex AndAlso b.LoopIteration <> currentIteration Then
          Me._Queue.RemoveAt(i)
        End If
      Next
    End SyncLock
  End Sub

  Private Sub AddToQueue(buffer As AudioBuffer)

    ' Post-processing happens before the buffer is visible in the queue, outside the queue lock.
    Me._Player.PostProcessBuffer(buffer)

    SyncLock Me._QueueLock
      Me._Queue.Add(buffer)
    End SyncLock

  End Sub

  Private disposedValue As Boolean ' To detect redundant calls

  Protected Overridable Sub Dispose(disposing As Boolean)
    If Not Me.disposedValue Then
      If disposing Then
        If Me._Stretch Then
          Me._StretchFilter?.Dispose()
        End If
      End If

      Me.disposedValue = True
    End If
  End Sub

  ' This code added by Visual Basic to correctly implement the disposable pattern.
  Public Sub Dispose() Implements IDisposable.Dispose
    ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
    Dispose(True)
    GC.SuppressFinalize(Me)
  End Sub

End Class
