' Distorts each sample through a fixed chain: optional high-pass pre-emphasis added back onto the
' input, drive gain, tanh or hard clipping, a one-pole low-pass tone filter, output gain, and a
' blend with the untouched input. Filter memories live in per-channel fields that Prepare and
' Reset zero. The tone coefficient is recomputed by Prepare and by the ToneHz setter. Drive,
' output, mix and pre-emphasis values are read once at the start of each Process call.
Option Strict On
Imports System
' Distortion: soft/hard clip with tone LPF and mix.
Public Class DistortionEffect
    Implements IAudioEffect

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

   Private _driveDb As Single = 4.0F
   Public Property DriveDb As Single
      Get
         Return _driveDb
      End Get
      Set(value As Single)
         _driveDb = Math.Max(-24.0F, Math.Min(36.0F, value))
      End Set
   End Property

   Private _outputDb As Single = 0.0F
   Public Property OutputDb As Single
      Get
         Return _outputDb
      End Get
      Set(value As Single)
         _outputDb = Math.Max(-24.0F, Math.Min(12.0F, value))
      End Set
   End Property

   Private _mix As Single = 0.15F
   Public Property Mix As Single
      Get
         Return _mix
      End Get
      Set(value As Single)
         _mix = Math.Max(0.0F, Math.Min(1.0F, value))
      End Set
   End Property

   Private _toneHz As Single = 8000.0F
   Public Property ToneHz As Single
      Get
         Return _toneHz
      End Get
      Set(value As Single)
         _toneHz = Math.Max(200.0F, Math.Min(20000.0F, value))
         ' Before Prepare the rate is 0 and UpdateToneCoeff returns early; Prepare then derives
         ' the coefficient.
         UpdateToneCoeff()
      End Set
   End Property

   Private _hardClip As Boolean = False
   Public Property HardClip As Boolean
      Get
         Return _hardClip
      End Get
      Set(value As Boolean)
         _hardClip = value
      End Set
   End Property

   ' Optional HF pre-emphasis
   Private _preEmphasis As Single = 0.0F   ' 0..1
   Public Property PreEmphasis As Single
      Get
         Return _preEmphasis
      End Get
      Set(value As Single)
         _preEmphasis = Math.Max(0.0F, Math.Min(1.0F, value))
      End Set
   End Property

   ' State
   Private _sampleRate As Integer
   Private _toneA As Double  ' one-pole a for the tone LPF
   Private _lpL As Double, _lpR As Double
   Private _hpPrevL As Double, _hpPrevR As Double ' pre-emphasis HP states
   Private _hpYL As Double, _hpYR As Double

   Public Sub New()
      Name = "Distortion"
   End Sub

   Public Sub Prepare(sampleRate As Integer, blockSize As Integer, channels As Integer) Implements IAudioEffect.Prepare
      _sampleRate = Math.Max(1, sampleRate)
      _lpL = 0.0 : _lpR = 0.0
      _hpPrevL = 0.0 : _hpPrevR = 0.0
      _hpYL = 0.0 : _hpYR = 0.0
      UpdateToneCoeff()
   End Sub

   Private Sub UpdateToneCoeff()
      If _sampleRate <= 0 Then Return
      Dim hz As Double = Math.Max(20.0, Math.Min(20000.0, CDbl(_toneHz)))
      ' At 8000 Hz with a 48000 Hz sample rate, a = exp(-2π/6) ≈ 0.35, so each output takes about
      ' 65% of the new sample.
      _toneA = Math.Exp(-2.0 * Math.PI * hz / _sampleRate)
   End Sub

   Public Sub Process(left As Single(), right As Single(), frames As Integer) Implements IAudioEffect.Process
      If Bypassed OrElse frames <= 0 Then Return

      ' Example: 4 dB gives 1.585 × (1 + 0.5 × 4/36) ≈ 1.67; at 36 dB the extra factor adds 50%,
      ' and at -24 dB it removes a third.
      Dim drive As Single = DbToLin(_driveDb) * (1.0F + 0.5F * (_driveDb / 36.0F)) ' slight extra gain at high drive
      Dim outScale As Single = DbToLin(_outputDb)
      Dim mix As Single = _mix
      ' Dry and wet weights sum to 1, and the dry path uses the raw input, not the pre-emphasized
      ' one.
      Dim dry As Single = 1.0F - mix

      Dim a As Double = _toneA
      Dim aLP As Double = 1.0 - a

      ' Pre-emphasis params
      Dim pe As Single = _preEmphasis
      ' At pe 0 the cutoff is 2000 Hz, but the high-passed signal is multiplied by pe, so
      ' pre-emphasis has no effect.
      Dim peCut As Double = 2000.0 + 6000.0 * pe   ' cutoff ~2k..8k
      Dim peA As Double = Math.Exp(-2.0 * Math.PI * peCut / CDbl(Math.Max(1, _sampleRate)))

      For i = 0 To frames - 1
         Dim xL As Double = left(i)
         Dim xR As Double = If(right IsNot Nothing, right(i), xL)

         ' Pre-emphasis (one-pole high-pass: y[n] = x - x[n-1] + a*y[n-1])
         Dim hpL = xL - _hpPrevL + peA * _hpYL : _hpPrevL = xL : _hpYL = hpL
         Dim hpR = xR - _hpPrevR + peA * _hpYR : _hpPrevR = xR : _hpYR = hpR
         Dim xPeL = xL + pe * hpL
         Dim xPeR = xR + pe * hpR

         ' Drive and clip
         Dim zL = xPeL * drive
         Dim zR = xPeR * drive
         If _hardClip Then
            ' Hard clipping flattens at ±1, while tanh approaches ±1 smoothly, so large drive
            ' squares the wave either way.
            zL = HardClipper(zL) : zR = HardClipper(zR)
         Else
            zL = SoftClipper(zL) : zR = SoftClipper(zR)
         End If

         ' Tone LPF (one-pole)
         _lpL = aLP * zL + a * _lpL
         _lpR = aLP * zR + a * _lpR

         ' Mix
         Dim wetL = _lpL * outScale
         Dim wetR = _lpR * outScale
         Dim yL = dry * xL + mix * wetL
         Dim yR = dry * xR + mix * wetR

         left(i) = CSng(yL)
         If right IsNot Nothing Then right(i) = CSng(yR)
      Next
   End Sub

   Private Shared Function SoftClipper(x As Double) As Double
      ' tanh soft-clip
      Return Math.Tanh(x)
   End Function

   Private Shared Function HardClipper(x As Double) As Double
      If x > 1.0 Then Return 1.0
      If x < -1.0 Then Return -1.0
      Return x
   End Function

   Public Sub Reset() Implements IAudioEffect.Reset
      _lpL = 0.0 : _lpR = 0.0
      _hpPrevL = 0.0 : _hpPrevR = 0.0
      _hpYL = 0.0 : _hpYR = 0.0
   End Sub

   Private Shared Function DbToLin(db As Single) As Single
      Return CSng(10.0 ^ (db / 20.0))
   End Function
End Class
