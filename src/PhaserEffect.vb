' Runs a stereo phaser in place: a sine LFO sweeps the corner frequency of a cascade of
' first-order allpass filters per channel, feeds the last stage's previous output back into the
' input, and blends the result with the dry signal. Setters clamp each parameter, and a real
' change to Stages, or LightCpu lowering it, reallocates and zeroes the filter state. Prepare sets
' the sample rate and LFO step; Process carries phase and filter state across blocks until Reset
' clears them.
Option Strict On
Option Explicit On

Public Class PhaserEffect
    Implements IAudioEffect

    Private ReadOnly _id As Guid = Guid.NewGuid()
    Public ReadOnly Property Id As Guid Implements IAudioEffect.Id
        Get
            Return _id
        End Get
    End Property

    Public Property Name As String = "Phaser" Implements IAudioEffect.Name
    Public Property Bypassed As Boolean = False Implements IAudioEffect.Bypassed

    Private _rateHz As Single = 0.6F
    Public Property RateHz As Single
        Get
            Return _rateHz
        End Get
        Set(value As Single)
            Dim v = Math.Max(0.01F, Math.Min(5.0F, value))
            If _rateHz <> v Then
                _rateHz = v
                UpdateLfoInc()
            End If
        End Set
    End Property

    Private _depth As Single = 0.7F
    Public Property Depth As Single
        Get
            Return _depth
        End Get
        Set(value As Single)
            _depth = Math.Max(0.0F, Math.Min(1.0F, value))
        End Set
    End Property

    Private _centerFreqHz As Single = 800.0F
    Public Property CenterFreqHz As Single
        Get
            Return _centerFreqHz
        End Get
        Set(value As Single)
            _centerFreqHz = Math.Max(100.0F, Math.Min(4000.0F, value))
        End Set
    End Property

    Private _sweepRangeHz As Single = 1200.0F
    Public Property SweepRangeHz As Single
        Get
            Return _sweepRangeHz
        End Get
        Set(value As Single)
            _sweepRangeHz = Math.Max(50.0F, Math.Min(6000.0F, value))
        End Set
    End Property

    Private _stages As Integer = 4
    Public Property Stages As Integer
        Get
            Return _stages
        End Get
        Set(value As Integer)
            ' Clamped to 2..12, or 2..4 in light mode, then rounded up to even: 3 becomes 4 and 11
            ' becomes 12. Only a real change reallocates, which zeroes every stage's state.
            Dim v = Math.Max(2, Math.Min(If(_lightCpu, 4, 12), value))
            ' Keep even for cascaded APs so sweep feels more musical
            If v Mod 2 = 1 Then v += 1
            If _stages <> v Then
                _stages = v
                AllocateStates()
            End If
        End Set
    End Property

    Private _feedback As Single = 0.3F
    Public Property Feedback As Single
        Get
            Return _feedback
        End Get
        Set(value As Single)
            _feedback = Math.Max(-0.95F, Math.Min(0.95F, value))
        End Set
    End Property

    Private _mix As Single = 0.5F
    Public Property Mix As Single
        Get
            Return _mix
        End Get
        Set(value As Single)
            _mix = Math.Max(0.0F, Math.Min(1.0F, value))
        End Set
    End Property

    Private _stereoOffset As Single = 0.5F
    Public Property StereoOffset As Single
        Get
            Return _stereoOffset
        End Get
        Set(value As Single)
            _stereoOffset = Math.Max(0.0F, Math.Min(1.0F, value))
        End Set
    End Property

    Private _lightCpu As Boolean = False
    Public Property LightCpu As Boolean
        Get
            Return _lightCpu
        End Get
        Set(value As Boolean)
            If _lightCpu <> value Then
                _lightCpu = value
                ' Turning light mode on caps the stages at 4 with a fresh state array; turning it
                ' off leaves the stage count as it was.
                If _lightCpu AndAlso _stages > 4 Then
                    _stages = 4
                    AllocateStates()
                End If
            End If
        End Set
    End Property

    ' --- Internal state ---
    Private _sampleRate As Integer = 48000
    Private _lfoPhase As Double = 0.0
    ''' <summary>
    ''' Radians added per frame; this stays 0 until Prepare or a change of RateHz computes it.
    ''' </summary>
    Private _lfoInc As Double

    Private Structure APState
        Public x1 As Single
        Public y1 As Single
        Public Sub Clear()
            x1 = 0.0F : y1 = 0.0F
        End Sub
    End Structure

    ' Per-channel allpass cascades
    Private _apL() As APState
    Private _apR() As APState

    Public Sub Prepare(sampleRate As Integer, blockSize As Integer, channels As Integer) Implements IAudioEffect.Prepare
        ' The sample rate is set before UpdateLfoInc uses it, and Reset then also rewinds the LFO
        ' phase.
        _sampleRate = Math.Max(1, sampleRate)
        UpdateLfoInc()
        AllocateStates()
        Reset()
    End Sub

    Private Sub AllocateStates()
        ReDim _apL(0 To _stages - 1)
        ReDim _apR(0 To _stages - 1)
    End Sub

    Private Sub UpdateLfoInc()
        ' Example: 0.6 Hz at 48000 Hz gives about 0.0000785 radians per frame, which is one full
        ' cycle every 80000 frames.
        _lfoInc = 2.0 * Math.PI * _rateHz / Math.Max(1, _sampleRate)
    End Sub

    Public Sub Process(left() As Single, right() As Single, frames As Integer) Implements IAudioEffect.Process
        If Bypassed OrElse frames <= 0 Then Return
        If _apL Is Nothing OrElse _apR Is Nothing Then AllocateStates()

        Dim aL = _apL
        Dim aR = _apR
        Dim stageCount As Integer = Math.Min(aL.Length, aR.Length)
        If stageCount <= 0 Then Return

        Dim dryAmt As Single = 1.0F - _mix
        Dim fb As Single = _feedback
        Dim sweepHz As Double = _sweepRangeHz
        Dim baseCF As Double = _centerFreqHz
        Dim depth As Double = _depth
        ' StereoOffset 0..1 maps to a phase gap of 0..2π between the channels' LFOs; the default
        ' 0.5 puts them half a cycle apart, so one sweeps up while the other sweeps down.
        Dim stOff As Double = 2.0 * Math.PI * _stereoOffset

        ' In LightCPU mode, lock coefficients per block (no tangents/trig per sample).
        Dim alphaL_block As Double = 0.0
        Dim alphaR_block As Double = 0.0
        If _lightCpu Then
            ' Light mode evaluates the LFO once, at the block's midpoint phase, and uses that
            ' coefficient for every frame in the block.
            Dim phBlock = _lfoPhase + _lfoInc * frames * 0.5
            Dim lfoBlkL = (Math.Sin(phBlock) + 1.0) * 0.5
            Dim lfoBlkR = (Math.Sin(phBlock + stOff) + 1.0) * 0.5

            ' The LFO value in 0..1 maps to CenterFreqHz ± SweepRangeHz × Depth. The defaults give
            ' 800 ± 840 Hz, so the low end of -40 Hz is clamped up to 40 Hz; the top is held 100
            ' Hz below Nyquist.
            Dim fL = baseCF + (lfoBlkL - 0.5) * 2.0 * sweepHz * depth
            Dim fR = baseCF + (lfoBlkR - 0.5) * 2.0 * sweepHz * depth

            fL = Math.Max(40.0, Math.Min((_sampleRate / 2.0) - 100.0, fL))
            fR = Math.Max(40.0, Math.Min((_sampleRate / 2.0) - 100.0, fR))

            Dim tL = Math.Tan(Math.PI * fL / _sampleRate)
            Dim tR = Math.Tan(Math.PI * fR / _sampleRate)

            ' Example: at 800 Hz and 48000 Hz, t ≈ 0.0524 and alpha ≈ 0.900.
            alphaL_block = (1.0 - tL) / (1.0 + tL)
            alphaR_block = (1.0 - tR) / (1.0 + tR)
        End If

        For i As Integer = 0 To frames - 1
            Dim alphaL As Double, alphaR As Double

            If _lightCpu Then
                alphaL = alphaL_block
                alphaR = alphaR_block
            Else
                ' Per-sample LFO + coefficient compute
                Dim lfoL = (Math.Sin(_lfoPhase) + 1.0) * 0.5
                Dim lfoR = (Math.Sin(_lfoPhase + stOff) + 1.0) * 0.5

                Dim fL = baseCF + (lfoL - 0.5) * 2.0 * sweepHz * depth
                Dim fR = baseCF + (lfoR - 0.5) * 2.0 * sweepHz * depth

                fL = Math.Max(40.0, Math.Min((_sampleRate / 2.0) - 100.0, fL))
                fR = Math.Max(40.0, Math.Min((_sampleRate / 2.0) - 100.0, fR))

                Dim tL = Math.Tan(Math.PI * fL / _sampleRate)
                Dim tR = Math.Tan(Math.PI * fR / _sampleRate)

                alphaL = (1.0 - tL) / (1.0 + tL)
                alphaR = (1.0 - tR) / (1.0 + tR)
            End If

            Dim inL = left(i)
            ' Without a right buffer, the left input stands in, but only the left cascade is run
            ' and written.
            Dim inR = If(right IsNot Nothing, right(i), inL)

            ' Feedback from the output of the previous stage
            inL += aL(stageCount - 1).y1 * fb
            If right IsNot Nothing Then inR += aR(stageCount - 1).y1 * fb

            Dim yL = inL
            Dim yR = inR

            ' Cascade of identical allpass stages
            For stage As Integer = 0 To stageCount - 1
                ' APState is a structure, so this is a copy; writing it back into the array is
                ' what keeps the state for the next frame.
                Dim stL As APState = aL(stage)
                ' The first-order allpass y = -a·x + x1 + a·y1 has unity gain at every frequency,
                ' with alpha setting the phase shift.
                Dim yNewL As Single = CSng(-(alphaL * yL) + stL.x1 + (alphaL * stL.y1))
                stL.x1 = yL : stL.y1 = yNewL
                aL(stage) = stL
                yL = yNewL

                If right IsNot Nothing Then
                    Dim stR As APState = aR(stage)
                    Dim yNewR As Single = CSng(-(alphaR * yR) + stR.x1 + (alphaR * stR.y1))
                    stR.x1 = yR : stR.y1 = yNewR
                    aR(stage) = stR
                    yR = yNewR
                End If
            Next

            ' Wet/dry mix
            left(i) = dryAmt * left(i) + _mix * yL
            ' When right and left are one array, the buffer keeps only the left result.
            If right IsNot Nothing AndAlso right IsNot left Then right(i) = dryAmt * right(i) + _mix * yR

            ' LFO phase advance
            _lfoPhase += _lfoInc
            ' Wrapping by one cycle keeps the phase small so Sin stays precise over long runs.
            If _lfoPhase > 2.0 * Math.PI Then _lfoPhase -= 2.0 * Math.PI
        Next
    End Sub

    Public Sub Reset() Implements IAudioEffect.Reset
        ' Rewinds the LFO and zeroes all stage memory, but keeps the arrays and every setting.
        _lfoPhase = 0.0
        If _apL IsNot Nothing Then
            For k As Integer = 0 To _apL.Length - 1 : _apL(k).Clear() : Next
        End If
        If _apR IsNot Nothing Then
            For k As Integer = 0 To _apR.Length - 1 : _apR(k).Clear() : Next
        End If
    End Sub
End Class
