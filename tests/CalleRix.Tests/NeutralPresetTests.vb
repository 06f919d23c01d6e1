''' <summary>The stages of the "All Effects (Neutral)" preset, built with the preset's own settings
''' (MainViewModel.ApplyBuiltInPreset), and the Bypassed flag every effect honours.</summary>
Public Class NeutralPresetTests
    ''' <summary>
    ''' Half a second of 220 Hz at 0.3 plus 3300 Hz at 0.2, so the sum peaks at no more than 0.5.
    ''' </summary>
    Private Shared ReadOnly Voice As Single() = Tone(220, Fs \ 2, 0.3F).Zip(Tone(3300, Fs \ 2, 0.2F), Function(a, b) a + b).ToArray()

    <Fact>
    Public Sub StagesTheCommentsCallNeutralPassTheVoiceUnchanged()
        ' Each stage gets a zero wet or mix, a unity ratio or a threshold out of reach, and with
        ' these settings it must pass its input unchanged.
        Dim neutral As IAudioEffect() = {
            New NoiseReductionEffect() With {.ThresholdDb = -80, .ReductionDb = 0, .Ratio = 1, .HysteresisDb = 0, .AttackMs = 5, .ReleaseMs = 120},
            New CompressorEffect() With {.ThresholdDb = 0, .Ratio = 1, .AttackMs = 10, .ReleaseMs = 100, .MakeupDb = 0},
            New DistortionEffect() With {.Mix = 0, .OutputDb = 0},
            New VocoderEffect() With {.Mix = 0},
            New DoublerEffect() With {.Wet = 0, .Dry = 1},
            New PhaserEffect() With {.Mix = 0, .LightCpu = False},
            New ChorusEffect() With {.Wet = 0, .Dry = 1},
            New TremoloEffect() With {.Mix = 0, .Depth = 0},
            New DelayEffect() With {.Wet = 0, .Dry = 1},
            New ReverbEffect() With {.Wet = 0, .Dry = 1}}
        For Each fx In neutral
            ' SequenceEqual requires identical samples, and the effect's name serves as the
            ' failure message.
            Assert.True(Voice.SequenceEqual(Through(fx, Voice)), fx.Name)
        Next
        ' The band-edge filters leave a voice within a tenth of a decibel.
        Assert.InRange(GainDb(Voice, Through(New HighPassEffect() With {.CutoffHz = 20}, Voice)), -0.1, 0.0)
        ' Unlike the stages above, these filters alter samples slightly, so they are judged by
        ' GainDb rather than by exact equality.
        Assert.InRange(GainDb(Voice, Through(New LowPassEffect() With {.CutoffHz = 20000}, Voice)), -0.1, 0.0)
    End Sub

    <Fact>
    Public Sub EveryEffectBypassedPassesTheSignalUntouched()
        ' Some effects get settings that would plainly change the signal (+6 dB mid, +6 dB gain),
        ' so an untouched result shows that Bypassed is honoured.
        Dim all As IAudioEffect() = {New HighPassEffect(), New LowPassEffect(), New EqualizerEffect() With {.MidGainDb = 6},
            New DeEsserEffect(), New CompressorEffect(), New LimiterEffect(), New NoiseReductionEffect(),
            New MasterGainEffect() With {.GainDb = 6}, New DistortionEffect(), New DelayEffect(), New ReverbEffect(),
            New ChorusEffect(), New PhaserEffect(), New TremoloEffect(), New DoublerEffect(), New AutoTuneEffect(),
            New VocoderEffect()}
        For Each fx In all
            ' Bypassed is set before Through calls Prepare, so the flag has to hold across
            ' Prepare.
            fx.Bypassed = True
            Assert.True(Voice.SequenceEqual(Through(fx, Voice)), fx.Name)
        Next
    End Sub
End Class
