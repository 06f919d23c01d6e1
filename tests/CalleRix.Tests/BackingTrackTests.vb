Imports NAudio.Wave

Public Class BackingTrackTests
    Private Shared Function WriteWav(name As String, rate As Integer, channels As Integer, samples As Single()) As String
        Dim path = IO.Path.Combine(Directory.CreateTempSubdirectory().FullName, name)
        Using w As New WaveFileWriter(path, WaveFormat.CreateIeeeFloatWaveFormat(rate, channels))
            w.WriteSamples(samples, 0, samples.Length)
        End Using
        Return path
    End Function

    <Fact>
    Public Sub LoadsAWavAtTheEngineRateAndPlaysItBlockByBlockToTheEnd()
        ' One second of mono at 44100 Hz, a constant 0.5, for an engine at 48000 Hz.
        Dim path = WriteWav("Demo Song.wav", 44100, 1, Enumerable.Repeat(0.5F, 44100).ToArray())
        Dim t = BackingTrack.Load(path, 48000)
        Assert.Equal("Demo Song", t.Title)
        Assert.Equal(48000, t.SampleRate)
        Assert.Equal(48000L, t.Frames)
        Assert.Equal(1.0, t.Duration.TotalSeconds, 3)

        t.Volume = 0.5F
        Dim l(255) As Single, r(255) As Single
        Dim starts As New List(Of Long)()
        Do Until t.AtEnd
            starts.Add(t.ReadBlock(l, r, 256))
            ' Mid-track both sides carry the mono signal at half volume.
            If starts.Count = 94 Then
                Assert.Equal(0.25F, l(0), 3)
                Assert.Equal(0.25F, r(0), 3)
            End If
        Loop
        ' 187.5 blocks: each call returns the frame it started at, the last one ends in silence.
        Assert.Equal(188, starts.Count)
        Assert.Equal(187L * 256, starts.Last())
        Assert.Equal(0.25F, l(100), 3)
        Assert.Equal(0F, l(200))
        Assert.Equal(0F, r(255))
    End Sub

    <Fact>
    Public Sub SampleAtIsSilentOutsideTheTrackAndUnscaledInside()
        ' Stereo frames of L = 0.5, R = -0.25.
        Dim data(199) As Single
        For i = 0 To 99
            data(2 * i) = 0.5F : data(2 * i + 1) = -0.25F
        Next
        Dim t = BackingTrack.Load(WriteWav("s.wav", 48000, 2, data), 48000)
        t.Volume = 0.1F
        Dim l, r As Single
        t.SampleAt(-1, l, r)
        Assert.Equal((0F, 0F), (l, r))
        t.SampleAt(t.Frames, l, r)
        Assert.Equal((0F, 0F), (l, r))
        t.SampleAt(50, l, r)
        Assert.Equal((0.5F, -0.25F), (l, r))
    End Sub

    <Fact>
    Public Sub ResampleKeepsPitchAndLength()
        ' Half a second of 440 Hz at 44100 Hz.
        Dim data(22049) As Single
        For i = 0 To data.Length - 1
            data(i) = CSng(0.5 * Math.Sin(2 * Math.PI * 440 * i / 44100))
        Next
        Dim t = BackingTrack.Load(WriteWav("sine.wav", 44100, 1, data), 44100).Resample(48000)
        Assert.Equal(24000L, t.Frames)
        Assert.Equal(0.5, t.Duration.TotalSeconds, 3)
        ' 440 Hz for 0.5 s gives 220 rising zero crossings at any rate.
        Dim rising = 0, prev As Single = 0, l, r As Single
        For f = 0L To t.Frames - 1
            t.SampleAt(f, l, r)
            If prev < 0 AndAlso l >= 0 Then rising += 1
            prev = l
        Next
        Assert.InRange(rising, 219, 220)
    End Sub

    <Fact>
    Public Sub EstimateKeyNamesTheKeyOfAChordProgression()
        ' G - C - D - G, one second each, as plain sine chords.
        Dim chords = {({67, 71, 74}), ({60, 64, 67}), ({62, 66, 69}), ({67, 71, 74})}
        Const rate = 22050
        Dim data(4 * rate - 1) As Single
        For c = 0 To 3
            For Each note In chords(c)
                Dim hz = 440.0 * Math.Pow(2.0, (note - 69) / 12.0)
                For i = 0 To rate - 1
                    data(c * rate + i) += CSng(0.2 * Math.Sin(2 * Math.PI * hz * i / rate))
                Next
            Next
        Next
        Dim key = BackingTrack.Load(WriteWav("chords.wav", rate, 1, data), rate).EstimateKey()
        Assert.Equal("G major", key.Name)
    End Sub
End Class
