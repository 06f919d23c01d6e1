Option Strict On
''' <summary>
''' Downward expander with per-channel envelope and gain state. Left and right are gated
''' independently, not linked.
''' </summary>
Public Class NoiseReductionEffect
    Implements IAudioEffect

    Private _id As Guid = Guid.NewGuid()
    Public ReadOnly Property Id As Guid Implements IAudioEffect.Id
        Get
            Return _id
        End Get
    End Property

    Public Property Name As String = "Noise Reduction" Implements IAudioEffect.Name
    Public Property Bypassed As Boolean = False Implements IAudioEffect.Bypassed

    ' Settings
    Private _thresholdDb As Single = -50.0F
    Public Property ThresholdDb As Single
        Get
            Return _thresholdDb
        End Get
        Set(value As Single)
            _thresholdDb = Math.Max(-80.0F, Math.Min(0.0F, value))
        End Set
    End Property

    ' ReductionDb: maximum attenuation applied below threshold (negative value)
    Private _reductionDb As Single = -12.0F
    Public Property ReductionDb As Single
        Get
            Return _reductionDb
        End Get
        Set(value As Single)
            ' Clamping to -60..0 means the target gain is never above 0 dB, so the gate only
            ' attenuates.
            _reductionDb = Math.Max(-60.0F, Math.Min(0.0F, value))
        End Set
    End Property

    ' Ratio: how aggressively gain is reduced as signal falls below threshold
    Private _ratio As Single = 2.5F
    Public Property Ratio As Single
        Get
            Return _ratio
        End Get
        Set(value As Single)
            ' Ratio is kept at 1 or more, so reduction grows at least as fast as the level falls
            ' below the threshold.
            _ratio = Math.Max(1.0F, Math.Min(12.0F, value))
        End Set
    End Property

    ' Hysteresis: width in dB of the band around the threshold
    ' in which gain reduction ramps in
    Private _hysteresisDb As Single = 2.0F
    Public Property HysteresisDb As Single
        Get
            Return _hysteresisDb
        End Get
        Set(value As Single)
            ' At 0 dB the upper and lower edges coincide and the ramp branch is never reached.
            _hysteresisDb = Math.Max(0.0F, Math.Min(24.0F, value))
        End Set
    End Property

    ' Attack time in ms
    Private _attackMs As Single = 5.0F   ' 0..200
    Public Property AttackMs As Single
        Get
            Return _attackMs
        End Get
        Set(value As Single)
            ' 0 ms is allowed; UpdateCoeffs floors the time at 1 µs, which gives an alpha of about
            ' 1, meaning no smoothing.
            _attackMs = Math.Max(0.0F, Math.Min(200.0F, value))
            ' Does nothing until Prepare has set _sampleRate. Prepare recomputes the coefficients
            ' anyway.
            UpdateCoeffs()
        End Set
    End Property

    ' Release time in ms
    Private _releaseMs As Single = 150.0F ' 10..1000
    Public Property ReleaseMs As Single
        Get
            Return _releaseMs
        End Get
        Set(value As Single)
            _releaseMs = Math.Max(10.0F, Math.Min(1000.0F, value))
            UpdateCoeffs()
        End Set
    End Property

    Private _sampleRate As Integer = 0

    ' Smoothed dB gain reduction per channel (negative or 0 dB)
    Private _gainDbL As Single = 0.0F
    Private _gainDbR As Single = 0.0F
    ' Running envelope per channel
    Private _envL As Single = 0.0F
    Private _envR As Single = 0.0F

    ' attack alpha: smoothing used when the envelope or the gain rises
    Private _alphaAtk As Double
    ' release alpha: smoothing used when the envelope or the gain falls
    Private _alphaRel As Double

    Public Sub Prepare(sampleRate As Integer, blockSize As Integer, channels As Integer) Implements IAudioEffect.Prepare
        ' Flooring at 1 lets UpdateCoeffs run even for a zero or negative rate.
        _sampleRate = Math.Max(1, sampleRate)

        ' Reset gain-reduction state
        _gainDbL = 0.0F
        _gainDbR = 0.0F

        ' Reset envelope just in case
        _envL = 0.0F
        _envR = 0.0F

        UpdateCoeffs()

    End Sub

    Private Sub UpdateCoeffs()
        ' Before Prepare both alphas stay 0. Envelope and gain then never move, and audio passes
        ' unchanged at 0 dB.
        If _sampleRate <= 0 Then Return

        ' Attack coeff: one-pole smoothing with the attack time as time constant.
        Dim atkSec As Double = Math.Max(0.000001, _attackMs / 1000.0)
        ' At 48000 Hz and 5 ms: 1 - exp(-1/240) ≈ 0.00416. Release at 150 ms gives about 0.000139.
        _alphaAtk = 1.0 - Math.Exp(-1.0 / (_sampleRate * atkSec))

        ' Release coeff: one-pole smoothing with the release time as time constant.
        Dim relSec As Double = Math.Max(0.000001, _releaseMs / 1000.0)
        _alphaRel = 1.0 - Math.Exp(-1.0 / (_sampleRate * relSec))

    End Sub

    Public Sub Process(left() As Single, right() As Single, frames As Integer) Implements IAudioEffect.Process
        If Bypassed OrElse frames <= 0 Then Return

        ' Half-width of the hysteresis dead-zone in dB
        Dim hHalf As Single = _hysteresisDb * 0.5F

        For i As Integer = 0 To frames - 1
            ' ---- LEFT channel ----
            Dim xL As Single = left(i)
            Dim absL As Single = Math.Abs(xL)
            _envL = CSng(If(absL > _envL,
                       _envL + _alphaAtk * (absL - _envL),
                       _envL + _alphaRel * (absL - _envL)))
            ' The 1e-9 floor caps silence at -180 dB instead of taking the log of zero.
            Dim envDbL As Single = 20.0F * CSng(Math.Log10(Math.Max(0.000000001F, _envL)))

            ' Calculate what gain reduction the desired state justifies:
            '   - At/above the upper edge of the band: no reduction (target = 0 dB)
            '   - Below the lower edge: reduction scaled by ratio, limited to _reductionDb
            '   - In the hysteresis band, linearly ramp toward 0
            Dim upperL As Single = ThresholdDb + hHalf      ' upper edge of dead-zone
            Dim lowerL As Single = ThresholdDb - hHalf      ' lower edge (full reduction begins below here)

            Dim targetDbL As Single
            If envDbL >= upperL Then
                ' Signal is above the band: let it through
                targetDbL = 0.0F
            ElseIf envDbL <= lowerL Then
                ' Signal is below the band: apply reduction scaled by ratio
                ' The further below the threshold, the more gain reduction (progressive gating).
                Dim depthBelowThreshold As Single = ThresholdDb - envDbL
                ' Depth is measured from ThresholdDb, not lowerL, so this meets the ramp branch at
                ' t = 1. Example: threshold -50, envelope -60, ratio 2.5 gives -25, limited to
                ' -12.
                targetDbL = Math.Max(_reductionDb, -(depthBelowThreshold * _ratio))
            Else
                ' In the hysteresis band: ramp from 0 (at upperL) to reduction (at lowerL)
                Dim t As Single = (upperL - envDbL) / Math.Max(0.0001F, (upperL - lowerL))
                Dim depthBelowThreshold As Single = ThresholdDb - envDbL
                ' Example: threshold -50, hysteresis 2 gives a band of -51..-49. An envelope of
                ' -50.5 gives t = 0.75 and a target of -1.25 × 0.75 ≈ -0.94 dB.
                targetDbL = Math.Min(0.0F, Math.Max(_reductionDb, -(depthBelowThreshold * _ratio))) * t
            End If

            ' Smooth the gain reduction: attack coefficient when the gain rises
            ' (less reduction), release coefficient when it falls (more reduction).
            Dim gainAlphaL = If(targetDbL > _gainDbL, _alphaAtk, _alphaRel)
            _gainDbL = CSng(_gainDbL + gainAlphaL * (targetDbL - _gainDbL))

            ' Apply: convert dB to linear and scale the sample
            Dim gainLinL = CSng(Math.Pow(10.0, _gainDbL / 20.0))
            left(i) = xL * gainLinL

            ' ---- RIGHT channel ----
            If right IsNot Nothing AndAlso right IsNot left Then
                Dim xR As Single = right(i)
                Dim absR As Single = Math.Abs(xR)
                _envR = CSng(If(absR > _envR,
                           _envR + _alphaAtk * (absR - _envR),
                           _envR + _alphaRel * (absR - _envR)))
                Dim envDbR As Single = 20.0F * CSng(Math.Log10(Math.Max(0.000000001F, _envR)))

                Dim upperR As Single = ThresholdDb + hHalf
                Dim lowerR As Single = ThresholdDb - hHalf

                Dim targetDbR As Single
                If envDbR >= upperR Then
                    targetDbR = 0.0F
                ElseIf envDbR <= lowerR Then
                    Dim depthBelowThreshold As Single = ThresholdDb - envDbR
                    targetDbR = Math.Max(_reductionDb, -(depthBelowThreshold * _ratio))
                Else
                    Dim t As Single = (upperR - envDbR) / Math.Max(0.0001F, (upperR - lowerR))
                    Dim depthBelowThreshold As Single = ThresholdDb - envDbR
                    targetDbR = Math.Min(0.0F, Math.Max(_reductionDb, -(depthBelowThreshold * _ratio))) * t
                End If

                Dim gainAlphaR = If(targetDbR > _gainDbR, _alphaAtk, _alphaRel)
                _gainDbR = CSng(_gainDbR + gainAlphaR * (targetDbR - _gainDbR))

                Dim gainLinR = CSng(Math.Pow(10.0, _gainDbR / 20.0))
                right(i) = xR * gainLinR
            End If
        Next
    End Sub

    ''' <summary>
    ''' Clears only envelope and gain state; settings and coefficients are kept.
    ''' </summary>
    Public Sub Reset() Implements IAudioEffect.Reset
        _gainDbL = 0.0F
        _gainDbR = 0.0F
        _envL = 0.0F
        _envR = 0.0F
    End Sub
End Class
