' Applies stereo-linked peak compression in place, one sample at a time. Prepare stores the sample
' rate, derives the attack and release coefficients and creates the three parameter smoothers.
' Process reads those smoothers through NextValue on every frame without a null check, so Prepare
' must run before the first Process. Each frame, the louder channel drives one shared envelope,
' the envelope above threshold yields a dB reduction, and one gain scales both channels. The
' block's largest reduction is published through GainReductionDb and PropertyChanged.
Option Strict On
Imports System
Imports System.ComponentModel
Imports System.Runtime.CompilerServices

' Minimal compressor: peak detection (stereo-linked), attack/release, threshold, ratio, knee=0; makeup gain; GR meter (dB).
Public Class CompressorEffect
   Implements IAudioEffect, INotifyPropertyChanged
   Private _id As Guid = Guid.NewGuid()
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
   Private _thresholdDb As Single = -18.0F
   Public Property ThresholdDb As Single
      Get
         Return _thresholdDb
      End Get
      Set(value As Single)
         ' Threshold is clamped to -60..0 dB. The smoother only exists after Prepare, so before
         ' that the value is just stored, and Prepare seeds the smoother with it.
         _thresholdDb = Math.Max(-60.0F, Math.Min(0.0F, value))
         _thrSmooth?.SetTarget(_thresholdDb)
      End Set
   End Property

   Private _ratio As Single = 3.0F
   Public Property Ratio As Single
      Get
         Return _ratio
      End Get
      Set(value As Single)
         _ratio = Math.Max(1.0F, Math.Min(20.0F, value))
         _ratioSmooth?.SetTarget(_ratio)
      End Set
   End Property

   Private _attackMs As Single = 10.0F
   Public Property AttackMs As Single
      Get
         Return _attackMs
      End Get
      Set(value As Single)
         _attackMs = Math.Max(0.1F, Math.Min(1000.0F, value))
         ' The coefficient is exp(-1/(seconds*rate)); at 10 ms and 48000 Hz that is exp(-1/480) ≈
         ' 0.9979. Before Prepare the rate is 0, so only the milliseconds are kept and Prepare
         ' computes the coefficient later.
         If _sampleRate > 0 Then _attCoeff = CSng(Math.Exp(-1.0 / (0.001 * CDbl(_attackMs) * CDbl(_sampleRate))))
      End Set
   End Property
   Private _releaseMs As Single = 120.0F
   Public Property ReleaseMs As Single
      Get
         Return _releaseMs
      End Get
      Set(value As Single)
         _releaseMs = Math.Max(1.0F, Math.Min(2000.0F, value))
         If _sampleRate > 0 Then _relCoeff = CSng(Math.Exp(-1.0 / (0.001 * CDbl(_releaseMs) * CDbl(_sampleRate))))
      End Set
   End Property
   Private _makeupDb As Single = 0.0F
   Public Property MakeupDb As Single
      Get
         Return _makeupDb
      End Get
      Set(value As Single)
         _makeupDb = Math.Max(-24.0F, Math.Min(24.0F, value))
         _makeSmooth?.SetTarget(_makeupDb)
      End Set
   End Property

   Private _gainReductionDb As Single = 0.0F
   Public ReadOnly Property GainReductionDb As Single
      Get
         Return _gainReductionDb
      End Get
   End Property

   ' state
   Private _sampleRate As Integer
   Private _attCoeff As Single
   Private _relCoeff As Single
   Private _env As Single = 0.0F
   Private _thrSmooth As ParamSmoother
   Private _ratioSmooth As ParamSmoother
   Private _makeSmooth As ParamSmoother

   Public Sub New()
      Name = "Compressor"
   End Sub

   Public Sub Prepare(sampleRate As Integer, blockSize As Integer, channels As Integer) Implements IAudioEffect.Prepare
      _sampleRate = sampleRate
      _attCoeff = CSng(Math.Exp(-1.0 / (0.001 * CDbl(_attackMs) * CDbl(sampleRate))))
      _relCoeff = CSng(Math.Exp(-1.0 / (0.001 * CDbl(_releaseMs) * CDbl(sampleRate))))
      _env = 0.0F
      _gainReductionDb = 0.0F
      _thrSmooth = New ParamSmoother(sampleRate, 20.0F, _thresholdDb)
      _ratioSmooth = New ParamSmoother(sampleRate, 20.0F, _ratio)
      _makeSmooth = New ParamSmoother(sampleRate, 20.0F, _makeupDb)
   End Sub

   Public Sub Process(left As Single(), right As Single(), frames As Integer) Implements IAudioEffect.Process
      If Bypassed Then Return
      Dim maxGr As Single = 0.0F
      For i = 0 To frames - 1
         Dim makeDb As Single = _makeSmooth.NextValue()
         Dim thrDb As Single = _thrSmooth.NextValue()
         Dim r As Single = _ratioSmooth.NextValue()
         ' A ratio below 1 would turn the reduction into a boost, so it is floored at 1, where
         ' over/r equals over and no reduction results.
         If r < 1.0F Then r = 1.0F

         ' detection (stereo-linked)
         Dim x As Single = left(i)
         ' Takes the larger absolute value of the two channels so both get the same gain; with no
         ' right array, or one shorter than i, only left is detected.
         If right IsNot Nothing AndAlso right.Length > i Then
            x = Math.Max(Math.Abs(x), Math.Abs(right(i)))
         End If
         Dim absx As Single = Math.Abs(x)

         ' attack/release envelope
         If absx > _env Then
            ' One-pole follower toward absx: the coefficient weights the old envelope, so a value
            ' nearer 1 moves more slowly. Attack applies on rising input, release on falling.
            _env = _attCoeff * (_env - absx) + absx
         Else
            _env = _relCoeff * (_env - absx) + absx
         End If

         ' gain computer (apply only when over threshold)
         Dim gr As Single = 1.0F
         Dim grDb As Single = 0.0F
         If _env > (DbToLin(thrDb)) Then
            Dim levelDb As Single = LinToDb(_env)
            Dim over As Single = (levelDb - _thrSmooth.Value)
            ' Example: threshold -18 dB, ratio 3 and an envelope at -12 dB give over 6 and grDb 6
            ' - 6/3 = 4 dB, so gr = 10^(-4/20) ≈ 0.63.
            grDb = over - (over / r)      ' positive reduction in dB
            gr = DbToLin(-grDb)              ' convert to linear
            If grDb > maxGr Then maxGr = grDb
         End If

         ' apply gain + makeup
         Dim g As Single = gr * DbToLin(makeDb)
         left(i) *= g
         ' Skipping right when it is the same array as left keeps the gain from being applied
         ' twice to one buffer.
         If right IsNot Nothing AndAlso right IsNot left AndAlso right.Length > i Then right(i) *= g
      Next

      ' update meter (throttled at property level)
      Dim newGr As Single = -maxGr
      If Math.Abs(newGr - _gainReductionDb) > 0.1F Then
         _gainReductionDb = newGr
         OnPropertyChanged(NameOf(GainReductionDb))
      End If
   End Sub

   Public Sub Reset() Implements IAudioEffect.Reset
      _env = 0.0F
      _gainReductionDb = 0.0F
      _thrSmooth?.Reset(_thresholdDb)
      _ratioSmooth?.Reset(_ratio)
      _makeSmooth?.Reset(_makeupDb)
      ' Raised so a bound meter returns to 0 after the envelope and smoothers are cleared.
      OnPropertyChanged(NameOf(GainReductionDb))
   End Sub

   ' utils
   Private Shared Function DbToLin(db As Single) As Single
      Return CSng(10.0 ^ (db / 20.0))
   End Function
   Private Shared Function LinToDb(lin As Single) As Single
      ' Input is floored at 1e-8, so silence maps to -160 dB instead of Log10 of zero.
      Return 20.0F * CSng(Math.Log10(Math.Max(0.00000001F, lin)))
   End Function

   Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
   Private Sub OnPropertyChanged(<CallerMemberName> Optional name As String = Nothing)
      RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
   End Sub
End Class
