' Limits the louder of the two channels to a ceiling in dBFS by scaling each sample, with instant
' attack and exponential release. Prepare must run before Process, because it sets the sample rate
' and release coefficient and creates the ceiling smoother that Process calls without a null
' check. Both channels get the same gain. The deepest reduction in each block is published through
' GainReductionDb, and PropertyChanged is raised only when that value moves by more than 0.1 dB.
Imports System.Runtime.CompilerServices
Imports System.ComponentModel
Imports System

''' <summary>Simple peak limiter / brickwall.</summary>
Public Class LimiterEffect
    Implements IAudioEffect, INotifyPropertyChanged
    Private ReadOnly _id As Guid = Guid.NewGuid()
    Public ReadOnly Property Id As Guid Implements IAudioEffect.Id
        Get
            Return _id
        End Get
    End Property
    Public Property Name As String Implements IAudioEffect.Name
    Public Property Bypassed As Boolean Implements IAudioEffect.Bypassed

    ' Ceiling in dBFS; release in ms.
    Private _ceilingDb As Single = -1.0F
    Public Property CeilingDb As Single
        Get
            Return _ceilingDb
        End Get
        Set(value As Single)
            ' Clamps to -12..0 dB, so 3 becomes 0 and -20 becomes -12. Before Prepare the smoother
            ' is Nothing, so only the stored value changes, and Prepare later starts the smoother
            ' from it.
            _ceilingDb = Math.Max(-12.0F, Math.Min(0.0F, value))
            _ceilSmoother?.SetTarget(_ceilingDb)
        End Set
    End Property

    Private _releaseMs As Single = 120.0F
    Public Property ReleaseMs As Single
        Get
            Return _releaseMs
        End Get
        Set(value As Single)
            _releaseMs = Math.Max(10.0F, Math.Min(1000.0F, value))
            If _sampleRate > 0 Then
                ' The coefficient is exp(-1 / release time in samples). At 120 ms and 48000 Hz
                ' that is exp(-1/5760), about 0.99983. The step is skipped while the rate is still
                ' zero.
                _relCoeff = CSng(Math.Exp(-1.0 / (0.001 * _releaseMs * _sampleRate)))
            End If
        End Set
    End Property

    Private _gainReductionDb As Single = 0.0F
    Public ReadOnly Property GainReductionDb As Single
        Get
            Return _gainReductionDb
        End Get
    End Property

    ' Runtime state
    Private _sampleRate As Integer
    Private _relCoeff As Single
    Private _gain As Single = 1.0F
    Private _ceilSmoother As ParamSmoother   ' null if sampleRate not yet known

    Public Sub New()
        Name = "Limiter"
    End Sub

    Public Sub Prepare(sampleRate As Integer, blockSize As Integer, channels As Integer) Implements IAudioEffect.Prepare
        _sampleRate = sampleRate
        ' Recomputed here because ReleaseMs may have been set before any sample rate was known.
        _relCoeff = CSng(Math.Exp(-1.0 / (0.001 * _releaseMs * sampleRate)))
        _gain = 1.0F
        _gainReductionDb = 0.0F
        ' The smoother starts at the current ceiling, so the first block does not ramp.
        _ceilSmoother = New ParamSmoother(sampleRate, 10.0F, _ceilingDb)
        OnPropertyChanged(NameOf(GainReductionDb))
    End Sub

    Public Sub Process(left As Single(), right As Single(), frames As Integer) Implements IAudioEffect.Process
        If Bypassed Then Return
        Dim minGainDb As Single = 0.0F
        For i As Integer = 0 To frames - 1
            ' Smoothed ceiling so slider drags don't produce zipper noise
            Dim ceilingLin As Single = DbToLin(_ceilSmoother.NextValue())
            ' Peak detection (max of both channels for stereo link)
            Dim peak As Single = Math.Max(Math.Abs(left(i)), If(right IsNot Nothing AndAlso right.Length > i, Math.Abs(right(i)), 0.0F))
            Dim targetGain As Single = 1.0F
            ' With a ceiling of -1 dB (about 0.891) and a peak of 1.2, the target is about 0.743.
            ' A peak below the ceiling gives 1, so the limiter never boosts. A zero peak keeps 1
            ' and avoids dividing by zero.
            If peak > 0.0F Then targetGain = Math.Min(1.0F, ceilingLin / peak)

            ' Instant attack, exponential release
            If targetGain < _gain Then
                _gain = targetGain
            Else
                ' Each sample closes the gap to the target by the factor relCoeff. With gain 0.5,
                ' target 1 and coefficient 0.99983, the gain becomes about 0.500085.
                _gain = _relCoeff * (_gain - targetGain) + targetGain
            End If

            ' Gain at 0.999 or above counts as no reduction, so the tail of the release reads as 0
            ' dB.
            If _gain < 0.999F Then
                ' The 1e-7 floor keeps Log10 finite, so the deepest possible reading is -140 dB.
                Dim gr As Single = 20.0F * CSng(Math.Log10(Math.Max(0.0000001F, _gain)))
                If gr < minGainDb Then minGainDb = gr
            End If

            left(i) *= _gain
            ' Skipping a right buffer that is the same array as left stops a mono buffer from
            ' being scaled twice.
            If right IsNot Nothing AndAlso right IsNot left AndAlso right.Length > i Then right(i) *= _gain
        Next
        ' minGainDb stays 0 when no sample was reduced, so the meter falls back to 0 after
        ' limiting stops.
        If Math.Abs(minGainDb - _gainReductionDb) > 0.1F Then
            _gainReductionDb = minGainDb
            OnPropertyChanged(NameOf(GainReductionDb))
        End If
    End Sub

    Public Sub Reset() Implements IAudioEffect.Reset
        ' Only runtime state is cleared. The release coefficient and sample rate from Prepare stay
        ' in place.
        _gain = 1.0F
        _gainReductionDb = 0.0F
        _ceilSmoother?.Reset(_ceilingDb)
        OnPropertyChanged(NameOf(GainReductionDb))
    End Sub

    Private Shared Function DbToLin(db As Single) As Single
        Return CSng(Math.Pow(10.0, db / 20.0))
    End Function

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Private Sub OnPropertyChanged(<CallerMemberName> Optional name As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub
End Class
