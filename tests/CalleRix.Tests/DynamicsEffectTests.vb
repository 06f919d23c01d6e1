''' <summary>
''' Checks the level-driven effects by passing synthetic tones through them with the shared Through
''' and Run helpers, then measuring the output in decibels or with a single-frequency meter. It
''' covers the compressor's ratio and stereo detection, the limiter ceiling, the noise-reduction
''' floor, fixed master gain and the harmonics that distortion adds.
''' </summary>
Public Class DynamicsEffectTests
    ''' <summary>A square wave has a constant |x|, so the envelope settles at its level.</summary>
    Private Shared Function Square(amp As Single) As Single()
        ' Fs \ 2 frames of a 100 Hz sine are turned into a square of ±amp by their sign.
        Return Tone(100, Fs \ 2, 1.0F).Select(Function(v) If(v >= 0, amp, -amp)).ToArray()
    End Function

    <Fact>
    Public Sub CompressorLowersWhatIsOverTheThresholdByItsRatio()
        ' -6 dB in, 14 dB over -20 dB at 4:1 comes out 3.5 dB over: -16.5 dB.
        Dim y = Through(New CompressorEffect() With {.ThresholdDb = -20, .Ratio = 4, .AttackMs = 1, .MakeupDb = 0}, Square(0.5F))
        ' The last sample is read because the 1 ms attack has long since settled by then.
        Assert.InRange(20 * Math.Log10(Math.Abs(y.Last())), -16.6, -16.4)
        ' Detection takes the louder side, so channels in opposite phase are compressed alike.
        Dim l = Square(0.5F), r = l.Select(Function(v) -v).ToArray()
        ' Run processes l and r in place, so r is read straight afterwards.
        Run(New CompressorEffect() With {.ThresholdDb = -20, .Ratio = 4, .AttackMs = 1, .MakeupDb = 0}, l, r)
        Assert.InRange(20 * Math.Log10(Math.Abs(r.Last())), -16.6, -16.4)
        Dim quiet = Square(0.05F)
        ' At 0.05, about −26 dB, the square stays under the −20 dB threshold, so the output must
        ' match the input sample for sample.
        Assert.Equal(quiet, Through(New CompressorEffect() With {.ThresholdDb = -20}, quiet))
    End Sub

    <Fact>
    Public Sub LimiterCapsPeaksAtTheCeiling()
        Dim y = Through(New LimiterEffect() With {.CeilingDb = -6}, Tone(440, Fs \ 2, 1.0F))
        Dim ceiling = Math.Pow(10, -6 / 20.0)
        ' The tolerance of 1e-6 allows for float rounding at the ceiling of about 0.501.
        Assert.True(y.Max(Function(v) Math.Abs(v)) <= ceiling + 0.000001)
        ' The second half must still reach 90% of the ceiling, which shows the limiter is not just
        ' turning the level down everywhere.
        Assert.True(y.Skip(Fs \ 4).Max() > 0.9 * ceiling)
    End Sub

    <Fact>
    Public Sub NoiseReductionPullsTheNoiseFloorDownByItsReduction()
        Dim nr = Function() New NoiseReductionEffect() With {.ThresholdDb = -40, .ReductionDb = -12}
        Dim hiss = Tone(200, Fs, 0.001F), voice = Tone(200, Fs, 0.3F)
        ' Hiss at 0.001 (−60 dB) lies under the −40 dB threshold and loses about 12 dB, and a new
        ' effect for each signal keeps their states apart.
        Assert.InRange(GainDb(hiss, Through(nr(), hiss)), -12.2, -11.8)
        Assert.InRange(GainDb(voice, Through(nr(), voice)), -0.01, 0.0)
    End Sub

    <Fact>
    Public Sub MasterGainAppliesItsDecibels()
        Dim x = Tone(440, 1024, 0.5F)
        Dim y = Through(New MasterGainEffect() With {.GainDb = -6}, x)
        ' −6 dB is a factor of about 0.501, and the values are compared to five decimal places.
        Assert.Equal(x(10) * Math.Pow(10, -6 / 20.0), y(10), 5)
    End Sub

    <Fact>
    Public Sub DistortionAddsOddHarmonics()
        Dim x = Tone(1000, Fs \ 4, 0.5F)
        Dim y = Through(New DistortionEffect() With {.DriveDb = 24, .Mix = 1, .ToneHz = 20000}, x)
        ' Over the first 4800 samples, the clean 1000 Hz tone has almost no content at 3000 Hz.
        Assert.True(Level(x, 3000, 0, 4800) < 0.001)
        ' From sample 4800 onward, the third harmonic must reach a tenth of the fundamental's
        ' level.
        Assert.True(Level(y, 3000, 4800, 4800) > 0.1 * Level(y, 1000, 4800, 4800))
    End Sub
End Class
