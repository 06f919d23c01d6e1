' Delays both channels through two circular buffers sized for 4 seconds. Each delayed sample is
' mixed with the dry input, and input plus scaled delayed signal is written back, so echoes repeat
' and decay. Prepare allocates the buffers and derives the delay length in samples, and the TimeMs
' setter recomputes that length. Process reads a fixed distance behind the shared write index.
' With PingPong on, each channel's feedback comes from the other channel.
Option Strict On
Imports System
Imports System.Runtime.CompilerServices

' Feedback delay with optional ping-pong — zero-alloc RT.
Public Class DelayEffect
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

   Private _timeMs As Single = 180.0F
   Public Property TimeMs As Single
      Get
         Return _timeMs
      End Get
      Set(value As Single)
         _timeMs = Math.Max(1.0F, Math.Min(4000.0F, value))
         UpdateDelaySamples()
      End Set
   End Property

   Private _feedback As Single = 0.25F
   Public Property Feedback As Single
      Get
         Return _feedback
      End Get
      Set(value As Single)
         _feedback = Math.Max(0.0F, Math.Min(0.95F, value))
      End Set
   End Property

   Private _wet As Single = 0.12F
   Public Property Wet As Single
      Get
         Return _wet
      End Get
      Set(value As Single)
         _wet = Math.Max(0.0F, Math.Min(1.0F, value))
      End Set
   End Property

   Private _dry As Single = 1.0F
   Public Property Dry As Single
      Get
         Return _dry
      End Get
      Set(value As Single)
         _dry = Math.Max(0.0F, Math.Min(1.0F, value))
      End Set
   End Property

   Private _pingPong As Boolean = False
   Public Property PingPong As Boolean
      Get
         Return _pingPong
      End Get
      Set(value As Boolean)
         _pingPong = value
      End Set
   End Property

   ' RT state (preallocated)
   Private _sampleRate As Integer
   Private _maxDelaySamples As Integer
   Private _delaySamples As Integer
   Private _bufL As Single()
   Private _bufR As Single()
   Private _wr As Integer

   Public Sub New()
      Name = "Delay"
   End Sub

   Public Sub Prepare(sampleRate As Integer, blockSize As Integer, channels As Integer) Implements IAudioEffect.Prepare
      _sampleRate = Math.Max(1, sampleRate)
      ' At 48000 Hz this allocates 192000 samples per channel, matching the 4000 ms ceiling of
      ' TimeMs.
      _maxDelaySamples = Math.Max(1, CInt(Math.Ceiling(4.0 * _sampleRate))) ' up to 4 s
      ReDim _bufL(_maxDelaySamples - 1)
      ReDim _bufR(_maxDelaySamples - 1)
      _wr = 0
      UpdateDelaySamples()
      Array.Clear(_bufL, 0, _bufL.Length)
      Array.Clear(_bufR, 0, _bufR.Length)
   End Sub

   Private Sub UpdateDelaySamples()
      If _sampleRate <= 0 Then Return
      ' At 180 ms and 48000 Hz the delay is 8640 samples; clamping to 1..max-1 keeps the read
      ' index off the slot about to be written.
      _delaySamples = Math.Max(1, Math.Min(_maxDelaySamples - 1, CInt(Math.Round(_timeMs * _sampleRate / 1000.0F))))
   End Sub

   Public Sub Process(left As Single(), right As Single(), frames As Integer) Implements IAudioEffect.Process
      If Bypassed OrElse frames <= 0 Then Return
      ' Safety: if Process is called before Prepare,
      ' lazily prepare with current stereo layout to avoid AV on Render thread.
      If _bufL Is Nothing OrElse _bufL.Length <> _maxDelaySamples Then
         ' Runs when buffers are missing or sized for another rate. With no rate set yet it uses 1
         ' Hz, which gives a 4-sample buffer.
         Prepare(Math.Max(1, _sampleRate), 0, If(right Is Nothing, 1, 2))
      End If
      

      ' Wet, dry and feedback are read once per block, so changes made during a block apply from
      ' the next one.
      Dim wet = _wet
      Dim dry = _dry
      Dim fb = _feedback
      For i = 0 To frames - 1
         ' Read delayed
         Dim r As Integer = _wr - _delaySamples
         ' Wraps the read index: with write index 100, delay 8640 and 192000 slots, r becomes
         ' 183460.
         If r < 0 Then r += _maxDelaySamples
         Dim dl = _bufL(r)
         ' For mono input the left delay line stands in for right.
         Dim dr = If(right IsNot Nothing, _bufR(r), dl)

         ' Input
         Dim xl = left(i)
         Dim xr = If(right IsNot Nothing, right(i), xl)

         ' Output
         Dim yl = dry * xl + wet * dl
         Dim yr = dry * xr + wet * dr
         left(i) = yl
         If right IsNot Nothing Then right(i) = yr

         ' Feedback/write
         If _pingPong Then
            ' Cross feedback
            Dim fl = xl + dr * fb
            ' Crossing the delayed channels into each other's feedback makes echoes alternate
            ' between left and right.
            Dim fr = xr + dl * fb
            _bufL(_wr) = fl
            _bufR(_wr) = fr
         Else
            ' Feedback is capped at 0.95, so each pass scales the echo down; at 0.25, every repeat
            ' has a quarter of the previous amplitude.
            _bufL(_wr) = xl + dl * fb
            _bufR(_wr) = xr + dr * fb
         End If

         _wr += 1
         If _wr >= _maxDelaySamples Then _wr = 0
      Next
   End Sub

   Public Sub Reset() Implements IAudioEffect.Reset
      ' Clears history without reallocating, keeping the size chosen by Prepare.
      _wr = 0
      If _bufL IsNot Nothing Then Array.Clear(_bufL, 0, _bufL.Length)
      If _bufR IsNot Nothing Then Array.Clear(_bufR, 0, _bufR.Length)
   End Sub


End Class
