' Partial class code for the main view model that loads and saves the user's settings, the effect
' chain and six pedal slots, and runs the Pro licence gate. It also scales preset strength by an
' intensity factor and manages noise removal, the monitor device list, level meters, virtual-cable
' detection and key detection from sung pitch. InitializeExtras sets things up in a fixed order:
' preset tiles, licensing, pedals, MIDI and monitor devices first, then LoadSettings, then the
' intensity targets, and the free-tier check last. _loadingSettings is raised while LoadSettings
' runs so that setters skip engine restarts. SaveSettings writes the same fields back through
' temporary files that are then renamed.
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.IO
Imports System.Reflection
Imports System.Windows

Partial Public Class MainViewModel

    ''' <summary>
    ''' True only inside LoadSettings's Try block; SelectedMonitorDevice checks it so that restoring
    ''' a saved device does not restart a running engine.
    ''' </summary>
    Private _loadingSettings As Boolean

    ''' <summary>
    ''' Restores everything SaveSettings writes. A missing file, a read error, a JSON error or a
    ''' null result each make it return quietly, leaving the defaults as they are.
    ''' </summary>
    Private Sub LoadSettings()
        ' Nothing has been saved yet, for example on first launch.
        If Not File.Exists(SettingsPath) Then Return
        Dim json As String
        Try
            json = File.ReadAllText(SettingsPath)
        Catch
            Return
        End Try
        Dim s As AppSettings
        Try
            s = SimpleJson.Deserialize(Of AppSettings)(json)
        Catch
            Return
        End Try
        If s Is Nothing Then Return

        ' Reset in Finally, so an exception while applying settings cannot leave setters thinking
        ' a load is still running.
        _loadingSettings = True
        Try
            ' These three are written to their backing fields, which skips the setters
            ' (IsSimpleMode's setter would ask for Pro). Their change notifications are raised
            ' after the Try block.
            _firstRunCompleted = s.FirstRunCompleted
            _isSimpleMode = s.SimpleMode
            _autoStartOnLaunch = s.AutoStart

            ' Audio devices — ignore id if the device is gone (e.g. headset unplugged).
            Dim inDev = InputDevices.FirstOrDefault(Function(d) d.Id = s.InputDeviceId)
            ' A saved input or output id that no current device has keeps whatever is already
            ' selected.
            If inDev IsNot Nothing Then SelectedInputDevice = inDev
            Dim outDev = OutputDevices.FirstOrDefault(Function(d) d.Id = s.OutputDeviceId)
            If outDev IsNot Nothing Then SelectedOutputDevice = outDev
            ' Unlike input and output, a missing monitor id falls back to the first entry.
            ' SyncMonitorDevices has already put the off entry there, so an unplugged monitor ends
            ' up as off.
            SelectedMonitorDevice = If(MonitorDevices.FirstOrDefault(Function(d) d.Id = s.MonitorDeviceId),
                                       MonitorDevices.FirstOrDefault())

            ' A saved true is dropped when no drivers are installed, so the app never starts with
            ' the option on and nothing to use.
            UseAsio = s.UseAsio AndAlso AsioDrivers.Count > 0
            ' The driver name is taken only if it is still in the installed list; otherwise the
            ' current choice stays.
            If s.AsioDriver IsNot Nothing AndAlso AsioDrivers.Contains(s.AsioDriver) Then SelectedAsioDriver = s.AsioDriver
            If QualityPresets.Contains(s.QualityPreset) Then
                ' Written to the field with a manual notification, so the property's setter logic
                ' does not run during load.
                _qualityPreset = s.QualityPreset
                OnPropertyChanged("QualityPreset")
            End If
            WasapiExclusive = s.WasapiExclusive
            WasapiLatencyMs = s.WasapiLatencyMs
            ' Sample rate and buffer size are accepted only if they are among the offered options;
            ' channels and latency are taken as saved.
            If SampleRateOptions.Contains(s.SampleRate) Then SampleRate = s.SampleRate
            If BufferSizeOptions.Contains(s.BufferSize) Then BufferSize = s.BufferSize
            Channels = s.Channels

            MuteWhileRecording = s.MuteWhileRecording
            PreRecordPath = s.PreRecordPath
            PostRecordPath = s.PostRecordPath

            ' Effect chain = the factory-preset format, saved automatically.
            If File.Exists(ChainPath) Then
                ' A damaged chain file is ignored and the chain stays as it was built.
                Try : LoadPreset(ChainPath) : Catch : End Try
            End If
            ' Which built-in preset the miniature row should highlight (a file on
            ' disk has no name, so the marking is remembered here separately).
            If s.SelectedPresetKey IsNot Nothing AndAlso BuiltInPresets.Contains(s.SelectedPresetKey) Then
                ' The key must still name a built-in preset; otherwise no preset is highlighted.
                _selectedPresetKey = s.SelectedPresetKey
                OnPropertyChanged("SelectedPresetKey")
            End If

            ' Clamped to -24..+24 dB, so an out-of-range saved 30 becomes 24.
            Master.GainDb = Math.Max(-24.0F, Math.Min(24.0F, s.InputGainDb))

            ' Pedalboard banks.
            If s.Pedals IsNot Nothing Then
                ' Only slots that exist on both sides are copied: 8 saved entries into 6 slots
                ' fill slots 0 to 5, and 3 saved entries leave slots 3 to 5 untouched.
                For i = 0 To Math.Min(s.Pedals.Count, Pedals.Count) - 1
                    Dim pd = s.Pedals(i)
                    ' A null entry in the saved list leaves that slot as it is.
                    If pd Is Nothing Then Continue For
                    Pedals(i).Name = pd.Name
                    Pedals(i).ChainJson = pd.ChainJson
                Next
            End If

            ApplyMidiSettings(s.MidiDevice, s.MidiBindings, s.MidiFeedbackOutput)
            ' Strength is set before the switch, so enabling (which resets the denoiser) starts
            ' from the saved strength.
            NoiseRemovalStrength = s.NoiseRemovalStrength
            NoiseRemovalEnabled = s.NoiseRemoval
            TakeLatencyOffsetMs = s.TakeLatencyOffsetMs
            TrackVolume = s.TrackVolume
            SendTrackToStream = s.SendTrackToStream
        Finally
            _loadingSettings = False
        End Try

        ' These fields were set directly above, so their changes are raised here.
        OnPropertyChanged("IsSimpleMode")
        ' Both modes are raised because IsAdvancedMode is computed from the same field.
        OnPropertyChanged("IsAdvancedMode")
        OnPropertyChanged("AutoStartOnLaunch")
        OnPropertyChanged("FirstRunCompleted")
    End Sub


    ''' <summary>
    ''' Saves every persisted setting, then the current effect chain. Any exception stops the
    ''' remaining steps and is swallowed.
    ''' </summary>
    Public Sub SaveSettings()
        Try
            ' Creating a directory that already exists does nothing, so this is fine on every
            ' save.
            Directory.CreateDirectory(SettingsDir)

            ' Device ids are null when nothing is selected; LoadSettings then finds no match and
            ' keeps its defaults.
            Dim s As New AppSettings With {
                .FirstRunCompleted = _firstRunCompleted,
                .SimpleMode = _isSimpleMode,
                .AutoStart = _autoStartOnLaunch,
                .InputDeviceId = SelectedInputDevice?.Id,
                .OutputDeviceId = SelectedOutputDevice?.Id,
                .MonitorDeviceId = SelectedMonitorDevice?.Id,
                .UseAsio = UseAsio,
                .AsioDriver = SelectedAsioDriver,
                .WasapiExclusive = WasapiExclusive,
                .WasapiLatencyMs = WasapiLatencyMs,
                .SampleRate = SampleRate,
                .BufferSize = BufferSize,
                .Channels = Channels,
                .QualityPreset = QualityPreset,
                .SelectedPresetKey = SelectedPresetKey,
                .MuteWhileRecording = MuteWhileRecording,
                .PreRecordPath = PreRecordPath,
                .PostRecordPath = PostRecordPath,
                .InputGainDb = Master.GainDb,
                .Pedals = Pedals.Select(Function(p) New PedalData With {.Name = p.Name, .ChainJson = p.ChainJson}).ToList(),
                .MidiDevice = MidiDeviceForSave(),
                .MidiBindings = MidiBindingsForSave(),
                .MidiFeedbackOutput = MidiOutputForSave(),
                .NoiseRemoval = NoiseRemovalEnabled,
                .NoiseRemovalStrength = NoiseRemovalStrength,
                .TakeLatencyOffsetMs = TakeLatencyOffsetMs,
                .TrackVolume = TrackVolume,
                .SendTrackToStream = SendTrackToStream
            }
            ' Settings and the effect chain are written with the same write-then-
            ' rename pattern, so a crash mid-save can't truncate them.
            Dim settingsTmp = SettingsPath & ".tmp"
            ' The settings are written to the .tmp file first, then moved over the real file with
            ' overwrite on.
            File.WriteAllText(settingsTmp, SimpleJson.Serialize(s))
            File.Move(settingsTmp, SettingsPath, True)
            Dim chainTmp = ChainPath & ".tmp"
            ' The chain uses the same preset format that LoadSettings reads back with LoadPreset.
            SavePreset(chainTmp)
            File.Move(chainTmp, ChainPath, True)
        Catch
            ' Persistence must never crash the app.
        End Try
    End Sub

    ''' <summary>
    ''' Backing fields that LoadSettings writes directly; the public properties below notify only on
    ''' a real change.
    ''' </summary>
    Private _firstRunCompleted As Boolean
    Private _autoStartOnLaunch As Boolean

    ''' <summary>
    ''' Notifies only when the value changes, so setting the same value again raises nothing.
    ''' </summary>
    Public Property FirstRunCompleted As Boolean
        Get
            Return _firstRunCompleted
        End Get
        Set(value As Boolean)
            If _firstRunCompleted <> value Then
                _firstRunCompleted = value
                OnPropertyChanged("FirstRunCompleted")
            End If
        End Set
    End Property

    Public Property AutoStartOnLaunch As Boolean
        Get
            Return _autoStartOnLaunch
        End Get
        Set(value As Boolean)
            If _autoStartOnLaunch <> value Then
                _autoStartOnLaunch = value
                OnPropertyChanged("AutoStartOnLaunch")
            End If
        End Set
    End Property


    ' Simple = built-in presets; Advanced = the full sound studio (effect
    ' chain, VST plug-ins, recording).

    Public Property IsSimpleMode As Boolean
        Get
            Return _isSimpleMode
        End Get
        Set(value As Boolean)
            ' Re-selecting the current mode does nothing and never triggers a Pro prompt.
            If _isSimpleMode = value Then Return
            ' Only the switch to Advanced is gated; going back to Simple is always allowed. On
            ' refusal RequirePro has already raised ProFeatureRequested.
            If Not value AndAlso Not RequirePro("Advanced view (full effect chain, VST plug-ins and recording)") Then
                ' The bound control has already moved to the new value, so it is asked to snap
                ' back to the unchanged field.
                RevertSelectionLater(NameOf(IsSimpleMode))
                Return
            End If
            _isSimpleMode = value
            OnPropertyChanged("IsSimpleMode")
            OnPropertyChanged("IsAdvancedMode")
        End Set
    End Property

    Public ReadOnly Property IsAdvancedMode As Boolean
        Get
            Return Not _isSimpleMode
        End Get
    End Property


    ''' <summary>
    ''' Starts bypassed; NoiseRemovalEnabled is simply the inverse of Bypassed.
    ''' </summary>
    Public ReadOnly Property Denoiser As New NoiseSuppressorEffect() With {.Bypassed = True}

    Public ReadOnly Property NoiseRemovalAvailable As Boolean
        Get
            Return NoiseSuppressorEffect.IsAvailable
        End Get
    End Property

    Public Property NoiseRemovalEnabled As Boolean
        Get
            Return Not Denoiser.Bypassed
        End Get
        Set(enabled As Boolean)
            ' A request to enable while the library is unavailable is turned into disable, so the
            ' property then reads false.
            If enabled AndAlso Not NoiseRemovalAvailable Then enabled = False
            ' Bypassed equal to enabled means the state differs from the request. For example,
            ' bypassed true with enabled true means the denoiser must be switched on.
            If Denoiser.Bypassed = enabled Then
                ' The denoiser is reset on switch-on, so it does not start from state left over
                ' from an earlier run.
                If enabled Then Denoiser.Reset()
                Denoiser.Bypassed = Not enabled
                OnPropertyChanged("NoiseRemovalEnabled")
            End If
        End Set
    End Property

    Public Property NoiseRemovalStrength As Single
        Get
            Return Denoiser.Strength
        End Get
        Set(value As Single)
            ' No range check here; the value goes to the effect as given, and a notification is
            ' raised even when it is unchanged.
            Denoiser.Strength = value
            OnPropertyChanged("NoiseRemovalStrength")
        End Set
    End Property

    Public ReadOnly Property NoiseRemovalHint As String
        Get
            If Not NoiseRemovalAvailable Then Return "AI noise removal isn't available on this PC (rnnoise.dll missing)."
            Return "Removes fans, hum, keyboard and room noise. Adds about 20 ms of delay."
        End Get
    End Property


    ''' <summary>
    ''' The strength factor applied to every registered target; changes smaller than 0.0001 are
    ''' ignored.
    ''' </summary>
    Public Property Intensity As Single
        Get
            Return _intensity
        End Get
        Set(value As Single)
            ' Clamped into MinIntensity..MaxIntensity before comparing, so an out-of-range request
            ' lands on the limit.
            Dim v = Math.Max(MinIntensity, Math.Min(MaxIntensity, value))
            If Math.Abs(v - _intensity) > 0.0001F Then
                _intensity = v
                ' Effects are rescaled before the notification, so listeners already see the new
                ' effect values.
                ApplyIntensity()
                OnPropertyChanged("Intensity")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Linear values are multiplied: a 6 dB gain at 0.5 becomes 3 dB. Ratio values scale their
    ''' distance from 1: a 4:1 ratio at 0.5 becomes 1 + 3 × 0.5 = 2.5:1, and at 0 it becomes 1:1.
    ''' </summary>
    Private Shared Function ScaleValue(baseValue As Double, kind As ScaleKind, intensity As Double) As Double
        If kind = ScaleKind.Ratio Then Return 1.0 + (baseValue - 1.0) * intensity
        Return baseValue * intensity
    End Function

    ''' <summary>
    ''' The exact inverse of ScaleValue. At intensity 0.0001 or below the value is returned
    ''' unchanged, which avoids dividing by zero but treats the current value as the base.
    ''' </summary>
    Private Shared Function UnscaleValue(value As Double, kind As ScaleKind, intensity As Double) As Double
        If intensity <= 0.0001 Then Return value
        If kind = ScaleKind.Ratio Then Return 1.0 + (value - 1.0) / intensity
        Return value / intensity
    End Function

    ''' <summary>
    ''' The settings each effect type leans on the vocal with; a compressor ratio scales as Ratio.
    ''' </summary>
    Private Shared ReadOnly IntensityRules As New Dictionary(Of Type, ([Property] As String, Kind As ScaleKind)()) From {
        {GetType(EqualizerEffect), {("LowGainDb", ScaleKind.Linear), ("MidGainDb", ScaleKind.Linear), ("HighGainDb", ScaleKind.Linear)}},
        {GetType(CompressorEffect), {("Ratio", ScaleKind.Ratio), ("MakeupDb", ScaleKind.Linear)}},
        {GetType(AutoTuneEffect), {("Amount", ScaleKind.Linear)}},
        {GetType(DistortionEffect), {("Mix", ScaleKind.Linear)}},
        {GetType(VocoderEffect), {("Mix", ScaleKind.Linear)}},
        {GetType(DoublerEffect), {("Wet", ScaleKind.Linear)}},
        {GetType(PhaserEffect), {("Mix", ScaleKind.Linear)}},
        {GetType(ChorusEffect), {("Wet", ScaleKind.Linear)}},
        {GetType(TremoloEffect), {("Mix", ScaleKind.Linear)}},
        {GetType(DelayEffect), {("Wet", ScaleKind.Linear)}},
        {GetType(ReverbEffect), {("Wet", ScaleKind.Linear)}}
    }

    ''' <summary>
    ''' Builds one target per listed property of each effect in the chain. With valuesAreScaled
    ''' true, the current values are taken as already scaled by _intensity and divided back to find
    ''' their bases. With false, they are taken as bases and scaled right away.
    ''' </summary>
    Private Sub RebuildIntensityTargets(valuesAreScaled As Boolean)
        _intensityTargets.Clear()
        For Each vm In Effects
            Dim fx = vm.Effect
            Dim rules As ([Property] As String, Kind As ScaleKind)() = Nothing
            ' Effects with no rule, and properties the effect type does not have, are skipped.
            If Not IntensityRules.TryGetValue(fx.GetType(), rules) Then Continue For
            For Each rule In rules
                Dim prop = fx.GetType().GetProperty(rule.Property)
                If prop Is Nothing Then Continue For
                Dim current = CDbl(prop.GetValue(fx))
                ' LastSet holds the value as last written, so ApplyIntensity can tell when the
                ' user has moved a knob since then.
                _intensityTargets.Add(New IntensityTarget With {
                    .Effect = fx,
                    .Prop = prop,
                    .Kind = rule.Kind,
                    .LastSet = current,
                    .Base = If(valuesAreScaled, UnscaleValue(current, rule.Kind, _intensity), current)
                })
            Next
        Next
        ' Raw values count as scaled by 1.0, so ApplyIntensity's edit check divides them by 1 and
        ' leaves them unchanged.
        _appliedIntensity = If(valuesAreScaled, _intensity, 1.0F)
        If Not valuesAreScaled Then ApplyIntensity()
    End Sub

    ''' <summary>
    ''' Rescales every target from its base. A value that the user changed since the last pass
    ''' becomes the new base. Example: base wet 0.4 at intensity 0.5 is set to 0.2; the user drags
    ''' it to 0.3; moving intensity to 1.0 gives base 0.3 / 0.5 = 0.6, and 0.6 is written.
    ''' </summary>
    Private Sub ApplyIntensity()
        For Each t In _intensityTargets
            Dim current = CDbl(t.Prop.GetValue(t.Effect))
            If Math.Abs(current - t.LastSet) > 0.0001 Then
                ' The base is divided by the intensity that was in force when LastSet was written,
                ' not by the new one.
                t.Base = UnscaleValue(current, t.Kind, _appliedIntensity)
            End If
            t.Prop.SetValue(t.Effect, CSng(ScaleValue(t.Base, t.Kind, _intensity)))
            ' Read back after writing, so clamping or rounding inside the effect's setter is not
            ' later mistaken for a user edit.
            t.LastSet = CDbl(t.Prop.GetValue(t.Effect))
        Next
        _appliedIntensity = _intensity
    End Sub


    Public ReadOnly Property PresetTiles As New ObservableCollection(Of PresetTile)()

    ''' <summary>
    ''' Category and description for each built-in preset's tile; the key must match the preset name
    ''' exactly.
    ''' </summary>
    Private Shared ReadOnly PresetInfo As New Dictionary(Of String, (Category As String, Description As String)) From {
        {"All Effects (Neutral)", ("Basics", "Every effect in the chain, all bypassed: a blank slate for your own sound.")},
        {"All Effects (Neutral - Light)", ("Basics", "The blank slate with a lighter phaser for slower PCs.")},
        {DefaultFreePreset, ("Speech", "Gentle clean-up: low cut, a little air, light compression and a small room.")},
        {"Streamer Talk", ("Speech", "Noise gate, presence and firm compression for talking on stream.")},
        {"Podcast / Clean Vocal", ("Speech", "Clean, even speech with soft de-essing and a hint of room.")},
        {"ASMR Whisper", ("Speech", "Close, airy whisper lifted by gentle compression.")},
        {"Broadcast Radio", ("Speech", "Dense, hard-compressed radio voice with a narrow top.")},
        {"Acoustic Warm", ("Singing", "Warm, natural vocal in a small room for acoustic sets.")},
        {"Jazz Lounge", ("Singing", "Round, lightly saturated vocal in a dark club room.")},
        {"Pop Vocal Tight", ("Singing", "Bright, tight pop vocal with chorus, ping-pong delay and reverb.")},
        {"Bedroom Pop Airy", ("Singing", "Airy, doubled vocal with a soft chorus and a lush room.")},
        {"K-Pop Shine", ("Singing", "Polished, tuned and doubled vocal with a glossy top.")},
        {"R&B Smooth", ("Singing", "Smooth, lightly tuned vocal with a soft ping-pong delay.")},
        {"Soul Plate", ("Singing", "Warm vocal with a touch of grit on a vintage plate.")},
        {"Country Bright", ("Singing", "Bright vocal with a short slapback and a small room.")},
        {"EDM Lead", ("Singing", "Tuned, saturated lead with wide chorus and delay.")},
        {"Rap Vocal Punch", ("Rap & Rock", "Punchy, up-front rap vocal with a little grit.")},
        {"Rock Vocal", ("Rap & Rock", "Driven rock vocal with midrange bite.")},
        {"Punk Garage", ("Rap & Rock", "Raw, distorted shout with a short slap.")},
        {"Nasal Alt-Rock", ("Rap & Rock", "Nasal, pushed midrange with a wide double.")},
        {"Grunge Raw Room", ("Rap & Rock", "Dirty, loose vocal in a raw room.")},
        {"Gravel Arena Rock", ("Rap & Rock", "Gritty, doubled vocal made for big rooms.")},
        {"Doubled Metal Wail", ("Rap & Rock", "Wide, doubled metal vocal in a big room.")},
        {"Industrial Shout", ("Rap & Rock", "Harsh, distorted shout with a narrow band.")},
        {"Metal Core", ("Rap & Rock", "Hard-clipped, aggressive scream.")},
        {"Hard-Tuned R&B", ("Tuned", "Hard, instant pitch snap on a smooth R&B vocal.")},
        {"Hard-Tuned Dance Hook", ("Tuned", "Hard-tuned hook with chorus and a beat-synced delay.")},
        {"Trap Adlibs", ("Tuned", "Fully tuned adlibs with long ping-pong delays.")},
        {"Robot Whisper", ("Tuned", "Hard-tuned, vocoded robot voice.")},
        {"Ballad Hall", ("Space", "Soft vocal in a long concert hall.")},
        {"Choir Ambient", ("Space", "Gentle chorus in a large ambient room.")},
        {"Cathedral", ("Space", "Huge, long cathedral reverb.")},
        {"Stadium Anthem", ("Space", "Big, doubled vocal in a stadium.")},
        {"Dream Echo", ("Space", "Long echoes and a dreamy wash.")},
        {"LoFi Vintage", ("Lo-Fi & FX", "Dull, warbly vintage tape vocal.")},
        {"Lo-Fi Phone", ("Lo-Fi & FX", "Thin telephone band with crunch.")},
        {"Megaphone", ("Lo-Fi & FX", "Distorted, narrow megaphone.")}
    }

    ''' <summary>
    ''' Makes one tile per BuiltInPresets entry, in that order. Entries listed here but missing from
    ''' BuiltInPresets get no tile.
    ''' </summary>
    Private Sub BuildPresetTiles()
        PresetTiles.Clear()
        For Each key In BuiltInPresets
            Dim info As (Category As String, Description As String) = Nothing
            ' A preset without an entry still gets a tile, in the "Other" category with no
            ' description.
            If Not PresetInfo.TryGetValue(key, info) Then info = ("Other", Nothing)
            PresetTiles.Add(New PresetTile With {.Key = key, .Description = info.Description, .Category = info.Category})
        Next
    End Sub


    Public ReadOnly Property Pedals As New ObservableCollection(Of PedalSlot)()

    Private Sub InitPedals()
        ' Six fixed slots, indexes 0 through 5; LoadSettings and all index checks below use
        ' Pedals.Count.
        For i = 0 To 5
            Pedals.Add(New PedalSlot(i))
        Next
    End Sub

    ''' <summary>
    ''' Each slot's IsActive becomes whether its Index equals the given index; an index no slot has
    ''' clears them all. MIDI feedback is then sent.
    ''' </summary>
    Private Sub MarkPedalActive(index As Integer)
        For Each p In Pedals
            p.IsActive = (p.Index = index)
        Next
        SendPedalFeedback()
    End Sub

    Public Sub ActivatePedal(index As Integer)
        If index < 0 OrElse index >= Pedals.Count Then Return
        Dim slot = Pedals(index)
        ' An empty slot returns before RequirePro, so pressing one gives no Pro prompt.
        If slot.IsEmpty OrElse Not RequirePro("The pedalboard") Then Return
        Dim preset As ChainPreset
        Try
            ' Stored JSON that does not parse leaves the current chain and the active marks
            ' unchanged.
            preset = SimpleJson.Deserialize(Of ChainPreset)(slot.ChainJson)
        Catch
            Return
        End Try
        ApplyChainPreset(preset, Nothing)
        MarkPedalActive(index)
    End Sub

    ''' <summary>
    ''' Stores the current chain in a slot, marks it active and saves at once, so a new pedal
    ''' survives a crash.
    ''' </summary>
    Public Sub SaveToPedal(index As Integer, name As String)
        If index < 0 OrElse index >= Pedals.Count OrElse Not RequirePro("The pedalboard") Then Return
        Dim slot = Pedals(index)
        slot.ChainJson = SimpleJson.Serialize(BuildChainPreset())
        ' A blank name falls back to the highlighted preset's key, or else a 1-based label: index
        ' 2 becomes "Pedal 3".
        slot.Name = If(String.IsNullOrWhiteSpace(name), If(SelectedPresetKey, $"Pedal {index + 1}"), name.Trim())
        MarkPedalActive(index)
        SaveSettings()
    End Sub

    Public Sub RenamePedal(index As Integer, name As String)
        ' A blank new name is ignored, so a slot never loses its name by renaming.
        If index < 0 OrElse index >= Pedals.Count OrElse String.IsNullOrWhiteSpace(name) Then Return
        Pedals(index).Name = name.Trim()
        SaveSettings()
    End Sub

    ''' <summary>
    ''' No Pro check, so a user who is no longer Pro can still empty slots.
    ''' </summary>
    Public Sub ClearPedal(index As Integer)
        If index < 0 OrElse index >= Pedals.Count Then Return
        Pedals(index).ChainJson = Nothing
        Pedals(index).Name = Nothing
        Pedals(index).IsActive = False
        SendPedalFeedback()
        SaveSettings()
    End Sub

    Public ReadOnly Property SuggestedPedalName As String
        Get
            ' Suggests the highlighted built-in preset's name, or a generic name when none is
            ' highlighted.
            Return If(SelectedPresetKey, "My sound")
        End Get
    End Property


    Public ReadOnly Property MonitorDevices As New ObservableCollection(Of DeviceInfo)()

    ''' <summary>
    ''' Rebuilds the monitor list as the off entry at index 0 followed by every output device,
    ''' keeping the selection when its Id is still present.
    ''' </summary>
    Private Sub SyncMonitorDevices()
        Dim keepId = _selectedMonitorDevice?.Id
        ' The field is set to off first, so the Nothing that the bound combo writes back when the
        ' list is cleared finds no change and triggers no engine restart.
        _selectedMonitorDevice = _monitorOff
        MonitorDevices.Clear()
        MonitorDevices.Add(_monitorOff)
        For Each d In OutputDevices
            MonitorDevices.Add(d)
        Next
        ' The selection is kept by Id across the refresh, or falls back to off. The field is set
        ' directly, so this restores it without a restart either.
        Dim sel = If(keepId Is Nothing, Nothing, MonitorDevices.FirstOrDefault(Function(d) d.Id = keepId))
        _selectedMonitorDevice = If(sel, _monitorOff)
        OnPropertyChanged("SelectedMonitorDevice")
    End Sub


    ''' <summary>
    ''' Nothing, for example from a combo box during a list refresh, is treated as off, so the field
    ''' is never null through this setter.
    ''' </summary>
    Public Property SelectedMonitorDevice As DeviceInfo
        Get
            Return _selectedMonitorDevice
        End Get
        Set(value As DeviceInfo)
            If value Is Nothing Then value = _monitorOff
            ' Compared by reference, so it relies on the exact DeviceInfo instances held in
            ' MonitorDevices.
            If _selectedMonitorDevice Is value Then Return
            _selectedMonitorDevice = value
            OnPropertyChanged("SelectedMonitorDevice")
            ' A running engine is restarted so the new monitor output takes effect; during
            ' LoadSettings the restart is skipped.
            If IsRunning AndAlso Not _loadingSettings Then RestartEngine()
        End Set
    End Property


    ''' <summary>
    ''' Ordered by semitone from C, twelve entries.
    ''' </summary>
    ReadOnly Property KeyNames As String() = {"C", "C#", "D", "D#", "E", "F", "F#", "G", "G#", "A", "A#", "B"}

    ReadOnly Property ScaleNames As String() = {"Major", "Minor", "Chromatic"}


    ''' <summary>
    ''' Includes bypassed instances; the key and scale below read the first instance and write to
    ''' all of them.
    ''' </summary>
    Private Function AutoTunes() As IEnumerable(Of AutoTuneEffect)
        Return Effects.Select(Function(vm) vm.Effect).OfType(Of AutoTuneEffect)()
    End Function

    Public ReadOnly Property HasAutoTune As Boolean
        Get
            ' True only if at least one AutoTune in the chain is active.
            Return AutoTunes().Any(Function(a) Not a.Bypassed)
        End Get
    End Property

    Public Property TuneKey As Integer
        Get
            Dim a = AutoTunes().FirstOrDefault()
            ' With no AutoTune in the chain this reads 0, and TuneScale below reads "Major".
            Return If(a Is Nothing, 0, a.Key)
        End Get
        Set(value As Integer)
            ' Every AutoTune gets the same key, so several tuners in one chain stay in agreement.
            For Each a In AutoTunes()
                a.Key = value
            Next
            OnPropertyChanged("TuneKey")
        End Set
    End Property

    Public Property TuneScale As String
        Get
            Dim a = AutoTunes().FirstOrDefault()
            Return If(a Is Nothing, "Major", a.Scale)
        End Get
        Set(value As String)
            For Each a In AutoTunes()
                a.Scale = value
            Next
            OnPropertyChanged("TuneScale")
        End Set
    End Property

    ''' <summary>
    ''' Keeps a Bypassed listener on every effect item added to the chain and removes it from items
    ''' taken out. Adding or removing items can change HasAutoTune, so the tune properties are
    ''' raised afterwards.
    ''' </summary>
    Private Sub OnEffectsChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
        If e.NewItems IsNot Nothing Then
            For Each o As Object In e.NewItems
                AddHandler DirectCast(o, EffectItemViewModel).PropertyChanged, AddressOf OnEffectItemChanged
            Next
        End If
        If e.OldItems IsNot Nothing Then
            For Each o As Object In e.OldItems
                RemoveHandler DirectCast(o, EffectItemViewModel).PropertyChanged, AddressOf OnEffectItemChanged
            Next
        End If
        RaiseTuneChanged()
    End Sub

    Private Sub OnEffectItemChanged(sender As Object, e As PropertyChangedEventArgs)
        ' Only a bypass change can alter HasAutoTune; other item property changes are ignored
        ' here.
        If e.PropertyName = NameOf(EffectItemViewModel.Bypassed) Then RaiseTuneChanged()
    End Sub

    Private Sub RaiseTuneChanged()
        OnPropertyChanged(NameOf(HasAutoTune))
        OnPropertyChanged(NameOf(TuneKey))
        OnPropertyChanged(NameOf(TuneScale))
    End Sub


    Private _inputPeak As Single

    ''' <summary>
    ''' _inputPeak is a linear sample peak set by UpdateLevelMeters.
    ''' </summary>
    Public ReadOnly Property InputLevel As Double
        Get
            Return DbScale(_inputPeak)
        End Get
    End Property

    Public ReadOnly Property OutputLevel As Double
        Get
            ' The louder of the two output channels drives the meter.
            Return DbScale(Math.Max(_leftPeak, _rightPeak))
        End Get
    End Property

    Public ReadOnly Property InputClipping As Boolean
        Get
            ' 0.89 is about -1 dBFS, since 20 × log10(0.89) ≈ -1.01.
            Return _inputPeak > 0.89F
        End Get
    End Property

    ''' <summary>
    ''' Maps -60..0 dBFS onto 0..1 for the meters. Example: peak 0.1 is -20 dB, giving (-20 + 60) /
    ''' 60 ≈ 0.67; peak 1.0 gives 1; anything at or below 1e-6 gives 0, which also avoids the log of
    ''' zero.
    ''' </summary>
    Private Shared Function DbScale(peak As Single) As Double
        If peak <= 0.000001F Then Return 0.0
        Dim db = 20.0 * Math.Log10(peak)
        Return Math.Max(0.0, Math.Min(1.0, (db + 60.0) / 60.0))
    End Function

    Private Sub UpdateLevelMeters(inputPeak As Single)
        _inputPeak = inputPeak
        OnPropertyChanged("InputLevel")
        OnPropertyChanged("OutputLevel")
        OnPropertyChanged("InputClipping")
        ' While calibration runs, the loudest input peak seen so far is kept.
        If _calibrating AndAlso inputPeak > _calibrationMax Then _calibrationMax = inputPeak
    End Sub


    Private _temporarilyMuted As Boolean

    Public Property TemporarilyMuted As Boolean
        Get
            Return _temporarilyMuted
        End Get
        Set(value As Boolean)
            If _temporarilyMuted = value Then Return
            _temporarilyMuted = value
            ' The mute is applied before listeners are told about the change.
            ApplyMutePreference()
            OnPropertyChanged("TemporarilyMuted")
        End Set
    End Property


    ''' <summary>
    ''' Name parts of the virtual cables' playback endpoints.
    ''' </summary>
    Private Shared ReadOnly VirtualCableHints As String() = {"CABLE Input", "Voicemeeter"}

    ''' <summary>
    ''' Hints are tried in array order across all outputs, so a device matching the first hint wins
    ''' over one matching the second. Matching is a case-insensitive substring test; null is
    ''' returned when nothing matches.
    ''' </summary>
    Public Function FindVirtualCable() As DeviceInfo
        For Each hint In VirtualCableHints
            Dim d = OutputDevices.FirstOrDefault(Function(o) o.Name IsNot Nothing AndAlso o.Name.IndexOf(hint, StringComparison.OrdinalIgnoreCase) >= 0)
            If d IsNot Nothing Then Return d
        Next
        Return Nothing
    End Function

    Public ReadOnly Property OutputIsVirtualCable As Boolean
        Get
            Return IsVirtualCable(SelectedOutputDevice)
        End Get
    End Property

    ''' <summary>
    ''' Turns the chosen playback endpoint's name into the name of the recording side the user
    ''' should pick. The first hint is tested first when a name contains both.
    ''' </summary>
    Public ReadOnly Property VirtualCableRecordName As String
        Get
            Dim n = SelectedOutputDevice?.Name
            If n Is Nothing Then Return "the virtual cable's output"
            If n.IndexOf("CABLE Input", StringComparison.OrdinalIgnoreCase) >= 0 Then Return "CABLE Output"
            If n.IndexOf("Voicemeeter", StringComparison.OrdinalIgnoreCase) >= 0 Then Return "Voicemeeter Out"
            Return "the matching recording device"
        End Get
    End Property

    ''' <summary>
    ''' Null devices and nameless devices count as not virtual.
    ''' </summary>
    Public Function IsVirtualCable(d As DeviceInfo) As Boolean
        If d Is Nothing OrElse d.Name Is Nothing Then Return False
        Return VirtualCableHints.Any(Function(h) d.Name.IndexOf(h, StringComparison.OrdinalIgnoreCase) >= 0)
    End Function


    Private Sub InitializeExtras()
        ' Licensing runs before pedals, MIDI and settings so that the Pro status and preset locks
        ' exist before anything saved is applied.
        BuildPresetTiles()
        InitLicensing()
        InitPedals()
        InitMidi()
        ' Must come before LoadSettings so the saved monitor id can be found and the off fallback
        ' exists.
        SyncMonitorDevices()

        AddHandler Effects.CollectionChanged, AddressOf OnEffectsChanged
        For Each vm In Effects
            AddHandler vm.PropertyChanged, AddressOf OnEffectItemChanged
        Next

        ' The settings and the saved chain load before the intensity targets are built, so the
        ' targets wrap the restored values.
        LoadSettings()
        ' True because the restored effect values are taken as already scaled by the current
        ' intensity.
        RebuildIntensityTargets(True)
        EnforceFreeTier()
    End Sub


    ''' <summary>
    ''' One pitch estimate every 20 ms; each one held steadily weighs its 20 ms. A held note
    ''' changes by less than half a semitone from one estimate to the next.
    ''' </summary>
    Private Const KeyHopSeconds As Double = 0.02
    ''' <summary>
    ''' In cents: a change under 50 (half a semitone) between neighbouring estimates counts as one
    ''' held note.
    ''' </summary>
    Private Const StableCents As Double = 50.0
    ''' <summary>
    ''' Live listening and DetectKeyFromSamples share these fields; either one replaces the detector
    ''' and counters the other was using.
    ''' </summary>
    Private _keyListening As Boolean
    Private _keyPitch As YinPitchDetector
    Private _keyPitchRate As Integer
    Private _keyHopSamples As Integer
    Private _keySinceHop As Integer
    Private _keyLastF0 As Double
    Private _keyDetectStatus As String

    Public ReadOnly Property IsKeyListening As Boolean
        Get
            Return _keyListening
        End Get
    End Property

    Public Property KeyDetectStatus As String
        Get
            Return _keyDetectStatus
        End Get
        Private Set(value As String)
            _keyDetectStatus = value
            OnPropertyChanged("KeyDetectStatus")
        End Set
    End Property

    ''' <summary>
    ''' Goes through the TuneKey and TuneScale setters, so every AutoTune in the chain takes the
    ''' detected key.
    ''' </summary>
    Private Sub ApplyDetectedKey(est As KeyEstimate)
        TuneKey = est.Tonic
        TuneScale = If(est.IsMinor, "Minor", "Major")
    End Sub

    Private Sub OnKeyListenBuffer(sender As Object, e As AudioBufferEventArgs)
        If e.Frames <= 0 Then Return
        ' The detector is built lazily and rebuilt whenever the stream's sample rate changes, with
        ' the hop recomputed: 48000 Hz gives 960 samples per 20 ms.
        If _keyPitch Is Nothing OrElse _keyPitchRate <> e.SampleRate Then
            Dim p As New YinPitchDetector()
            p.Configure(e.SampleRate, 70, 1100, 40)
            _keyPitchRate = e.SampleRate
            _keyHopSamples = Math.Max(1, CInt(e.SampleRate * KeyHopSeconds))
            _keySinceHop = 0
            _keyPitch = p
        End If
        AnalyzeKeyBlock(e.Left, e.Right, e.Frames)
    End Sub

    ''' <summary>
    ''' Feeds samples one at a time, averaging two channels to mono, and runs a pitch estimate every
    ''' hop. The hop counter carries over between calls, so buffer sizes do not shift the hop grid.
    ''' </summary>
    Private Sub AnalyzeKeyBlock(left As Single(), right As Single(), frames As Integer)
        Dim pd = _keyPitch
        For i = 0 To frames - 1
            pd.Push(If(right IsNot Nothing, 0.5F * (left(i) + right(i)), left(i)))
            _keySinceHop += 1
            If _keySinceHop < _keyHopSamples Then Continue For
            _keySinceHop = 0
            Dim f0 = pd.Detect()
            ' Only count a steadily held note — a singer passing nearly through
            ' the key on glides/slides mustn't reshape the key estimate.
            If f0 > 0 AndAlso _keyLastF0 > 0 AndAlso Math.Abs(1200.0 * Math.Log(f0 / _keyLastF0, 2.0)) < StableCents Then
                _keyDetector.AddPitch(f0, KeyHopSeconds)
            End If
            ' Stored even when unvoiced, so a note only counts once two voiced estimates in a row
            ' agree.
            _keyLastF0 = f0
        Next
    End Sub

    ''' <summary>
    ''' Runs the same analysis offline on a whole mono buffer after resetting the key detector,
    ''' pitch detector and counters. _keyLastF0 starts at 0, so the first estimate is never counted.
    ''' </summary>
    Public Function DetectKeyFromSamples(samples As Single(), sampleRate As Integer) As KeyEstimate
        _keyDetector.Clear()
        _keyPitch = New YinPitchDetector()
        _keyPitch.Configure(sampleRate, 70, 1100, 40)
        _keyPitchRate = sampleRate
        _keyHopSamples = Math.Max(1, CInt(sampleRate * KeyHopSeconds))
        _keySinceHop = 0
        _keyLastF0 = 0.0
        ' The right channel is passed as Nothing, so the samples are used without mixing.
        AnalyzeKeyBlock(samples, Nothing, samples.Length)
        Return _keyDetector.Estimate()
    End Function


    Public Event ProFeatureRequested As EventHandler(Of String)

    Public ReadOnly Property IsPro As Boolean
        Get
            Return AppLicense.IsPro
        End Get
    End Property

    Public ReadOnly Property ShowProTags As Boolean
        Get
            Return Not IsPro
        End Get
    End Property

    Public ReadOnly Property LicenseBadge As String
        Get
            Return AppLicense.BadgeText()
        End Get
    End Property

    Private Shared ReadOnly FreePresets As New HashSet(Of String) From {DefaultFreePreset}
    Private _lastIsPro As Boolean
    Private _licenseTimer As System.Windows.Threading.DispatcherTimer

    Public Shared Function IsFreePreset(key As String) As Boolean
        ' Nothing is never free; only DefaultFreePreset is in the set.
        Return key IsNot Nothing AndAlso FreePresets.Contains(key)
    End Function

    ''' <summary>
    ''' Returns true for Pro. Otherwise it raises ProFeatureRequested with the feature description,
    ''' so the UI can show an upgrade prompt, and returns false; callers must stop when it returns
    ''' false.
    ''' </summary>
    Public Function RequirePro(feature As String) As Boolean
        If IsPro Then Return True
        RaiseEvent ProFeatureRequested(Me, feature)
        Return False
    End Function

    Private Sub InitLicensing()
        ' Records the Pro status at startup and locks presets at once, before the first online
        ' refresh has finished.
        _lastIsPro = IsPro
        AddHandler AppLicense.StatusChanged, AddressOf OnLicenseStatusChanged
        UpdatePresetLocks()

        ' Without a running WPF application there is no dispatcher for the timer, so only the
        ' local status is used.
        If System.Windows.Application.Current Is Nothing Then Return
        ' Started without awaiting; the result arrives later through StatusChanged.
        AppLicense.RefreshAsync()
        _licenseTimer = New System.Windows.Threading.DispatcherTimer() With {
            .Interval = AppLicense.RecheckEvery
        }
        ' The timer runs on the UI dispatcher and calls the refresh again every RecheckEvery.
        AddHandler _licenseTimer.Tick, Sub() AppLicense.RefreshAsync()
        _licenseTimer.Start()
    End Sub

End Class
