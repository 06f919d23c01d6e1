''' <summary>Component interface that writes the post-chain signal to a WAV file.
''' The UI layer retains only a reference to this interface and never depends on actual file I/O.
''' Write is called only from the audio thread, while DroppedBlocks is checked by the UI layer from the main thread.</summary>
Public Interface IAudioTapRecorder
    ''' <summary>Starts recording. float32=True writes 32-bit float, False writes 16-bit PCM.</summary>
    Sub Start(path As String, sampleRate As Integer, channels As Integer, Optional float32 As Boolean = True)
    ''' <summary>Finalizes the file, rewrites the header, and stops recording.</summary>
    Sub [Stop]()
    ''' <summary>Audio thread: writes interleaved L/R blocks. Non-blocking ring insertion; blocks are dropped when full.</summary>
    Sub Write(left As Single(), right As Single(), frames As Integer)
    ''' <summary>Cumulative dropped blocks (transient disk congestion). When > 0, a warning is shown after recording.</summary>
    ReadOnly Property DroppedBlocks As Integer
    ''' <summary>
    ''' Read from the UI thread while Write runs on the audio thread. The value must stay
    ''' coherent across both threads.
    ''' </summary>
    ReadOnly Property IsRecording As Boolean
    ''' <summary>
    ''' This interface does not fix which thread raises RecordingError. Handlers that touch the
    ''' UI must marshal to the dispatcher.
    ''' </summary>
    Event RecordingError(message As String)
End Interface
