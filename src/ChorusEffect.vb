' Stereo chorus that works in place. Each channel writes its input plus fed-back delayed signal
' into its own circular buffer and reads it back at a delay swept by a sine LFO. The right LFO is
' offset by Width·π, and the output is Dry·input + Wet·delayed. Setters recompute the LFO step and
' buffer size at once, so changing DelayMs or DepthMs can reallocate and clear the buffers.
Option Strict On
Option Explicit On
Option Infer Off

''' <summary>
''' Simple stereo chorus: dual LFO-modulated delay lines with optional feedback.
''' </summary>
Public Class ChorusEffect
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
        Set(ByVal value As String)
            _Name = value
        End Set
    End Property

    Private _Bypassed As Boolean
    Public Property Bypassed As Boolean Implements IAudioEffect.Bypassed
        Get
            Return _Bypassed
        End Get
        Set(ByVal value As Boolean)
            _Bypassed = value
        End Set
    End Property

    Public Sub New()
        Name = "Chorus"
    End Sub

    ' Tunables
    Private _rateHz As Single = 0.8F
    ''' <summary>
    ''' Each set recomputes the per-sample LFO step at the current sample rate.
    ''' </summary>
    Public Property RateHz As Single
        Get
            Return _rateHz
        End Get
        Set(ByVal value As Single)
            _rateHz = Math.Max(0.1F, Math.Min(5.0F, value))
            UpdateLfoInc()
        End Set
    End Property

    Private _depthMs As Single = 4.0F
    Public Property DepthMs As Single
        Get
            Return _depthMs
        End Get
        Set(ByVal value As Single)
            ' The delay sweeps from DelayMs up to DelayMs + DepthMs.
            _depthMs = Math.Max(0.0F, Math.Min(20.0F, value))
            UpdateMaxDelay()
        End Set
    End Property

    Private _delayMs As Single = 8.0F
    Public Property DelayMs As Single
        Get
            Return _delayMs
        End Get
        Set(ByVal value As Single)
            _delayMs = Math.Max(1.0F, Math.Min(30.0F, value))
            UpdateMaxDelay()
        End Set
    End Property

    Private _feedback As Single = 0.1F
    Public Property Feedback As Single
        Get
            Return _feedback
        End Get
        Set(ByVal value As Single)
            ' Kept below 1, so recirculated signal fades on each pass through the buffer.
            _feedback = Math.Max(0.0F, Math.Min(0.7F, value))
        End Set
    End Property

    Private _wet As Single = 0.15F
    Public Property Wet As Single
        Get
            Return _wet
        End Get
        Set(ByVal value As Single)
            _wet = Math.Max(0.0F, Math.Min(1.0F, value))
        End Set
    End Property

    Private _dry As Single = 1.0F
    Public Property Dry As Single
        Get
            Return _dry
        End Get
        Set(ByVal value As Single)
            _dry = Math.Max(0.0F, Math.Min(1.0F, value))
        End Set
    End Property

    Private _width As Single = 0.6F
    Public Property Width As Single
        Get
            Return _width
        End Get
        Set(ByVal value As Single)
            ' 0 gives both channels the same LFO phase; 1 puts them half a cycle apart.
            _width = Math.Max(0.0F, Math.Min(1.0F, value))
        End Set
    End Property

    ''' <summary>
    ''' Default rate lets setters size buffers before Prepare runs.
    ''' </summary>
    Private _sampleRate As Integer = 48000
    Private _maxDelaySamples As Integer = 0

    Private _bufL() As Single
    Private _bufR() As Single
    Private _wr As Integer
    Private _lfoPhase As Double
    Private _lfoInc As Double

    ''' <summary>
    ''' Only the sample rate is used. Both buffers are always allocated fresh, sized from the delay
    ''' settings, whatever the channel count.
    ''' </summary>
    Public Sub Prepare(sampleRate As Integer, blockSize As Integer, channels As Integer) Implements IAudioEffect.Prepare
        _sampleRate = Math.Max(1, sampleRate)
        _wr = 0
        _lfoPhase = 0.0
        UpdateLfoInc()
        UpdateMaxDelay()
        If _maxDelaySamples < 1 Then _maxDelaySamples = 1
        _bufL = New Single(_maxDelaySamples - 1) {}
        _bufR = New Single(_maxDelaySamples - 1) {}
        Array.Clear(_bufL, 0, _bufL.Length)
        Array.Clear(_bufR, 0, _bufR.Length)
    End Sub

    ''' <summary>
    ''' Radians per sample; for example, 0.8 Hz at 48 kHz gives about 0.000105.
    ''' </summary>
    Private Sub UpdateLfoInc()
        If _sampleRate > 0 Then
            _lfoInc = 2.0 * Math.PI * CDbl(_rateHz) / _sampleRate
        End If
    End Sub

    Private Sub UpdateMaxDelay()
        If _sampleRate > 0 Then
            ' Room for the deepest delay plus 5 ms, capped at 50 ms. Defaults: 8 + 4 + 5 = 17 ms,
            ' 816 samples at 48 kHz.
            Dim maxMs As Double = Math.Min(50.0, _delayMs + _depthMs + 5.0)
            _maxDelaySamples = Math.Max(1, CInt(Math.Ceiling(maxMs * _sampleRate / 1000.0)))
            ' Resizing discards buffered audio and restarts the write index.
            If _bufL Is Nothing OrElse _bufL.Length <> _maxDelaySamples Then
                ReDim _bufL(_maxDelaySamples - 1)
                ReDim _bufR(_maxDelaySamples - 1)
                _wr = 0
            End If
        End If
    End Sub

    Public Sub Process(left As Single(), right As Single(), frames As Integer) Implements IAudioEffect.Process
        If Bypassed OrElse frames <= 0 Then Return

        ' Prepares lazily with the current rate when no buffers exist yet.
        If _bufL Is Nothing OrElse _bufR Is Nothing OrElse _bufL.Length = 0 OrElse _bufR.Length = 0 Then Prepare(Math.Max(1, _sampleRate), 0, If(right Is Nothing, 1, 2))

        Dim bufL() As Single = _bufL
        Dim bufR() As Single = _bufR
        Dim len As Integer = bufL.Length
        If len <= 0 Then Return

        ' Brings the write index back into 0..len-1 before the loop.
        If _wr >= len OrElse _wr < 0 Then _wr = _wr Mod len
        If _wr < 0 Then _wr += len

        Dim wet As Single = _wet
        Dim dryLvl As Single = _dry
        Dim fb As Single = _feedback
        Dim widthScale As Double = _width * Math.PI

        For i As Integer = 0 To frames - 1
            Dim lfoL As Double = Math.Sin(_lfoPhase)
            Dim lfoR As Double = Math.Sin(_lfoPhase + widthScale)
            ' Maps the sine from -1..1 to 0..1.
            Dim modL As Double = (lfoL + 1.0) * 0.5
            Dim modR As Double = (lfoR + 1.0) * 0.5
            ' Example with defaults at 48 kHz: 384 to 576 samples of delay.
            Dim dL As Double = (CDbl(_delayMs) + CDbl(_depthMs) * modL) * _sampleRate / 1000.0
            Dim dR As Double = (CDbl(_delayMs) + CDbl(_depthMs) * modR) * _sampleRate / 1000.0
            Dim xL As Single = left(i)
            ' For mono input the left sample also feeds the right buffer, but only left output is
            ' written.
            Dim xR As Single = If(right IsNot Nothing, right(i), xL)
            Dim dlyL As Single = ReadDelay(bufL, len, dL)
            Dim dlyR As Single = ReadDelay(bufR, len, dR)
            Dim outL As Single = dryLvl * xL + wet * dlyL
            Dim outR As Single = dryLvl * xR + wet * dlyR
            left(i) = outL
            If right IsNot Nothing Then right(i) = outR
            ' Written after the read, so the delay is measured from the previous samples. Feedback
            ' stays within each channel.
            bufL(_wr) = xL + dlyL * fb
            bufR(_wr) = xR + dlyR * fb
            _wr += 1
            If _wr >= len Then _wr = 0
            _lfoPhase += _lfoInc
            If _lfoPhase > 2.0 * Math.PI Then _lfoPhase -= 2.0 * Math.PI
        Next
    End Sub

    ''' <summary>
    ''' Subtracts the fractional delay from the write index, wraps the result into the buffer, and
    ''' blends two neighbours linearly. Example: index 10, delay 384.5, length 816 gives 441.5, an
    ''' even blend of slots 441 and 442.
    ''' </summary>
    Private Function ReadDelay(buf() As Single, len As Integer, delaySamp As Double) As Single
        If len = 0 Then Return 0
        Dim i As Integer = _wr Mod len
        If i < 0 Then i += len
        Dim di As Double = i - delaySamp
        While di < 0
            di += len
        End While
        While di >= len
            di -= len
        End While
        Dim i0 As Integer = CInt(Math.Floor(di))
        Dim i1 As Integer = i0 + 1
        If i1 >= len Then i1 -= len
        Dim frac As Double = di - i0
        Dim s0 As Single = buf(i0)
        Dim s1 As Single = buf(i1)
        Return CSng(s0 + (s1 - s0) * frac)
    End Function

    ''' <summary>
    ''' Keeps buffer sizes and settings; only clears audio and restarts the LFO.
    ''' </summary>
    Public Sub Reset() Implements IAudioEffect.Reset
        _wr = 0
        _lfoPhase = 0.0
        If _bufL IsNot Nothing Then Array.Clear(_bufL, 0, _bufL.Length)
        If _bufR IsNot Nothing Then Array.Clear(_bufR, 0, _bufR.Length)
    End Sub
End Class
