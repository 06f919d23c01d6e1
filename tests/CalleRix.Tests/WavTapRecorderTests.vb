''' <summary>
''' Checks that WavTapRecorder writes a WAV file that NAudio reads back with the right frame count
''' and levels, in both float and non-float sample formats. It also checks that a path inside a
''' missing folder raises RecordingError and starts no recording.
''' </summary>
Public Class WavTapRecorderTests
    <Theory>
    <InlineData(True)>
    <InlineData(False)>
    Public Sub WritesAWavThatReadsBackWithTheFramesWritten(float32 As Boolean)
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), $"tap-{Guid.NewGuid():N}.wav")
        Dim rec As New WavTapRecorder()
        ' Start takes the path, rate, channel count and whether to write float samples.
        rec.Start(path, 48000, 2, float32)
        Dim left = Enumerable.Repeat(0.5F, 256).ToArray(), right = Enumerable.Repeat(-0.25F, 256).ToArray()
        For b = 1 To 3 : rec.Write(left, right, 256) : Next
        ' The last block has 100 frames and no right array, which brings the total to 3 × 256 +
        ' 100 = 868 frames.
        rec.Write(left, Nothing, 100)
        rec.Stop()
        Using reader As New NAudio.Wave.WaveFileReader(path)
            Assert.Equal(3 * 256 + 100, CInt(reader.SampleCount))
            Dim s = reader.ReadNextSampleFrame()
            ' Three decimal places leave room for integer quantisation when float32 is False.
            Assert.Equal(0.5F, s(0), 3)
            Assert.Equal(-0.25F, s(1), 3)
            ' Seeking to frame 768 lands on the block written without a right array, whose right
            ' sample reads 0.5, the left value.
            reader.CurrentTime = TimeSpan.FromSeconds(3 * 256 / 48000.0)
            Assert.Equal(0.5F, reader.ReadNextSampleFrame()(1), 3)
        End Using
        File.Delete(path)
    End Sub

    <Fact>
    Public Sub APathItCannotCreateRaisesRecordingError()
        Dim rec As New WavTapRecorder()
        Dim message As String = Nothing
        AddHandler rec.RecordingError, Sub(m) message = m
        ' The random folder is never created, so the file cannot be opened.
        rec.Start(IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N"), "x.wav"), 48000, 2)
        Assert.StartsWith("Failed to start recording", message)
        ' After the failure, IsRecording stays False.
        Assert.False(rec.IsRecording)
    End Sub
End Class
