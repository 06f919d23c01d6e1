''' <summary>
''' Tremolo: a low frequency oscillator (LFO) modulates the amplitude of the
''' signal, producing the classic pulsing throb. Depth controls how much the
''' volume dips; the LFO can be offset between left and right channels to create
''' rotating stereo tremolo.
''' </summary>
Public Class TremoloEffect
    Implements IAudioEffect

    Private _id As Guid = Guid.NewGuid()

    Public ReadOnly Property Id As Guid Implements IAudioEffect.Id
        Get
            Return _id
        End Get
    End Property

    Public Property Name As String Implements IAudioEffect.Name
    Public Property Bypassed As Boolean Implements IAudioEffect.Bypassed

    ''' <summary>LFO rate in Hz (typically 1-10).</summary>
    Public Property RateHz As Single
        Set(value As Single)
            ' Clamped to 0.1 to 20 Hz; the increment is recomputed at once, so a change takes
            ' effect mid-stream.
            _rateHz = Math.Max(0.1F, Math.Min(20.0F, value))
            UpdateLfoInc()
        End Set
        Get
            Return _rateHz
        End Get
    End Property

    ''' <summary>Depth of the tremolo effect (0-1).</summary>
    Public Property Depth As Single
        Set(value As Single)
            _depth = Math.Max(0.0F, Math.Min(1.0F, value))
        End Set
        Get
            Return _depth
        End Get
    End Property

    ''' <summary>Mix between dry and wet (0-1).</summary>
    Public Property Mix As Single
        Set(value As Single)
            _mix = Math.Max(0.0F, Math.Min(1.0F, value))
        End Set
        Get
            Return _mix
        End Get
    End Property

    ''' <summary>Stereo width: 0 = mono in-phase, 1 = full stereo offset (180 deg).</summary>
    Public Property StereoWidth As Single
        Set(value As Single)
            _stereoWidth = Math.Max(0.0F, Math.Min(1.0F, value))
        End Set
        Get
            Return _stereoWidth
        End Get
    End Property

    Private _rateHz As Single = 3.0F
    Private _depth As Single = 0.3F
    Private _mix As Single = 1.0F
    Private _stereoWidth As Single = 0.0F

    ' Runtime state
    Private _sampleRate As Integer = 48000
    Private _lfoPhase As Double
    Private _lfoInc As Double

    Public Sub New()
        Name = "Tremolo"
    End Sub

    Public Sub Prepare(sampleRate As Integer, blockSize As Integer, channels As Integer) Implements IAudioEffect.Prepare
        ' At least 1, so UpdateLfoInc never divides by zero.
        _sampleRate = Math.Max(1, sampleRate)
        _lfoPhase = 0
        UpdateLfoInc()
    End Sub

    Private Sub UpdateLfoInc()
        If _sampleRate > 0 Then
            ' Phase step per sample; for example, 3 Hz at 48000 Hz gives 2π·3/48000 ≈ 0.000393
            ' rad.
            _lfoInc = 2 * Math.PI * _rateHz / _sampleRate
        End If
    End Sub

    Public Sub Process(left As Single(), right As Single(), frames As Integer) Implements IAudioEffect.Process
        If Bypassed OrElse frames <= 0 Then Exit Sub

        Dim wetMix = _mix
        Dim dryMix = 1.0F - wetMix
        Dim lfoDepth = _depth
        ' Width 1 gives a π offset, so the right LFO is at its trough when the left is at its
        ' peak.
        Dim stereoPhaseOffset = _stereoWidth * Math.PI

        For n = 0 To frames - 1
            ' LFO ranges 0..1 for the "shape" factor
            Dim lfoL = 0.5 * (1 + Math.Sin(_lfoPhase))
            Dim lfoR = 0.5 * (1 + Math.Sin(_lfoPhase + stereoPhaseOffset))

            ' Modulation factor: 1 - depth*lfo (tremolo dips amplitude)
            Dim modL As Single = CSng(1.0 - lfoDepth * lfoL)
            Dim modR As Single = CSng(1.0 - lfoDepth * lfoR)

            Dim dL = left(n)
            ' For mono input right is Nothing and only left is written; dR mirrors dL only so that
            ' the arithmetic below stays uniform.
            Dim dR = If(right IsNot Nothing, right(n), dL)

            Dim wL = modL * dL
            Dim wR = modR * dR

            ' Mix 1 gives wet only; mix 0 leaves the signal unchanged.
            left(n) = dryMix * dL + wetMix * wL
            If right IsNot Nothing Then
                right(n) = dryMix * dR + wetMix * wR
            End If

            _lfoPhase += _lfoInc
            ' Wrapping keeps the phase small, so Sin stays precise over long sessions.
            If _lfoPhase > 2 * Math.PI Then
                _lfoPhase -= 2 * Math.PI
            End If
        Next
    End Sub

    Public Sub Reset() Implements IAudioEffect.Reset
        ' Restarts the LFO at phase 0, the mid-point of its swing; the rate is unchanged.
        _lfoPhase = 0
    End Sub
End Class
