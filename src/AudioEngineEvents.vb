''' <summary>Levels of the last processed block (raised by AudioEngine.MeterUpdated).</summary>
Public Class MeterEventArgs
    Inherits EventArgs

    Public Sub New(rmsL As Single, rmsR As Single, cpuMs As Double, peakL As Single, peakR As Single)
        LeftRms = rmsL
        RightRms = rmsR
        Me.CpuMs = cpuMs
        LeftPeak = peakL
        RightPeak = peakR
    End Sub

    Public ReadOnly Property LeftRms As Single
    Public ReadOnly Property RightRms As Single
    Public ReadOnly Property CpuMs As Double
    Public ReadOnly Property LeftPeak As Single
    Public ReadOnly Property RightPeak As Single
    ''' <summary>Smoothed peak of the raw input, before the chain.</summary>
    Public Property InputPeak As Single
End Class

''' <summary>Decimated samples for the waveform displays.</summary>
Public Class WaveformEventArgs
    Inherits EventArgs

    Public Sub New(samples As Single())
        Me.Samples = samples
    End Sub

    Public ReadOnly Property Samples As Single()
End Class

''' <summary>One audio block before (PreBuffer) or after (PostBuffer) the chain.
''' Right is Nothing for mono.</summary>
Public Class AudioBufferEventArgs
    Inherits EventArgs

    Public Sub New(left As Single(), right As Single(), frames As Integer, sampleRate As Integer, channels As Integer)
        Me.Left = left
        Me.Right = right
        Me.Frames = frames
        Me.SampleRate = sampleRate
        Me.Channels = channels
    End Sub

    Public ReadOnly Property Left As Single()
    Public ReadOnly Property Right As Single()
    Public ReadOnly Property Frames As Integer
    Public ReadOnly Property SampleRate As Integer
    Public ReadOnly Property Channels As Integer
    ''' <summary>Frame of the backing track this block lines up with, or -1 when none plays.</summary>
    Public Property TrackPosition As Long = -1
End Class
