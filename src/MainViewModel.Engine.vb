' Connects the view model to the audio engine. It builds the processing chain (Master, Denoiser,
' the user's effects in list order, MasterOut) and installs it on Start or whenever the running
' chain changes. Engine meter and waveform events are copied onto the WPF dispatcher so bound
' properties change on the UI thread. Pre and post recorders start lazily from the engine's buffer
' callbacks, and each take gets a path not yet used in this session. Device hotplug notifications
' reconcile the device lists and may restart the engine, while Shutdown tears down every resource
' in turn, each step guarded separately.
Imports System.ComponentModel
Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports System.Windows.Threading
Imports Microsoft.Win32
Imports NAudio.CoreAudioApi
Imports NAudio.Wave
Imports System.Runtime.CompilerServices
Imports System.Text.Json
Imports System.Text.Json.Serialization

Partial Public Class MainViewModel
    Implements INotifyPropertyChanged


    ''' <summary>
    ''' Wraps the effect in a view model and appends it to Effects. A name is applied only when
    ''' displayName is non-empty. The running engine is not updated here, so callers follow with
    ''' PushChainToEngine.
    ''' </summary>
    Private Function AddEffect(effect As IAudioEffect, Optional displayName As String = Nothing, Optional bypassed As Boolean = False) As EffectItemViewModel
        If Not String.IsNullOrEmpty(displayName) Then effect.Name = displayName
        effect.Bypassed = bypassed
        Dim vm As New EffectItemViewModel(effect)
        Effects.Add(vm)
        Return vm
    End Function

    ''' <summary>
    ''' When stopped, nothing is sent: Start builds a fresh chain from Effects anyway.
    ''' </summary>
    Private Sub PushChainToEngine()
        If IsRunning Then _engine.SetChainAtomic(BuildEngineChain())
    End Sub

    ' VST2 plugins expose a permanent callback to unmanaged code. A removed
    ' VST2 is therefore disposed only after the audio thread has had time to
    ' release the old chain.
    Private Sub ReleaseRemovedEffects(removed As IEnumerable(Of IAudioEffect))
        ' Effects still present in the list are excluded, so a VstEffect that was removed and then
        ' re-added is never disposed while still in use.
        Dim liveEffects As HashSet(Of IAudioEffect) = New HashSet(Of IAudioEffect)(Effects.Select(Function(vm) vm.Effect))
        ' Only VstEffect instances are disposed; other removed effect types are left alone.
        Dim vsts As List(Of VstEffect) = removed.OfType(Of VstEffect)().Where(Function(v) Not liveEffects.Contains(v)).ToList()
        If vsts.Count = 0 Then Return

        ' Each Dispose is guarded separately so one failing plugin does not prevent the rest from
        ' being released.
        Dim dispose As Action = Sub()
                                    For Each vst In vsts
                                        Try : vst.Dispose() : Catch : End Try
                                    Next
                                End Sub

        ' Not running means the timer is skipped and disposal happens immediately.
        If Not IsRunning Then
            dispose()  ' stream already stopped - nothing can call back into it
            Return
        End If

        ' Give the audio callback several cycles to drop its cached chain. This
        ' covers ASIO and WASAPI buffer depths.
        Dim timer As New DispatcherTimer With {.Interval = TimeSpan.FromMilliseconds(500)}
        ' The timer is one-shot: it stops itself on the first tick, so dispose runs exactly once,
        ' on the dispatcher thread.
        AddHandler timer.Tick, Sub(s, e)
                                   timer.Stop()
                                   dispose()
                               End Sub
        timer.Start()
    End Sub

    ''' <summary>
    ''' Reports whether NAudio and NWaves are available. Each check prefers an already-loaded
    ''' assembly and falls back to Assembly.Load, whose failure lands in the Catch and reports "not
    ''' loaded".
    ''' </summary>
    Private Sub CheckLibraries()
        Try
            ' NAudio must match the assembly name exactly (ignoring case), whereas NWaves matches
            ' any assembly whose name starts with "NWaves".
            Dim nAudioAssembly As Assembly = If(AppDomain.CurrentDomain.GetAssemblies().FirstOrDefault(Function(a) a.GetName().Name.Equals("NAudio", StringComparison.OrdinalIgnoreCase)),
                                               Assembly.Load("NAudio"))
            _naudioOk = nAudioAssembly IsNot Nothing
            _naudioVersion = If(nAudioAssembly IsNot Nothing, nAudioAssembly.GetName().Version.ToString(), "not loaded")
        Catch
            _naudioOk = False
            _naudioVersion = "not loaded"
        End Try

        Try
            Dim nWavesAssembly As Assembly = If(AppDomain.CurrentDomain.GetAssemblies().FirstOrDefault(Function(a) a.GetName().Name.StartsWith("NWaves", StringComparison.OrdinalIgnoreCase)),
                                               Assembly.Load("NWaves"))
            _nwavesOk = nWavesAssembly IsNot Nothing
            _nwavesVersion = If(nWavesAssembly IsNot Nothing, nWavesAssembly.GetName().Version.ToString(), "not loaded")
        Catch
            _nwavesOk = False
            _nwavesVersion = "not loaded"
        End Try

        ' The backing fields were written directly, so the four bound properties are announced
        ' explicitly here.
        OnPropertyChanged(NameOf(NAudioOk))
        OnPropertyChanged(NameOf(NAudioVersion))
        OnPropertyChanged(NameOf(NWavesOk))
        OnPropertyChanged(NameOf(NWavesVersion))
    End Sub

    Private _isRunning As Boolean
    Private _leftRms, _rightRms, _leftPeak, _rightPeak As Single
    Private _cpuMs As Double
    Private _inputWave, _outputWave As Single()
    ''' <summary>
    ''' Holds the last LatencySummary text that was announced, so the timer can skip unchanged
    ''' values.
    ''' </summary>
    Private _lastLatencySummary As String

    ''' <summary>
    ''' Periodic UI refresh while running: the waveforms are always re-announced, but LatencySummary
    ''' only when its text differs from the last one sent, which avoids rebinding an identical
    ''' string on every tick.
    ''' </summary>
    Private Sub OnWaveTimerTick(sender As Object, e As EventArgs)
        If _isRunning AndAlso Not _suspendUiRefresh Then
            OnPropertyChanged(NameOf(InputWave))
            OnPropertyChanged(NameOf(OutputWave))
            Dim summary As String = LatencySummary
            If summary <> _lastLatencySummary Then
                _lastLatencySummary = summary
                OnPropertyChanged(NameOf(LatencySummary))
            End If
        End If
    End Sub

    ''' <summary>
    ''' The update is queued at Background priority so meter traffic yields to input and rendering.
    ''' When no WPF Application exists, it runs directly on the calling thread instead.
    ''' </summary>
    Private Sub OnMeterUpdated(sender As Object, e As MeterEventArgs)
        If _suspendUiRefresh Then Return
        Dim update As Action = Sub()
                                   LeftRms = e.LeftRms
                                   RightRms = e.RightRms
                                   LeftPeak = e.LeftPeak
                                   RightPeak = e.RightPeak
                                   CpuMs = e.CpuMs
                                   UpdateLevelMeters(e.InputPeak)
                               End Sub
        If System.Windows.Application.Current IsNot Nothing Then
            System.Windows.Application.Current.Dispatcher.BeginInvoke(DispatcherPriority.Background, update)
            Return
        End If
        update()
    End Sub

    Private Sub OnInputWaveform(sender As Object, e As WaveformEventArgs)
        If _suspendUiRefresh Then Return
        ' A copy is taken before queuing because the update runs later; the UI then holds a
        ' snapshot independent of anything that happens afterwards to e.Samples.
        Dim arr As Single() = CType(e.Samples.Clone(), Single())
        Dim update As Action = Sub()
                                   _inputWave = arr
                                   OnPropertyChanged(NameOf(InputWave))
                               End Sub
        If System.Windows.Application.Current IsNot Nothing Then
            System.Windows.Application.Current.Dispatcher.BeginInvoke(DispatcherPriority.Background, update)
            Return
        End If
        update()
    End Sub

    Private Sub OnOutputWaveform(sender As Object, e As WaveformEventArgs)
        If _suspendUiRefresh Then Return
        ' Same snapshot-then-dispatch pattern as the input waveform.
        Dim arr As Single() = CType(e.Samples.Clone(), Single())
        Dim update As Action = Sub()
                                   _outputWave = arr
                                   OnPropertyChanged(NameOf(OutputWave))
                               End Sub
        If System.Windows.Application.Current IsNot Nothing Then
            System.Windows.Application.Current.Dispatcher.BeginInvoke(DispatcherPriority.Background, update)
            Return
        End If
        update()
    End Sub

    Public ReadOnly Property InputWave As Single()
        Get
            Return _inputWave
        End Get
    End Property
    Public ReadOnly Property OutputWave As Single()
        Get
            Return _outputWave
        End Get
    End Property
    Public Property SelectedInputDevice As DeviceInfo
        Get
            Return _selectedInputDevice
        End Get
        Set(value As DeviceInfo)
            ' A restart happens only on the WASAPI path, never while settings are loading, and
            ' never when the selection is cleared to Nothing. Device removal therefore handles its
            ' own restart in OnDeviceRemoved.
            If Not Equals(_selectedInputDevice, value) Then
                _selectedInputDevice = value
                OnPropertyChanged(NameOf(SelectedInputDevice))
                If IsRunning AndAlso Not UseAsio AndAlso Not _loadingSettings AndAlso value IsNot Nothing Then RestartEngine()
            End If
        End Set
    End Property

    Public Property SelectedOutputDevice As DeviceInfo
        Get
            Return _selectedOutputDevice
        End Get
        Set(value As DeviceInfo)
            If Not Equals(_selectedOutputDevice, value) Then
                _selectedOutputDevice = value
                OnPropertyChanged(NameOf(SelectedOutputDevice))
                ' The virtual-cable properties are derived from the output device, so they are
                ' re-announced with it.
                OnPropertyChanged(NameOf(OutputIsVirtualCable))
                OnPropertyChanged(NameOf(VirtualCableRecordName))
                If IsRunning AndAlso Not UseAsio AndAlso Not _loadingSettings AndAlso value IsNot Nothing Then RestartEngine()
            End If
        End Set
    End Property
    Public Property LeftRms As Single
        Get
            Return _leftRms
        End Get
        Private Set(value As Single)
            ' Meter setters raise PropertyChanged only on a real change, which limits UI churn at
            ' meter rates.
            If _leftRms <> value Then
                _leftRms = value
                OnPropertyChanged(NameOf(LeftRms))
            End If
        End Set
    End Property

    Public Property RightRms As Single
        Get
            Return _rightRms
        End Get
        Private Set(value As Single)
            If _rightRms <> value Then
                _rightRms = value
                OnPropertyChanged(NameOf(RightRms))
            End If
        End Set
    End Property

    Public Property CpuMs As Double
        Get
            Return _cpuMs
        End Get
        Private Set(value As Double)
            If _cpuMs <> value Then
                _cpuMs = value
                OnPropertyChanged(NameOf(CpuMs))
            End If
        End Set
    End Property

    Public Property LeftPeak As Single
        Get
            Return _leftPeak
        End Get
        Private Set(value As Single)
            If _leftPeak <> value Then
                _leftPeak = value
                OnPropertyChanged(NameOf(LeftPeak))
            End If
        End Set
    End Property

    Public Property RightPeak As Single
        Get
            Return _rightPeak
        End Get
        Private Set(value As Single)
            If _rightPeak <> value Then
                _rightPeak = value
                OnPropertyChanged(NameOf(RightPeak))
            End If
        End Set
    End Property

    Public Property IsRunning As Boolean
        Get
            Return _isRunning
        End Get
        Set(value As Boolean)
            ' CanStart, CanStop and LatencySummary are derived from this flag, so all of them are
            ' announced together.
            If _isRunning <> value Then
                _isRunning = value
                OnPropertyChanged(NameOf(IsRunning))
                OnPropertyChanged(NameOf(CanStart))
                OnPropertyChanged(NameOf(CanStop))
                OnPropertyChanged(NameOf(LatencySummary))
            End If
        End Set
    End Property

    Public ReadOnly Property CanStart As Boolean
        Get
            Return Not IsRunning
        End Get
    End Property

    Public ReadOnly Property CanStop As Boolean
        Get
            Return IsRunning
        End Get
    End Property

    ''' <summary>
    ''' Chain order is fixed: Master, Denoiser, then the user effects in list order, then MasterOut.
    ''' With two user effects A and B the list is [Master, Denoiser, A, B, MasterOut], five entries.
    ''' </summary>
    Private Function BuildEngineChain() As List(Of IAudioEffect)
        Dim list As New List(Of IAudioEffect)()
        list.Add(Master)
        list.Add(Denoiser)
        list.AddRange(Effects.Select(Function(vm) vm.Effect))
        list.Add(MasterOut)
        Return list
    End Function


    Public Sub Start()

        Dim chain = BuildEngineChain()
        _engine.SetChain(chain)   ' initial install before the stream is live

        ' Ids stay Nothing when no device is selected, and that Nothing is what the config
        ' receives.
        Dim inId As String = Nothing
        Dim outId As String = Nothing

        If SelectedInputDevice IsNot Nothing Then inId = SelectedInputDevice.Id
        If SelectedOutputDevice IsNot Nothing Then outId = SelectedOutputDevice.Id

        ' UseNAudio is always the inverse of UseAsio, and an ASIO driver name is passed only in
        ' ASIO mode.
        Dim cfg As New AudioEngineConfig() With {
            .InputDeviceId = inId,
            .OutputDeviceId = outId,
            .UseAsio = UseAsio,
            .UseNAudio = Not UseAsio,
            .AsioDriverName = If(UseAsio, SelectedAsioDriver, Nothing),
            .SampleRate = SampleRate,
            .BufferSize = BufferSize,
            .Channels = Channels,
            .WasapiLatencyMs = WasapiLatencyMs,
            .WasapiExclusive = WasapiExclusive,
            .MonitorDeviceId = SelectedMonitorDevice?.Id
        }
        _engine.Start(cfg)
        ' IsRunning is set only after _engine.Start returns, so an exception there leaves the view
        ' model in the stopped state.
        IsRunning = True
        ' Re-assert the processing graph after the stream has fully started its
        ' callback, so the recorder/player taps observe the current chain.
        _engine.SetChainAtomic(chain)
        OnPropertyChanged(NameOf(LatencySummary))

        ' Records the rate the engine was started with, which the recording guard properties
        ' announced below draw on.
        _armedSampleRate = cfg.SampleRate
        _formatChangePending = False
        OnPropertyChanged(NameOf(FormatChangePending))
        OnPropertyChanged(NameOf(RecordingGuardVisible))
        OnPropertyChanged(NameOf(RecordingGuardMessage))

        ' Apply the user's choice now that the monitor device is live.
        ApplyMutePreference()

        ' Bring the take players and recorders in line with the new rate.
        SyncTrackRate()
    End Sub


    ''' <summary>
    ''' Order matters here: the take is finished and the transport stopped while the engine still
    ''' runs, and only then are the tap recorders and players shut down.
    ''' </summary>
    Public Sub [Stop]()
        ' A take in progress is finished before the engine goes down.
        If IsTakeRecording Then FinishTake()
        ' Stop the transport explicitly so IsPlaying=False reaches the player.
        If _track IsNot Nothing Then _track.IsPlaying = False
        _engine.Stop()
        IsRunning = False
        ' Close the tap recorders and stop both take players.
        _preRec.Stop()
        _postRec.Stop()
        _prePlayer.StopPlayback()
        _postPlayer.StopPlayback()
    End Sub

    ' --- per-take filename: never overwrite a take of this session ---
    ' Each recording starts at the user's chosen file but, if that path was
    ' already used in this session, receives a numeric suffix.
    Private Function NextTakePath(requested As String) As String
        ' Both tap callbacks can request a path, so the session set is checked and updated under
        ' one lock.
        SyncLock _takeLock
            Dim basePath As String
            ' Normalising to a full path makes relative and absolute spellings of the same file
            ' collide. If normalising throws, the raw string is used.
            Try : basePath = Path.GetFullPath(requested) : Catch : basePath = requested : End Try
            Dim candidate As String = basePath
            Dim n As Integer = 2
            ' The suffix is always built from the base name. If "take.wav" and "take_2.wav" were
            ' both used, the third request yields "take_3.wav".
            Do While _sessionTakes.Contains(candidate)
                candidate = Path.Combine(Path.GetDirectoryName(basePath), $"{Path.GetFileNameWithoutExtension(basePath)}_{n}{Path.GetExtension(basePath)}")
                n += 1
            Loop
            ' The path is reserved before any file is written, so pre and post takes that request
            ' the same file receive different names.
            _sessionTakes.Add(candidate)
            Return candidate
        End SyncLock
    End Function

    ''' <summary>
    ''' The recorder opens on the first buffer that arrives while armed, then every later buffer is
    ''' appended to it.
    ''' </summary>
    Private Sub OnPreBuffer(sender As Object, e As AudioBufferEventArgs)
        Dim rec = _preRec
        If rec Is Nothing Then Return
        If Not rec.IsRecording Then
            ' Armed only while RecordPre is on AND a path is set. Starting here
            ' means the take can never begin mid-file and ring-buffer state from a
            ' previous take cannot leak in.
            Dim requested As String = PreRecordPath
            ' After a recording error, _preFailed keeps this tap disarmed rather than retrying on
            ' every buffer.
            If Not RecordPre OrElse _preFailed OrElse String.IsNullOrWhiteSpace(requested) Then Return
            Dim actual = NextTakePath(requested)
            ' The pre tap is recorded as mono, so only e.Left is written, passed for both sides.
            rec.Start(actual, e.SampleRate, 1, False)
            ' If the recorder could not start, skip this buffer.
            If Not rec.IsRecording Then Return
            _preActivePath = actual
            ' The rate of the buffer that opened the take is what gets recorded as armed.
            _armedSampleRate = e.SampleRate
        End If
        rec.Write(e.Left, e.Left, e.Frames)
    End Sub
    Private Sub OnPostBuffer(sender As Object, e As AudioBufferEventArgs)
        Dim rec = _postRec
        If rec Is Nothing Then Return
        If Not rec.IsRecording Then
            ' Armed only while RecordPost is on AND a path is set. Starting here
            ' means the take can never begin mid-file and ring-buffer state from a
            ' previous take cannot leak in.
            Dim requested As String = PostRecordPath
            If Not RecordPost OrElse _postFailed OrElse String.IsNullOrWhiteSpace(requested) Then Return
            Dim actual = NextTakePath(requested)
            ' The post tap uses the buffer's channel count, and a mono buffer writes Left into
            ' both sides.
            rec.Start(actual, e.SampleRate, e.Channels, False)
            If Not rec.IsRecording Then Return
            _postActivePath = actual
            _armedSampleRate = e.SampleRate
        End If
        rec.Write(e.Left, If(e.Channels > 1, e.Right, e.Left), e.Frames)
    End Sub
    ''' <summary>
    ''' The lists are reconciled in place rather than rebuilt, so existing DeviceInfo instances, and
    ''' the selections bound to them, survive a refresh.
    ''' </summary>
    Public Sub RefreshDevices()
        Try
            ' remove devices no longer present
            Dim inColl = _mmEnum.EnumerateAudioEndPoints(DataFlow.Capture, DeviceState.Active)
            Dim inActive = New HashSet(Of String)(inColl.Select(Function(d) d.ID))
            ' Iterating backwards keeps RemoveAt from shifting indices that have not been visited
            ' yet.
            For i As Integer = InputDevices.Count - 1 To 0 Step -1
                If Not inActive.Contains(InputDevices(i).Id) Then InputDevices.RemoveAt(i)
            Next

            ' add newly-appeared ones
            For Each mm In inColl
                If Not InputDevices.Any(Function(d) d.Id = mm.ID) Then
                    InputDevices.Add(New DeviceInfo() With {.Id = mm.ID, .Name = mm.FriendlyName})
                End If
            Next

            Dim outColl = _mmEnum.EnumerateAudioEndPoints(DataFlow.Render, DeviceState.Active)
            Dim outActive = New HashSet(Of String)(outColl.Select(Function(d) d.ID))
            For i As Integer = OutputDevices.Count - 1 To 0 Step -1
                If Not outActive.Contains(OutputDevices(i).Id) Then OutputDevices.RemoveAt(i)
            Next

            For Each mm In outColl
                If Not OutputDevices.Any(Function(d) d.Id = mm.ID) Then
                    OutputDevices.Add(New DeviceInfo() With {.Id = mm.ID, .Name = mm.FriendlyName})
                End If
            Next
        Catch
            ' ignore enumeration errors
        End Try

        ' Change notifications and monitor sync run even if enumeration failed partway.
        OnPropertyChanged(NameOf(InputDevices))
        OnPropertyChanged(NameOf(OutputDevices))
        SyncMonitorDevices()
    End Sub

    ''' <summary>
    ''' The input follows the Communications default and the output follows the Multimedia default.
    ''' An output on a virtual cable is never replaced. Setting a selection may restart a running
    ''' engine through its setter.
    ''' </summary>
    Private Sub OnDefaultDeviceChanged(flow As DataFlow, deviceRole As Role, id As String)
        RefreshDevices()
        If flow = DataFlow.Capture AndAlso deviceRole = Role.Communications Then
            Dim d = InputDevices.FirstOrDefault(Function(x) x.Id = id)
            If d IsNot Nothing AndAlso d IsNot SelectedInputDevice Then SelectedInputDevice = d
        ElseIf flow = DataFlow.Render AndAlso deviceRole = Role.Multimedia Then
            Dim d = OutputDevices.FirstOrDefault(Function(x) x.Id = id)
            If d IsNot Nothing AndAlso d IsNot SelectedOutputDevice AndAlso Not IsVirtualCable(SelectedOutputDevice) Then SelectedOutputDevice = d
        End If
    End Sub

    Private Sub OnDeviceAdded(id As String)
        RefreshDevices()
    End Sub
    Private Sub OnDeviceRemoved(id As String)
        ' Compared before the refresh: its RemoveAt makes the bound combos write Nothing into the
        ' selection, which then no longer holds the removed device.
        Dim affectsEngine = (SelectedInputDevice IsNot Nothing AndAlso SelectedInputDevice.Id = id) _
                         OrElse (SelectedOutputDevice IsNot Nothing AndAlso SelectedOutputDevice.Id = id)
        RefreshDevices()
        ' A restart is needed here because the selection has been cleared to Nothing, and the
        ' setter never restarts in that case.
        If affectsEngine AndAlso IsRunning Then RestartEngine()
    End Sub
    Private Sub OnDeviceStateChanged(id As String, newState As DeviceState)
        RefreshDevices()
    End Sub

    Private _recordingFileName As String
    Public Property RecordingFileName As String
        Get
            Return _recordingFileName
        End Get
        Private Set(value As String)
            If _recordingFileName <> value Then
                _recordingFileName = value
                OnPropertyChanged(NameOf(RecordingFileName))
            End If
        End Set
    End Property

    Private Sub OnPreRecordingError(message As String)
        _preFailed = True   ' one-shot: don't re-arm against a broken device
        ' Stop is guarded because the recorder may already be in a broken state.
        Try : _preRec.Stop() : Catch : End Try
        ' The error text is shown through RecordingFileName, set on the UI thread.
        PostToUi(Sub() RecordingFileName = $"PreRecord error: {message}")
    End Sub

    Private Sub OnPostRecordingError(message As String)
        _postFailed = True
        Try : _postRec.Stop() : Catch : End Try
        PostToUi(Sub() RecordingFileName = $"PostRecording error: {message}")
    End Sub

    ''' <summary>
    ''' Runs the action on the dispatcher at Normal priority, or inline when there is no
    ''' Application. Any exception is swallowed.
    ''' </summary>
    Private Shared Sub PostToUi(action As Action)
        Try
            Dim disp = System.Windows.Application.Current?.Dispatcher
            If disp Is Nothing Then action() Else disp.BeginInvoke(DispatcherPriority.Normal, action)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Only stops a running take; starting is left to OnPreBuffer once buffers arrive.
    ''' </summary>
    Private Sub UpdatePreRecorder()
        If Not RecordPre OrElse String.IsNullOrWhiteSpace(PreRecordPath) OrElse Not IsRunning Then
            If _preRec IsNot Nothing AndAlso _preRec.IsRecording Then _preRec.Stop()
        End If
    End Sub

    Private Sub UpdatePostRecorder()
        If Not RecordPost OrElse String.IsNullOrWhiteSpace(PostRecordPath) OrElse Not IsRunning Then
            If _postRec IsNot Nothing AndAlso _postRec.IsRecording Then _postRec.Stop()
        End If
    End Sub

    Private Sub ApplyMutePreference()
        If _engine IsNot Nothing Then
            ' "Recording" means armed (flag plus path), not that a file is currently open.
            Dim recording = (RecordPre AndAlso Not String.IsNullOrWhiteSpace(PreRecordPath)) OrElse (RecordPost AndAlso Not String.IsNullOrWhiteSpace(PostRecordPath))
            ' Output is muted when temporarily muted, or when MuteWhileRecording is on and either
            ' tap is armed.
            _engine.MuteOutput = _temporarilyMuted OrElse (MuteWhileRecording AndAlso recording)
        End If
    End Sub


#Region "INotifyPropertyChanged"

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' CallerMemberName supplies the calling property's name when no name is given.
    ''' </summary>
    Protected Sub OnPropertyChanged(<CallerMemberName> Optional name As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub

#End Region


    Public Sub AddVst()
        Dim dlg As New OpenFileDialog With {
            .Filter = "VST2 Plugin (*.dll)|*.dll|All Files|*.*",
            .Title = "Select VST2 Plugin"
        }
        If dlg.ShowDialog() = True Then
            Dim vst As New VstEffect() With {
                .PluginPath = dlg.FileName,
                .Name = Path.GetFileNameWithoutExtension(dlg.FileName)
            }
            ' Add bypassed: the new plugin stays silent until the operator
            ' chooses to hear it.
            AddEffect(vst, vst.Name, bypassed:=True)
            ' The new plugin reaches a running engine right away; otherwise it is installed at the
            ' next Start.
            PushChainToEngine()
        End If
    End Sub
    Public Sub MoveEffect(oldIndex As Integer, newIndex As Integer)
        ' Out-of-range indices and no-op moves are ignored. Moving index 0 to 2 in [A,B,C] removes
        ' A, leaving [B,C], then inserts it at 2, giving [B,C,A].
        If oldIndex < 0 OrElse newIndex < 0 OrElse oldIndex >= Effects.Count OrElse newIndex >= Effects.Count OrElse oldIndex = newIndex Then
            Exit Sub
        End If
        Dim vm = Effects(oldIndex)
        Effects.RemoveAt(oldIndex)
        Effects.Insert(newIndex, vm)

        PushChainToEngine()
    End Sub

    ''' <summary>
    ''' Settings are saved first, before anything is torn down. Each later step has its own Try so
    ''' one failure does not skip the rest.
    ''' </summary>
    Public Sub Shutdown()
        SaveSettings()
        Try
            If IsRunning Then [Stop]()
        Catch
        End Try

        Try
            _waveTimer?.Stop()
        Catch
        End Try

        ' release MIDI ports, the device hotplug watcher and the take
        ' players so none of them can hold the process open after the window
        ' has been destroyed.
        Try : ShutdownMidi() : Catch : End Try
        Try : _hotplug?.Unregister() : Catch : End Try
        Try : _prePlayer.Dispose() : Catch : End Try
        Try : _postPlayer.Dispose() : Catch : End Try

        ' Plugins are disposed immediately here rather than through the delayed path in
        ' ReleaseRemovedEffects.
        If Effects IsNot Nothing Then
            For Each fx In Effects
                Dim vst = TryCast(fx.Effect, VstEffect)
                If vst IsNot Nothing Then
                    Try : vst.Dispose() : Catch : End Try
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Name and Bypassed are saved beside Parameters; an open plug-in editor is view state.
    ''' </summary>
    Private Shared ReadOnly _excludedPresetProps As New HashSet(Of String) From {"Name", "Bypassed", "EditorVisible"}

    ''' <summary>
    ''' Selects public instance properties that are readable, have a public setter, take no index
    ''' arguments and are not excluded, limited to Single, Double, Integer, Boolean, String and enum
    ''' types. GetSetMethod() with no arguments returns only a public setter, so properties with a
    ''' private setter are skipped.
    ''' </summary>
    Friend Shared Iterator Function GetPresetProperties(t As Type) As IEnumerable(Of PropertyInfo)
        For Each p In t.GetProperties(BindingFlags.Instance Or BindingFlags.Public)
            If p.CanRead AndAlso p.CanWrite AndAlso p.GetSetMethod() IsNot Nothing AndAlso p.GetIndexParameters().Length = 0 AndAlso
               Not _excludedPresetProps.Contains(p.Name) AndAlso
                (p.PropertyType Is GetType(Single) OrElse p.PropertyType Is GetType(Double) OrElse p.PropertyType Is GetType(Integer) OrElse p.PropertyType Is GetType(Boolean) OrElse p.PropertyType Is GetType(String) OrElse p.PropertyType.IsEnum) Then
                Yield p
            End If
        Next
    End Function

    Public Sub SavePreset(path As String)
        ' The whole chain is captured by BuildChainPreset and written as JSON, overwriting any
        ' existing file.
        File.WriteAllText(path, SimpleJson.Serialize(BuildChainPreset()))
    End Sub

    Public Sub LoadPreset(path As String)
        Dim preset = SimpleJson.Deserialize(Of ChainPreset)(File.ReadAllText(path))
        ' A file that parses to Nothing or has no Effects list is rejected before anything is
        ' applied.
        If preset Is Nothing OrElse preset.Effects Is Nothing Then
            Throw New InvalidDataException("The file is not a valid preset.")
        End If
        ApplyChainPreset(preset, Nothing)
    End Sub

End Class
