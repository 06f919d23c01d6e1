''' <summary>
''' Checks the filter-type effects (high-pass, low-pass, three-band equaliser and de-esser) by the
''' decibel change GainDb measures on a steady tone over its second half. One test also runs several
''' effects twice, once with separate left and right arrays and once with a single array for both
''' sides, and requires the same output.
''' </summary>
Public Class FilterEffectTests
    <Fact>
    Public Sub HighPassCutsALowToneAndKeepsAHighOne()
        Dim low = Tone(50, Fs \ 2, 0.5F), high = Tone(10000, Fs \ 2, 0.5F)
        ' 50 Hz lies more than four octaves below the 1000 Hz cutoff and must lose over 20 dB,
        ' while 10 kHz must lose less than 1 dB.
        Assert.True(GainDb(low, Through(New HighPassEffect() With {.CutoffHz = 1000}, low)) < -20)
        Assert.InRange(GainDb(high, Through(New HighPassEffect() With {.CutoffHz = 1000}, high)), -1.0, 0.0)
    End Sub

    <Fact>
    Public Sub LowPassCutsAHighToneAndKeepsALowOne()
        Dim low = Tone(50, Fs \ 2, 0.5F), high = Tone(10000, Fs \ 2, 0.5F)
        ' 10 kHz lies more than four octaves above the 500 Hz cutoff, while 50 Hz sits well inside
        ' the passband.
        Assert.True(GainDb(high, Through(New LowPassEffect() With {.CutoffHz = 500}, high)) < -20)
        Assert.InRange(GainDb(low, Through(New LowPassEffect() With {.CutoffHz = 500}, low)), -0.5, 0.0)
    End Sub

    <Fact>
    Public Sub EqualizerAppliesEachBandsGain()
        Dim eq = Function() New EqualizerEffect() With {.LowGainDb = -6, .MidGainDb = 12, .HighGainDb = 6}
        ' The 20 Hz tone spans Fs frames, twice the length of the others, so the second half
        ' GainDb measures holds ten full cycles.
        Dim low = Tone(20, Fs, 0.1F), mid = Tone(1000, Fs \ 2, 0.1F), high = Tone(20000, Fs \ 2, 0.1F)
        Assert.InRange(GainDb(low, Through(eq(), low)), -6.5, -5.5)
        Assert.InRange(GainDb(mid, Through(eq(), mid)), 11.5, 12.5)
        Assert.InRange(GainDb(high, Through(eq(), high)), 5.5, 6.5)
    End Sub

    <Fact>
    Public Sub AnEffectGivenOneArrayForBothSidesProcessesItOnce()
        ' The interface allows the same array for left and right; it must come out as the left
        ' side of a separate pair does.
        Dim effects As Func(Of IAudioEffect)() = {
            Function() New HighPassEffect() With {.CutoffHz = 1000}, Function() New LowPassEffect() With {.CutoffHz = 500},
            Function() New EqualizerEffect() With {.MidGainDb = 12}, Function() New CompressorEffect() With {.ThresholdDb = -30},
            Function() New LimiterEffect() With {.CeilingDb = -12}, Function() New MasterGainEffect() With {.GainDb = -6},
            Function() New NoiseReductionEffect() With {.ThresholdDb = -3}, Function() New PhaserEffect() With {.Mix = 0.5F},
            Function() New AutoTuneEffect() With {.Mix = 0.5F}}
        For Each make In effects
            Dim l = Tone(300, 4096, 0.5F), r = Tone(300, 4096, 0.5F), both = Tone(300, 4096, 0.5F)
            Dim a = make(), b = make()
            ' Effect a gets separate arrays for left and right.
            a.Prepare(Fs, 4096, 2) : a.Process(l, r, 4096)
            ' Effect b gets a single array for both sides, and an effect that worked on it as left
            ' and then again as right would apply itself twice.
            b.Prepare(Fs, 4096, 2) : b.Process(both, both, 4096)
            ' The shared array must equal the left channel of the separate pair.
            Assert.Equal(l, both)
        Next
    End Sub

    <Fact>
    Public Sub DeEsserCutsALoudSibilantToneAndLeavesTheVoiceBand()
        Dim ess = Tone(7000, Fs \ 2, 0.5F), voice = Tone(300, Fs \ 2, 0.5F)
        ' A 7 kHz tone at 0.5 must drop by more than 3 dB, while a 300 Hz tone stays within ±0.5
        ' dB.
        Assert.True(GainDb(ess, Through(New DeEsserEffect(), ess)) < -3)
        Assert.InRange(GainDb(voice, Through(New DeEsserEffect(), voice)), -0.5, 0.5)
    End Sub
End Class
