Imports System.ComponentModel
Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Text.Json
Imports System.Windows.Threading

Partial Public Class MainViewModel
    Implements INotifyPropertyChanged

    ' --- Intensity (one control: how hard effects lean on the vocal) ----
    Public Const MinIntensity As Single = 0.1F
    ''' <summary>
    ''' ApplyChainPreset clamps preset intensity to this range, so a stored 2.0 loads as 1.5 and a
    ''' stored 0.05 loads as 0.1.
    ''' </summary>
    Public Const MaxIntensity As Single = 1.5F

    ' --- MIDI activity LED -----------------------------------------------
    Private _activityTimer As DispatcherTimer
    Private _midiActivity As Boolean

    ' --- Built-in preset persistence key ---------------------------------
    Private _selectedPresetKey As String
    ''' <summary>
    ''' This reserved key in EffectPreset.Parameters holds a VST effect's values keyed by parameter
    ''' index. It sits beside the reflected property names, so ApplyChainPreset reads it separately
    ''' from the property loop.
    ''' </summary>
    Private Const VstParamsKey As String = "VstParameters"

    ' ---- Preset save/load --------------------------------------------
    Public Function BuildChainPreset() As ChainPreset
        ' Captures master input gain, master output gain and intensity, plus one EffectPreset per
        ' chain entry in chain order, so ApplyChainPreset can rebuild the same order.
        Dim preset As New ChainPreset With {
            .Effects = New List(Of EffectPreset),
            .MasterGainDb = Me.Master.GainDb,
            .MasterOutputGainDb = Me.MasterOut.GainDb,
            .Intensity = _intensity
        }
        For Each vm In Me.Effects
            Dim e = vm.Effect
            ' The type is stored by full name because ApplyChainPreset resolves it with
            ' Assembly.GetType on the assembly that defines IAudioEffect.
            Dim ep As New EffectPreset With {
                .Type = e.GetType().FullName,
                .Name = e.Name,
                .Bypassed = e.Bypassed,
                .Parameters = New Dictionary(Of String, Object)
            }
            For Each prop In GetPresetProperties(e.GetType())
                ' Values are stored as live objects. After a JSON round trip they come back as
                ' JsonElement, which ConvertPresetValue unwraps against the property's type.
                ep.Parameters(prop.Name) = prop.GetValue(e)
            Next

            ' VST plugins: persist the chosen DLL and every parameter value so
            ' the patch loads back exactly as it was set.
            Dim vstFx = TryCast(e, VstEffect)
            If vstFx IsNot Nothing Then
                ' A plugin parameter at index 3 with value 0.25 is stored as entry "3" → 0.25. The
                ' index is formatted with invariant culture so it parses back the same on any
                ' locale.
                ep.Parameters(VstParamsKey) = vstFx.Parameters.
                    ToDictionary(Function(x) x.Index.ToString(CultureInfo.InvariantCulture),
                                 Function(x) x.Value)
            End If

            preset.Effects.Add(ep)
        Next
        Return preset
    End Function

    ''' <summary>
    ''' Builds the whole new effect list first and only then swaps it into Effects, so entries that
    ''' cannot be resolved are skipped rather than aborting the load.
    ''' </summary>
    Public Sub ApplyChainPreset(preset As ChainPreset, Optional displayKey As String = Nothing)
        ' A null preset or null effect list leaves the current chain, gains and intensity
        ' untouched.
        If preset Is Nothing OrElse preset.Effects Is Nothing Then Return
        Dim asm = GetType(IAudioEffect).Assembly
        Dim newChain As New List(Of IAudioEffect)
        For Each ep In preset.Effects
            If ep Is Nothing OrElse String.IsNullOrWhiteSpace(ep.Type) Then Continue For
            ' Assembly.GetType returns Nothing for names it does not know, so types outside this
            ' assembly or under another name are dropped.
            Dim t = asm.GetType(ep.Type)
            If t Is Nothing OrElse t.IsAbstract OrElse
               Not GetType(IAudioEffect).IsAssignableFrom(t) Then Continue For
            ' The master sits outside the Effects chain, so a MasterGainEffect entry is never
            ' added to it.
            If t Is GetType(MasterGainEffect) Then Continue For ' master is a field
            ' Activator.CreateInstance below needs a parameterless constructor; types without one
            ' are skipped.
            If t.GetConstructor(Type.EmptyTypes) Is Nothing Then Continue For
            Dim fx = DirectCast(Activator.CreateInstance(t), IAudioEffect)
            If ep.Parameters IsNot Nothing Then
                For Each prop In GetPresetProperties(t)
                    Dim raw As Object = Nothing
                    ' Properties missing from the preset keep the values the constructor gave
                    ' them.
                    If ep.Parameters.TryGetValue(prop.Name, raw) Then
                        Dim v = ConvertPresetValue(raw, prop.PropertyType)
                        If v IsNot Nothing Then
                            ' A value the setter rejects is ignored, so one bad parameter does not
                            ' lose the whole effect.
                            Try : prop.SetValue(fx, v) : Catch : End Try
                        End If
                    End If
                Next
            End If

            ' VST plugins: load the plugin named by the preset, then restore
            ' every parameter so the patch recreates exactly.
            Dim vstFx = TryCast(fx, VstEffect)
            ' PluginPath was set by the property loop above. The plugin is reloaded and its values
            ' restored only when that file exists; otherwise the saved VST values are not applied.
            If vstFx IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(vstFx.PluginPath) AndAlso
               File.Exists(vstFx.PluginPath) Then
                vstFx.Reload(vstFx.PluginPath)
                Dim rawVstParams As Object = Nothing
                If ep.Parameters IsNot Nothing AndAlso
                   ep.Parameters.TryGetValue(VstParamsKey, rawVstParams) Then
                    ' Built in memory; the dictionary survives in-process.
                    Dim valuesByIndex = TryCast(rawVstParams, Dictionary(Of String, Single))
                    ' A preset built by BuildChainPreset in this process still holds the original
                    ' Dictionary(Of String, Single).
                    If valuesByIndex IsNot Nothing Then
                        For Each kv In valuesByIndex
                            Dim idx As Integer
                            ' Keys that are not integers, and indexes the loaded plugin does not
                            ' expose, are skipped.
                            If Integer.TryParse(kv.Key, NumberStyles.Integer,
                                                CultureInfo.InvariantCulture, idx) Then
                                Dim p = vstFx.Parameters.FirstOrDefault(
                                    Function(x) x.Index = idx)
                                If p IsNot Nothing Then
                                    p.Value = kv.Value
                                End If
                            End If
                        Next
                        ' Arrived from JSON: each value is a JsonElement.
                    ElseIf TypeOf rawVstParams Is JsonElement Then
                        Dim je = DirectCast(rawVstParams, JsonElement)
                        ' Only an object is read, and only numeric members with integer names are
                        ' applied.
                        If je.ValueKind = JsonValueKind.Object Then
                            For Each jp In je.EnumerateObject()
                                Dim idx As Integer
                                If Integer.TryParse(jp.Name, NumberStyles.Integer,
                                                    CultureInfo.InvariantCulture, idx) AndAlso
                                   jp.Value.ValueKind = JsonValueKind.Number Then
                                    Dim p = vstFx.Parameters.FirstOrDefault(
                                        Function(x) x.Index = idx)
                                    If p IsNot Nothing Then
                                        p.Value = jp.Value.GetSingle()
                                    End If
                                End If
                            Next
                        End If
                    End If
                End If
            End If

            ' An empty saved name keeps the name the effect was constructed with.
            If Not String.IsNullOrEmpty(ep.Name) Then fx.Name = ep.Name
            fx.Bypassed = ep.Bypassed
            newChain.Add(fx)
        Next

        ' The old effects are captured before clearing, so ReleaseRemovedEffects can release them
        ' once the new chain is in place.
        Dim removed = Me.Effects.Select(Function(vm) vm.Effect).ToList()
        Me.Effects.Clear()
        For Each fx In newChain
            Me.Effects.Add(New EffectItemViewModel(fx))
        Next
        Me.MasterOut.GainDb = preset.MasterOutputGainDb

        ' Master intensity (absent in older presets → 1.0, which was the
        ' pre-intensity behaviour of those presets).
        _intensity = Math.Max(MinIntensity, Math.Min(MaxIntensity,
            If(preset.Intensity > 0F, preset.Intensity, 1.0F)))
        ' Runs after both the chain swap and the intensity clamp, so it sees the new effects and
        ' the new value.
        RebuildIntensityTargets(True)
        OnPropertyChanged(NameOf(Intensity))

        ' A key that is not a built-in preset clears the selection instead of showing a stale
        ' name.
        _selectedPresetKey = If(displayKey IsNot Nothing AndAlso
                                BuiltInPresets.Contains(displayKey),
                                displayKey, Nothing)
        OnPropertyChanged(NameOf(SelectedPresetKey))

        Me.MarkPedalActive(-1)
        Me.ReleaseRemovedEffects(removed)
        Me.PushChainToEngine()
    End Sub

    ''' <summary>
    ''' Any value it cannot convert, including one that throws, becomes Nothing, and the caller then
    ''' leaves the property as it was. For example, a JSON number 440.7 for an Integer property goes
    ''' through GetDouble and CInt to 441. An enum accepts a name, matched case-insensitively, or an
    ''' integer.
    ''' </summary>
    Private Shared Function ConvertPresetValue(raw As Object, target As Type) As Object
        Try
            If raw Is Nothing Then Return Nothing
            ' JSON values arrive as JsonElement; unwrap them per the target.
            If TypeOf raw Is JsonElement Then
                Dim je = DirectCast(raw, JsonElement)
                If target Is GetType(String) Then
                    Return If(je.ValueKind = JsonValueKind.String, je.GetString(), Nothing)
                ElseIf target Is GetType(Boolean) Then
                    If je.ValueKind = JsonValueKind.True Then Return True
                    If je.ValueKind = JsonValueKind.False Then Return False
                    Return Nothing
                ElseIf target.IsEnum Then
                    Return If(je.ValueKind = JsonValueKind.String,
                              [Enum].Parse(target, je.GetString(), True),
                              [Enum].ToObject(target, je.GetInt32()))
                ElseIf je.ValueKind = JsonValueKind.Number Then
                    If target Is GetType(Single) Then Return je.GetSingle()
                    If target Is GetType(Double) Then Return je.GetDouble()
                    If target Is GetType(Integer) Then Return CInt(je.GetDouble())
                End If
                ' JSON kinds that do not match the target, such as a string for a Single, fall
                ' through to Nothing.
                Return Nothing
            End If

            ' In-process values that are not JsonElement go through Convert.ChangeType, so a
            ' Double 0.5 can fill a Single property.
            Return Convert.ChangeType(raw, target, CultureInfo.InvariantCulture)
        Catch
            Return Nothing
        End Try
    End Function

    ' ---- Intensity scaling targets -------------------------------------
    Private NotInheritable Class IntensityTarget
        Public Effect As IAudioEffect
        Public Prop As PropertyInfo
        Public Kind As ScaleKind
        Public Base As Double
        Public LastSet As Double
    End Class

    ' ---- Input calibration ---------------------------------------------
    Private _calibrating As Boolean
    ''' <summary>
    ''' Reset to 0 before each listening window and read after it as the peak linear level.
    ''' </summary>
    Private _calibrationMax As Single
    ' Listens for the given time, then sets the input gain so the loudest
    ' peak lands at -6 dB. Returns Nothing when nothing was heard.
    Public Async Function CalibrateInputAsync(seconds As Double) As Task(Of Double?)
        If Not IsRunning Then Start()
        _calibrationMax = 0F
        _calibrating = True
        Try
            Await Task.Delay(TimeSpan.FromSeconds(seconds))
        Finally
            ' Finally clears the flag even if the wait throws, so sampling never stays switched
            ' on.
            _calibrating = False
        End Try
        ' A threshold of 0.003 linear is about -50.5 dB. Anything quieter counts as silence and
        ' leaves the gain unchanged.
        If _calibrationMax < 0.003F Then Return Nothing
        Dim peakDb = 20.0 * Math.Log10(_calibrationMax)
        ' A peak of 0.1 (-20 dB) gives +14 dB, and a peak of 0.9 (about -0.9 dB) gives about -5.1
        ' dB. A peak of 0.01 (-40 dB) would need +34 dB but is clamped to +24.
        Dim gainDb = Math.Max(-24.0, Math.Min(24.0, -6.0 - peakDb))
        Master.GainDb = CSng(Math.Round(gainDb, 1))
        Return Master.GainDb
    End Function

    ' ---- Key detection from singing ------------------------------------
    Public Async Function DetectKeyFromSingingAsync() As Task(Of KeyEstimate?)
        ' A second call while listening returns Nothing at once instead of starting another
        ' session.
        If _keyListening Then Return Nothing
        If Not IsRunning Then Start()
        _keyDetector.Clear()
        _keyPitch = Nothing
        _keyLastF0 = 0.0
        _keyListening = True
        OnPropertyChanged("IsKeyListening")
        ' The handler is attached only for the listening window and is removed in Finally, even if
        ' the loop throws.
        AddHandler _engine.PreBuffer, AddressOf OnKeyListenBuffer
        Try
            ' Counts down one second per pass and stops early once the detector has at least 12.0
            ' weight and a confident estimate.
            For remaining = KeyListenSeconds To 1 Step -1
                KeyDetectStatus = String.Format("Listening… sing your song's verse and chorus ({0}s)", remaining)
                Await Task.Delay(1000)
                If _keyDetector.TotalWeight >= 12.0 AndAlso _keyDetector.Estimate().IsConfident Then Exit For
            Next
        Finally
            RemoveHandler _engine.PreBuffer, AddressOf OnKeyListenBuffer
            _keyListening = False
            OnPropertyChanged("IsKeyListening")
        End Try

        Dim detected = _keyDetector.Estimate()
        ' With fewer than 4 notes heard, no key is applied and the user is asked to retry.
        If detected.NotesHeard < 4.0 Then
            KeyDetectStatus = "Didn't hear enough singing — try again and sing a little longer."
            Return Nothing
        End If
        ApplyDetectedKey(detected)
        KeyDetectStatus = If(detected.IsConfident,
                             String.Format("Key set to {0} (same notes as {1})", detected.Name, detected.RelativeName),
                             String.Format("Key set to {0} — if some notes sound off, try {1}", detected.Name, detected.AltName))
        Return detected
    End Function

    ' ---- Backing track -------------------------------------------------
    Public Async Function LoadTrackAsync(filePath As String) As Task
        ' Rejects the call while another load or resample is running, or when RequirePro fails.
        ' Any take in progress is finished and the current track is stopped before it is replaced.
        If _trackBusy OrElse Not RequirePro("Cover mode (backing tracks and takes)") Then Return
        If _takeActive Then FinishTake()
        If _track IsNot Nothing Then _track.IsPlaying = False
        _trackBusy = True
        _trackKey = Nothing
        RaiseTrackChanged()
        Try
            ' Decodes at the engine's actual rate when running, otherwise at the configured
            ' SampleRate. SyncTrackRate re-decodes if the two later differ.
            Dim rate = If(IsRunning, _engine.ActualSampleRate, SampleRate)
            Dim loaded = Await Task.Run(Function() BackingTrack.Load(filePath, rate))
            loaded.Volume = _trackVolume
            _track = loaded
            _engine.Track = loaded
            TakeStatus = Nothing
            EnsureTrackTimer()
            Dim key = Await Task.Run(Function() loaded.EstimateKey())
            ' The key is stored only if no other track replaced this one while the estimate ran.
            If _track Is loaded Then
                _trackKey = key
            End If
        Finally
            _trackBusy = False
            RaiseTrackChanged()
        End Try
    End Function

    ' Re-decodes the backing track when the engine runs at another sample rate.
    Private Async Sub SyncTrackRate()
        ' Takes a snapshot because _track can change during the await below.
        Dim current = _track
        If current Is Nothing OrElse Not IsRunning Then Return
        Dim rate = _engine.ActualSampleRate
        ' When the rates already match, the same track is just reattached to the engine.
        If rate = current.SampleRate Then
            _engine.Track = current
            Return
        End If
        Dim wasPlaying = current.IsPlaying
        ' Paused while resampling, and the earlier play state is restored on the new copy.
        current.IsPlaying = False
        _trackBusy = True
        RaiseTrackChanged()
        Try
            Dim resampled = Await Task.Run(Function() current.Resample(rate))
            ' If another track was loaded meanwhile, the resampled copy is discarded.
            If _track Is current Then
                _track = resampled
                _engine.Track = resampled
                resampled.IsPlaying = wasPlaying
            End If
        Finally
            _trackBusy = False
            RaiseTrackChanged()
        End Try
    End Sub
End Class
