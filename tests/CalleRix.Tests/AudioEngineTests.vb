Imports System.Threading

Public Class AudioEngineTests
    ''' <summary>Puts a constant 0.5 into the chain and counts how it is driven.</summary>
    Private Class ConstantSource
        Implements IAudioEffect
        Public Prepares, Blocks, PreparedRate As Integer
        Public ReadOnly Property Id As Guid = Guid.NewGuid() Implements IAudioEffect.Id
        Public Property Name As String = "Source" Implements IAudioEffect.Name
        Public Property Bypassed As Boolean Implements IAudioEffect.Bypassed
        Public Sub Prepare(sampleRate As Integer, blockSize As Integer, channels As Integer) Implements IAudioEffect.Prepare
            Prepares += 1
            PreparedRate = sampleRate
        End Sub
        Public Sub Process(left As Single(), right As Single(), frames As Integer) Implements IAudioEffect.Process
            Interlocked.Increment(Blocks)
            For i = 0 To frames - 1
                left(i) = 0.5F : right(i) = 0.5F
            Next
        End Sub
        Public Sub Reset() Implements IAudioEffect.Reset
        End Sub
    End Class

    Private Shared Function WaitFor(condition As Func(Of Boolean)) As Boolean
        Dim sw = Stopwatch.StartNew()
        Do Until condition()
            If sw.ElapsedMilliseconds > 5000 Then Return False
            Thread.Sleep(10)
        Loop
        Return True
    End Function

    <Fact>
    Public Sub SimulatedStreamRunsTheChainRaisesMetersAndSwapsAChainInWhileRunning()
        Dim src As New ConstantSource()
        Dim engine As New AudioEngine()
        engine.SetChain({src, New MasterGainEffect() With {.GainDb = -6.0F}})
        Dim last As MeterEventArgs = Nothing
        AddHandler engine.MeterUpdated, Sub(s, e) Volatile.Write(last, e)
        ' WASAPI cannot open here, so Start falls back to the simulated stream.
        engine.Start(New AudioEngineConfig With {.UseNAudio = True, .SampleRate = 44100})
        Try
            ' The meters see the chain's output (0.5 at -6 dB); the input peak is taken before it.
            Assert.True(WaitFor(Function() last IsNot Nothing AndAlso Math.Abs(last.LeftRms - 0.25F) < 0.01F))
            Assert.Equal(0.25F, last.RightPeak, 2)
            Assert.Equal(0F, last.InputPeak)
            Assert.Equal(44100, src.PreparedRate)
            Dim prepares = src.Prepares

            ' The new gain stage fades in; the source, already running, is not prepared again.
            engine.SetChainAtomic({src, New MasterGainEffect()})
            Assert.True(WaitFor(Function() Math.Abs(Volatile.Read(last).LeftRms - 0.5F) < 0.001F))
            Assert.Equal(prepares, src.Prepares)
            Assert.Equal(2, engine.Chain.Count)
        Finally
            engine.Stop()
        End Try
    End Sub
End Class
