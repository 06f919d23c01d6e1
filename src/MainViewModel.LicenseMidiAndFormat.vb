Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Threading
Imports Prilerio.Licensing

Partial Public Class MainViewModel

    ' When the Pro license changes / is verified, re-apply the tier.
    Private Sub OnLicenseStatusChanged(sender As Object, e As EventArgs)
        Dim app = TryCast(System.Windows.Application.Current, System.Windows.Application)
        Dim disp = app?.Dispatcher
        ' The license event may arrive off the UI thread, so it is marshalled onto the Dispatcher.
        ' Without an application it runs inline.
        If disp IsNot Nothing AndAlso Not disp.CheckAccess() Then
            disp.BeginInvoke(New System.Action(AddressOf ApplyLicenseState))
        Else
            ApplyLicenseState()
        End If
    End Sub

    Public Sub ApplyLicenseState()
        ' Read before notifying, and compared against the last tier this method acted on.
        Dim wasPro = IsPro
        OnPropertyChanged(NameOf(IsPro))
        OnPropertyChanged(NameOf(ShowProTags))
        OnPropertyChanged(NameOf(LicenseBadge))
        UpdatePresetLocks()

        ' Only act when the tier actually changes, and enforce the free tier on
        ' the Pro -> Free transition (a revocation / expiry), not on every revalidation.
        If wasPro <> _lastIsPro Then
            ' Updated only when the tier changes. Going free runs EnforceFreeTier once; going Pro
            ' only records the new tier.
            _lastIsPro = wasPro
            If Not wasPro Then
                EnforceFreeTier()
                SaveSettings()
            End If
        End If
    End Sub

    ' Lock every preset that isn't known-free for the current tier.
    Private Sub UpdatePresetLocks()
        Dim pro = IsPro
        For Each tile In PresetTiles
            tile.IsLocked = Not pro AndAlso Not IsFreePreset(tile.Key)
        Next
    End Sub

    ' Drop back to the safe free configuration: force Simple mode, stop the
    ' track (finishing any take being recorded), deactivate every pedal, and
    ' land on a preset that's actually free.
    Private Sub EnforceFreeTier()
        ' Re-checked so that it never strips a Pro configuration.
        If IsPro Then Exit Sub
        If Not _isSimpleMode Then
            _isSimpleMode = True
            OnPropertyChanged(NameOf(IsSimpleMode))
            OnPropertyChanged(NameOf(IsAdvancedMode))
        End If
        If HasTrack Then
            ' The take is finished before the track stops, so a take in progress is completed
            ' rather than cut off.
            If IsTakeRecording Then FinishTake()
            StopTrack()
        End If
        For Each s In Pedals
            s.IsActive = False
        Next
        If Not IsFreePreset(SelectedPresetKey) Then
            ' Goes through the setter, so AllowPresetSelection and ApplyBuiltInPreset both run.
            SelectedPresetKey = DefaultFreePreset   ' -> ApplyBuiltInPreset
        End If
    End Sub

    ' Gate built-in preset selection: known-free presets and Pro load freely.
    ' A free install selecting a Pro-only preset is denied and signaled to the
    ' UI to show the marketing dialog; the view is told to re-read the
    ' unchanged property so the locked combo snaps back.
    Private Function AllowPresetSelection(key As String) As Boolean
        ' An empty or whitespace key is allowed, and the setter then stores it without applying a
        ' preset.
        If String.IsNullOrWhiteSpace(key) OrElse IsFreePreset(key) OrElse IsPro Then Return True
        RaiseEvent ProFeatureRequested(Me, $"The '{key}' sound")
        RevertSelectionLater(NameOf(SelectedPresetKey))
        Return False
    End Function

    ' Fire INotifyPropertyChanged on the *current* (reverted) value after the in-flight
    ' change settles, so the view re-reads and snaps the locked combo back.
    ' Deliberately Background priority so it runs after the whole bindings cascade.
    Private Sub RevertSelectionLater(propertyName As String)
        ' Raised immediately, then again at Background priority once the current binding update
        ' has finished. Without an application only the immediate one happens.
        OnPropertyChanged(propertyName)
        Dim app = System.Windows.Application.Current
        Dim dispatcher = app?.Dispatcher
        dispatcher?.BeginInvoke(DispatcherPriority.Background,
            New Action(Sub() OnPropertyChanged(propertyName)))
    End Sub

    ' ==================================================================
    ' MIDI (Pro)
    ' ==================================================================
    Public ReadOnly Property MidiDevices As New ObservableCollection(Of String)()

    Public ReadOnly Property MidiBindings As New ObservableCollection(Of MidiActionBinding)()

    ' Saved by name, so they must not start with "Pedal" (ShutdownMidi's LED filter).
    Private Const MidiActionNext As String = "NextPedal"
    Private Const MidiActionPrevious As String = "PreviousPedal"
    Private _preferredMidiDevice As String
    Private _midiError As String
    Private _reconnectTimer As DispatcherTimer
    Private _learnTimer As DispatcherTimer
    Private _learning As MidiActionBinding

    ' Fixed 6 pedals: Pedal1 .. Pedal6
    Private Shared Function PedalAction(index As Integer) As String
        Return "Pedal" & (index + 1)
    End Function

    Private Sub InitMidi()
        For i As Integer = 0 To 5
            MidiBindings.Add(New MidiActionBinding(PedalAction(i), $"Pedal {i + 1}"))
        Next
        MidiBindings.Add(New MidiActionBinding(MidiActionNext, "Next pedal"))
        MidiBindings.Add(New MidiActionBinding(MidiActionPrevious, "Previous pedal"))
        ' False skips saving while the bindings are first being built.
        ResetMidiBindingsToDefault(False)

        AddHandler _midi.MessageReceived, AddressOf OnMidiMessageFromDriver
        ' DeviceError may be raised off the UI thread, so the message is posted to it.
        AddHandler _midi.DeviceError, Sub(msg As String) PostToUi(Sub() SetMidiError(msg))
        RefreshMidiDevices()

        ' Live input-device management. Timer needs a Dispatcher, so skip in
        ' the design-time viewmodel (no application).
        If Application.Current IsNot Nothing Then
            ' Polls every 3 s for the preferred device to return.
            _reconnectTimer = New DispatcherTimer() With {.Interval = TimeSpan.FromSeconds(3)}
            AddHandler _reconnectTimer.Tick, AddressOf OnReconnectTick
            _reconnectTimer.Start()
        End If
    End Sub

    Private Sub ShutdownMidi()
        If _reconnectTimer IsNot Nothing Then _reconnectTimer.Stop()
        CancelMidiLearn()
        ' Extinguish feedback before dropping the output so the controller's
        ' LEDs power down with the app.
        If _midi.IsOutputOpen Then
            ' Only the six pedal bindings have LEDs. CC and Note bindings get value 0; Program
            ' Change bindings have no off message, so they get nothing.
            For Each b In MidiBindings.Where(Function(x) x.HasBinding AndAlso x.Action.StartsWith("Pedal"))
                ' Channel 0 is sent as channel 1, the same as in BuildFeedbackMessages.
                Dim ch = If(b.Channel > 0, b.Channel, 1)
                If b.Kind = MidiTriggerKind.ControlChange Then _midi.Send(MidiFootController.ControlChangeRaw(ch, b.Number, 0))
                If b.Kind = MidiTriggerKind.Note Then _midi.Send(MidiFootController.NoteOnRaw(ch, b.Number, 0))
            Next
        End If
        ' Disposed only after the off messages have been sent.
        _midi.Dispose()
    End Sub

    Public Property SelectedMidiDevice As String
        Get
            Return _selectedMidiDevice
        End Get
        Set(ByVal value As String)
            ' Null or empty is treated as choosing no device.
            If String.IsNullOrEmpty(value) Then value = MidiNoDevice
            ' Skip only when already on this choice AND either it's the
            ' no-device choice or the device is already open (so re-selecting
            ' a closed device re-opens it).
            If _selectedMidiDevice = value AndAlso (value = MidiNoDevice OrElse _midi.IsOpen) Then Return
            _selectedMidiDevice = value
            ' The preference outlives a failed open or an unplug. It is what the reconnect timer
            ' and RefreshMidiDevices try to restore, and what gets saved.
            _preferredMidiDevice = If(value = MidiNoDevice, Nothing, value)
            ' Cleared before Open so that a DeviceError raised during Open can fill it in, and the
            ' check below then keeps that more specific message.
            _midiError = Nothing
            If value = MidiNoDevice Then
                _midi.Close()
            ElseIf Not _midi.Open(value) AndAlso _midiError Is Nothing Then
                ' Driver supplied a more specific reason via DeviceError if it
                ' fired; otherwise show a generic one (e.g. another app holds the port).
                _midiError = "Couldn't open it — another app (e.g. a DAW) may be using it."
            End If
            OnPropertyChanged(NameOf(SelectedMidiDevice))
            RaiseMidiStatus()
            ' Attach to the controller's feedback (output) port so Pedal LEDs
            ' reflect the active state. Safe no-op for devices without LEDs.
            UpdateFeedbackOutput()
        End Set
    End Property

    Public ReadOnly Property IsMidiConnected As Boolean
        Get
            Return _midi.IsOpen
        End Get
    End Property

    Public ReadOnly Property MidiStatus As String
        Get
            If _midiError IsNot Nothing Then Return _midiError
            If _midi.IsOpen Then Return $"Connected: {_midi.DeviceName}"
            ' The list always holds the MidiNoDevice entry, so a count of 1 means no real device
            ' was enumerated.
            If MidiDevices.Count <= 1 Then
                Return "No MIDI devices found — plug in your foot controller and click Refresh."
            End If
            Return "No foot controller selected"
        End Get
    End Property

    Public ReadOnly Property MidiActivity As Boolean
        Get
            Return _midiActivity
        End Get
    End Property

    Private Sub SetMidiError(message As String)
        _midiError = message
        RaiseMidiStatus()
    End Sub

    Private Sub RaiseMidiStatus()
        OnPropertyChanged(NameOf(MidiStatus))
        OnPropertyChanged(NameOf(IsMidiConnected))
    End Sub

    Public Sub RefreshMidiDevices()
        Dim keep = _selectedMidiDevice
        Dim names = MidiFootController.GetDeviceNames()
        ' The selected device vanished. The selection falls back to no device before the list
        ' changes, but _preferredMidiDevice is kept so the device can reconnect when it returns.
        If keep <> MidiNoDevice AndAlso Not names.Contains(keep) Then
            _midi.Close()
            _selectedMidiDevice = MidiNoDevice
            OnPropertyChanged(NameOf(SelectedMidiDevice))
        End If
        ' The list is updated in place, as RefreshDevices keeps its audio entries: a cleared list
        ' would make the bound combo write Nothing into SelectedMidiDevice and close the device.
        If MidiDevices.Count = 0 Then MidiDevices.Add(MidiNoDevice)
        For i As Integer = MidiDevices.Count - 1 To 1 Step -1
            If Not names.Contains(MidiDevices(i)) Then MidiDevices.RemoveAt(i)
        Next
        For Each n In names
            ' Skips duplicate device names.
            If Not MidiDevices.Contains(n) Then MidiDevices.Add(n)
        Next
        ' Reconnect path: preferred intent is present now but the port is closed.
        ' Use the SelectedMidiDevice setter so its dedup logic honors "open it".
        If _preferredMidiDevice IsNot Nothing AndAlso Not _midi.IsOpen AndAlso MidiDevices.Contains(_preferredMidiDevice) Then
            Dim intent = _preferredMidiDevice
            ' Writes the field directly, with no notification, so the setter sees a change and
            ' runs its open logic.
            _selectedMidiDevice = MidiNoDevice  ' force the setter's branch logic
            SelectedMidiDevice = intent
        End If
        RaiseMidiStatus()
        RefreshMidiOutputs()
        ' Always re-derive the feedback output, not only on SelectedMidiDevice's
        ' Set path, so the output follows the refreshed device lists.
        UpdateFeedbackOutput()
    End Sub

    ' Polls for the preferred input device to come back after an unplug and
    ' reconnects to it once it reappears.
    Private Sub OnReconnectTick(sender As Object, e As EventArgs)
        ' Does nothing when there is no preference or the port is open, so device enumeration only
        ' happens while waiting for a reconnect.
        If _preferredMidiDevice Is Nothing OrElse _midi.IsOpen Then Return
        If MidiFootController.GetDeviceNames().Contains(_preferredMidiDevice) Then RefreshMidiDevices()
    End Sub

    Public Sub ResetMidiBindingsToDefault(Optional save As Boolean = True)
        CancelMidiLearn()
        For Each b In MidiBindings
            b.Clear()
        Next
        For i As Integer = 0 To 5
            ' Defaults: pedal i answers Program Change i on channel 0. Next and Previous stay
            ' unbound.
            MidiBindings(i).Assign(MidiTriggerKind.ProgramChange, 0, i)
        Next
        UpdatePedalMidiLabels()
        If save Then SaveSettings()
    End Sub

    Public Sub StartMidiLearn(action As String)
        CancelMidiLearn()
        Dim b = MidiBindings.FirstOrDefault(Function(x) x.Action = action)
        If b Is Nothing Then Return
        _learning = b
        b.IsLearning = True
        ' Self-expire after 15s so an abandoned Learn can't stay armed.
        If _learnTimer Is Nothing Then
            _learnTimer = New DispatcherTimer() With {.Interval = TimeSpan.FromSeconds(15)}
            AddHandler _learnTimer.Tick, Sub(s, e) CancelMidiLearn()
        End If
        ' Stop then Start restarts the full 15 s for each new Learn.
        _learnTimer.Stop()
        _learnTimer.Start()
        OnPropertyChanged(NameOf(IsMidiLearning))
    End Sub

    Public Sub StartMidiLearnForPedal(index As Integer)
        StartMidiLearn(PedalAction(index))
    End Sub

    Public Sub CancelMidiLearn()
        If _learnTimer IsNot Nothing Then _learnTimer.Stop()
        If _learning IsNot Nothing Then _learning.IsLearning = False
        _learning = Nothing
        OnPropertyChanged(NameOf(IsMidiLearning))
    End Sub

    Public ReadOnly Property IsMidiLearning As Boolean
        Get
            Return _learning IsNot Nothing
        End Get
    End Property

    Public Sub ClearMidiBinding(action As String)
        Dim b = MidiBindings.FirstOrDefault(Function(x) x.Action = action)
        If b Is Nothing Then Return
        b.Clear()
        UpdatePedalMidiLabels()
        SaveSettings()
    End Sub

    Private Sub OnMidiMessageFromDriver(info As MidiMessageInfo)
        PostToUi(Sub() HandleMidiMessage(info, Date.UtcNow))
    End Sub

    Public Sub HandleMidiMessage(info As MidiMessageInfo, now As Date)
        ' Free tier drops the message before the activity flash, so the indicator stays dark.
        If Not IsPro Then Return    ' free tier ignores foot controllers
        FlashMidiActivity()

        Dim isPress = IsFootswitchPress(info, now)

        If _learning IsNot Nothing Then
            ' A non-press leaves Learn armed, waiting for a real press.
            If Not isPress Then Return   ' a release/hold of a latching switch is not a press
            Dim target = _learning
            ' Learn is disarmed before assigning, so the message cannot be handled twice.
            CancelMidiLearn()
            ' One message -> one binding: clear same-trigger claims so action A
            ' can't also respond to a message that just became B's.
            For Each b In MidiBindings
                ' Runs before target.Assign, so the target itself is skipped and every other
                ' binding holding this trigger is cleared.
                If b IsNot target AndAlso b.Matches(info) Then b.Clear()
            Next
            target.Assign(info.Kind, info.Channel, info.Number)
            UpdatePedalMidiLabels()   ' refresh per-pedal MIDI labels
            SaveSettings()
            Return
        End If

        If Not isPress Then Return   ' releases / resets / holds never trigger
        ' If loaded settings bind one trigger to several actions, the first in list order wins.
        ' Only Learn removes duplicates.
        Dim action = MidiBindings.FirstOrDefault(Function(b) b.Matches(info))
        If action Is Nothing Then Return
        If action.Action = MidiActionNext Then
            StepPedal(+1)
            Return
        End If
        If action.Action = MidiActionPrevious Then
            StepPedal(-1)
            Return
        End If
        ' Relies on MidiBindings positions 0..5 being Pedal1..Pedal6 in order, as InitMidi adds
        ' them. Next and Previous sit after them and have already returned above.
        ActivatePedal(MidiBindings.IndexOf(action))
    End Sub

    ' Produces exactly one trigger per foot press.
    '  - Program Change: always fires.
    '  - Note: only Note-On fires; Note-Off is discarded (no latching on Note).
    '  - Control Change: the value is checked, not just the kind, tracked per
    '    channel and controller number. A high value (>= 64) fires on the
    '    low->high edge, or when it repeats more than 250 ms after the previous
    '    high value; repeats within 250 ms are swallowed. A low value fires only
    '    when it follows a high value that is more than 600 ms old.
    Private Function IsFootswitchPress(info As MidiMessageInfo, now As Date) As Boolean
        Select Case info.Kind
            Case MidiTriggerKind.ProgramChange : Return True
            ' A Note-On with velocity 0 is treated as a release, as the MIDI standard allows.
            Case MidiTriggerKind.Note : Return info.Value > 0
            Case Else                     ' ControlChange
                ' Packs channel and controller number into one dictionary key, which stays unique
                ' because a controller number (0..127) fits in the low 8 bits. For example,
                ' channel 1, controller 64 gives (1 << 8) Or 64 = 320.
                Dim key = (info.Channel << 8) Or info.Number
                ' Defaults for a pair not seen before: last = -1 makes a first high value fire and
                ' a first low value never fire. lastHigh = MinValue makes any time gap count as
                ' long.
                Dim last As Integer = -1, lastHigh As Date = Date.MinValue
                _ccLastValue.TryGetValue(key, last)
                _ccLastHigh.TryGetValue(key, lastHigh)
                ' Records the new value before deciding, so each message is judged against the one
                ' just before it. The 250 ms and 600 ms gaps are measured from the latest high
                ' value, not from the last time one fired.
                _ccLastValue(key) = info.Value
                If info.Value >= 64 Then
                    _ccLastHigh(key) = now
                    ' Fire on the low->high edge, or a sustained hold repeat.
                    Return last < 64 OrElse (now - lastHigh).TotalMilliseconds > 250
                Else
                    ' Release: report only a real transition from held.
                    Return last >= 64 AndAlso (now - lastHigh).TotalMilliseconds > 600
                End If
        End Select
    End Function

    Private Sub StepPedal(direction As Integer)
        ' Indexes of non-empty pedals, in Pedals order. Stepping skips empty slots.
        Dim nonEmpty = Pedals.Where(Function(p) Not p.IsEmpty).Select(Function(p) p.Index).ToList()
        If nonEmpty.Count = 0 Then Return
        Dim cur = Pedals.FirstOrDefault(Function(p) p.IsActive)
        ' Advance from the active pedal; from none, continue off an empty slot
        ' so direction matters (-1 wraps to the last). Wrap either way.
        Dim curPos = If(cur Is Nothing, If(direction > 0, -1, 0), nonEmpty.IndexOf(cur.Index))
        ' VB Mod keeps the sign of the dividend, so Count is added before the second Mod to keep
        ' the index in 0..Count-1. With 3 non-empty pedals and curPos 0, stepping -1 gives (-1 Mod
        ' 3 + 3) Mod 3 = 2, the last one.
        Dim pos = ((curPos + direction) Mod nonEmpty.Count + nonEmpty.Count) Mod nonEmpty.Count
        ActivatePedal(nonEmpty(pos))
    End Sub

    Private Sub FlashMidiActivity()
        _midiActivity = True
        OnPropertyChanged(NameOf(MidiActivity))
        If _activityTimer Is Nothing Then
            ' Each message restarts the 150 ms timer, so a stream of messages keeps the indicator
            ' lit.
            _activityTimer = New DispatcherTimer() With {.Interval = TimeSpan.FromMilliseconds(150)}
            AddHandler _activityTimer.Tick, Sub(s, e)
                                                _midiActivity = False
                                                OnPropertyChanged(NameOf(MidiActivity))
                                            End Sub
        End If
        _activityTimer.Stop()
        _activityTimer.Start()
    End Sub

    ' Push each pedal's bound trigger into its MIDI label so the user can read
    ' at a glance which controller switch drives the slot. Run any time the
    ' bindings change.
    Private Sub UpdatePedalMidiLabels()
        ' Covers at most six pedals, and fewer if Pedals holds fewer.
        For i As Integer = 0 To Math.Min(6, Pedals.Count) - 1
            Dim b = MidiBindings.FirstOrDefault(Function(x) x.Action = PedalAction(i))
            Pedals(i).MidiLabel = If(b IsNot Nothing AndAlso b.HasBinding, "MIDI " & b.ShortText, Nothing)
        Next
        ' Bindings can change live (learn / clear / device load / reset), so
        ' keep the controller's LEDs in sync with the current set.
        SendPedalFeedback()
    End Sub

    Public ReadOnly Property MidiOutputChoices As New ObservableCollection(Of String)()

    Public Property MidiOutputChoice As String
        Get
            Return _midiOutputChoice
        End Get
        Set(ByVal value As String)
            If String.IsNullOrEmpty(value) Then value = MidiOutAuto
            If _midiOutputChoice = value Then Return
            _midiOutputChoice = value
            OnPropertyChanged(NameOf(MidiOutputChoice))
            UpdateFeedbackOutput()
        End Set
    End Property

    Public ReadOnly Property MidiFeedbackStatus As String
        Get
            If _midiOutputChoice = MidiOutNone Then Return "LED feedback off"
            If _midi.IsOutputOpen Then Return $"Lighting LEDs on: {_midi.OutputName}"
            If _midiOutputChoice = MidiOutAuto Then
                Return If(_midi.IsOpen,
                          "No matching MIDI output found for this controller — pick one above if it has LEDs.",
                          "Connect a controller to light its LEDs.")
            End If
            Return "Couldn't open that MIDI output."
        End Get
    End Property

    Private Sub RefreshMidiOutputs()
        Dim keep = _midiOutputChoice
        MidiOutputChoices.Clear()
        MidiOutputChoices.Add(MidiOutAuto)
        MidiOutputChoices.Add(MidiOutNone)
        For Each n In MidiFootController.GetOutputNames()
            If Not MidiOutputChoices.Contains(n) Then MidiOutputChoices.Add(n)
        Next
        ' A saved output that isn't plugged in stays listed, so it remains selected and is saved
        ' again.
        If Not MidiOutputChoices.Contains(keep) Then MidiOutputChoices.Add(keep)
        ' Reassigned after Clear in case the bound combo pushed a value, which the setter would
        ' turn into MidiOutAuto.
        _midiOutputChoice = keep
        OnPropertyChanged(NameOf(MidiOutputChoice))
    End Sub

    Private Function ResolveFeedbackOutput() As String
        If _midiOutputChoice = MidiOutNone Then Return Nothing
        Dim outs = MidiFootController.GetOutputNames()
        If _midiOutputChoice <> MidiOutAuto Then
            Return If(outs.Contains(_midiOutputChoice), _midiOutputChoice, Nothing)
        End If
        ' Common case: the feedback output on the same controller is named the
        ' opposite way, e.g. "MIDIIN5 (Controller)" (input) and "MIDIOUT5 (Controller)"
        ' (output). Match exactly first, then by name after flipping an In/Out
        ' token.
        Dim inName = _midi.DeviceName
        If inName Is Nothing Then Return Nothing
        If outs.Contains(inName) Then Return inName
        ' For example, "MIDIIN5 (Controller)" becomes "MIDIOUT5 (Controller)", and "Foot In"
        ' becomes "Foot Out".
        Dim swapped = inName.Replace("MIDIIN", "MIDIOUT").Replace("MIDI IN", "MIDI OUT").Replace(" In", " Out")
        If outs.Contains(swapped) Then Return swapped
        Return Nothing
    End Function

    Private Sub UpdateFeedbackOutput()
        Dim want = ResolveFeedbackOutput()
        If want Is Nothing Then
            _midi.CloseOutput()
        ElseIf Not _midi.IsOutputOpen OrElse _midi.OutputName <> want Then
            _midi.OpenOutput(want)
        End If
        OnPropertyChanged(NameOf(MidiFeedbackStatus))
        SendPedalFeedback()
    End Sub

    ' Raw feedback messages that bring the controller's state to match the
    ' active pedal. Pure so the feedback logic stays testable without a MIDI port.
    Public Function BuildFeedbackMessages() As List(Of Integer)
        Dim msgs As New List(Of Integer)
        For i As Integer = 0 To Math.Min(6, Pedals.Count) - 1
            Dim b = MidiBindings.FirstOrDefault(Function(x) x.Action = PedalAction(i))
            If b Is Nothing OrElse Not b.HasBinding Then Continue For
            Dim active = Pedals(i).IsActive
            Dim ch = If(b.Channel > 0, b.Channel, 1)
            Select Case b.Kind
                Case MidiTriggerKind.ControlChange
                    ' 127 lights the LED for the active pedal and 0 turns it off for the others.
                    msgs.Add(MidiFootController.ControlChangeRaw(ch, b.Number, If(active, 127, 0)))
                Case MidiTriggerKind.Note
                    msgs.Add(MidiFootController.NoteOnRaw(ch, b.Number, If(active, 127, 0)))
                Case MidiTriggerKind.ProgramChange
                    ' Sent only for the active pedal; nothing for an inactive one.
                    If active Then msgs.Add(MidiFootController.ProgramChangeRaw(ch, b.Number))
            End Select
        Next
        Return msgs
    End Function

    Private Sub SendPedalFeedback()
        If Not _midi.IsOutputOpen Then Return
        For Each m In BuildFeedbackMessages()
            _midi.Send(m)
        Next
    End Sub

    Private Sub ApplyMidiSettings(deviceName As String, bindings As List(Of MidiBindingData), outputChoice As String)
        If Not String.IsNullOrEmpty(outputChoice) Then
            ' Set before RefreshMidiOutputs so that its keep picks it up and lists it even when
            ' the port is absent.
            _midiOutputChoice = outputChoice
            RefreshMidiOutputs()
        End If
        If bindings IsNot Nothing Then
            ' Every binding is cleared first, so actions missing from the saved list load unbound.
            ' Saved actions with no matching name are ignored.
            For Each b In MidiBindings : b.Clear() : Next
            For Each d In bindings
                Dim ab = MidiBindings.FirstOrDefault(Function(x) x.Action = d.Action)
                ' Numbers outside 0..127 are skipped. Channels are clamped to 0..16, so 20 becomes
                ' 16 and -3 becomes 0.
                If ab IsNot Nothing AndAlso d.Number >= 0 AndAlso d.Number <= 127 Then
                    ab.Assign(d.Kind, Math.Max(0, Math.Min(16, d.Channel)), d.Number)
                End If
            Next
        End If
        UpdatePedalMidiLabels()
        ' On a fresh load the controller may not be in the device list yet, so
        ' record the intent and let RefreshMidiDevices honor it once it appears.
        If Not String.IsNullOrEmpty(deviceName) AndAlso deviceName <> MidiNoDevice Then
            _preferredMidiDevice = deviceName
            If MidiDevices.Contains(deviceName) Then
                SelectedMidiDevice = deviceName
            Else
                RaiseMidiStatus()
            End If
        End If
    End Sub

    Private Function MidiBindingsForSave() As List(Of MidiBindingData)
        Return MidiBindings.Select(Function(b) b.ToData()).ToList()
    End Function

    Private Function MidiDeviceForSave() As String
        ' Saves the intended device rather than the open one, so an unplugged controller is still
        ' remembered.
        Return _preferredMidiDevice
    End Function

    Private Function MidiOutputForSave() As String
        Return _midiOutputChoice
    End Function

    ' ==================================================================
    ' Effects, presets and audio settings
    ' ==================================================================
    Public ReadOnly Property Effects As ObservableCollection(Of EffectItemViewModel)

    Public ReadOnly Property Master As MasterGainEffect

    Public ReadOnly Property MasterOut As MasterGainEffect

    Public ReadOnly Property BuiltInPresets As ObservableCollection(Of String)

    Public Property SelectedPresetKey As String
        Get
            Return _selectedPresetKey
        End Get
        Set(ByVal value As String)
            ' AllowPresetSelection runs only for a real change; re-setting the same key never
            ' triggers the Pro prompt.
            If _selectedPresetKey <> value AndAlso AllowPresetSelection(value) Then
                _selectedPresetKey = value
                OnPropertyChanged(NameOf(SelectedPresetKey))
                If Not String.IsNullOrWhiteSpace(value) Then
                    ApplyBuiltInPreset(value)
                End If
            End If
        End Set
    End Property

    Public ReadOnly Property InputDevices As ObservableCollection(Of DeviceInfo)

    Public ReadOnly Property OutputDevices As ObservableCollection(Of DeviceInfo)

    Public Property UseAsio As Boolean
        Get
            Return _useAsio
        End Get
        Set(ByVal value As Boolean)
            If _useAsio <> value Then
                _useAsio = value
                OnPropertyChanged(NameOf(UseAsio))
                OnPropertyChanged(NameOf(IsWasapiSettingsEnabled))
                OnPropertyChanged(NameOf(IsAsioSettingsEnabled))
                OnPropertyChanged(NameOf(LatencySummary))
            End If
        End Set
    End Property

    Public ReadOnly Property AsioDrivers As ObservableCollection(Of String)

    Public Property SelectedAsioDriver As String
        Get
            Return _selectedAsioDriver
        End Get
        Set(ByVal value As String)
            If _selectedAsioDriver <> value Then
                _selectedAsioDriver = value
                OnPropertyChanged(NameOf(SelectedAsioDriver))
            End If
        End Set
    End Property

    Public ReadOnly Property SampleRateOptions As ObservableCollection(Of Integer)

    Public ReadOnly Property BufferSizeOptions As ObservableCollection(Of Integer)

    Public ReadOnly Property ChannelOptions As ObservableCollection(Of Integer)

    Public ReadOnly Property QualityPresets As ObservableCollection(Of String)

    Public Property WasapiExclusive As Boolean
        Get
            Return _wasapiExclusive
        End Get
        Set(ByVal value As Boolean)
            If _wasapiExclusive <> value Then
                _wasapiExclusive = value
                OnPropertyChanged(NameOf(WasapiExclusive))
                EnsureEngineSettingsApplied()
                OnPropertyChanged(NameOf(LatencySummary))
            End If
        End Set
    End Property

    Public Property SampleRate As Integer
        Get
            Return _sampleRate
        End Get
        Set(ByVal value As Integer)
            If _sampleRate <> value Then
                _sampleRate = value
                OnPropertyChanged(NameOf(SampleRate))
                ' While running, the change is flagged as pending and the recording-guard bindings
                ' are refreshed.
                If IsRunning Then
                    _formatChangePending = True
                    OnPropertyChanged(NameOf(FormatChangePending))
                    OnPropertyChanged(NameOf(RecordingGuardVisible))
                    OnPropertyChanged(NameOf(RecordingGuardMessage))
                End If
                EnsureEngineSettingsApplied()
                OnPropertyChanged(NameOf(LatencySummary))
            End If
        End Set
    End Property

    Public Property BufferSize As Integer
        Get
            Return _bufferSize
        End Get
        Set(ByVal value As Integer)
            If _bufferSize <> value Then
                _bufferSize = value
                OnPropertyChanged(NameOf(BufferSize))
                If IsRunning Then
                    _formatChangePending = True
                    OnPropertyChanged(NameOf(FormatChangePending))
                    OnPropertyChanged(NameOf(RecordingGuardVisible))
                    OnPropertyChanged(NameOf(RecordingGuardMessage))
                End If
                EnsureEngineSettingsApplied()
                OnPropertyChanged(NameOf(LatencySummary))
            End If
        End Set
    End Property

    Public Property Channels As Integer
        Get
            Return _channels
        End Get
        Set(ByVal value As Integer)
            ' Clamped to 1..2 before comparing, so 6 becomes 2 and 0 becomes 1, and repeated
            ' out-of-range values cause no notification.
            Dim v = Math.Max(1, Math.Min(2, value))
            If _channels <> v Then
                _channels = v
                OnPropertyChanged(NameOf(Channels))
                If IsRunning Then
                    _formatChangePending = True
                    OnPropertyChanged(NameOf(FormatChangePending))
                    OnPropertyChanged(NameOf(RecordingGuardVisible))
                    OnPropertyChanged(NameOf(RecordingGuardMessage))
                End If
                EnsureEngineSettingsApplied()
                OnPropertyChanged(NameOf(LatencySummary))
            End If
        End Set
    End Property

    Public Property WasapiLatencyMs As Integer
        Get
            Return _wasapiLatencyMs
        End Get
        Set(ByVal value As Integer)
            ' Clamped to 5..200 ms before comparing, so 1 becomes 5 and 500 becomes 200.
            Dim v = Math.Max(5, Math.Min(200, value))
            If _wasapiLatencyMs <> v Then
                _wasapiLatencyMs = v
                OnPropertyChanged(NameOf(WasapiLatencyMs))
                If IsRunning Then
                    _formatChangePending = True
                    OnPropertyChanged(NameOf(FormatChangePending))
                    OnPropertyChanged(NameOf(RecordingGuardVisible))
                    OnPropertyChanged(NameOf(RecordingGuardMessage))
                End If
                EnsureEngineSettingsApplied()
                OnPropertyChanged(NameOf(LatencySummary))
            End If
        End Set
    End Property

End Class
