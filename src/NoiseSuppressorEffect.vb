''' <summary>
''' Neural noise suppression (rnnoise). The work happens in 10 ms blocks at <b>48 kHz</b>
''' (480 samples per frame), so the effect resamples the engine-rate stream up to 48 kHz and
''' back down with a <see cref="SincResampler"/>, buffers it through small FIFOs, and keeps
''' the DRY path delayed by the same amount so the dry/wet <see cref="Strength"/> blend stays
''' sample-accurate. At 48 kHz the resamplers are bypassed entirely.
'''
''' <see cref="LatencyMs"/> reports the added buffering.
''' </summary>
Public Class NoiseSuppressorEffect : Implements IAudioEffect

    Private ReadOnly _id As Guid = Guid.NewGuid()

    Public ReadOnly Property Id As Guid Implements IAudioEffect.Id
        Get
            Return _id
        End Get
    End Property

    Public Property Name As String Implements IAudioEffect.Name
    Public Property Bypassed As Boolean Implements IAudioEffect.Bypassed
    Private _strength As Single = 1.0F

    ''' <summary>Dry/wet blend, 0-1.</summary>
    Public Property Strength As Single
        Get
            Return _strength
        End Get
        Set(value As Single)
            _strength = Math.Max(0.0F, Math.Min(1.0F, value))
        End Set
    End Property

    ''' <summary>
    ''' rnnoise works on samples in 16-bit integer range. Input is scaled up before each frame and
    ''' scaled back down on output.
    ''' </summary>
    Private Const Scale As Single = 32768.0F

    ''' <summary>False when the rnnoise library could not be loaded - the effect then
    ''' degrades to a straight pass-through.</summary>
    Public Shared ReadOnly Property IsAvailable As Boolean
        Get
            Return RNNoiseNative.IsAvailable
        End Get
    End Property

    Private _sampleRate As Integer = 48000
    Private _state As RNNoiseNative.State

    '48 k <-> engine-rate converters. Null when the engine already runs at 48 kHz.
    Private _up As SincResampler
    Private _down As SincResampler
    Private _downDry As SincResampler

    Private ReadOnly _frameIn(RNNoiseNative.FrameSize - 1) As Single
    Private ReadOnly _frameOut(RNNoiseNative.FrameSize - 1) As Single
    Private ReadOnly _frameDry(RNNoiseNative.FrameSize - 1) As Single
    Private ReadOnly _prevDry(RNNoiseNative.FrameSize - 1) As Single
    Private _frameFill As Integer
    Private _vad As Single

    'Engine-rate FIFOs, pre-filled with the algorithmic latency so the wet and dry lanes
    'reading them in lockstep stay aligned.
    Private _fifo(4095) As Single
    Private _fifoDry(4095) As Single
    Private _fifoRead As Integer
    Private _fifoCount As Integer
    Private _fifoDryCount As Integer
    Private _latency As Integer
    Private _ready As Boolean

    Public Sub New()
        Name = "Noise Removal (AI)"
    End Sub

    ''' <summary>Smoothed voice-activity probability, 0-1.</summary>
    Public ReadOnly Property VoiceProbability As Single
        Get
            Return _vad
        End Get
    End Property

    ''' <summary>Stream latency added by the 48 k resamplers and the frame buffer, in ms.</summary>
    Public ReadOnly Property LatencyMs As Double
        Get
            ' At 44.1 kHz this is (477 + 441) / 44100 * 1000 ≈ 20.8 ms. At 48 kHz it is (480 +
            ' 480) / 48000 * 1000 = 20 ms.
            Return 1000.0 * (_latency + RNNoiseNative.FrameSize * _sampleRate / RNNoiseNative.SampleRate) /
                   Math.Max(1, _sampleRate)
        End Get
    End Property

    Public Sub Prepare(sampleRate As Integer, blockSize As Integer, channels As Integer) Implements IAudioEffect.Prepare
        ' Rates below 8 kHz are raised to 8000. With the library missing, _ready stays False and
        ' Process leaves the buffers untouched.
        _sampleRate = Math.Max(8000, sampleRate)
        _ready = False
        If Not RNNoiseNative.IsAvailable Then Return

        ' Releases the native state from a previous Prepare before a new one replaces it.
        _state?.Dispose()
        _state = New RNNoiseNative.State()

        If _sampleRate = RNNoiseNative.SampleRate Then
            _up = Nothing
            _down = Nothing
            _downDry = Nothing
        Else
            _up = New SincResampler(_sampleRate, RNNoiseNative.SampleRate)
            _down = New SincResampler(RNNoiseNative.SampleRate, _sampleRate)
            _downDry = New SincResampler(RNNoiseNative.SampleRate, _sampleRate)
        End If

        'Frame buffering + resampler group delay, so the two lanes stay in step.
        Dim frameSamples As Integer = CInt(Math.Ceiling(RNNoiseNative.FrameSize * _sampleRate /
                                                   RNNoiseNative.SampleRate))
        ' Both terms are engine-rate samples. At 44.1 kHz one frame is 480 * 44100 / 48000 = 441
        ' samples, plus 36 for the resamplers, giving 477. At 48 kHz it is 480 with no resampler
        ' term.
        _latency = frameSamples + If(_up Is Nothing, 0, 36)
        Dim cap As Integer = 1
        ' The FIFO size is the next power of two at or above four times the latency, so indices
        ' can wrap with a mask. At 477 samples, 4 * 477 = 1908 gives 2048.
        While cap < _latency * 4
            cap <<= 1
        End While
        ReDim _fifo(cap - 1)
        ReDim _fifoDry(cap - 1)

        Reset()
        _ready = True
    End Sub

    Public Sub Reset() Implements IAudioEffect.Reset
        If _state IsNot Nothing Then _state.Dispose() : _state = New RNNoiseNative.State()
        _frameFill = 0
        _vad = 0.0F
        _up?.Reset()
        _down?.Reset()
        _downDry?.Reset()
        Array.Clear(_prevDry, 0, _prevDry.Length)
        Array.Clear(_fifo, 0, _fifo.Length)
        Array.Clear(_fifoDry, 0, _fifoDry.Length)
        _fifoRead = 0
        ' Starting both counts at _latency makes the first _latency reads return the cleared
        ' zeros. That sets the fixed distance between write and read.
        _fifoCount = _latency
        _fifoDryCount = _latency
    End Sub

    ''' <summary>
    ''' Writes at read index + count, wrapped by the power-of-two mask. A full buffer drops the
    ''' sample without notice.
    ''' </summary>
    Private Sub Push(buffer As Single(), ByRef count As Integer, x As Single)
        If count < buffer.Length Then
            buffer(_fifoRead + count And (buffer.Length - 1)) = x
            count += 1
        End If
    End Sub

    ''' <summary>One sample at 48 kHz in: buffer it, denoise a frame whenever one is full.</summary>
    Private Sub Feed48k(x As Single)
        _frameIn(_frameFill) = x * Scale
        _frameDry(_frameFill) = x
        _frameFill += 1
        If _frameFill < RNNoiseNative.FrameSize Then Return

        _frameFill = 0
        Dim voiceProb As Single = _state.ProcessFrame(_frameOut, _frameIn)
        ' One-pole smoothing once per 10 ms frame. Starting from 0 with a steady probability of 1,
        ' it goes 0.3, 0.51, 0.657.
        _vad += 0.3F * (voiceProb - _vad)

        'Dry lane: the frame that was buffered one frame earlier, so both lanes pass the
        'resampler at the same instants and carry the same group delay.
        For i As Integer = 0 To RNNoiseNative.FrameSize - 1
            Dim wet As Single = _frameOut(i) / Scale
            Dim dry As Single = _prevDry(i)
            If _down Is Nothing Then
                Push(_fifo, _fifoCount, wet)
                Push(_fifoDry, _fifoDryCount, dry)
            Else
                _down.Push(wet)
                Dim o As Single
                While _down.TryPull(o)
                    Push(_fifo, _fifoCount, o)
                End While
                _downDry.Push(dry)
                While _downDry.TryPull(o)
                    Push(_fifoDry, _fifoDryCount, o)
                End While
            End If
        Next
        ' Copied after the loop, so this frame's dry samples are only pushed along with the next
        ' frame.
        Array.Copy(_frameDry, _prevDry, RNNoiseNative.FrameSize)
    End Sub

    Public Sub Process(left As Single(), right As Single(), frames As Integer) Implements IAudioEffect.Process
        If Bypassed OrElse Not _ready OrElse frames <= 0 Then Return
        ' Gains are read once per block, so a Strength change takes effect at the next call.
        Dim wetGain As Single = _strength, dryGain As Single = 1.0F - _strength
        ' Both FIFOs share this mask and _fifoRead. They must therefore have the same length and
        ' receive samples in step.
        Dim mask As Integer = _fifo.Length - 1
        For i As Integer = 0 To frames - 1
            ' Input is folded to mono. A null right channel means mono input, and the result is
            ' written to every channel given.
            Dim r As Single = If(right Is Nothing, left(i), right(i))
            Dim m As Single = 0.5F * (left(i) + r)
            If _up Is Nothing Then
                Feed48k(m)
            Else
                _up.Push(m)
                Dim x As Single
                While _up.TryPull(x)
                    Feed48k(x)
                End While
            End If

            Dim wet As Single = 0.0F, dry As Single = 0.0F
            ' An empty FIFO yields silence for that sample rather than stalling. The read index
            ' still advances.
            If _fifoCount > 0 Then
                wet = _fifo(_fifoRead)
                _fifoCount -= 1
            End If
            If _fifoDryCount > 0 Then
                dry = _fifoDry(_fifoRead)
                _fifoDryCount -= 1
            End If
            _fifoRead = (_fifoRead + 1) And mask

            Dim o As Single = wetGain * wet + dryGain * dry
            left(i) = o
            If right IsNot Nothing Then right(i) = o
        Next
    End Sub

End Class
