Imports System.Threading
Imports NAudio.Wave
Imports NAudio.CoreAudioApi
Imports NAudio.Wave.Asio

Public Class AudioEngine
    Private _config As New AudioEngineConfig()
    Private _chain As New List(Of IAudioEffect)()
    Private _running As Boolean

    'Synchronisation für Chain-Wechsel zwischen UI- und Audio-Thread
    Private ReadOnly _chainSwapLock As New Object()
    Private _pendingChain As List(Of IAudioEffect) = Nothing
    Private _swapRequested As Boolean = False

    'WASAPI
    Private _capture As WasapiCapture
    Private _output As WasapiOut
    Private _buffered As BufferedWaveProvider


    Private _asio As AsioOut
    Private _asioPreparedBuffer As Integer = 0

    'ASIO playback
    Private _asioPlayback As BufferedWaveProvider

    'UI-Throttling: Visuals maximal mit ~30 fps aktualisieren, damit
    'Oszilloskop und Meter nicht unnötig CPU kosten.
    Private ReadOnly _uiSw As Stopwatch = Stopwatch.StartNew()
    Private _lastUiMs As Double = 0
    Private Const UiIntervalMs As Double = 33.0   '≈30 fps
    Private Const VisualSampleCount As Integer = 1024

    'CPU-Zeit des letzten Blocks
    Private _lastCpuMs As Double = 0

    'Pooled buffers to avoid allocations
    Private _poolFrames As Int32 = 0
    Private _poolChannels As Int32 = 0
    Private _inInterleavedF32() As Single = Array.Empty(Of Single)
    Private _outInterleavedF32() As Single = Array.Empty(Of Single)
    Private _left() As Single = Array.Empty(Of Single)
    Private _right() As Single = Array.Empty(Of Single)
    Private _outBytesF32() As Byte = Array.Empty(Of Byte)
    Private _outBytesCapture() As Byte = Array.Empty(Of Byte)
    Private _inputVisBuf() As Single = New Single(VisualSampleCount - 1) {}
    Private _outputVisBuf() As Single = New Single(VisualSampleCount - 1) {}

    'Peak-Level (geglättet): eigene Smoother für L/R und den Input,
    'damit die Anzeigen ihre Peaks halten.
    Private ReadOnly _lPeak As New PeakSmoother(0.25F)
    Private ReadOnly _rPeak As New PeakSmoother(0.25F)
    Private ReadOnly _inPeak As New PeakSmoother(0.25F)

    ' --- Monitor-Ausgang ---
    ' Optionales Kopfhörer-/Monitor-Gerät, auf das die Signale der
    ' Main-Ausgabe kommen. Wird als zweiter, unabhängiger
    ' Playback-Pfad genutzt ("BufferedWaveProvider"). Null = kein Monitor.
    Private _monitorOut As WasapiOut
    Private _monitorBuffered As BufferedWaveProvider

    ' --- Hintergrundtrack: Mix + eigenständige Wiedergabe ---
    Private _track As BackingTrack
    Private _trkL() As Single = Array.Empty(Of Single)
    Private _trkR() As Single = Array.Empty(Of Single)
    Private _outBytesMonitor() As Byte = Array.Empty(Of Byte)
    Private _outF32Monitor() As Byte = Array.Empty(Of Byte)

    ''' <summary>Der Playback-Track. Die Engine liest ihn pro Audio-Block
    ''' und mischt ihn auf den Main- bzw. Monitor-Ausgang.</summary>
    Public Property Track As BackingTrack
        Get
            ' Volatile access lets a track set on the UI thread be seen by the audio thread.
            ' Callers copy it into a local so one block uses a single track.
            Return System.Threading.Volatile.Read(_track)
        End Get
        Set(value As BackingTrack)
            System.Threading.Volatile.Write(_track, value)
        End Set
    End Property

    Private _SendTrackToMain As Boolean
    ''' <summary>Wenn wahr, wird der Track zusätzlich zum Main-Ausgang gemischt.
    ''' Wenn falsch, geht er — bei aktivem Monitor — ausschließlich an das
    ''' Monitor-Gerät.</summary>
    Public Property SendTrackToMain As Boolean
        Get
            Return _SendTrackToMain
        End Get
        Set(value As Boolean)
            _SendTrackToMain = value
        End Set
    End Property

    Private _muteOutput As Boolean = False

    ''' <summary>Wird gefeuert (aus dem Audio-Thread), wenn ein Track sein
    ''' Ende erreicht hat und NICHT geloopt wird. Empfänger marshallt zum UI
    ''' via BeginInvoke.</summary>
    Public Event TrackFinished As EventHandler

    ''' <summary>Aktuelle Track-Position (Frames) oder -1, wenn kein Track
    ''' spielt.</summary>
    Private Function PeekTrackPosition() As Long
        Dim t = Track
        If t Is Nothing OrElse Not t.IsPlaying Then Return -1
        Return t.Position
    End Function

    ''' <summary>Liest den Track-Block in die persistenten Track-Puffer.
    ''' Rückgabe = Ergebnis von ReadBlock bzw. -1 wenn kein Track spielt.
    ''' Am Ende wird IsPlaying=false gesetzt und das Event gefeuert.</summary>
    Private Function ReadTrack(frames As Integer) As Long
        Dim t = Track
        If t Is Nothing OrElse Not t.IsPlaying Then Return -1
        ' The track buffers only grow, so the audio thread allocates only when a larger block
        ' appears.
        If _trkL.Length < frames Then _trkL = New Single(frames - 1) {}
        If _trkR.Length < frames Then _trkR = New Single(frames - 1) {}
        Dim startFrame = t.ReadBlock(_trkL, _trkR, frames)
        ' The track is stopped before the event is raised. Later calls return -1, so the event
        ' fires once per end.
        If startFrame >= 0 AndAlso t.AtEnd Then
            t.IsPlaying = False
            RaiseEvent TrackFinished(Me, EventArgs.Empty)
        End If
        Return startFrame
    End Function

    ''' <summary>Summiert Prozess-Ausgang und Track-Sample für Kanal
    ''' <paramref name="channel"/> bei Index <paramref name="i"/>. Bei
    ''' <paramref name="withTrack"/>=false wird nur der Prozess-Anteil
    ''' zurückgegeben. Mono-Main bekommt den Track als mittige Mischung
    ''' (0.5 je Kanal).</summary>
    Private Function OutSample(i As Integer, channel As Integer, channels As Integer,
                               withTrack As Boolean) As Single
        Dim s = If(channel = 0 OrElse channels < 2, _left(i), _right(i))
        If Not withTrack Then Return s
        ' A mono output gets the centre mix of the track: L = 0.4 and R = 0.2 add 0.3.
        If channels < 2 Then Return s + 0.5F * (_trkL(i) + _trkR(i))
        Return s + If(channel = 0, _trkL(i), _trkR(i))
    End Function

    ''' <summary>Kodiert das Ausgangssignal (Prozess-Ausgang plus optional
    ''' Track) in das Capture/Output-Formatbyte-Array der verlangten
    ''' bit-tiefe.</summary>
    Private Sub EncodeCapture(dest() As Byte, frames As Integer, channels As Integer,
                              bps As Integer, kind As SampleKind, withTrack As Boolean)
        ' Stereo 24-bit gives 6 bytes per frame.
        Dim frameBytes = channels * bps
        ' Clearing first leaves a full block of zeros when muted, and zero bytes mean silence in
        ' every kind. Channels beyond the second also stay silent.
        Array.Clear(dest, 0, frames * frameBytes)
        If _muteOutput Then Return
        For i = 0 To frames - 1
            Dim b = i * frameBytes
            WriteSample(dest, b, kind, OutSample(i, 0, channels, withTrack))
            ' Only the first two channels carry signal.
            If channels > 1 Then WriteSample(dest, b + bps, kind, OutSample(i, 1, channels, withTrack))
        Next
    End Sub

    ''' <summary>Kodiert in den float32-Ausgabebuffer (ASIO).</summary>
    Private Sub EncodeF32(dest() As Byte, frames As Integer, channels As Integer, withTrack As Boolean)
        Dim total = frames * channels
        Array.Clear(dest, 0, total * 4)
        If _muteOutput Then Return
        For i = 0 To frames - 1
            WriteInt32(dest, (i * channels) * 4, BitConverter.SingleToInt32Bits(OutSample(i, 0, channels, withTrack)))
            If channels > 1 Then WriteInt32(dest, (i * channels + 1) * 4, BitConverter.SingleToInt32Bits(OutSample(i, 1, channels, withTrack)))
        Next
    End Sub

    ''' <summary>Gibt einen Puffer an das Monitor-Gerät weiter, sofern aktiv.</summary>
    Private Sub FeedMonitor(bytes() As Byte, count As Integer)
        ' A local copy is read so the check and the call use the same provider even if cleanup
        ' clears the field.
        Dim mon = _monitorBuffered
        If mon IsNot Nothing Then
            mon.AddSamples(bytes, 0, count)
        End If
    End Sub

    ''' <summary>Spitzenpegel des Eingangs vor der Verarbeitung.</summary>
    Private Sub UpdateInputPeak(frames As Integer, channels As Integer, sampleRate As Integer)
        Dim peak As Single = 0
        For i = 0 To frames - 1
            Dim al = Math.Abs(_left(i))
            If al > peak Then peak = al
            If channels > 1 Then
                Dim ar = Math.Abs(_right(i))
                If ar > peak Then peak = ar
            End If
        Next
        ' The block length in seconds sets the smoother's decay step; 256 frames at 48000 Hz give
        ' about 0.0053 s.
        _inPeak.Update(peak, CSng(frames / Math.Max(1, sampleRate)))
    End Sub

    ''' <summary>Wenn wahr, werden die Ausgänge stumm geschaltet.</summary>
    Public Property MuteOutput As Boolean
        Get
            Return _muteOutput
        End Get
        Set(value As Boolean)
            _muteOutput = value
        End Set
    End Property

    ''' <summary>Simulierte Verarbeitung ohne Audio-Gerät: die Kette
    ''' verarbeitet Stille im Takt der Blocklänge.</summary>
    Private Sub StartSimulated()
        ' A fallback from WASAPI reaches this point with devices half opened. They are released
        ' here before simulation begins.
        CleanupDevices()
        If _config.SampleRate <= 0 Then _config.SampleRate = 48000
        If _config.BufferSize <= 0 Then _config.BufferSize = 256
        If _config.Channels <= 0 Then _config.Channels = 2

        Dim frames = _config.BufferSize
        Dim channels = _config.Channels
        EnsurePools(frames, channels)
        For Each fx In _chain
            fx.Prepare(_config.SampleRate, frames, channels)
        Next
        ' Each start and each Stop gets a new generation number, and older simulated loops end on
        ' their next pass. A restart therefore never runs two loops on the shared buffers.
        Dim generation = Threading.Interlocked.Increment(_simGeneration)

        Task.Run(
            Async Function()
                Dim sw As New Stopwatch()
                Do While _running AndAlso generation = _simGeneration
                    TryApplyPendingChain()
                    sw.Restart()

                    Array.Clear(_left, 0, frames)
                    If channels > 1 Then
                        Array.Clear(_right, 0, frames)
                    End If

                    Dim nowMs = _uiSw.Elapsed.TotalMilliseconds
                    ' _lastUiMs is updated only after the meters run, so input and output visuals
                    ' throttle together.
                    Dim doUiUpdate = (nowMs - _lastUiMs) >= UiIntervalMs
                    If doUiUpdate Then
                        DecimateInto(_left, frames, _inputVisBuf)
                        RaiseEvent InputWaveform(Me, New WaveformEventArgs(_inputVisBuf))
                    End If

                    ProcessChain(frames, channels)
                    sw.Stop()
                    _lastCpuMs = sw.Elapsed.TotalMilliseconds
                    UpdateMeters(frames, channels, _config.SampleRate, _lastCpuMs, doUiUpdate)
                    If doUiUpdate Then _lastUiMs = nowMs

                    ' Block-Laenge in Millisekunden.
                    Await Task.Delay(Math.Max(1, CInt(1000.0 * frames / Math.Max(1, _config.SampleRate))))
                Loop
            End Function)
    End Sub

    Private _fade As CrossfadePlan
    Private _fadeL() As Single = Array.Empty(Of Single)
    Private _fadeR() As Single = Array.Empty(Of Single)
    Private _simGeneration As Integer

    Public Event MeterUpdated As EventHandler(Of MeterEventArgs)
    Public Event InputWaveform As EventHandler(Of WaveformEventArgs)
    Public Event OutputWaveform As EventHandler(Of WaveformEventArgs)
    Public Event PreBuffer As EventHandler(Of AudioBufferEventArgs)
    Public Event PostBuffer As EventHandler(Of AudioBufferEventArgs)

    Public ReadOnly Property ActualSampleRate As Integer
        Get
            Return _config.SampleRate
        End Get
    End Property


    Public ReadOnly Property ActualBufferSize As Integer
        Get
            Return _config.BufferSize
        End Get
    End Property

    Public ReadOnly Property Chain As List(Of IAudioEffect)
        Get
            Return _chain
        End Get
    End Property

    ''' <summary>
    ''' Ersetzt die aktive Effekt-Kette sofort und ohne Übergang
    ''' (Deserialisierung, Presets, externe Aufrufer).</summary>
    Public Sub SetChain(effects As IEnumerable(Of IAudioEffect))
        Dim newChain As New List(Of IAudioEffect)(effects)
        For Each fx In newChain
            fx.Prepare(_config.SampleRate, _config.BufferSize, _config.Channels)
        Next
        ' SetChain drops any running fade and switches to the new chain with no transition.
        _fade = Nothing
        _chain = newChain
    End Sub

    ''' <summary>
    ''' Swap zur Laufzeit MIT Szenenübergang: alte und neue Kette wirken
    ''' über eine Kreuzblende parallel.
    ''' </summary>
    ''' <param name="effects">Die neue Effekt-Reihenfolge.</param>
    Public Sub SetChainAtomic(effects As IEnumerable(Of IAudioEffect))
        ' Neue Effekte vorbereiten (kein Locking im Audio-Thread-Pfad).
        Dim newChain As New List(Of IAudioEffect)(effects)
        Dim oldChain = _chain
        For Each fx In newChain
            ' Effects already in the running chain are not prepared again while the audio thread
            ' is processing them. Only new instances are prepared.
            If oldChain Is Nothing OrElse Not oldChain.Contains(fx) Then
                fx.Prepare(_config.SampleRate, _config.BufferSize, _config.Channels)
            End If
        Next

        ' Neue Chain anmelden. Der Swap greift beim nächsten Audio-
        ' Callback.
        SyncLock _chainSwapLock
            _pendingChain = newChain
            _swapRequested = True
        End SyncLock
    End Sub


    Public Sub Start(Optional config As AudioEngineConfig = Nothing)
        If config IsNot Nothing Then _config = config
        If Not _running Then
            _running = True
            If _config.UseAsio Then
                StartAsio()
            ElseIf _config.UseNAudio Then
                StartNAudio()
            Else
                StartSimulated()
            End If
        End If
    End Sub

    Private Sub StartAsio()
        Try
            Dim driver = _config.AsioDriverName
            If String.IsNullOrWhiteSpace(driver) Then
                Dim names = AsioOut.GetDriverNames()
                ' With no ASIO driver installed, the engine falls back to WASAPI, as it does on
                ' any ASIO error below.
                If names Is Nothing OrElse names.Count() = 0 Then
                    StartNAudio()
                    Return
                End If
                driver = names(0)
            End If
            _asio = New AsioOut(driver)

            ' ASIO playback is IEEE float at the configured rate, which matches the layout
            ' EncodeF32 writes.
            Dim wf = WaveFormat.CreateIeeeFloatWaveFormat(_config.SampleRate, _config.Channels)
            _asioPlayback = New BufferedWaveProvider(wf) With {.DiscardOnBufferOverflow = True}

            _asio.InitRecordAndPlayback(_asioPlayback, _config.Channels, _config.SampleRate)
            AddHandler _asio.AudioAvailable, AddressOf OnAsioAudioAvailable
            _asioPreparedBuffer = 0
            For Each fx In _chain
                fx.Prepare(_config.SampleRate, _config.BufferSize, _config.Channels)
            Next
            _asio.Play()

            ' Monitor-Ausgang (optional).
            StartMonitor(New MMDeviceEnumerator(), wf, Nothing)
        Catch ex As Exception

            CleanupDevices()
            StartNAudio()
        End Try
    End Sub

    Private Sub StartNAudio()
        Try
            Dim enumerator = New MMDeviceEnumerator()
            Dim inputDevice As MMDevice = Nothing
            Dim outputDevice As MMDevice = Nothing

            If Not String.IsNullOrEmpty(_config.InputDeviceId) Then
                Try
                    inputDevice = enumerator.GetDevice(_config.InputDeviceId)
                Catch
                End Try
            End If
            ' Capture uses the Communications default and render uses the Multimedia default.
            If inputDevice Is Nothing Then inputDevice = enumerator.GetDefaultAudioEndpoint(DataFlow.Capture, Role.Communications)

            If Not String.IsNullOrEmpty(_config.OutputDeviceId) Then
                Try
                    outputDevice = enumerator.GetDevice(_config.OutputDeviceId)
                Catch
                End Try
            End If
            If outputDevice Is Nothing Then outputDevice = enumerator.GetDefaultAudioEndpoint(DataFlow.Render, Role.Multimedia)

            _capture = New WasapiCapture(inputDevice)
            AddHandler _capture.DataAvailable, AddressOf OnCaptureDataAvailable

            Dim wf = _capture.WaveFormat
            _buffered = New BufferedWaveProvider(wf) With {.DiscardOnBufferOverflow = True}

            ' Latency is clamped to 5..200 ms. The monitor below uses 10..200 ms.
            Dim wasapiLatencyMs = Math.Max(5, Math.Min(200, _config.WasapiLatencyMs))
            Dim mode = If(_config.WasapiExclusive, AudioClientShareMode.Exclusive, AudioClientShareMode.Shared)
            ' Exclusive mode can be refused for this device or format, which Init reports. In that
            ' case the output is opened in shared mode.
            Try
                _output = New WasapiOut(outputDevice, mode, False, wasapiLatencyMs)
                _output.Init(_buffered)
            Catch exOut As Exception
                _output?.Dispose()
                _output = New WasapiOut(outputDevice, AudioClientShareMode.Shared, False, wasapiLatencyMs)
                _output.Init(_buffered)
            End Try

            ' The config takes on the capture format. Effects, meters and the output, which is fed
            ' from a provider in that same format, all follow the capture device.
            _config.SampleRate = wf.SampleRate
            _config.Channels = wf.Channels
            ' The block size is 10 ms of audio, at least 64 frames; 48000 Hz gives 480. It is used
            ' only for Prepare, since each capture block's size comes from BytesRecorded.
            _config.BufferSize = Math.Max(64, CInt(wf.SampleRate / 100))
            EnsurePools(_config.BufferSize, _config.Channels)
            For Each fx In _chain
                fx.Prepare(_config.SampleRate, _config.BufferSize, _config.Channels)
            Next
            _output.Play()

            ' Monitor-Ausgang (optional). Geöffnet vor dem Aufnahme-Start,
            ' nur wenn er sich von der Main-Ausgabe unterscheidet.
            StartMonitor(enumerator, wf, outputDevice.ID)

            _capture.StartRecording()
        Catch ex As Exception
            StartSimulated()
        End Try
    End Sub

    ''' <summary>Öffnet das optionale Monitor-Gerät="_config.MonitorDeviceId",
    ''' sobald es sich von der Main-Ausgabe unterscheidet.</summary>
    Private Sub StartMonitor(enumerator As MMDeviceEnumerator, wf As WaveFormat,
                             mainOutputId As String)
        Dim monId = _config.MonitorDeviceId
        ' The IDs are compared case-insensitively. Under ASIO the main ID is Nothing, so any
        ' non-empty monitor ID is opened.
        If String.IsNullOrEmpty(monId) OrElse String.Equals(monId, mainOutputId,
           StringComparison.OrdinalIgnoreCase) Then Return
        Try
            Dim monDev As MMDevice = enumerator.GetDevice(monId)
            _monitorBuffered = New BufferedWaveProvider(wf) With {.DiscardOnBufferOverflow = True,
                                                                  .BufferDuration = TimeSpan.FromMilliseconds(500)}
            Dim monLat = Math.Max(10, Math.Min(200, _config.WasapiLatencyMs))
            _monitorOut = New WasapiOut(monDev, AudioClientShareMode.Shared, False, monLat)
            _monitorOut.Init(_monitorBuffered)
            _monitorOut.Play()
        Catch
            Try
                _monitorOut?.Dispose()
            Catch : End Try
            _monitorOut = Nothing
            _monitorBuffered = Nothing
        End Try
    End Sub

    Private Sub EnsurePools(frames As Integer, channels As Integer)
        If frames <= 0 Then frames = 64
        If channels <= 0 Then channels = 2
        Dim total = frames * channels

        If _poolFrames <> frames OrElse _poolChannels <> channels Then
            _poolFrames = frames : _poolChannels = channels
        End If

        ' Pool arrays only grow and are never shrunk. They can be longer than the current block,
        ' so every loop must use frames and not Length.
        If _inInterleavedF32 Is Nothing OrElse _inInterleavedF32.Length < total Then
            ReDim _inInterleavedF32(total - 1)
        End If
        If _outInterleavedF32 Is Nothing OrElse _outInterleavedF32.Length < total Then
            ReDim _outInterleavedF32(total - 1)
        End If

        If _left Is Nothing OrElse _left.Length < frames Then ReDim _left(frames - 1)
        If channels > 1 Then
            If _right Is Nothing OrElse _right.Length < frames Then ReDim _right(frames - 1)
        Else
            ' In mono, _right is Nothing. Every read of it is guarded by channels > 1, and
            ' OutSample reads only _left.
            _right = Nothing
        End If

        If _outBytesF32 Is Nothing OrElse _outBytesF32.Length < total * 4 Then ReDim _outBytesF32(total * 4 - 1)
    End Sub

    ''' <summary>Wechselt die Chain, falls ein Swap angefordert wurde, und
    ''' plant den Übergang zwischen alter und neuer Kette.</summary>
    Private Sub TryApplyPendingChain()
        ' This unlocked check is a fast path, so the audio thread takes the lock only when a swap
        ' is pending. The flag is checked again under the lock.
        If Not _swapRequested Then Return

        Dim pendingChain As List(Of IAudioEffect) = Nothing
        Dim oldChain As List(Of IAudioEffect)
        SyncLock _chainSwapLock
            If Not _swapRequested OrElse _pendingChain Is Nothing Then Return
            pendingChain = _pendingChain
            _pendingChain = Nothing
            _swapRequested = False
        End SyncLock

        ' Only the audio-side callers reach this point, so _chain is replaced outside the lock.
        oldChain = _chain
        _chain = pendingChain
        ' Segmente ermitteln, die ueber die Kreuzblende parallel wirken.
        PlanCrossfade(oldChain, pendingChain)
    End Sub

    ''' <summary>Ermittelt Prefix (unveraenderte Kopf-Kette), OldMid (nur in der
    ''' alten Chain), NewMid (nur in der neuen Chain) und Suffix (unveraenderte
    ''' End-Kette). Ohne Aenderung oder bei einer reinen Umsortierung (ein
    ''' Effekt steht in OldMid und NewMid) wird kein Uebergang geplant.</summary>
    Private Sub PlanCrossfade(oldChain As List(Of IAudioEffect),
                              newChain As List(Of IAudioEffect))
        _fade = Nothing
        ' When the old chain is empty there is nothing to fade from, so the new chain is heard at
        ' once.
        If oldChain Is Nothing OrElse newChain Is Nothing OrElse oldChain.Count = 0 Then Return

        ' Gemeinsames Kopf- und Ende-Kette-Segment bestimmen.
        Dim head = 0
        ' Comparison is by instance (Is). A new instance of the same effect type counts as a
        ' change.
        While head < oldChain.Count AndAlso head < newChain.Count AndAlso oldChain(head) Is newChain(head)
            head += 1
        End While
        Dim tail = 0
        ' The tail is limited to what is left after the head, so the two segments never overlap.
        ' Old [A,B,C] with new [A,C] gives head 1, tail 1, OldMid [B] and an empty NewMid, so B
        ' fades out.
        While tail < oldChain.Count - head AndAlso tail < newChain.Count - head AndAlso
              oldChain(oldChain.Count - 1 - tail) Is newChain(newChain.Count - 1 - tail)
            tail += 1
        End While

        ' Segmente ausserhalb des gemeinsamen Kopf- und Ende-Kette-Segments.
        Dim prefix = newChain.GetRange(0, head)
        Dim oldMid = oldChain.GetRange(head, oldChain.Count - head - tail)
        Dim newMid = newChain.GetRange(head, newChain.Count - head - tail)

        ' Keine Aenderung: kein Uebergang.
        If oldMid.Count = 0 AndAlso newMid.Count = 0 Then Return

        ' Umsortierung: kein Uebergang.
        For Each fx In oldMid
            ' An effect found in both middle segments would otherwise run twice per block, once on
            ' the main signal and once on the copy. Such a swap takes effect at once, without a
            ' fade.
            If newMid.Contains(fx) Then Return
        Next

        ' Gemeinsame End-Kette.
        Dim suffix = newChain.GetRange(newChain.Count - tail, tail)

        ' Sound hat sich geaendert: Uebergang planen.
        _fade = New CrossfadePlan() With {
            .Prefix = prefix,
            .OldMid = oldMid,
            .NewMid = newMid,
            .Suffix = suffix,
            .Total = Math.Max(1, CInt(CrossfadeMs * Math.Max(1, _config.SampleRate) / 1000.0))
        }
    End Sub

    Private Sub ProcessCrossfade(fade As CrossfadePlan, frames As Integer, channels As Integer)
        ' Die gemeinsame Kopf-Kette wirkt normal.
        Dim rightBuf = If(channels > 1, _right, Nothing)
        For Each fx In fade.Prefix
            fx.Process(_left, rightBuf, frames)
        Next

        ' Kopie des Signals fuer die alte Mittel-Kette.
        If _fadeL.Length < frames Then ReDim _fadeL(frames - 1)
        If _fadeR.Length < frames Then ReDim _fadeR(frames - 1)
        Array.Copy(_left, _fadeL, frames)
        If rightBuf IsNot Nothing Then Array.Copy(_right, _fadeR, frames)
        Dim fadeRightBuf = If(rightBuf IsNot Nothing, _fadeR, Nothing)

        ' Neue Mittel-Kette auf das Hauptsignal, alte auf die Kopie.
        For Each fx In fade.NewMid
            fx.Process(_left, rightBuf, frames)
        Next
        For Each fx In fade.OldMid
            fx.Process(_fadeL, fadeRightBuf, frames)
        Next

        ' Kreuzblende: sin² fuer die neue, 1 - sin² fuer die alte Kette.
        For i = 0 To frames - 1
            ' Progress runs over the whole fade, not per block. At 48000 Hz, Total is 2400 frames,
            ' so with 256-frame blocks the fade ends in the tenth block, and its last frames are
            ' clamped to p = 1.
            Dim p = Math.Min(1.0, (fade.Done + i) / CDbl(fade.Total))
            Dim s = Math.Sin(p * Math.PI * 0.5)
            ' a is sin² and b is 1 - a, so the two gains always sum to 1. An old and new chain
            ' that produce the same signal pass through at unchanged level.
            Dim a = CSng(s * s)
            Dim b = 1.0F - a
            _left(i) = _left(i) * a + _fadeL(i) * b
            If rightBuf IsNot Nothing Then _right(i) = _right(i) * a + _fadeR(i) * b
        Next

        ' Uebergang beendet, wenn mindestens Total Samples verarbeitet wurden.
        fade.Done += frames
        ' _fade is cleared here, but the suffix still runs below through the local fade reference.
        ' The block that ends the fade is therefore complete.
        If fade.Done >= fade.Total Then _fade = Nothing

        For Each fx In fade.Suffix
            fx.Process(_left, rightBuf, frames)
        Next
    End Sub

    ''' <summary>Berechnet RMS und Spitzenpegel des gerade verarbeiteten
    ''' Audio-Blocks und feuert — falls <paramref name="notify"/> wahr — die
    ''' gedrosselten Mess- und Visual-Events.</summary>
    Private Sub UpdateMeters(frames As Integer, channels As Integer, sampleRate As Integer,
                             cpuMs As Double, notify As Boolean)
        Dim sumSqL As Double = 0, sumSqR As Double = 0
        Dim rawPeakL As Single = 0, rawPeakR As Single = 0
        For i = 0 To frames - 1
            Dim l = _left(i)
            sumSqL += CDbl(l) * l
            Dim al = Math.Abs(l)
            If al > rawPeakL Then rawPeakL = al
            If channels > 1 Then
                Dim r = _right(i)
                sumSqR += CDbl(r) * r
                Dim ar = Math.Abs(r)
                If ar > rawPeakR Then rawPeakR = ar
            End If
        Next
        Dim dur = CSng(frames / Math.Max(1, sampleRate))
        Dim peakL = _lPeak.Update(rawPeakL, dur)
        ' With mono input, the right meter mirrors the left.
        Dim peakR = _rPeak.Update(If(channels > 1, rawPeakR, rawPeakL), dur)

        ' Peaks are updated on every block so that the smoothing timing holds even while events
        ' are throttled. RMS is computed only when an event goes out.
        If Not notify Then Return

        Dim rmsL = CSng(Math.Sqrt(sumSqL / Math.Max(1, frames)))
        Dim rmsR = If(channels > 1, CSng(Math.Sqrt(sumSqR / Math.Max(1, frames))), rmsL)
        RaiseEvent MeterUpdated(Me, New MeterEventArgs(rmsL, rmsR, cpuMs,
                                peakL, peakR) With {.InputPeak = _inPeak.Value})
        DecimateInto(_left, frames, _outputVisBuf)
        RaiseEvent OutputWaveform(Me, New WaveformEventArgs(_outputVisBuf))
    End Sub

    ''' <summary>
    ''' The chain overwrites _left in place, so the input peak has to be taken first.
    ''' </summary>
    Private Sub ProcessChain(frames As Integer, channels As Integer)
        ' Input-Peak vor der Verarbeitung fuer die Input-Anzeige.
        UpdateInputPeak(frames, channels, _config.SampleRate)

        ' --- Szenen-Uebergang nach Ketten-Swap SetChainAtomic ---
        Dim fade = _fade
        ' The fade is read into a local once, because Stop and SetChain clear _fade from another
        ' thread.
        If fade IsNot Nothing Then
            ' _chain already holds the new chain during a fade. Prefix, NewMid and Suffix together
            ' make up that chain, so it must not also run below.
            ProcessCrossfade(fade, frames, channels)
            Return
        End If

        Dim chain = _chain

        Dim rightBuf = If(channels > 1, _right, Nothing)
        For Each fx In chain
            fx.Process(_left, rightBuf, frames)
        Next
    End Sub

    ''' <summary>ASIO: Empfangenen Capture-Buffer verarbeiten und auf die
    ''' Ausgabegeräte geben einschließlich Track-Wiedergabe/Monitor-Routing.</summary>
    Private Sub OnAsioAudioAvailable(sender As Object, e As AsioAudioAvailableEventArgs)
        If Not _running Then Return
        TryApplyPendingChain()

        Dim frames = e.SamplesPerBuffer
        Dim channels = _config.Channels
        If channels <= 0 Then channels = 2
        EnsurePools(frames, channels)

        ' After StartAsio this field is 0, so the first callback always prepares the effects again
        ' for the driver's real block size. It does so again whenever that size changes.
        If _asioPreparedBuffer <> e.SamplesPerBuffer Then
            _asioPreparedBuffer = e.SamplesPerBuffer
            _config.BufferSize = e.SamplesPerBuffer
            For Each fx In _chain
                fx.Prepare(_config.SampleRate, _config.BufferSize, _config.Channels)
            Next
        End If

        ' The interleaved input is read with a stride of channels, and only the first two channels
        ' are used.
        e.GetAsInterleavedSamples(_inInterleavedF32)
        Dim idx = 0
        For i = 0 To frames - 1
            _left(i) = _inInterleavedF32(idx)
            If channels > 1 Then
                _right(i) = _inInterleavedF32(idx + 1)
            End If
            idx += channels
        Next

        Dim nowMs = _uiSw.Elapsed.TotalMilliseconds
        Dim doUiUpdate = (nowMs - _lastUiMs) >= UiIntervalMs
        If doUiUpdate Then
            DecimateInto(_left, frames, _inputVisBuf)
            RaiseEvent InputWaveform(Me, New WaveformEventArgs(_inputVisBuf))
        End If

        ' Handlers run on the audio thread and receive the pooled arrays themselves. Those arrays
        ' can be longer than frames and are overwritten on the next block.
        RaiseEvent PreBuffer(Me, New AudioBufferEventArgs(_left, If(channels > 1, _right, Nothing), frames, _config.SampleRate, channels) With {.TrackPosition = PeekTrackPosition()})

        Dim sw As New Stopwatch()
        sw.Start()
        ProcessChain(frames, channels)
        sw.Stop()

        ' CPU-Zeit des Blocks messen und Meter bei jedem Block
        ' aktualisieren; die Events werden gedrosselt.
        _lastCpuMs = sw.Elapsed.TotalMilliseconds
        UpdateMeters(frames, channels, _config.SampleRate, _lastCpuMs, doUiUpdate)

        If doUiUpdate Then _lastUiMs = nowMs


        ' Track-Block lesen; die Position geht an PostBuffer.
        Dim trackPos = ReadTrack(frames)
        RaiseEvent PostBuffer(Me, New AudioBufferEventArgs(_left, If(channels > 1, _right, Nothing), frames, _config.SampleRate, channels) With {.TrackPosition = trackPos})


        ' Playback-Puffer formatieren.
        Dim bytesPlay = frames * channels * 4
        If _outBytesF32.Length < bytesPlay Then ReDim _outBytesF32(bytesPlay - 1)
        Dim withTrack As Boolean

        ' The track goes to main when SendTrackToMain is set or when no monitor exists. Otherwise
        ' main gets only the processed signal, and the monitor gets its own encode with the track.
        withTrack = (trackPos >= 0) AndAlso (SendTrackToMain OrElse _monitorBuffered Is Nothing)
        EncodeF32(_outBytesF32, frames, channels, withTrack)
        ' On overflow, excess bytes are discarded because DiscardOnBufferOverflow is set.
        _asioPlayback.AddSamples(_outBytesF32, 0, bytesPlay)

        If _monitorBuffered IsNot Nothing Then
            ' Monitor bekommt den Track, wenn er nicht auf Main liegt.
            If trackPos >= 0 AndAlso Not withTrack Then
                If _outF32Monitor.Length < bytesPlay Then ReDim _outF32Monitor(bytesPlay - 1)
                EncodeF32(_outF32Monitor, frames, channels, True)
                FeedMonitor(_outF32Monitor, bytesPlay)
            Else
                FeedMonitor(_outBytesF32, bytesPlay)
            End If
        End If
    End Sub


    Private Sub OnCaptureDataAvailable(sender As Object, e As WaveInEventArgs)
        If Not _running OrElse _capture Is Nothing OrElse _buffered Is Nothing Then Return
        TryApplyPendingChain()

        Dim wf = _capture.WaveFormat
        Dim channels = wf.Channels
        Dim bytesPerSample = wf.BitsPerSample \ 8
        ' This guards the division below against zero.
        If bytesPerSample = 0 OrElse channels = 0 Then Return
        ' Trailing bytes that do not fill a whole frame are ignored.
        Dim frames = e.BytesRecorded \ (channels * bytesPerSample)
        If frames <= 0 Then Return

        EnsurePools(frames, channels)

        Dim kind = GetSampleKind(wf)
        If kind = SampleKind.Unsupported Then

            ' For an unsupported format the raw bytes go straight to the output. No effects,
            ' meters or track apply to them.
            _buffered.AddSamples(e.Buffer, 0, e.BytesRecorded)
            Return
        End If
        Dim stride = channels * bytesPerSample

        For i = 0 To frames - 1
            Dim pos = i * stride
            _left(i) = ReadSample(e.Buffer, pos, kind)
            If channels > 1 Then _right(i) = ReadSample(e.Buffer, pos + bytesPerSample, kind)
        Next

        Dim nowMs = _uiSw.Elapsed.TotalMilliseconds
        Dim doUiUpdate = (nowMs - _lastUiMs) >= UiIntervalMs
        If doUiUpdate Then
            DecimateInto(_left, frames, _inputVisBuf)
            RaiseEvent InputWaveform(Me, New WaveformEventArgs(_inputVisBuf))
        End If

        RaiseEvent PreBuffer(Me, New AudioBufferEventArgs(_left, If(channels > 1, _right, Nothing), frames, wf.SampleRate, channels) With {.TrackPosition = PeekTrackPosition()})

        Dim sw As New Stopwatch()
        sw.Start()
        ProcessChain(frames, channels)
        sw.Stop()

        ' CPU-Zeit des Blocks messen und Meter bei jedem Block
        ' aktualisieren; die Events werden gedrosselt.
        _lastCpuMs = sw.Elapsed.TotalMilliseconds
        UpdateMeters(frames, channels, wf.SampleRate, _lastCpuMs, doUiUpdate)

        If doUiUpdate Then _lastUiMs = nowMs

        ' Track-Block lesen; die Position geht an PostBuffer.
        Dim trackPos = ReadTrack(frames)
        RaiseEvent PostBuffer(Me, New AudioBufferEventArgs(_left, If(channels > 1, _right, Nothing), frames, wf.SampleRate, channels) With {.TrackPosition = trackPos})


        ' The output is encoded in the capture format, because _buffered was created with it.
        Dim outLen = frames * channels * bytesPerSample
        If _outBytesCapture.Length < outLen Then ReDim _outBytesCapture(outLen - 1)

        Dim withTrack = (trackPos >= 0) AndAlso (SendTrackToMain OrElse _monitorBuffered Is Nothing)
        EncodeCapture(_outBytesCapture, frames, channels, bytesPerSample, kind, withTrack)
        _buffered.AddSamples(_outBytesCapture, 0, outLen)
        If _monitorBuffered IsNot Nothing Then
            If trackPos >= 0 AndAlso Not withTrack Then
                If _outBytesMonitor.Length < outLen Then ReDim _outBytesMonitor(outLen - 1)
                EncodeCapture(_outBytesMonitor, frames, channels, bytesPerSample, kind, True)
                FeedMonitor(_outBytesMonitor, outLen)
            Else
                FeedMonitor(_outBytesCapture, outLen)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Ermittelt aus dem tatsächlichen Capture-WaveFormat, in welchem
    ''' Sample-Format der WASAPI-Puffer vorliegt. WasapiCapture meldet —
    ''' je nach Gerät/Treiber — kein echtes IEEE-Float, sondern oft
    ''' WaveFormatExtensible mit SubFormat IEEE_FLOAT, PCM16 oder PCM24.
    ''' Ohne diese Prüfung würden ganze Puffer mit falscher Bit-Interpretation
    ''' gelesen.
    ''' </summary>
    Private Shared Function GetSampleKind(wf As WaveFormat) As SampleKind
        ' Erweiterte Formate (WaveFormatExtensible) verweisen über wFormatTag
        ' auf die echte Kodierung im SubFormat-GUID.
        Dim encoding = wf.Encoding
        If encoding = WaveFormatEncoding.Extensible Then
            Dim ext = TryCast(wf, WaveFormatExtensible)
            If ext Is Nothing Then Return SampleKind.Unsupported
            Try
                encoding = ext.ToStandardWaveFormat().Encoding
            Catch
                Return SampleKind.Unsupported
            End Try
        End If

        If encoding = WaveFormatEncoding.IeeeFloat AndAlso wf.BitsPerSample = 32 Then
            Return SampleKind.Float32
        ElseIf encoding = WaveFormatEncoding.Pcm Then
            Select Case wf.BitsPerSample
                Case 16 : Return SampleKind.Pcm16
                Case 24 : Return SampleKind.Pcm24
                Case 32 : Return SampleKind.Pcm32
            End Select
        End If

        Return SampleKind.Unsupported
    End Function

    ''' <summary>
    ''' Liest einen einzelnen Sample aus dem Capture-Buffer-Array relativ
    ''' zu OFF bei der angegebenen Kodierung als float32 [-1.0, 1.0].
    ''' </summary>
    Private Shared Function ReadSample(buf As Byte(), off As Integer, kind As SampleKind) As Single
        Select Case kind
            Case SampleKind.Float32
                Return BitConverter.ToSingle(buf, off)
            Case SampleKind.Pcm16
                ' -32768 maps to exactly -1.0 and 32767 to about 0.99997.
                Return BitConverter.ToInt16(buf, off) / 32768.0F
            Case SampleKind.Pcm24
                ' 24-bit PCM (little-endian) in die oberen 24 Bit eines
                ' Int32 schieben.
                Dim v = (CInt(buf(off)) << 8) Or (CInt(buf(off + 1)) << 16) Or (CInt(buf(off + 2)) << 24)
                Return CSng(v / 2147483648.0)
            Case SampleKind.Pcm32
                Return CSng(BitConverter.ToInt32(buf, off) / 2147483648.0)
            Case Else
                Return 0
        End Select
    End Function

    ''' <summary>
    ''' Schreibt einen float32-Sample als einen der vier PCM/Float-
    ''' Kodierungen in den Output-Puffer-Array an Position OFF (byteweise
    ''' aufgeteilt; little-endian wie für Windows-Audio üblich).
    ''' </summary>
    Private Shared Sub WriteSample(buf As Byte(), off As Integer, kind As SampleKind, value As Single)
        ' Only the integer kinds use the clamped d. It keeps CInt within range, since 1.5 *
        ' 2147483647 would overflow it. Float32 writes the value unclamped.
        Dim d = Math.Max(-1.0, Math.Min(1.0, value))
        Select Case kind
            Case SampleKind.Float32
                WriteInt32(buf, off, BitConverter.SingleToInt32Bits(value))
            Case SampleKind.Pcm16
                Dim i = CInt(d * 32767)
                ' The shift is arithmetic, and the mask keeps each byte in 0..255 for negative
                ' values too. The bytes are written low byte first.
                buf(off) = i And &HFF : buf(off + 1) = (i >> 8) And &HFF
            Case SampleKind.Pcm24
                Dim i = CInt(d * 8388607)
                buf(off) = i And &HFF : buf(off + 1) = (i >> 8) And &HFF : buf(off + 2) = (i >> 16) And &HFF
            Case SampleKind.Pcm32
                WriteInt32(buf, off, CInt(d * 2147483647))
        End Select
    End Sub

    Private Shared Sub WriteInt32(buf As Byte(), off As Integer, v As Integer)
        ' Little-endian byte order, low byte first: &H12345678 is written as 78 56 34 12.
        buf(off) = v And &HFF : buf(off + 1) = (v >> 8) And &HFF : buf(off + 2) = (v >> 16) And &HFF : buf(off + 3) = (v >> 24) And &HFF
    End Sub

    ''' <summary>
    ''' Waveform-Downsampling für die Anzeige: verkleinert den Puffer per
    ''' linearer Interpolation auf die Länge des Ziel-Arrays.
    ''' </summary>
    Private Sub DecimateInto(source() As Single, count As Integer, dest() As Single)
        Dim c = dest.Length
        If c <= 0 Then Return

        If source IsNot Nothing Then
            count = Math.Min(count, source.Length)
        Else
            count = 0
        End If
        If count <= 0 Then
            Array.Clear(dest, 0, c)
            Return
        End If
        ' A single sample would give no pair to interpolate between, so it fills the whole
        ' destination.
        If count = 1 Then
            For j = 0 To c - 1 : dest(j) = source(0) : Next
            Return
        End If

        ' Lineare Interpolation mit Schrittweite (count-1)/(c-1).
        Dim step_ = CDbl(count - 1) / (c - 1)
        For j = 0 To c - 1
            Dim fi = j * step_
            Dim i0 = CInt(Math.Floor(fi))
            Dim i1 = Math.Min(i0 + 1, count - 1)
            Dim frac = fi - i0
            dest(j) = CSng(source(i0) * (1.0 - frac) + source(i1) * frac)
        Next
    End Sub

    ''' <summary>Stoppt die Engine und gibt alle Geräte frei.</summary>
    Public Sub [Stop]()
        ' _running is cleared first so that callbacks arriving during cleanup, and the simulated
        ' loop, return early.
        _running = False
        Threading.Interlocked.Increment(_simGeneration)
        CleanupDevices()
        _fade = Nothing
        _lPeak.Reset()
        _rPeak.Reset()
        _inPeak.Reset()
    End Sub

    Private Sub CleanupDevices()
        If _monitorOut IsNot Nothing Then
            Try
                _monitorOut.Stop()
            Catch : End Try
            Try
                _monitorOut.Dispose()
            Catch : End Try
            _monitorOut = Nothing
        End If
        _monitorBuffered = Nothing

        If _capture IsNot Nothing Then
            Try
                _capture.StopRecording()
            Catch
            End Try
            RemoveHandler _capture.DataAvailable, AddressOf OnCaptureDataAvailable
            _capture.Dispose()
            _capture = Nothing
        End If

        If _output IsNot Nothing Then
            Try
                _output.Stop()
            Catch
            End Try
            _output.Dispose()
            _output = Nothing
        End If

        _buffered = Nothing

        If _asio IsNot Nothing Then
            Try
                _asio.Stop()
            Catch
            End Try
            RemoveHandler _asio.AudioAvailable, AddressOf OnAsioAudioAvailable
            _asio.Dispose()
            _asio = Nothing
            _asioPreparedBuffer = 0
            _asioPlayback = Nothing
        End If
    End Sub


    ''' <summary>Dauer der Kreuzblende beim Chain-Wechsel in Millisekunden.</summary>
    Private Const CrossfadeMs As Double = 50

    ''' <summary>Geplanter Übergang zwischen alter und neuer Kette.</summary>
    Private NotInheritable Class CrossfadePlan
        ' Gemeinsame Kopf-Kette.
        Public Prefix As List(Of IAudioEffect)
        ' Nur in der alten Chain.
        Public OldMid As List(Of IAudioEffect)
        ' Nur in der neuen Chain.
        Public NewMid As List(Of IAudioEffect)
        ' Gemeinsame End-Kette.
        Public Suffix As List(Of IAudioEffect)
        ' Laenge des Uebergangs in Frames.
        Public Total As Integer
        ' Bereits verarbeitete Frames.
        Public Done As Integer
    End Class

    Private Enum SampleKind As Integer
        Unsupported = 0
        Float32 = 1
        Pcm16 = 2
        Pcm24 = 3
        Pcm32 = 4
    End Enum

End Class
