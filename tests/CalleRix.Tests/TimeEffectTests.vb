''' <summary>
''' Checks delay timing, feedback and ping-pong, and the reverb's pre-delay, by passing single
''' impulses through the effects at 48 kHz.
''' </summary>
Public Class TimeEffectTests
    <Fact>
    Public Sub DelayEchoesAfterTimeMsWithFeedbackOnEachRepeat()
        Dim y = Through(New DelayEffect() With {.TimeMs = 100, .Feedback = 0.5F, .Wet = 0.8F, .Dry = 1}, Impulse(Fs \ 2, 0))
        Assert.Equal(1.0F, y(0))
        ' 100 ms at 48 kHz is 4800 samples, and the first echo is the impulse times a Wet of 0.8.
        Assert.Equal(0.8F, y(4800), 5)
        ' The second echo is 0.8 × a Feedback of 0.5 = 0.4.
        Assert.Equal(0.4F, y(9600), 5)
        ' Each sample off a multiple of 4800 must be exactly zero, so the echoes do not spread
        ' into nearby samples.
        Assert.True(y.Where(Function(v, n) n Mod 4800 <> 0).All(Function(v) v = 0))
    End Sub

    <Fact>
    Public Sub PingPongSendsEachRepeatToTheOtherSide()
        Dim l = Impulse(Fs \ 2, 0), r = New Single(Fs \ 2 - 1) {}
        Run(New DelayEffect() With {.TimeMs = 100, .Feedback = 0.5F, .Wet = 1, .Dry = 1, .PingPong = True}, l, r)
        ' With the impulse fed into the left side only, the first echo comes back on the left at
        ' 4800, the right stays silent there, and the left is silent at 9600.
        Assert.Equal({1.0F, 0.0F, 0.0F}, {l(4800), l(9600), r(4800)})
        Assert.Equal(0.5F, r(9600), 5)
    End Sub

    <Fact>
    Public Sub ReverbAddsATailAfterItsPreDelay()
        Dim y = Through(New ReverbEffect() With {.Wet = 1, .Dry = 1, .PreDelayMs = 20}, Impulse(Fs, 0))
        Assert.Equal(1.0F, y(0))
        ' A 20 ms pre-delay is 960 samples, and every one of them after the direct impulse must be
        ' zero.
        Assert.True(y.Skip(1).Take(960).All(Function(v) v = 0))
        Assert.True(Rms(y, Fs \ 10, Fs \ 5) > 0.0001)
    End Sub
End Class
