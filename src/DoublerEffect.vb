''' <summary>
''' Stereo voice doubler. Up to two detuned short delays ("voices") are panned across the
''' stereo field and mixed in with the dry signal, creating the width/fullness of a doubled
''' vocal. Each voice reads its own randomly wandering delay; an equal-power rotary pan
''' (cos/sin) places the voices across the stereo field.
''' </summary>
Public Class DoublerEffect : Implements IAudioEffect

    Private ReadOnly _id As Guid = Guid.NewGuid()

    Public ReadOnly Property Id As Guid Implements IAudioEffect.Id
        Get
            Return _id
        End Get
    End Property

    Public Property Name As String Implements IAudioEffect.Name
    Public Property Bypassed As Boolean Implements IAudioEffect.Bypassed

    Private _voices As Integer = 2

    ''' <summary>Number of detuned delay voices, 1-2.</summary>
    Public Property Voices As Integer
        Get
            Return _voices
        End Get
        Set(value As Integer)
            _voices = Math.Max(1, Math.Min(MaxVoices, value))
        End Set
    End Property

    Private _delayMs As Single = 20.0F

    ''' <summary>Base delay of each voice in milliseconds, 5-50.</summary>
    Public Property DelayMs As Single
        Get
            Return _delayMs
        End Get
        Set(value As Single)
            _delayMs = Math.Max(5.0F, Math.Min(50.0F, value))
        End Set
    End Property

    Private _detuneCents As Single = 8.0F

    ''' <summary>Depth of the random detune wander, 0-30.</summary>
    Public Property DetuneCents As Single
        Get
            Return _detuneCents
        End Get
        Set(value As Single)
            _detuneCents = Math.Max(0.0F, Math.Min(30.0F, value))
        End Set
    End Property

    Private _width As Single = 0.8F

    ''' <summary>Stereo width of the doubled voices, 0-1. 0 centers both voices; 1 pans one
    ''' voice hard left and the other hard right, while the dry signal stays centered.</summary>
    Public Property Width As Single
        Get
            Return _width
        End Get
        Set(value As Single)
            _width = Math.Max(0.0F, Math.Min(1.0F, value))
        End Set
    End Property

    Private _wet As Single = 0.5F

    ''' <summary>Level of the doubled mix, 0-1.</summary>
    Public Property Wet As Single
        Get
            Return _wet
        End Get
        Set(value As Single)
            _wet = Math.Max(0.0F, Math.Min(1.0F, value))
        End Set
    End Property

    Private _dry As Single = 1.0F

    ''' <summary>Level of the original, 0-1.</summary>
    Public Property Dry As Single
        Get
            Return _dry
        End Get
        Set(value As Single)
            _dry = Math.Max(0.0F, Math.Min(1.0F, value))
        End Set
    End Property

    Private Const MaxVoices As Integer = 2
    ''' <summary>
    ''' Sizes the delay buffer; it is not a control limit. The largest delay in use is 50 ms * 1.37
    ''' = 68.5 ms plus up to 2 * 30 * 0.33 = 19.8 ms of wander, about 88.3 ms.
    ''' </summary>
    Private Const MaxDelayMs As Double = 100.0
    Private Const WanderMsPerCent As Double = 0.33

    Private _sampleRate As Integer = 48000
    Private _buf(8191) As Single
    Private _mask As Integer = 8191
    Private _wr As Integer
    ''' <summary>
    ''' Any non-zero seed works. Xorshift never reaches zero from a non-zero state, whereas a zero
    ''' state would stay zero.
    ''' </summary>
    Private _rng As UInteger = 987654321UI

    'Random-walk LFO state, one entry per voice. The modulator interpolates smoothly
    'between randomly chosen targets so its change rate tapers to zero at both ends.
    'A raised-cosine segment is used so the corners of successive targets are C1-continuous,
    'which avoids any audible discontinuity in the delay-time derivative. No trig tables.
    Private ReadOnly _modFrom(MaxVoices - 1) As Double
    Private ReadOnly _modTo(MaxVoices - 1) As Double
    Private ReadOnly _modPos(MaxVoices - 1) As Integer
    Private ReadOnly _modLen(MaxVoices - 1) As Integer

    'Per-voice pan gains: equal-power rotary law (cos/sin, no tables). L/R mix for every
    'voice; refreshed once per block, so the inner loop stays coefficient free.
    Private ReadOnly _gL(MaxVoices - 1) As Single
    Private ReadOnly _gR(MaxVoices - 1) As Single
    Private ReadOnly _baseDelay(MaxVoices - 1) As Double

    Public Sub New()
        Name = "Doubler"
        ' Runs at the default 48 kHz, so segment lengths are valid before Prepare is called.
        Reset()
    End Sub

    Public Sub Prepare(sampleRate As Integer, blockSize As Integer, channels As Integer) Implements IAudioEffect.Prepare
        _sampleRate = Math.Max(1, sampleRate)
        'Capacity: longest delay (plus a little slack) rounded up to a power of two.
        Dim length As Integer = CInt(Math.Ceiling(MaxDelayMs * _sampleRate / 1000.0)) + 8
        Dim cap As Integer = 1
        While cap < length : cap <<= 1 : End While
        ReDim _buf(cap - 1)
        _mask = cap - 1
        Reset()
    End Sub

    Public Sub Reset() Implements IAudioEffect.Reset
        Array.Clear(_buf, 0, _buf.Length)
        _wr = 0
        For v As Integer = 0 To MaxVoices - 1
            _modFrom(v) = 0.0
            ' Each voice starts its walk from center (0) toward a random target.
            _modTo(v) = NextRandom()
            _modPos(v) = 0
            _modLen(v) = NextSegmentLength()
        Next
    End Sub

    ''' <summary>Random value in -1..1 (xorshift32) used for the detune wander.</summary>
    Private Function NextRandom() As Double
        Dim x As UInteger = _rng
        x = x Xor (x << 13)
        x = x Xor (x >> 17)
        x = x Xor (x << 5)
        _rng = x
        ' Maps 0..4294967295 onto -1..1, both ends included.
        Return (x / 4294967295.0) * 2.0 - 1.0
    End Function

    ''' <summary>Length of one walk segment, 0.30-0.80 s in samples.</summary>
    Private Function NextSegmentLength() As Integer
        ' 0.55 ± 0.25 s, which at 48 kHz is 14400 to 38400 samples. The floor of 1 keeps the
        ' division in NextModulation away from zero.
        Return Math.Max(1, CInt(_sampleRate * (0.55 + 0.25 * NextRandom())))
    End Function

    ''' <summary>Detune wander: when the current segment ends, a new random target is chosen
    ''' and a fresh segment of random length starts, so the wander is non-periodic.
    ''' Interpolation uses a raised cosine between levels so the change rate is zero at both
    ''' ends of every segment. Returns a smoothly varying value in -1..1.</summary>
    Private Function NextModulation(v As Integer) As Double
        _modPos(v) += 1
        If _modPos(v) >= _modLen(v) Then
            _modFrom(v) = _modTo(v)
            _modTo(v) = NextRandom()
            _modPos(v) = 0
            _modLen(v) = NextSegmentLength()
        End If
        Dim progress As Double = _modPos(v) / CDbl(_modLen(v))
        ' Raised cosine: 0 at progress 0 and 0.5 at the midpoint, rising toward 1 at the segment
        ' end. The next segment then starts from that same level.
        Dim smoothed As Double = 0.5 - 0.5 * Math.Cos(Math.PI * progress)
        Return _modFrom(v) + (_modTo(v) - _modFrom(v)) * smoothed
    End Function

    ''' <summary>4-point Hermite read of the delay line.</summary>
    Private Function ReadDelay(buf() As Single, mask As Integer, delaySamples As Double) As Single
        Dim pos As Double = _wr - delaySamples
        Dim i As Integer = CInt(Math.Floor(pos))
        ' f lies in [0, 1). At f = 0 the read returns y1 exactly.
        Dim f As Single = CSng(pos - i)
        Dim y0 As Single = buf((i - 1) And mask)
        Dim y1 As Single = buf((i) And mask)
        Dim y2 As Single = buf((i + 1) And mask)
        Dim y3 As Single = buf((i + 2) And mask)
        Dim c1 As Single = 0.5F * (y2 - y0)
        ' Catmull-Rom coefficients from the four taps around pos.
        Dim c2 As Single = y0 - 2.5F * y1 + 2.0F * y2 - 0.5F * y3
        Dim c3 As Single = 0.5F * (y3 - y0) + 1.5F * (y1 - y2)
        Return ((c3 * f + c2) * f + c1) * f + y1
    End Function

    Public Sub Process(left As Single(), right As Single(), frames As Integer) Implements IAudioEffect.Process
        If Bypassed OrElse frames <= 0 Then Return
        Dim buf() As Single = _buf, mask As Integer = _mask
        Dim nVoices As Integer = _voices
        Dim fs As Double = _sampleRate
        Dim wetGain As Single = _wet, dryGain As Single = _dry
        Dim spread As Double = _width

        ' Wander depth in samples: 8 cents * 0.33 ms = 2.64 ms, or 126.72 samples at 48 kHz.
        ' Multiplied by (1 + modulation), it adds 0 to about 253 samples.
        Dim wanderSamples As Double = _detuneCents * WanderMsPerCent * fs / 1000.0
        ' Delays are clamped to 4..cap-4. The taps at i-1..i+2 then stay within the last cap
        ' samples and never reach the sample just written.
        Dim maxDelay As Double = mask + 1 - 4

        'Neutral equal-power makeup gain per voice so the wet sum stays at a constant level
        'regardless of the voice count, keeping Wet dimensionless across the Voices control.
        Dim wVoice As Single = CSng(wetGain / Math.Sqrt(nVoices))

        'Rotary panning: one angle per voice spreads the voices symmetrically around the true
        'center; cos/sin of the angle is an equal-power law at any position.
        Dim gL As Single() = _gL, gR As Single() = _gR
        Dim baseDelay As Double() = _baseDelay
        For v As Integer = 0 To nVoices - 1
            ' The angle is (1 ∓ spread) * pi/4. At Width 0 both voices sit at pi/4, so cos*sqrt2 =
            ' sin*sqrt2 = 1 and each channel gets unity. At Width 1, voice 0 gets gL = sqrt2, gR =
            ' 0, and voice 1 the mirror image. A single voice stays at pi/4, the centre.
            Dim theta As Double = ((If(nVoices = 1, 0.0, If(v = 0, -spread, +spread)) + 1.0) * Math.PI / 4.0)
            gL(v) = CSng(Math.Cos(theta) * Math.Sqrt(2.0))
            gR(v) = CSng(Math.Sin(theta) * Math.Sqrt(2.0))
            ' The 0.37 factor offsets the second voice. At 20 ms and 48 kHz, voice 0 sits at 960
            ' samples and voice 1 at 1315.2.
            baseDelay(v) = _delayMs * (1.0 + 0.37 * v) * fs / 1000.0
        Next

        For i As Integer = 0 To frames - 1
            Dim l As Single = left(i)
            Dim r As Single = If(right IsNot Nothing, right(i), l)
            ' Written before the voices read. Delays of at least 4 keep every read off this
            ' sample.
            buf(_wr) = 0.5F * (l + r)

            Dim wetL As Single = 0.0F, wetR As Single = 0.0F
            For v As Integer = 0 To nVoices - 1
                Dim dly As Double = baseDelay(v) + wanderSamples * (1.0 + NextModulation(v))
                dly = Math.Max(4.0, Math.Min(maxDelay, dly))
                Dim s As Single = ReadDelay(buf, mask, dly) * wVoice
                wetL += s * gL(v)
                wetR += s * gR(v)
            Next

            If right IsNot Nothing Then
                left(i) = dryGain * l + wetL
                right(i) = dryGain * r + wetR
            Else
                ' Mono output takes the average of the two panned sums.
                left(i) = dryGain * l + 0.5F * (wetL + wetR)
            End If

            _wr = (_wr + 1) And mask
        Next
    End Sub

End Class
