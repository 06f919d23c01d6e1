Option Strict On
Imports System
' De-Esser (sibilance detector + process HF)
' Strategy:
'   - 2 one-pole filters in series (HP then LP).
'   - Band-pass sculpted per LowFreq/High Freq (used as the SELECTED band).
'   - Mean absolute level detection on stereo selected band.
'   - Envelope follower with attack/release times.
'   - Gain reduction limited by MaxReductionDb; reduction derived from Threshold and Ratio.
'   - Reduction is applied only to the selected band by subtracting a scaled version.

Public Class DeEsserEffect
    Implements IAudioEffect

    Private ReadOnly _id As Guid = Guid.NewGuid()
    Public ReadOnly Property Id As Guid Implements IAudioEffect.Id
        Get
            Return _id
        End Get
    End Property

    Private _Name As String
    Public Property Name As String Implements IAudioEffect.Name
        Get
            Return _Name
        End Get
        Set(value As String)
            _Name = value
        End Set
    End Property

    Private _Bypassed As Boolean
    Public Property Bypassed As Boolean Implements IAudioEffect.Bypassed
        Get
            Return _Bypassed
        End Get
        Set(value As Boolean)
            _Bypassed = value
        End Set
    End Property

    ' Params
    Private _thresholdDb As Single = -25.0F
    Public Property ThresholdDb As Single
        Get
            Return _thresholdDb
        End Get
        Set(value As Single)
            _thresholdDb = Math.Max(-60.0F, Math.Min(0.0F, value))
        End Set
    End Property

    Private _ratio As Single = 4.0F
    Public Property Ratio As Single
        Get
            Return _ratio
        End Get
        Set(value As Single)
            _ratio = Math.Max(1.0F, Math.Min(10.0F, value))
        End Set
    End Property

    Private _maxReductionDb As Single = -12.0F
    Public Property MaxReductionDb As Single
        Get
            Return _maxReductionDb
        End Get
        Set(value As Single)
            _maxReductionDb = Math.Max(-30.0F, Math.Min(0.0F, value))
        End Set
    End Property

    Private _lowFreqHz As Single = 4500.0F
    Public Property LowFreqHz As Single
        Get
            Return _lowFreqHz
        End Get
        Set(value As Single)
            ' Keeps HighFreqHz at least 500 Hz above this. With this capped at 10000, the 16000
            ' cap on the high edge never breaks that gap.
            _lowFreqHz = Math.Max(2000.0F, Math.Min(10000.0F, value))
            If _highFreqHz < _lowFreqHz + 500.0F Then _highFreqHz = Math.Min(16000.0F, _lowFreqHz + 500.0F)
            UpdateCoeffs()
        End Set
    End Property

    Private _highFreqHz As Single = 10000.0F
    Public Property HighFreqHz As Single
        Get
            Return _highFreqHz
        End Get
        Set(value As Single)
            ' The lower bound wins over the upper one, so the band is never narrower than 500 Hz.
            _highFreqHz = Math.Max(_lowFreqHz + 500.0F, Math.Min(16000.0F, value))
            UpdateCoeffs()
        End Set
    End Property

    Private _attackMs As Single = 2.0F
    Public Property AttackMs As Single
        Get
            Return _attackMs
        End Get
        Set(value As Single)
            _attackMs = Math.Max(0.1F, Math.Min(50.0F, value))
            UpdateEnvCoeffs()
        End Set
    End Property

    Private _releaseMs As Single = 120.0F
    Public Property ReleaseMs As Single
        Get
            Return _releaseMs
        End Get
        Set(value As Single)
            _releaseMs = Math.Max(10.0F, Math.Min(400.0F, value))
            UpdateEnvCoeffs()
        End Set
    End Property

    ' State
    Private _sampleRate As Integer
    Private _hpA As Double, _lpA As Double        ' one-pole high-pass and low-pass coeffs
    Private _hpL As Double, _hpR As Double
    Private _hpXL As Double, _hpXR As Double      ' one-sample delay for HP
    Private _lpL As Double, _lpR As Double        ' LP states
    Private _envL As Double, _envR As Double      ' envelope states
    Private _atk As Double, _rel As Double        ' envelope coefs

    Public Sub New()
        Name = "De-Esser"
    End Sub

    Public Sub Prepare(sampleRate As Integer, blockSize As Integer, channels As Integer) Implements IAudioEffect.Prepare
        ' The rate is forced to at least 1 so the coefficient updates below always run. Before
        ' Prepare, setters skip them because the rate is still 0.
        _sampleRate = Math.Max(1, sampleRate)
        Reset()
        UpdateCoeffs()
        UpdateEnvCoeffs()
    End Sub

    Private Sub UpdateCoeffs()
        If _sampleRate <= 0 Then Return
        ' One-pole HP/LP: a = exp(-2πf / fs)
        _hpA = Math.Exp(-2.0 * Math.PI * _lowFreqHz / _sampleRate)    ' HP corner
        ' Example at 48000 Hz: 4500 Hz gives about 0.555 and 10000 Hz about 0.270.
        _lpA = Math.Exp(-2.0 * Math.PI * _highFreqHz / _sampleRate)   ' LP corner
    End Sub

    Private Sub UpdateEnvCoeffs()
        If _sampleRate <= 0 Then Return
        ' a_atk = 1 - exp(-1/(fs*tauAtk)) ; a_rel = 1 - exp(-1/(fs*tauRel))
        _atk = 1.0 - Math.Exp(-1.0 / (_sampleRate * (_attackMs / 1000.0)))
        ' These are step sizes (env += a * (target - env)), not the decay factors the compressor
        ' uses. Example: 2 ms at 48000 Hz gives about 0.0104.
        _rel = 1.0 - Math.Exp(-1.0 / (_sampleRate * (_releaseMs / 1000.0)))
    End Sub

    Public Sub Process(left As Single(), right As Single(), frames As Integer) Implements IAudioEffect.Process
        If Bypassed OrElse frames <= 0 Then Return


        For i = 0 To frames - 1
            ' Input split into HP → LP (captures selected band)
            Dim xL As Double = left(i)
            ' Without a right channel, left stands in for it, so detection averages the same band
            ' twice and only left is written back.
            Dim xR As Double = If(right IsNot Nothing, right(i), xL)

            ' HP (first stage)
            Dim hL As Double = _hpA * (_hpL + xL - _hpXL) : _hpL = hL : _hpXL = xL
            Dim hR As Double = _hpA * (_hpR + xR - _hpXR) : _hpR = hR : _hpXR = xR

            ' LP (second, making a 2-pole like shape)
            Dim bL As Double = _lpL + (1.0 - _lpA) * (hL - _lpL) : _lpL = bL
            Dim bR As Double = _lpR + (1.0 - _lpA) * (hR - _lpR) : _lpR = bR

            ' Envelope detection on selected band only
            Dim mag As Double = (Math.Abs(bL) + Math.Abs(bR)) * 0.5
            If mag > _envL Then _envL += _atk * (mag - _envL) Else _envL += _rel * (mag - _envL)
            _envR = _envL  ' linked sidechain

            ' Gain computation (soft knee 0, ratio-limited)
            Dim grDb As Double = 0.0
            Dim envDb As Double = 20.0 * Math.Log10(Math.Max(1.0E-9, _envL))
            Dim over As Double = envDb - _thresholdDb
            If over > 0 Then
                ' Example: 10 dB over at ratio 4 is 7.5 dB of reduction, then capped at the
                ' magnitude of MaxReductionDb (12 by default). Ratio 1 gives none.
                Dim reduce As Double = over * (1.0 - (1.0 / _ratio))
                grDb = -Math.Min(CDbl(-_maxReductionDb), reduce)   ' _maxReductionDb is negative
            End If

            Dim gain As Double = Math.Pow(10.0, grDb / 20.0)

            ' Recreate "full band" = input - bandpassed + gain*bandpassed
            Dim outL As Double = xL - bL + bL * gain
            Dim outR As Double = xR - bR + bR * gain

            left(i) = CSng(outL)
            If right IsNot Nothing Then right(i) = CSng(outR)
        Next
    End Sub

    ''' <summary>
    ''' Clears filter and envelope state only; coefficients and parameters are kept.
    ''' </summary>
    Public Sub Reset() Implements IAudioEffect.Reset
        _hpL = 0 : _hpR = 0 : _hpXL = 0 : _hpXR = 0
        _lpL = 0 : _lpR = 0
        _envL = 0 : _envR = 0
    End Sub
End Class
