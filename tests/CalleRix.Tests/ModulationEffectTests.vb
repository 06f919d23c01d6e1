Public Class ModulationEffectTests
    Private Shared Function PeakAt(x As Single(), from As Integer, count As Integer) As Integer
        Dim seg = x.Skip(from).Take(count).Select(Function(v) Math.Abs(v)).ToList()
        Return from + seg.IndexOf(seg.Max())
    End Function

    <Fact>
    Public Sub ChorusSweepsItsDelayFromDelayMsByDepthMs()
        ' A 1 Hz LFO is at its longest delay (10 + 5 ms) a quarter second in, at its shortest
        ' (10 ms) three quarters in.
        Dim ch As New ChorusEffect() With {.RateHz = 1, .DelayMs = 10, .DepthMs = 5, .Feedback = 0, .Wet = 1, .Dry = 0}
        Dim y = Through(ch, Impulse(Fs, Fs \ 4, Fs * 3 \ 4))
        Assert.InRange(PeakAt(y, Fs \ 4, 2000) - Fs \ 4, 719, 721)
        Assert.InRange(PeakAt(y, Fs * 3 \ 4, 2000) - Fs * 3 \ 4, 479, 481)
    End Sub

    <Fact>
    Public Sub PhaserSweepsItsNotchAwayFromTheCentre()
        ' Two stages put a notch at CenterFreqHz; a 1 Hz LFO is back at the centre after half a
        ' second and at centre + SweepRangeHz after a quarter.
        Dim ph As New PhaserEffect() With {.Stages = 2, .CenterFreqHz = 1000, .SweepRangeHz = 500, .Depth = 1,
                                         .RateHz = 1, .Feedback = 0, .Mix = 0.5F}
        Dim y = Through(ph, Tone(1000, Fs, 0.5F))
        Assert.True(Rms(y, Fs \ 4 - 240, 480) > 10 * Rms(y, Fs \ 2 - 240, 480))
    End Sub

    <Fact>
    Public Sub TremoloDipsTheLevelByDepthAtItsRate()
        Dim y = Through(New TremoloEffect() With {.RateHz = 5, .Depth = 0.6F, .Mix = 1}, Enumerable.Repeat(1.0F, Fs).ToArray())
        ' The LFO peaks (deepest dip) a quarter period in and is back at mid-swing a half period in.
        Assert.Equal(0.4F, y(Fs \ 20), 4)
        Assert.Equal(0.7F, y(Fs \ 10), 4)
        Assert.Equal(y(100), y(100 + Fs \ 5), 4)
    End Sub

    <Fact>
    Public Sub DoublerPlacesItsVoicesAtDelayMsAcrossTheWidth()
        ' With no detune, voice 0 sits at DelayMs hard left and voice 1 at 1.37 × DelayMs hard right.
        Dim l = Impulse(Fs \ 10, 0), r = Impulse(Fs \ 10, 0)
        Run(New DoublerEffect() With {.Voices = 2, .DelayMs = 20, .DetuneCents = 0, .Width = 1, .Wet = 1, .Dry = 0}, l, r)
        Assert.Equal(960, PeakAt(l, 1, 4000))
        Assert.Equal(1.0F, l(960), 4)
        Assert.InRange(PeakAt(r, 1, 4000), 1315, 1316)
        Assert.Equal(0.0F, r(960), 4)
        ' A single voice sits in the centre whatever the width.
        l = Impulse(Fs \ 10, 0) : r = Impulse(Fs \ 10, 0)
        Run(New DoublerEffect() With {.Voices = 1, .DelayMs = 20, .DetuneCents = 0, .Width = 0.8F, .Wet = 1, .Dry = 0}, l, r)
        Assert.Equal(1.0F, l(960), 4)
        Assert.Equal(1.0F, r(960), 4)
    End Sub
End Class
