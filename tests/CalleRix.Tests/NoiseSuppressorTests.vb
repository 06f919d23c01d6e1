''' <summary>
''' Checks NoiseSuppressorEffect at 44.1 kHz with a 441 Hz tone that can start partway into its
''' buffer, which leaves each array opening with silence. The main test feeds silence and then tone
''' in two calls, reads the voice probability after each, and finds the output to be the mono fold
''' of both channels delayed by LatencyMs. Other tests cover Bypassed and Reset.
''' </summary>
Public Class NoiseSuppressorTests
    Private Const Rate As Integer = 44100

    ''' <summary>
    ''' Samples before start stay zero, and 441 Hz at 44100 gives an exact period of 100 samples.
    ''' </summary>
    Private Shared Function Tone(amp As Double, n As Integer, Optional start As Integer = 0) As Single()
        Dim x(n - 1) As Single
        For i = start To n - 1
            x(i) = CSng(amp * Math.Sin(2 * Math.PI * 441 * i / Rate))
        Next
        Return x
    End Function

    Private Shared Function Prepared() As NoiseSuppressorEffect
        Dim fx As New NoiseSuppressorEffect()
        fx.Prepare(Rate, 512, 2)
        Return fx
    End Function

    <Fact>
    Public Sub PassesAToneFoldedToMonoAfterTheReportedLatency()
        Assert.True(NoiseSuppressorEffect.IsAvailable)
        Dim fx = Prepared()
        Dim n = Rate, half = Rate \ 2
        ' Left at 0.6 and right at 0.2 average to 0.4, the mono amplitude, and each starts at
        ' half, so the first half second is silence.
        Dim l = Tone(0.6, n, half), r = Tone(0.2, n, half), mono = Tone(0.4, n, half)
        fx.Process(l, r, half)
        ' After silence alone, the probability is under 0.1.
        Assert.True(fx.VoiceProbability < 0.1F)
        Dim restL = l.Skip(half).ToArray(), restR = r.Skip(half).ToArray()
        fx.Process(restL, restR, n - half)
        Assert.True(fx.VoiceProbability > 0.9F)
        ' Both outputs are identical, because the channels come out folded to one.
        Assert.Equal(restL, restR)

        ' The best match within a quarter millisecond of LatencyMs is the mono tone.
        Dim lag = CInt(fx.LatencyMs * Rate / 1000)
        Dim best = Double.MaxValue
        ' Delays within 11 samples of lag (11/44100 ≈ 0.25 ms) are searched for the smallest
        ' worst-case difference.
        For d = lag - 11 To lag + 11
            Dim e As Double = 0
            For i = 0 To restL.Length - 1
                ' mono(half + i − d) is the reference sample d frames before output sample i of
                ' the second call.
                e = Math.Max(e, Math.Abs(restL(i) - mono(half + i - d)))
            Next
            best = Math.Min(best, e)
        Next
        Assert.True(best < 0.02, $"off by {best}")
    End Sub

    <Fact>
    Public Sub BypassedLeavesAudioUntouched()
        Dim fx = Prepared()
        fx.Bypassed = True
        Dim l = Tone(0.6, 4096), r = Tone(0.2, 4096)
        fx.Process(l, r, 4096)
        Assert.Equal(Tone(0.6, 4096), l)
        Assert.Equal(Tone(0.2, 4096), r)
    End Sub

    <Fact>
    Public Sub ResetClearsHeldAudioAndVoiceProbability()
        Dim fx = Prepared()
        Dim l = Tone(0.6, Rate \ 4), r = Tone(0.6, Rate \ 4)
        fx.Process(l, r, l.Length)
        fx.Reset()
        Assert.Equal(0.0F, fx.VoiceProbability)
        Dim sl(Rate \ 4 - 1) As Single, sr(Rate \ 4 - 1) As Single
        fx.Process(sl, sr, sl.Length)
        ' Silence processed after Reset comes out silent, so no audio held from before Reset is
        ' let out.
        Assert.All(sl, Sub(x) Assert.Equal(0.0F, x))
    End Sub
End Class
