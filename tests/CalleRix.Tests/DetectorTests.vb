''' <summary>
''' Checks three signal analysers on synthetic input: YIN pitch detection on a tone pushed in, key
''' estimation from a list of MIDI note pitches, and sinc resampling from 48 kHz to 44.1 kHz. Each
''' test builds its analyser, feeds it one sample or note at a time, then reads a single result.
''' </summary>
Public Class DetectorTests
    <Fact>
    Public Sub YinFindsThePitchOfAToneAndNoneInSilence()
        Dim yin As New YinPitchDetector()
        yin.Configure(48000, 60, 1000, 40)
        ' Detect reports 0, meaning no pitch, before any sample is pushed.
        Assert.Equal(0.0, yin.Detect())
        For Each x In Tone(220, 4096, 0.5F) : yin.Push(x) : Next
        Assert.InRange(yin.Detect(), 219.9, 220.1)
    End Sub

    <Theory>
    <InlineData(New Integer() {67, 71, 74, 72, 69, 66, 67, 62, 67, 71, 74, 79, 67}, "G major")>
    <InlineData(New Integer() {62, 65, 69, 67, 65, 64, 62, 61, 62, 69, 70, 69, 62}, "D minor")>
    Public Sub KeyDetectorNamesTheKeyOfAMelody(notes As Integer(), key As String)
        Dim kd As New KeyDetector()
        ' MIDI note n becomes 440·2^((n−69)/12) Hz, so 67 gives about 392 Hz, and each note is
        ' added with weight 1.
        For Each n In notes : kd.AddPitch(440.0 * Math.Pow(2, (n - 69) / 12.0), 1.0) : Next
        Assert.Equal(key, kd.Estimate().Name)
    End Sub

    <Fact>
    Public Sub SincResamplerKeepsPitchAndLengthOfATone()
        Dim rs As New SincResampler(48000, 44100)
        Dim output As New List(Of Single)
        Dim y As Single
        For Each x In Tone(1000, 48000, 0.5F)
            rs.Push(x)
            While rs.TryPull(y) : output.Add(y) : End While
        Next
        ' The lower bound leaves room for up to 2·HalfTaps frames still held in the filter when
        ' the input stops, because 48000 frames in can give at most 44100 out.
        Assert.InRange(output.Count, 44100 - 2 * SincResampler.HalfTaps, 44100)
        ' A 1000 Hz tone crosses zero upwards 1000 times a second, whatever the rate.
        Dim ups = Enumerable.Range(1, output.Count - 1).Count(Function(i) output(i - 1) < 0 AndAlso output(i) >= 0)
        Assert.InRange(ups, 998, 1000)
        ' Skipping the first 1000 output samples passes over the filter's start-up, and the peak
        ' should then stay near the 0.5 input amplitude.
        Assert.InRange(output.Skip(1000).Max(), 0.48F, 0.52F)
    End Sub
End Class
