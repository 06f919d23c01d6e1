Imports System.Text.Json

Public Class ChainPresetTests
    <Fact>
    Public Sub ChainPresetRoundTripsThroughSimpleJson()
        ' The preset covers each kind of parameter value a chain stores: single, Boolean, string,
        ' enum, and a nested string-to-single dictionary whose keys are index text.
        Dim preset As New ChainPreset With {
            .MasterGainDb = 3, .MasterOutputGainDb = -2, .Intensity = 0.5F,
            .Effects = New List(Of EffectPreset) From {New EffectPreset With {
                .Type = GetType(CompressorEffect).FullName, .Name = "Comp", .Bypassed = True,
                .Parameters = New Dictionary(Of String, Object) From {
                    {"Ratio", 4.5F}, {"PingPong", True}, {"Scale", "Minor"},
                    {"PitchQuality", AutoTuneEffect.PitchMode.LowLatency},
                    {"VstParameters", New Dictionary(Of String, Single) From {{"3", 0.25F}}}}}}}

        ' Serialize and Deserialize run in turn on the same preset, and the checks below show what
        ' each kind of value turns into after the trip.
        Dim back = SimpleJson.Deserialize(Of ChainPreset)(SimpleJson.Serialize(preset))

        Assert.Equal(3.0F, back.MasterGainDb)
        Assert.Equal(-2.0F, back.MasterOutputGainDb)
        Assert.Equal(0.5F, back.Intensity)
        Dim ep = back.Effects.Single()
        Assert.Equal("Comp", ep.Name)
        Assert.True(ep.Bypassed)
        ' Type is stored as the full name text, so it is resolved through the assembly that holds
        ' IAudioEffect, and Assert.Same shows the lookup gives back CompressorEffect itself.
        Assert.Same(GetType(CompressorEffect), GetType(IAudioEffect).Assembly.GetType(ep.Type))
        ' Every value comes back as a JsonElement, which ApplyChainPreset unwraps by kind.
        Assert.Equal(4.5F, DirectCast(ep.Parameters("Ratio"), JsonElement).GetSingle())
        Assert.Equal(JsonValueKind.True, DirectCast(ep.Parameters("PingPong"), JsonElement).ValueKind)
        Assert.Equal("Minor", DirectCast(ep.Parameters("Scale"), JsonElement).GetString())
        Dim mode = DirectCast(ep.Parameters("PitchQuality"), JsonElement)
        ' The enum is written as its number, not its name, so it has to be cast back from
        ' GetInt32.
        Assert.Equal(JsonValueKind.Number, mode.ValueKind)
        Assert.Equal(AutoTuneEffect.PitchMode.LowLatency, CType(mode.GetInt32(), AutoTuneEffect.PitchMode))
        Dim vst = DirectCast(ep.Parameters("VstParameters"), JsonElement)
        ' The nested dictionary comes back as one JSON object, and GetProperty reads its "3" key.
        Assert.Equal(0.25F, vst.GetProperty("3").GetSingle())
    End Sub

    <Fact>
    Public Sub PresetWithoutIntensityOrGainsKeepsDefaults()
        ' Fields missing from the text keep their defaults: Intensity 1 and output gain 0.
        Dim back = SimpleJson.Deserialize(Of ChainPreset)("{""Effects"":[]}")
        Assert.Equal(1.0F, back.Intensity)
        Assert.Equal(0.0F, back.MasterOutputGainDb)
        Assert.Empty(back.Effects)
        ' When the key is absent, Effects stays Nothing, while "[]" gives an empty list.
        Assert.Null(SimpleJson.Deserialize(Of ChainPreset)("{}").Effects)
    End Sub
End Class
