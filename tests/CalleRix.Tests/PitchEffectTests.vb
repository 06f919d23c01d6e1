Public Class PitchEffectTests
    ''' <summary>Frequency from the rising zero crossings of the last half second.</summary>
    Private Shared Function Pitch(y As Single()) As Double
        Dim ups = Enumerable.Range(y.Length - Fs \ 2, Fs \ 2 - 1).Where(Function(n) y(n) <= 0 AndAlso y(n + 1) > 0).ToList()
        Return (ups.Count - 1) * CDbl(Fs) / (ups.Last() - ups.First())
    End Function

    <Fact>
    Public Sub AutoTunePullsASungPitchToTheScale()
        ' 460 Hz lies near A#4, which C major lacks; the nearest scale note below is A4.
        Dim at As New AutoTuneEffect() With {.Key = 0, .Scale = "Major", .Amount = 1, .Humanize = 0, .SpeedMs = 5}
        Dim y = Through(at, Tone(460, Fs * 3 \ 2, 0.5F))
        Assert.InRange(Pitch(y), 438, 442)
    End Sub

    <Fact>
    Public Sub VocoderSoundsTheBandTheVoiceSingsIn()
        ' Mean level of the noise carrier around 1 kHz, for a voice at 1 kHz and at 4 kHz.
        Dim around1k = Function(voiceHz As Integer)
                           Dim y = Through(New VocoderEffect() With {.Mix = 1}, Tone(voiceHz, Fs \ 2, 0.5F))
                           Return Enumerable.Range(-5, 11).Average(Function(k) Level(y, 1000 + 20 * k, Fs \ 4, Fs \ 4))
                       End Function
        Assert.True(around1k(1000) > 3 * around1k(4000))
    End Sub
End Class
