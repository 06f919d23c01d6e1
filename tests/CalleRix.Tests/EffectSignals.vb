''' <summary>Small signal makers and meters shared by the effect tests (48 kHz).</summary>
Public Module EffectSignals
    Public Const Fs As Integer = 48000

    Public Function Tone(hz As Double, frames As Integer, amp As Single) As Single()
        Return Enumerable.Range(0, frames).Select(Function(n) CSng(amp * Math.Sin(2 * Math.PI * hz * n / Fs))).ToArray()
    End Function

    Public Function Impulse(frames As Integer, ParamArray at As Integer()) As Single()
        Dim x(frames - 1) As Single
        For Each i In at : x(i) = 1.0F : Next
        Return x
    End Function

    ''' <summary>Prepares the effect and processes both channels in place in blocks of 512.</summary>
    Public Sub Run(fx As IAudioEffect, left As Single(), Optional right As Single() = Nothing)
        fx.Prepare(Fs, 512, 2)
        Dim bl(511) As Single, br(511) As Single
        For pos = 0 To left.Length - 1 Step 512
            Dim n = Math.Min(512, left.Length - pos)
            Array.Copy(left, pos, bl, 0, n)
            If right IsNot Nothing Then Array.Copy(right, pos, br, 0, n)
            fx.Process(bl, If(right Is Nothing, Nothing, br), n)
            Array.Copy(bl, 0, left, pos, n)
            If right IsNot Nothing Then Array.Copy(br, 0, right, pos, n)
        Next
    End Sub

    ''' <summary>Runs a copy of the signal through the effect and returns it.</summary>
    Public Function Through(fx As IAudioEffect, x As Single()) As Single()
        Dim y = CType(x.Clone(), Single())
        Run(fx, y, CType(x.Clone(), Single()))
        Return y
    End Function

    Public Function Rms(x As Single(), from As Integer, count As Integer) As Double
        Return Math.Sqrt(x.Skip(from).Take(count).Average(Function(v) CDbl(v) * v))
    End Function

    ''' <summary>Level change in dB over the second half, where filters have settled.</summary>
    Public Function GainDb(input As Single(), output As Single()) As Double
        Dim h = input.Length \ 2
        Return 20 * Math.Log10(Rms(output, h, h) / Rms(input, h, h))
    End Function

    ''' <summary>Amplitude of one frequency over a span (Goertzel).</summary>
    Public Function Level(x As Single(), hz As Double, from As Integer, count As Integer) As Double
        Dim w = 2 * Math.PI * hz / Fs, re = 0.0, im = 0.0
        For n = 0 To count - 1
            re += x(from + n) * Math.Cos(w * n) : im += x(from + n) * Math.Sin(w * n)
        Next
        Return 2 * Math.Sqrt(re * re + im * im) / count
    End Function
End Module
