' Sets up the main view model's initial state and holds its recording, playback and audio-format
' settings. The constructor wires engine and recorder events, then builds an effect chain with
' every effect bypassed, the preset names, the active audio device lists with their defaults, the
' ASIO drivers, the option lists and a waveform timer. Recording toggles and paths reset their
' failure state, call the recorder update methods only while the engine runs, and then reapply the
' mute preference. Quality presets write the format fields directly under a batch flag, so a
' running engine restarts once, through RestartEngine, after all fields change.
Imports System.Windows
Imports System.Windows.Threading
Imports NAudio.CoreAudioApi
Imports NAudio.Wave
Partial Public Class MainViewModel
    Implements ComponentModel.INotifyPropertyChanged

    Private _trackVolume As Single = 0.8F
    Private _takeFramePre As Long = -1L
    Private _takeFramePost As Long = -1L
    Private _scratchL As Single() = Array.Empty(Of Single)()
    Private _scratchR As Single() = Array.Empty(Of Single)()
    Private _scratchML As Single() = Array.Empty(Of Single)()
    Private _scratchMR As Single() = Array.Empty(Of Single)()
    Private _isSimpleMode As Boolean = True
    Private ReadOnly _intensityTargets As New List(Of IntensityTarget)()
    Private _intensity As Single = 1.0F
    Private _appliedIntensity As Single = 1.0F
    ''' <summary>
    ''' Device entry with a Nothing Id and the name "Off", kept as one shared instance for the
    ''' no-monitor choice.
    ''' </summary>
    Private ReadOnly _monitorOff As New DeviceInfo() With {.Id = Nothing, .Name = "Off"}
    Private Const KeyListenSeconds As Integer = 20
    Private ReadOnly _keyDetector As New KeyDetector(KeyDetector.Source.Melody)
    Public Const DefaultFreePreset As String = "Natural Polish"
    Public Const MidiNoDevice As String = "None"
    Private Const LearnTimeoutSeconds As Integer = 15
    Private ReadOnly _midi As New MidiFootController()
    Private _selectedMidiDevice As String = MidiNoDevice
    Private ReadOnly _ccLastValue As New Dictionary(Of Integer, Integer)()
    Private ReadOnly _ccLastHigh As New Dictionary(Of Integer, DateTime)()
    Public Const MidiOutAuto As String = "Auto (same as controller)"
    Public Const MidiOutNone As String = "Off"
    Private _midiOutputChoice As String = MidiOutAuto

    Private ReadOnly _engine As AudioEngine

    Private _selectedInputDevice As DeviceInfo
    Private _selectedOutputDevice As DeviceInfo
    Private _selectedMonitorDevice As DeviceInfo

    Private _mmEnum As MMDeviceEnumerator
    Private _hotplug As DeviceNotificationProxy

    ''' <summary>
    ''' These defaults are partly overwritten in the constructor: ApplyQualityPreset("Balanced")
    ''' sets the buffer to 128 frames and the WASAPI latency to 15 ms, leaving 48000 Hz.
    ''' </summary>
    Private _sampleRate As Integer = 48000
    Private _bufferSize As Integer = 256
    Private _channels As Integer = 2
    Private _wasapiLatencyMs As Integer = 20
    Private _qualityPreset As String = "Balanced"
    ''' <summary>
    ''' True only while ApplyQualityPreset writes its fields, so EnsureEngineSettingsApplied skips
    ''' the restart until the whole preset is in place.
    ''' </summary>
    Private _batchQualityUpdate As Boolean = False
    Private _wasapiExclusive As Boolean = False
    Private _useAsio As Boolean
    Private _selectedAsioDriver As String
    Private _suspendUiRefresh As Boolean = False

    Private ReadOnly _waveTimer As DispatcherTimer

    Private _naudioOk As Boolean
    Private _naudioVersion As String
    Private _nwavesOk As Boolean
    Private _nwavesVersion As String

    Private _recordPre As Boolean
    Private _recordPost As Boolean
    Private _muteWhileRecording As Boolean
    Private _prePath As String
    Private _postPath As String
    Private _preRec As IAudioTapRecorder = New WavTapRecorder(64)
    Private _postRec As IAudioTapRecorder = New WavTapRecorder(64)
    Private _armedSampleRate As Integer = 0
    ''' <summary>
    ''' Set by RestartEngine and exposed through FormatChangePending and the recording guard
    ''' properties.
    ''' </summary>
    Private _formatChangePending As Boolean = False

    Private _prePlayer As New WavPlayer()
    Private _postPlayer As New WavPlayer()
    Private _prePlayVolume As Single = 1.0F
    Private _postPlayVolume As Single = 1.0F

    ''' <summary>
    ''' The comparer makes strings that differ only in letter case count as one entry.
    ''' </summary>
    Private ReadOnly _sessionTakes As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly _takeLock As New Object()

    Private _preActivePath As String
    Private _postActivePath As String
    ''' <summary>
    ''' Reset to False whenever the matching Record flag or path changes, so each new setting gets a
    ''' fresh attempt.
    ''' </summary>
    Private _preFailed As Boolean
    Private _postFailed As Boolean

    Public Property QualityPreset As String
        Get
            Return _qualityPreset
        End Get
        Set(value As String)
            ' The preset is applied before the change notification, and applying it may restart a
            ' running engine.
            If _qualityPreset <> value Then
                _qualityPreset = value
                ApplyQualityPreset(value)
                OnPropertyChanged("QualityPreset")
            End If
        End Set
    End Property

    Public ReadOnly Property IsWasapiSettingsEnabled As Boolean
        Get
            Return Not UseAsio
        End Get
    End Property

    Public ReadOnly Property IsAsioSettingsEnabled As Boolean
        Get
            Return UseAsio
        End Get
    End Property

    Public ReadOnly Property LatencySummary As String
        Get
            ' Shows configured values while stopped and the engine's actual rate and buffer while
            ' running. A stopped WASAPI setup at 48000 Hz uses max(64, 480) = 480 frames, so In =
            ' 10.0 ms, and Out = max(10.0, 15) = 15.0 ms, for a total of 25.0 ms. A stopped ASIO
            ' setup at 128 frames and 48000 Hz gives 2.7 + 2.7 = 5.3 ms.
            Dim mode As String = If(UseAsio, "ASIO", If(WasapiExclusive, "WASAPI Exclusive", "WASAPI Shared"))
            Dim rate As Integer = If(IsRunning, _engine.ActualSampleRate, SampleRate)
            Dim frames As Integer = If(IsRunning, _engine.ActualBufferSize, If(UseAsio, BufferSize, Math.Max(64, SampleRate \ 100)))
            ' Math.Max(1, rate) keeps a zero rate from dividing by zero.
            Dim inMs As Double = 1000.0 * frames / Math.Max(1, rate)
            Dim outMs As Double = If(UseAsio, inMs, Math.Max(inMs, CDbl(WasapiLatencyMs)))
            Dim totalMs As Double = inMs + outMs
            Return String.Format("{0}: In ~{1:F1} ms + Out ~{2:F1} ms = ~{3:F1} ms", mode, inMs, outMs, totalMs)
        End Get
    End Property

    Public Property SuspendUiRefresh As Boolean
        Get
            Return _suspendUiRefresh
        End Get
        Set(value As Boolean)
            If _suspendUiRefresh <> value Then
                _suspendUiRefresh = value
                OnPropertyChanged("SuspendUiRefresh")
            End If
        End Set
    End Property

    Public ReadOnly Property NAudioOk As Boolean
        Get
            Return _naudioOk
        End Get
    End Property

    Public ReadOnly Property NAudioVersion As String
        Get
            Return _naudioVersion
        End Get
    End Property

    Public ReadOnly Property NWavesOk As Boolean
        Get
            Return _nwavesOk
        End Get
    End Property

    Public ReadOnly Property NWavesVersion As String
        Get
            Return _nwavesVersion
        End Get
    End Property

    Public ReadOnly Property FormatChangePending As Boolean
        Get
            Return _formatChangePending
        End Get
    End Property

    Public ReadOnly Property RecordingGuardVisible As Boolean
        Get
            ' The guard shows only while a format change is pending and at least one of the two
            ' recordings is enabled.
            Return _formatChangePending AndAlso (RecordPre OrElse RecordPost)
        End Get
    End Property

    Public ReadOnly Property RecordingGuardMessage As String
        Get
            Return If(RecordingGuardVisible, "Format change detected. Active recordings will pause and restart with the new sample rate/channels. New files will be opened automatically.", Nothing)
        End Get
    End Property

    Public Property RecordPre As Boolean
        Get
            Return _recordPre
        End Get
        Set(value As Boolean)
            If _recordPre <> value Then
                _recordPre = value
                _preFailed = False
                OnPropertyChanged("RecordPre")
                ' While stopped, only the flag changes, and the recorder is left alone until the
                ' engine runs. Muting is reapplied either way, because it depends on whether any
                ' recording is on.
                If IsRunning Then
                    UpdatePreRecorder()
                End If
                ApplyMutePreference()
            End If
        End Set
    End Property

    Public Property RecordPost As Boolean
        Get
            Return _recordPost
        End Get
        Set(value As Boolean)
            If _recordPost <> value Then
                _recordPost = value
                _postFailed = False
                OnPropertyChanged("RecordPost")
                If IsRunning Then
                    UpdatePostRecorder()
                End If
                ApplyMutePreference()
            End If
        End Set
    End Property

    Public Property MuteWhileRecording As Boolean
        Get
            Return _muteWhileRecording
        End Get
        Set(value As Boolean)
            If _muteWhileRecording <> value Then
                _muteWhileRecording = value
                OnPropertyChanged("MuteWhileRecording")
                ApplyMutePreference()
            End If
        End Set
    End Property

    Public Property PreRecordPath As String
        Get
            Return _prePath
        End Get
        Set(value As String)
            If _prePath <> value Then
                _prePath = value
                _preFailed = False
                ' Clearing the active path makes PlayPreRecording fall back to the new configured
                ' path.
                _preActivePath = Nothing
                OnPropertyChanged("PreRecordPath")
                ' The recorder is switched to the new path only when it is actually recording now.
                If IsRunning AndAlso RecordPre Then
                    UpdatePreRecorder()
                End If
            End If
        End Set
    End Property

    Public Property PostRecordPath As String
        Get
            Return _postPath
        End Get
        Set(value As String)
            If _postPath <> value Then
                _postPath = value
                _postFailed = False
                ' Clearing the active path makes PlayPostRecording fall back to the new configured
                ' path.
                _postActivePath = Nothing
                OnPropertyChanged("PostRecordPath")
                If IsRunning AndAlso RecordPost Then
                    UpdatePostRecorder()
                End If
            End If
        End Set
    End Property

    Public Property PrePlayVolume As Single
        Get
            Return _prePlayVolume
        End Get
        Set(value As Single)
            ' Clamps to 0..1, so 1.5 becomes 1.0 and -0.2 becomes 0.0. The player is updated and
            ' notified only when the clamped value differs.
            Dim v As Single = Math.Max(0.0F, Math.Min(1.0F, value))
            If _prePlayVolume <> v Then
                _prePlayVolume = v
                _prePlayer.Volume = v
                OnPropertyChanged("PrePlayVolume")
            End If
        End Set
    End Property

    Public Property PostPlayVolume As Single
        Get
            Return _postPlayVolume
        End Get
        Set(value As Single)
            Dim v As Single = Math.Max(0.0F, Math.Min(1.0F, value))
            If _postPlayVolume <> v Then
                _postPlayVolume = v
                _postPlayer.Volume = v
                OnPropertyChanged("PostPlayVolume")
            End If
        End Set
    End Property

    Public Sub PlayPreRecording()
        ' Uses the active path when one is set, otherwise the configured path. A blank result does
        ' nothing and shows no message.
        Dim path As String = If(_preActivePath, PreRecordPath)
        If Not String.IsNullOrWhiteSpace(path) Then
            Try
                _prePlayer.Load(path)
                _prePlayer.Volume = _prePlayVolume
                _prePlayer.Play()
            Catch ex As Exception
                ' The inner Try keeps a failing message box from throwing out of the playback
                ' call.
                Try
                    MessageBox.Show(String.Format("Failed to play pre recording: {0}", ex.Message), "Playback", MessageBoxButton.OK, MessageBoxImage.Error)
                Catch
                End Try
            End Try
        End If
    End Sub

    Public Sub PlayPostRecording()
        ' Uses the active path when one is set, otherwise the configured path. A blank result does
        ' nothing and shows no message.
        Dim path As String = If(_postActivePath, PostRecordPath)
        If Not String.IsNullOrWhiteSpace(path) Then
            Try
                _postPlayer.Load(path)
                _postPlayer.Volume = _postPlayVolume
                _postPlayer.Play()
            Catch ex As Exception
                Try
                    MessageBox.Show(String.Format("Failed to play post recording: {0}", ex.Message), "Playback", MessageBoxButton.OK, MessageBoxImage.Error)
                Catch
                End Try
            End Try
        End If
    End Sub

    Public Sub New()
        ' The engine and recorder handlers are attached before any device or preset setup, so
        ' events raised later in construction already reach this instance.
        _engine = New AudioEngine()
        AddHandler _engine.MeterUpdated, AddressOf OnMeterUpdated
        AddHandler _engine.InputWaveform, AddressOf OnInputWaveform
        AddHandler _engine.OutputWaveform, AddressOf OnOutputWaveform
        AddHandler _engine.PreBuffer, AddressOf OnPreBuffer
        AddHandler _engine.PostBuffer, AddressOf OnPostBuffer
        AddHandler _preRec.RecordingError, AddressOf OnPreRecordingError
        AddHandler _postRec.RecordingError, AddressOf OnPostRecordingError

        _Master = New MasterGainEffect() With {.Name = "Master Input"}
        _MasterOut = New MasterGainEffect() With {.Name = "Master Output"}

        _Effects = New ObjectModel.ObservableCollection(Of EffectItemViewModel)()
        Effects.Add(New EffectItemViewModel(New HighPassEffect()))
        Effects.Add(New EffectItemViewModel(New NoiseReductionEffect()))
        Effects.Add(New EffectItemViewModel(New AutoTuneEffect()))
        Effects.Add(New EffectItemViewModel(New EqualizerEffect()))
        Effects.Add(New EffectItemViewModel(New DeEsserEffect()))
        Effects.Add(New EffectItemViewModel(New CompressorEffect()))
        Effects.Add(New EffectItemViewModel(New DistortionEffect()))
        Effects.Add(New EffectItemViewModel(New VocoderEffect()))
        Effects.Add(New EffectItemViewModel(New DoublerEffect()))
        Effects.Add(New EffectItemViewModel(New PhaserEffect()))
        Effects.Add(New EffectItemViewModel(New ChorusEffect()))
        Effects.Add(New EffectItemViewModel(New TremoloEffect()))
        Effects.Add(New EffectItemViewModel(New DelayEffect()))
        Effects.Add(New EffectItemViewModel(New ReverbEffect()))
        Effects.Add(New EffectItemViewModel(New LowPassEffect()))
        Effects.Add(New EffectItemViewModel(New LimiterEffect()))
        ' Every effect starts bypassed, so the chain passes audio unchanged until a preset or the
        ' user turns effects on.
        For Each fx As EffectItemViewModel In Effects
            fx.Bypassed = True
        Next

        _BuiltInPresets = New ObjectModel.ObservableCollection(Of String)(New String() {
            "All Effects (Neutral)", "All Effects (Neutral - Light)", DefaultFreePreset, "Streamer Talk",
            "Podcast / Clean Vocal", "Acoustic Warm", "Jazz Lounge", "ASMR Whisper", "Pop Vocal Tight",
            "Bedroom Pop Airy", "K-Pop Shine", "R&B Smooth", "Soul Plate", "Country Bright", "EDM Lead",
            "Rap Vocal Punch", "Rock Vocal", "Punk Garage", "Nasal Alt-Rock", "Grunge Raw Room",
            "Gravel Arena Rock", "Doubled Metal Wail", "Industrial Shout", "Metal Core", "Hard-Tuned R&B",
            "Hard-Tuned Dance Hook", "Trap Adlibs", "Robot Whisper", "Ballad Hall", "Choir Ambient",
            "Cathedral", "Stadium Anthem", "Dream Echo", "LoFi Vintage", "Lo-Fi Phone", "Megaphone",
            "Broadcast Radio"})

        _InputDevices = New ObjectModel.ObservableCollection(Of DeviceInfo)()
        _OutputDevices = New ObjectModel.ObservableCollection(Of DeviceInfo)()
        ' Any failure in device enumeration is swallowed, which can leave the lists empty or
        ' partly filled and the selections Nothing.
        Try
            _mmEnum = New MMDeviceEnumerator()
            Dim inputs As MMDeviceCollection = _mmEnum.EnumerateAudioEndPoints(DataFlow.Capture, DeviceState.Active)
            For Each dev As MMDevice In inputs
                InputDevices.Add(New DeviceInfo() With {.Id = dev.ID, .Name = dev.FriendlyName})
            Next
            Dim outputs As MMDeviceCollection = _mmEnum.EnumerateAudioEndPoints(DataFlow.Render, DeviceState.Active)
            For Each dev As MMDevice In outputs
                OutputDevices.Add(New DeviceInfo() With {.Id = dev.ID, .Name = dev.FriendlyName})
            Next
            ' The input default uses the Communications role, while the output uses Multimedia.
            ' FirstOrDefault leaves the selection as Nothing if the default is not in the active
            ' list.
            ' The output is selected first, so a machine with no capture device still gets it.
            Dim defaultOut As MMDevice = _mmEnum.GetDefaultAudioEndpoint(DataFlow.Render, Role.Multimedia)
            _selectedOutputDevice = OutputDevices.FirstOrDefault(Function(info) info.Id = defaultOut.ID)
            Dim defaultIn As MMDevice = _mmEnum.GetDefaultAudioEndpoint(DataFlow.Capture, Role.Communications)
            _selectedInputDevice = InputDevices.FirstOrDefault(Function(info) info.Id = defaultIn.ID)
        Catch
        End Try

        Try
            ' If creating or registering the proxy throws, for example when the enumerator was
            ' never created, none of the hotplug handlers below are attached and device changes go
            ' unnoticed.
            _hotplug = New DeviceNotificationProxy(Nothing)
            _hotplug.Register(_mmEnum)
            AddHandler _hotplug.DefaultDeviceChanged, AddressOf OnDefaultDeviceChanged
            AddHandler _hotplug.DeviceAdded, AddressOf OnDeviceAdded
            AddHandler _hotplug.DeviceRemoved, AddressOf OnDeviceRemoved
            AddHandler _hotplug.DeviceStateChanged, AddressOf OnDeviceStateChanged
        Catch
        End Try

        _AsioDrivers = New ObjectModel.ObservableCollection(Of String)()
        ' A failure while listing drivers is swallowed, which leaves the list empty or partial.
        Try
            For Each driverName As String In AsioOut.GetDriverNames()
                AsioDrivers.Add(driverName)
            Next
            If AsioDrivers.Count > 0 Then
                ' The first driver is assigned through the property, not the field, so its setter
                ' logic runs, but only when at least one driver exists.
                SelectedAsioDriver = AsioDrivers(0)
            End If
        Catch
        End Try

        _SampleRateOptions = New ObjectModel.ObservableCollection(Of Integer)(New Integer() {44100, 48000, 96000})
        _BufferSizeOptions = New ObjectModel.ObservableCollection(Of Integer)(New Integer() {64, 128, 256, 512, 1024})
        _ChannelOptions = New ObjectModel.ObservableCollection(Of Integer)(New Integer() {1, 2})
        _QualityPresets = New ObjectModel.ObservableCollection(Of String)(New String() {"Low Latency", "Balanced", "High Quality"})
        ' Called directly because _qualityPreset already equals "Balanced", so assigning the
        ' property would see no change and would not apply the preset values.
        ApplyQualityPreset(_qualityPreset)

        CheckLibraries()

        ' Background priority with a 33 ms interval gives about 30 ticks per second, run below
        ' input and rendering work on the dispatcher.
        _waveTimer = New DispatcherTimer(DispatcherPriority.Background)
        _waveTimer.Interval = TimeSpan.FromMilliseconds(33)
        AddHandler _waveTimer.Tick, AddressOf OnWaveTimerTick
        _waveTimer.Start()

        ' Runs last, after devices, presets, options and the timer are in place.
        InitializeExtras()
    End Sub

    Private Sub EnsureEngineSettingsApplied()
        ' Restarts only a running engine, and never mid-batch. While stopped, new settings are
        ' simply used on the next Start.
        If Not _batchQualityUpdate AndAlso IsRunning Then
            RestartEngine()
        End If
    End Sub

    Private Sub RestartEngine()
        ' The pending flag and its three notifications are raised before stopping, so the
        ' recording guard message can appear during the restart.
        _formatChangePending = True
        OnPropertyChanged("FormatChangePending")
        OnPropertyChanged("RecordingGuardVisible")
        OnPropertyChanged("RecordingGuardMessage")
        ' The engine is stopped first, then each recorder. A recorder that fails to stop is
        ' ignored so the restart still goes ahead.
        _engine.Stop()
        Try
            _preRec?.Stop()
        Catch
        End Try
        Try
            _postRec?.Stop()
        Catch
        End Try
        ' IsRunning is cleared before Start is called.
        IsRunning = False
        Start()
    End Sub

    Private Sub ApplyQualityPreset(preset As String)
        ' Writes backing fields directly instead of property setters, so changing three settings
        ' costs at most one restart, done by EnsureEngineSettingsApplied after the flag is
        ' cleared. An unknown preset name changes no field but still raises the notifications and
        ' may still restart. For example, "High Quality" gives 512 frames at 96000 Hz and a 50 ms
        ' WASAPI latency, and channel count and exclusive mode are never touched.
        _batchQualityUpdate = True
        Select Case preset
            Case "Low Latency"
                _bufferSize = 64
                _wasapiLatencyMs = 10
                _sampleRate = 48000
            Case "Balanced"
                _bufferSize = 128
                _wasapiLatencyMs = 15
                _sampleRate = 48000
            Case "High Quality"
                _bufferSize = 512
                _wasapiLatencyMs = 50
                _sampleRate = 96000
        End Select
        OnPropertyChanged("BufferSize")
        OnPropertyChanged("WasapiLatencyMs")
        OnPropertyChanged("SampleRate")
        OnPropertyChanged("LatencySummary")
        _batchQualityUpdate = False
        EnsureEngineSettingsApplied()
    End Sub

End Class
