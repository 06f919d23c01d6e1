' Corrects the pitch of each audio block in place, detecting the pitch and shifting toward the
' nearest allowed note. Process sends the mono sum to the YIN detector and runs a detection once
' enough samples have built up. It then median-filters and smooths the estimate, snaps it to the
' key and scale, and turns the shaped correction into a smoothed shift ratio. That ratio, with
' optional vibrato, drives a two-tap ring-buffer shifter. Setters that change detection timing
' only raise a flag, so ConfigureDetection runs between blocks at the start of the next Process.
' Prepare sets the sample rate that all timing depends on.
Option Strict On
Option Explicit On
Option Infer Off

''' <summary>
''' Real-time monophonic vocal pitch corrector.
''' 
'''  * YIN pitch detection on the mono sum gives the detected fundamental frequency.
'''  * The frequency is snapped to the selected key and scale, giving the target frequency.
'''  * The correction in cents is shaped by tolerance, humanize and amount, and is smoothed by SpeedMs.
'''  * The input is written into a ring buffer. The shift factor drives two taps whose delays
'''    move with a shared phase. Each tap is read with cubic (Hermite) interpolation, and the
'''    two taps are crossfaded with a sine-squared window.
''' </summary>
Public Class AutoTuneEffect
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

    ''' <summary>
    ''' The rings are allocated once at a fixed size and are ReadOnly, so Reset clears them rather
    ''' than replacing them.
    ''' </summary>
    Public Sub New()
        _ringL = New Single(RingSize - 1) {}
        _ringR = New Single(RingSize - 1) {}
        Name = "AutoTune"
    End Sub

    Public Enum PitchMode As Integer
        LowLatency = 0
        Balanced = 1
        HighQuality = 2
    End Enum

    Private ReadOnly _cfgLock As New Object()

    Private _pitchQuality As PitchMode = PitchMode.Balanced
    Public Property PitchQuality As PitchMode
        Get
            Return _pitchQuality
        End Get
        Set(ByVal value As PitchMode)
            ' Only a real change raises the pending flag, so assigning the same value again does
            ' not reconfigure the detector.
            If _pitchQuality <> value Then
                _pitchQuality = value
                MarkReconfigure()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Zero, the default, means ConfigureDetection takes the window from PitchQuality: 24, 48 or 80
    ''' ms. Any value ends up clamped to 16..120 ms.
    ''' </summary>
    Private _detectionWindowMs As Integer = 0
    Public Property DetectionWindowMs As Integer
        Get
            Return _detectionWindowMs
        End Get
        Set(ByVal value As Integer)
            If _detectionWindowMs <> value Then
                _detectionWindowMs = value
                MarkReconfigure()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Values of zero or below fall back to 20 ms, and the result is clamped to 5..60 ms when
    ''' converted to the detection hop.
    ''' </summary>
    Private _detectionIntervalMs As Integer = 20
    Public Property DetectionIntervalMs As Integer
        Get
            Return _detectionIntervalMs
        End Get
        Set(ByVal value As Integer)
            If _detectionIntervalMs <> value Then
                _detectionIntervalMs = value
                MarkReconfigure()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Zero means the lookahead comes from PitchQuality. The lookahead sets the shifter window, and
    ''' through it LatencySamples.
    ''' </summary>
    Private _lookaheadMs As Integer = 0
    Public Property LookaheadMs As Integer
        Get
            Return _lookaheadMs
        End Get
        Set(ByVal value As Integer)
            If _lookaheadMs <> value Then
                _lookaheadMs = value
                MarkReconfigure()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Process consumes the flag before a block. Prepare clears it because it configures directly.
    ''' </summary>
    Private _pendingReconfigure As Boolean = False
    Private Sub MarkReconfigure()
        _pendingReconfigure = True
    End Sub

    Private _minPitchHz As Integer = 60
    Public Property MinPitchHz As Integer
        Get
            Return _minPitchHz
        End Get
        Set(ByVal value As Integer)
            ' The clamped bounds also act in Process as the voiced gate, with 5 Hz of slack below
            ' and 50 Hz above.
            Dim v As Integer = Math.Max(40, Math.Min(200, value))
            If _minPitchHz <> v Then
                _minPitchHz = v
                MarkReconfigure()
            End If
        End Set
    End Property

    Private _maxPitchHz As Integer = 1000
    Public Property MaxPitchHz As Integer
        Get
            Return _maxPitchHz
        End Get
        Set(ByVal value As Integer)
            Dim v As Integer = Math.Max(400, Math.Min(1600, value))
            If _maxPitchHz <> v Then
                _maxPitchHz = v
                MarkReconfigure()
            End If
        End Set
    End Property

    Private _key As Integer = 0
    Public Property Key As Integer
        Get
            Return _key
        End Get
        Set(ByVal value As Integer)
            ' Pitch class added to the scale degrees in SnapToScale; 0 is C and 9 is A in MIDI
            ' numbering.
            _key = Math.Max(0, Math.Min(11, value))
        End Set
    End Property

    Private _scale As String = "Major"
    Public Property Scale As String
        Get
            Return _scale
        End Get
        Set(ByVal value As String)
            ' Unknown text or Nothing becomes "Major". Accepted text is stored trimmed but with
            ' its own casing, which is why later checks ignore case.
            If value Is Nothing Then value = "Major"
            Dim s As String = value.Trim()
            If Not s.Equals("Major", StringComparison.OrdinalIgnoreCase) AndAlso
               Not s.Equals("Minor", StringComparison.OrdinalIgnoreCase) AndAlso
               Not s.Equals("Chromatic", StringComparison.OrdinalIgnoreCase) Then
                s = "Major"
            End If
            _scale = s
        End Set
    End Property

    Private _amount As Single = 0.85F
    Public Property Amount As Single
        Get
            Return _amount
        End Get
        Set(ByVal value As Single)
            _amount = Clamp01(value)
        End Set
    End Property

    Private _speedMs As Single = 30.0F
    Public Property SpeedMs As Single
        Get
            Return _speedMs
        End Get
        Set(ByVal value As Single)
            ' Time constant of the one-pole glide of the shift ratio toward its target; larger
            ' values correct more slowly.
            _speedMs = Math.Max(1.0F, Math.Min(400.0F, value))
        End Set
    End Property

    Private _toleranceCents As Single = 6.0F
    Public Property ToleranceCents As Single
        Get
            Return _toleranceCents
        End Get
        Set(ByVal value As Single)
            ' Dead zone: corrections smaller than this are dropped entirely rather than scaled
            ' down.
            _toleranceCents = Math.Max(0.0F, Math.Min(50.0F, value))
        End Set
    End Property

    Private _humanize As Single = 0.25F
    Public Property Humanize As Single
        Get
            Return _humanize
        End Get
        Set(ByVal value As Single)
            ' Scales correction down in proportion to RecentStability, so steadily held notes are
            ' corrected less.
            _humanize = Clamp01(value)
        End Set
    End Property

    Private _vibratoDepthCents As Single = 0.0F
    Public Property VibratoDepthCents As Single
        Get
            Return _vibratoDepthCents
        End Get
        Set(ByVal value As Single)
            _vibratoDepthCents = Math.Max(0.0F, Math.Min(100.0F, value))
        End Set
    End Property

    Private _vibratoRateHz As Single = 5.0F
    Public Property VibratoRateHz As Single
        Get
            Return _vibratoRateHz
        End Get
        Set(ByVal value As Single)
            _vibratoRateHz = Math.Max(0.1F, Math.Min(12.0F, value))
        End Set
    End Property

    Private _mix As Single = 1.0F
    Public Property Mix As Single
        Get
            Return _mix
        End Get
        Set(ByVal value As Single)
            _mix = Clamp01(value)
        End Set
    End Property

    ''' <summary>
    ''' Semitone offsets from the key; Chromatic skips these and snaps to every semitone.
    ''' </summary>
    Private Shared ReadOnly ScaleDegreesMajor As Integer() = {0, 2, 4, 5, 7, 9, 11}
    Private Shared ReadOnly ScaleDegreesMinor As Integer() = {0, 2, 3, 5, 7, 8, 10}

    Private _sampleRate As Integer
    Private ReadOnly _detector As YinPitchDetector = New YinPitchDetector()
    ''' <summary>
    ''' Shared scratch for Median and RecentStability, so sorting allocates nothing per block; its 8
    ''' slots match the history length.
    ''' </summary>
    Private ReadOnly _sortTmp As Double() = New Double(7) {}

    Private _lastF0 As Double
    Private _smoothedF0 As Double
    ''' <summary>
    ''' Circular history of the 8 latest voiced estimates. _medianCount keeps growing, and its low
    ''' three bits pick the slot.
    ''' </summary>
    Private _medianHist As Double() = New Double(7) {}
    Private _medianCount As Integer
    ''' <summary>
    ''' _currentFactor is the smoothed ratio, and _appliedFactor is the ratio reached at the end of
    ''' the previous block, where the next ramp starts.
    ''' </summary>
    Private _currentFactor As Double = 1.0
    Private _vibPhase As Double

    Private _detectHopSamples As Integer
    Private _samplesSinceDetect As Integer
    Private _unvoicedCount As Integer

    Private _appliedFactor As Double = 1.0

    ''' <summary>
    ''' A power-of-two size lets And RingMask wrap indices, including negative ones. The largest tap
    ''' delay is 4 plus an 8192-sample window, which stays inside the ring.
    ''' </summary>
    Private Const RingSize As Integer = 16384
    Private Const RingMask As Integer = RingSize - 1
    ''' <summary>
    ''' Keeps every tap, including the Hermite sample two ahead, at or behind already-written
    ''' samples.
    ''' </summary>
    Private Const MinTapDelay As Double = 4.0

    Private ReadOnly _ringL As Single()
    Private ReadOnly _ringR As Single()
    Private _writePos As Integer
    Private _shiftPhase As Double
    Private _shiftWindow As Integer
    Private _lookaheadSamples As Integer

    ''' <summary>
    ''' Hold a copy of the input for the Mix blend. When mixing, StreamingPitchShift overwrites them
    ''' with dry signal delayed by the shifter latency.
    ''' </summary>
    Private _dryL() As Single
    Private _dryR() As Single

    ''' <summary>
    ''' Configures with the new rate and clears all state, then preallocates the dry buffers. The
    ''' right buffer is allocated only for more than one channel, and Process grows either buffer if
    ''' a block is larger.
    ''' </summary>
    Public Sub Prepare(sampleRate As Integer, blockSize As Integer, channels As Integer) Implements IAudioEffect.Prepare
        _sampleRate = Math.Max(1, sampleRate)
        _pendingReconfigure = False
        ConfigureDetection()
        Reset()
        If blockSize > 0 Then
            _dryL = New Single(blockSize - 1) {}
            If channels > 1 Then _dryR = New Single(blockSize - 1) {}
        End If
    End Sub

    ''' <summary>
    ''' Leaves configuration, the dry buffers and the pending flag untouched.
    ''' </summary>
    Public Sub Reset() Implements IAudioEffect.Reset
        _lastF0 = 0.0
        _smoothedF0 = 0.0
        _medianCount = 0
        _currentFactor = 1.0
        _appliedFactor = 1.0
        _vibPhase = 0.0
        _unvoicedCount = 0

        _writePos = 0
        _shiftPhase = 0.0

        _detector.Clear()
        Array.Clear(_ringL, 0, RingSize)
        Array.Clear(_ringR, 0, RingSize)
        _samplesSinceDetect = 0
    End Sub

    Public Sub Process(left As Single(), right As Single(), frames As Integer) Implements IAudioEffect.Process
        ' right may be Nothing for mono; left is required.
        If Bypassed OrElse frames <= 0 OrElse left Is Nothing Then Return
        If _pendingReconfigure AndAlso _sampleRate > 0 Then
            _pendingReconfigure = False
            ConfigureDetection()
        End If

        If _dryL Is Nothing OrElse _dryL.Length < frames Then _dryL = New Single(frames - 1) {}
        ' Copied before the in-place shift overwrites the input.
        Array.Copy(left, _dryL, frames)
        If right IsNot Nothing Then
            If _dryR Is Nothing OrElse _dryR.Length < frames Then _dryR = New Single(frames - 1) {}
            Array.Copy(right, _dryR, frames)
        End If

        For i As Integer = 0 To frames - 1
            _detector.Push(If(right IsNot Nothing, 0.5F * (left(i) + right(i)), left(i)))
        Next

        ' At most one detection runs per block, once the accumulated count reaches the hop.
        ' Resetting to zero drops any excess, so blocks longer than the hop still detect only once
        ' each.
        _samplesSinceDetect += frames
        ' Between detections, the last smoothed estimate keeps correction going.
        Dim f0Ref As Double = If(_smoothedF0 > 0, _smoothedF0, _lastF0)
        If _samplesSinceDetect >= _detectHopSamples Then
            _samplesSinceDetect = 0
            Dim rawF0 As Double = _detector.Detect()

            ' Example: with MinPitchHz 60, a raw value at or below 55 Hz counts as unvoiced. One
            ' or two such results keep the previous reference; the third in a row clears the
            ' history and lets the ratio relax toward 1.
            If rawF0 <= _minPitchHz - 5 OrElse rawF0 >= _maxPitchHz + 50 Then
                _unvoicedCount += 1
                If _unvoicedCount >= 3 Then
                    _lastF0 = 0.0
                    _smoothedF0 = 0.0
                    _medianCount = 0
                    f0Ref = 0.0
                End If
            Else
                _unvoicedCount = 0
                _lastF0 = rawF0
                _medianHist(_medianCount And 7) = rawF0
                _medianCount += 1
                ' Before eight estimates exist, only the filled prefix is used.
                Dim med As Double = Median(_medianHist, Math.Min(_medianCount, 8))
                ' The first voiced estimate after silence is taken directly, without gliding up
                ' from zero.
                If _smoothedF0 <= 0 Then
                    _smoothedF0 = med
                Else
                    ' 20 ms time constant over the current block length. For example, 480 frames
                    ' at 48 kHz give 1 - exp(-0.5), about 0.39.
                    Dim alpha As Double = 1.0 - Math.Exp(-frames / (_sampleRate * 0.02))
                    _smoothedF0 += (med - _smoothedF0) * alpha
                End If
                f0Ref = _smoothedF0
            End If
        End If

        Dim targetFactor As Double = 1.0
        If f0Ref > 0 Then
            Dim targetF As Double = SnapToScale(f0Ref)
            ' Example: 430 Hz snapped to 440 Hz gives 1200·log2(440/430), about +39.8 cents.
            Dim cents As Double = 1200.0 * Math.Log(targetF / f0Ref, 2.0)
            If Math.Abs(cents) < _toleranceCents Then cents = 0.0
            Dim stability As Double = RecentStability()
            Dim humanGain As Double = 1.0 - (_humanize * stability)
            ' Example: 39.8 cents, Amount 0.85, Humanize 0.25 and full stability give 39.8 · 0.85
            ' · 0.75, about 25.4 cents.
            Dim effCents As Double = cents * _amount * humanGain
            targetFactor = Math.Pow(2.0, effCents / 1200.0)

            Dim tSec As Double = frames / CDbl(_sampleRate)
            Dim tau As Double = (_speedMs / 1000.0)
            ' Example: 480 frames at 48 kHz with a 30 ms speed give 1 - exp(-0.333), about 0.28 of
            ' the remaining gap per block.
            Dim coeff As Double = 1.0 - Math.Exp(-tSec / Math.Max(0.001, tau))
            _currentFactor += (targetFactor - _currentFactor) * coeff
            targetFactor = _currentFactor
        Else
            ' With no pitch, the ratio returns to 1 by 4% of the gap per block, whatever the block
            ' length.
            _currentFactor += (1.0 - _currentFactor) * 0.04
            targetFactor = _currentFactor
        End If

        ' Vibrato multiplies the already smoothed ratio, so SpeedMs does not soften it. Its phase
        ' advances once per block, and the ramp in StreamingPitchShift spreads each step across
        ' the samples.
        If _vibratoDepthCents > 0.01F AndAlso _vibratoRateHz > 0.09F Then
            Dim dt As Double = frames / CDbl(_sampleRate)
            _vibPhase += 2.0 * Math.PI * _vibratoRateHz * dt
            If _vibPhase > 2.0 * Math.PI Then _vibPhase -= 2.0 * Math.PI
            Dim vibSemitones As Double = (_vibratoDepthCents / 100.0) * Math.Sin(_vibPhase)
            targetFactor *= Math.Pow(2.0, vibSemitones / 12.0)
        End If

        ' Ramps linearly from last block's ratio to this one, so ratio changes never land as a
        ' step at a block boundary.
        StreamingPitchShift(left, right, frames, _appliedFactor, targetFactor)
        _appliedFactor = targetFactor

        ' When both channels share one array, only the left pass runs, so the blend is not applied
        ' twice.
        If _mix < 0.999F Then
            Dim w As Single = _mix
            Dim dw As Single = 1.0F - w
            For i As Integer = 0 To frames - 1
                left(i) = (left(i) * w) + (_dryL(i) * dw)
                If right IsNot Nothing AndAlso right IsNot left Then right(i) = (right(i) * w) + (_dryR(i) * dw)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Sorts a copy in scratch and returns the upper middle element for even counts, without
    ''' averaging. Example: two values give the larger one.
    ''' </summary>
    Private Function Median(data As Double(), count As Integer) As Double
        If count <= 0 Then Return 0.0
        Dim tmp As Double() = _sortTmp
        Array.Copy(data, tmp, count)
        Array.Sort(tmp, 0, count)
        Return tmp(count \ 2)
    End Function

    ''' <summary>
    ''' Needs at least 4 estimates. It takes the mean absolute deviation in Hz from the median and
    ''' maps it linearly: 0 Hz gives 1, 1 Hz gives 0.5, and 2 Hz or more gives 0.
    ''' </summary>
    Private Function RecentStability() As Double
        Dim n As Integer = Math.Min(_medianCount, 8)
        If n < 4 Then Return 0.0
        Dim tmp As Double() = _sortTmp
        Array.Copy(_medianHist, tmp, n)
        Array.Sort(tmp, 0, n)
        Dim med As Double = tmp(n \ 2)
        Dim mad As Double = 0.0
        For k As Integer = 0 To n - 1
            mad += Math.Abs(tmp(k) - med)
        Next
        mad /= n
        Dim s As Double = 1.0 - Math.Min(1.0, mad / 2.0)
        Return If(s < 0, 0.0, s)
    End Function

    ''' <summary>
    ''' Delay-line shifter: two taps half a window apart sweep their delay between 4 and 4 + window
    ''' samples. A ratio above 1 makes the phase fall, so delays shrink and the taps read faster
    ''' than the writer, raising pitch. Each tap jumps when its phase wraps, and the sin² weight is
    ''' zero at that moment, which hides the jump. The two weights are sin² and cos² of the same
    ''' angle, so they always sum to 1.
    ''' </summary>
    Private Sub StreamingPitchShift(left As Single(), right As Single(), frames As Integer,
                                    startFactor As Double, endFactor As Double)
        Dim window As Double = Math.Max(64, _shiftWindow)
        Dim mixing As Boolean = (_mix < 0.999F)

        ' Mean of the two tap delays; the dry signal is read here so it lines up with the shifted
        ' output.
        Dim delayCenter As Double = MinTapDelay + (window * 0.5)
        ' Per-sample step of the linear ratio ramp; Max(1, ...) only guards the division.
        Dim dFactor As Double = (endFactor - startFactor) / System.Math.Max(1, frames)
        Dim f As Double = startFactor

        For i As Integer = 0 To frames - 1
            _ringL(_writePos) = left(i)
            ' For mono, left is copied into the right ring so both rings keep the same history.
            _ringR(_writePos) = If(right IsNot Nothing, right(i), left(i))

            ' Tap motion is limited to an octave either way.
            Dim ff As Double = Math.Max(0.5, Math.Min(2.0, f))
            Dim G As Double = 1.0 - ff
            ' Near unity, the phase drifts slowly toward 0 (1 wraps to 0). There tap 1 has zero
            ' weight and tap 2 sits at the center delay with full weight, matching the dry
            ' latency.
            If Math.Abs(G) < 0.0001 Then
                Dim inc As Double = 0.002 / window
                If _shiftPhase < 0.5 Then
                    _shiftPhase = Math.Max(0.0, _shiftPhase - inc)
                Else
                    _shiftPhase = Math.Min(1.0, _shiftPhase + inc)
                End If
            Else
                ' Example: ratio 1.06 with a 960-sample window moves the phase by -0.0000625 per
                ' sample, one full sweep every 16000 samples.
                _shiftPhase += G / window
            End If
            _shiftPhase -= Math.Floor(_shiftPhase)

            Dim ph1 As Double = _shiftPhase
            Dim ph2 As Double = _shiftPhase + 0.5
            If ph2 >= 1.0 Then ph2 -= 1.0

            Dim dly1 As Double = MinTapDelay + ph1 * window
            Dim dly2 As Double = MinTapDelay + ph2 * window

            Dim s1 As Double = Math.Sin(Math.PI * ph1)
            Dim env1 As Single = CSng(s1 * s1)
            Dim env2 As Single = 1.0F - env1

            ' Read after the current sample is written, so the minimum delay refers to fresh data.
            left(i) = env1 * ReadRing(_ringL, dly1) + env2 * ReadRing(_ringL, dly2)
            If right IsNot Nothing Then right(i) = env1 * ReadRing(_ringR, dly1) + env2 * ReadRing(_ringR, dly2)

            If mixing Then
                _dryL(i) = ReadRing(_ringL, delayCenter)
                If right IsNot Nothing Then _dryR(i) = ReadRing(_ringR, delayCenter)
            End If

            _writePos = (_writePos + 1) And RingMask
            f += dFactor
        Next
    End Sub

    ''' <summary>
    ''' Center tap delay. Example: Balanced at 48 kHz gives an 8 ms lookahead of 384 samples, a
    ''' window of 768, and 4 + 384 = 388 samples.
    ''' </summary>
    Public ReadOnly Property LatencySamples As Integer
        Get
            Return CInt(MinTapDelay + Math.Max(64, _shiftWindow) * 0.5)
        End Get
    End Property

    ''' <summary>
    ''' Splits the read position into integer index and fraction. The mask wraps negative indices
    ''' too, so positions just before the ring start read from its end.
    ''' </summary>
    Private Function ReadRing(buf As Single(), delay As Double) As Single
        Dim p As Double = _writePos - delay
        Dim k As Integer = CInt(Math.Floor(p))
        Dim t As Single = CSng(p - k)
        Return Hermite4(buf((k - 1) And RingMask), buf(k And RingMask), buf((k + 1) And RingMask), buf((k + 2) And RingMask), t)
    End Function

    ''' <summary>
    ''' Four-point cubic (Catmull-Rom form) that passes through p1 at t = 0 and p2 at t = 1, taking
    ''' slopes from the outer points.
    ''' </summary>
    Private Shared Function Hermite4(p0 As Single, p1 As Single, p2 As Single, p3 As Single, t As Single) As Single
        Dim c1 As Single = 0.5F * (p2 - p0)
        Dim c2 As Single = p0 - 2.5F * p1 + 2.0F * p2 - 0.5F * p3
        Dim c3 As Single = 0.5F * (p3 - p0) + 1.5F * (p1 - p2)
        Dim t2 As Single = t * t
        Dim t3 As Single = t2 * t
        Return c3 * t3 + c2 * t2 + c1 * t + p1
    End Function

    Private Function SnapToScale(freq As Double) As Double
        ' CInt rounds to the nearest MIDI note. Example: 430 Hz gives 69 - 0.40, which rounds to
        ' 69 (A, 440 Hz).
        Dim midi As Integer = CInt(69.0 + 12.0 * Math.Log(freq / 440.0, 2.0))
        If _scale.Equals("Chromatic", StringComparison.OrdinalIgnoreCase) Then
            Return 440.0 * Math.Pow(2.0, (midi - 69) / 12.0)
        End If
        Dim degrees As Integer() = If(_scale.Equals("Minor", StringComparison.OrdinalIgnoreCase),
                                      ScaleDegreesMinor, ScaleDegreesMajor)
        ' Normalizes the pitch class into 0..11 even for negative note numbers.
        Dim pc As Integer = ((midi Mod 12) + 12) Mod 12
        Dim best As Integer = 0
        Dim bestAbs As Integer = 128
        For Each d As Integer In degrees
            ' Distance to each scale note is wrapped into -6..+6 semitones. Strict < keeps the
            ' earlier degree on ties. Example: C major with C# (pc 1) finds -1 first and +1
            ' second, so it snaps down to C.
            Dim interval As Integer = (_key + d) Mod 12 - pc
            If interval > 6 Then interval -= 12
            If interval < -6 Then interval += 12
            Dim absv As Integer = Math.Abs(interval)
            If absv < bestAbs Then bestAbs = absv : best = interval
        Next
        Dim targetMidi As Integer = midi + best
        Return 440.0 * Math.Pow(2.0, (targetMidi - 69) / 12.0)
    End Function

    ''' <summary>
    ''' Derives the detector window, shifter window and detection hop from the settings, and
    ''' restarts the hop count. Example at 48 kHz, Balanced: 48 ms window, 8 ms lookahead = 384
    ''' samples, shift window 768, hop 960 samples. Unmatched quality values leave 0, which the
    ''' clamps raise to 16 ms and 3 ms.
    ''' </summary>
    Private Sub ConfigureDetection()
        SyncLock _cfgLock
            Dim windowMs As Integer
            If DetectionWindowMs > 0 Then
                windowMs = DetectionWindowMs
            Else
                Select Case PitchQuality
                    Case PitchMode.LowLatency
                        windowMs = 24
                    Case PitchMode.Balanced
                        windowMs = 48
                    Case PitchMode.HighQuality
                        windowMs = 80
                End Select
            End If
            windowMs = Math.Max(16, Math.Min(120, windowMs))
            _detector.Configure(_sampleRate, _minPitchHz, _maxPitchHz, windowMs)

            Dim laMs As Integer
            If LookaheadMs > 0 Then
                laMs = LookaheadMs
            Else
                Select Case PitchQuality
                    Case PitchMode.LowLatency
                        laMs = 5
                    Case PitchMode.Balanced
                        laMs = 8
                    Case PitchMode.HighQuality
                        laMs = 12
                End Select
            End If
            laMs = Math.Max(3, Math.Min(20, laMs))
            _lookaheadSamples = Math.Max(64, CInt(_sampleRate * laMs / 1000.0))
            ' _lookaheadSamples is only used here, to size the shifter window.
            _shiftWindow = Math.Min(8192, 2 * _lookaheadSamples)

            Dim detectMs As Integer = If(DetectionIntervalMs > 0, DetectionIntervalMs, 20)
            detectMs = Math.Max(5, Math.Min(60, detectMs))
            _detectHopSamples = CInt(_sampleRate * detectMs / 1000.0)
            _samplesSinceDetect = 0
        End SyncLock
    End Sub

    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Private Shared Function Clamp01(x As Single) As Single
        Return If(x < 0.0F, 0.0F, If(x > 1.0F, 1.0F, x))
    End Function
End Class
