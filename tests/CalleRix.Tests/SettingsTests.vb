''' <summary>
''' Round-trips an AppSettings holding scalar fields, pedals and MIDI bindings through SimpleJson,
''' then checks the text and the binding fields that come back.
''' </summary>
Public Class SettingsTests
    <Fact>
    Public Sub SimpleJsonRoundTripsAppSettingsWithPedalsAndMidiBindings()
        Dim bound As New MidiActionBinding("next", "Next")
        bound.Assign(MidiTriggerKind.ControlChange, 2, 64)
        ' The first pedal's ChainJson contains quotes and a line feed that must be escaped and
        ' restored exactly, while the second pedal and second binding keep their defaults.
        Dim s As New AppSettings With {
            .FirstRunCompleted = True, .SimpleMode = False, .InputDeviceId = "{in}", .SampleRate = 44100,
            .InputGainDb = 6.5F, .MidiDevice = "Foot", .TrackVolume = 0.3F,
            .Pedals = New List(Of PedalData) From {New PedalData With {.Name = "Lead", .ChainJson = "{""Effects"": [" & vbLf & "]}"}, New PedalData()},
            .MidiBindings = New List(Of MidiBindingData) From {bound.ToData(), New MidiActionBinding("prev", "Previous").ToData()}}
        Dim json = SimpleJson.Serialize(s)
        Dim back = SimpleJson.Deserialize(Of AppSettings)(json)
        ' Writing what was read gives the same text, so nothing set above was lost or changed.
        Assert.Equal(json, SimpleJson.Serialize(back))
        ' The chain text is also compared directly, since it is JSON kept as a string.
        Assert.Equal(s.Pedals(0).ChainJson, back.Pedals(0).ChainJson)
        ' The binding that was never assigned comes back as ProgramChange on channel 0 with number
        ' −1, just as ToData wrote it.
        Assert.Equal({"next", "ControlChange", "2", "64", "prev", "ProgramChange", "0", "-1"},
                     back.MidiBindings.SelectMany(Function(b) {b.Action, b.Kind.ToString(), CStr(b.Channel), CStr(b.Number)}))
    End Sub
End Class
