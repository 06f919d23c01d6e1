''' <summary>Vocoder — analysis bands follow the voice envelope; noise is carved by matching synth bands (12 by default).</summary>
Public Class VocoderEffect
    Implements IAudioEffect

    Private ReadOnly _id As Guid = Guid.NewGuid()
    Public ReadOnly Property Id As Guid Implements IAudioEffect.Id
        Get
            Return _id
        End Get
    End Property

    Public Property Name As String Implements IAudioEffect.Name
    Public Property Bypassed As Boolean Implements IAudioEffect.Bypassed

    Private _bands As Integer = 12
    Public Property Bands As Integer
        Get
            Return _bands
        End Get
        Set(v As Integer)
            ' Clamps to 4–32 bands. Rebuilding only on a real change avoids replacing the filters,
            ' and losing their state, when the same count is assigned again.
            Dim c = Math.Max(4, Math.Min(32, v))
            If _bands <> c Then
                _bands = c
                BuildBands()
            End If
        End Set
    End Property

    Private _mix As Single = 0.5F
    Public Property Mix As Single
        Get
            Return _mix
        End Get
        Set(v As Single)
            _mix = Math.Max(0F, Math.Min(1F, v))
        End Set
    End Property

    Private _formantShift As Single = 0F
    Public Property FormantShift As Single
        Get
            Return _formantShift
        End Get
        Set(v As Single)
            Dim c = Math.Max(-12F, Math.Min(12F, v))
            ' Semitone shift clamped to ±12. The band count is unchanged, so BuildBands carries
            ' the envelopes over, but it still recreates every filter with cleared state.
            If _formantShift <> c Then
                _formantShift = c
                BuildBands()
            End If
        End Set
    End Property

    Private _attackMs As Single = 10.0F
    Public Property AttackMs As Single
        Get
            Return _attackMs
        End Get
        Set(v As Single)
            ' Coefficients are recomputed at once, so Process picks up the new time on its next
            ' block.
            _attackMs = Math.Max(1.0F, Math.Min(200.0F, v))
            UpdateEnvCoeffs()
        End Set
    End Property

    Private _releaseMs As Single = 150.0F
    Public Property ReleaseMs As Single
        Get
            Return _releaseMs
        End Get
        Set(v As Single)
            _releaseMs = Math.Max(10.0F, Math.Min(1000.0F, v))
            UpdateEnvCoeffs()
        End Set
    End Property

    Private _stereoWidth As Single = 0.0F
    Public Property StereoWidth As Single
        Get
            Return _stereoWidth
        End Get
        Set(v As Single)
            _stereoWidth = Math.Max(0F, Math.Min(1F, v))
        End Set
    End Property

    ' Fixed frequency range of the vocoder bands.
    Private Const FMin As Double = 200.0
    Private Const FMax As Double = 8000.0

    ''' <summary>
    ''' All per-band arrays live in one object, so BuildBands can publish a new set with a single
    ''' reference assignment. Process and Reset read _set once into a local so they keep working on
    ''' one consistent set.
    ''' </summary>
    Private NotInheritable Class BandSet
        Public Count As Integer
        Public Ana() As Bandpass
        Public Syn() As Bandpass
        Public Env() As Single
        Public SynGain() As Single ' equalizes synth bands against the attenuation of narrow high-Q bandpasses
    End Class
    Private NotInheritable Class Bandpass
        Private ReadOnly b0 As Double, b2 As Double, a1 As Double, a2 As Double
        Private z1 As Double, z2 As Double
        ''' <summary>
        ''' Bandpass biquad with 0 dB gain at f0. The b1 term is zero, so it is not stored.
        ''' </summary>
        Public Sub New(fs As Double, f0 As Double, q As Double)
            Dim w0 = 2 * Math.PI * f0 / fs
            Dim al = Math.Sin(w0) / (2 * q)
            Dim a0 = 1 + al
            b0 = al / a0 : b2 = -al / a0 : a1 = -2 * Math.Cos(w0) / a0 : a2 = (1 - al) / a0
        End Sub
        Public Function Process(x As Double) As Double
            ' Transposed direct form II: two state values per filter, one multiply per
            ' coefficient.
            Dim y = b0 * x + z1
            z1 = -a1 * y + z2
            z2 = b2 * x - a2 * y
            Return y
        End Function
        Public Sub Clear()
            z1 = 0 : z2 = 0
        End Sub
    End Class

    Private _set As BandSet
    Private _sampleRate As Integer = 48000
    Private _attackCoef As Double
    Private _releaseCoef As Double
    Private _noiseState As UInteger = 22222UI
    ''' <summary>
    ''' 1/√3 is the standard deviation of uniform noise on [-1, 1], which is what NextNoise
    ''' produces.
    ''' </summary>
    Private Const NoiseStdDev As Double = 1.0 / 1.7320508075688772
    ' Output trim applied to the summed wet signal
    Private Const OutputTrim As Double = 0.5

    Public Sub New()
        Name = "Vocoder"
        UpdateEnvCoeffs()
        BuildBands()
    End Sub

    Private Sub BuildBands()
        Dim n = _bands
        Dim fs As Double = Math.Max(1, _sampleRate)
        Dim nyq = fs / 2.0
        ' Fixed log-scaling across 200–8000 Hz for the configured band count (closely spaced, even distribution)
        Dim r = Math.Pow(FMax / FMin, 1.0 / Math.Max(1, n - 1))
        Dim q = Math.Sqrt(r) / (r - 1.0)
        q = Math.Max(1.0, Math.Min(30.0, q))
        Dim shiftRatio = Math.Pow(2.0, _formantShift / 12.0) ' Ana/Syn separation ratio (formant shift)
        Dim s As New BandSet With {.Count = n, .Ana = New Bandpass(n - 1) {}, .Syn = New Bandpass(n - 1) {},
            .Env = New Single(n - 1) {}, .SynGain = New Single(n - 1) {}}
        For i = 0 To n - 1
            ' Centres are capped at 0.9 × Nyquist. At low sample rates the top bands therefore
            ' pile up at the same frequency.
            Dim fAna = Math.Min(nyq * 0.9, FMin * Math.Pow(r, i))
            ' For example, a +12 shift doubles each synth centre, moving 200 Hz to 400 Hz. The
            ' result is still held within 50 Hz and 0.9 × Nyquist.
            Dim fSyn = Math.Max(50.0, Math.Min(nyq * 0.9, fAna * shiftRatio))
            s.Ana(i) = New Bandpass(fs, fAna, q)
            s.Syn(i) = New Bandpass(fs, fSyn, q)
            ' Synth band gain: compensate the RMS attenuation of the noise through the high-Q bandpass
            Dim w = Math.PI * fSyn / (q * fs)
            ' The noise RMS after the filter is roughly NoiseStdDev·√w, and this gain divides that
            ' back out. For fSyn = 1000 Hz, q = 2.97 and fs = 48000: w ≈ 0.022, so the gain is
            ' about 11.7. The 1e-6 floor caps the gain near 1732.
            s.SynGain(i) = CSng(1.0 / (NoiseStdDev * Math.Sqrt(Math.Max(1.0E-6, w))))
        Next
        Dim old = _set
        ' Envelopes survive a formant change, so the level does not jump to silence. A change in
        ' band count starts them at zero.
        If old IsNot Nothing AndAlso old.Count = n Then Array.Copy(old.Env, s.Env, n)
        _set = s
    End Sub

    Private Sub UpdateEnvCoeffs()
        If _sampleRate <= 0 Then Exit Sub
        _attackCoef = 1.0 - Math.Exp(-1.0 / (_sampleRate * (_attackMs / 1000.0)))
        ' One-pole smoothing coefficient. For example, 10 ms at 48 kHz spans 480 samples, giving a
        ' coefficient of about 0.00208. The constructor runs this with the default rate of 48000
        ' before Prepare is called.
        _releaseCoef = 1.0 - Math.Exp(-1.0 / (_sampleRate * (_releaseMs / 1000.0)))
    End Sub

    Public Sub Prepare(sampleRate As Integer, blockSize As Integer, channels As Integer) Implements IAudioEffect.Prepare
        _sampleRate = Math.Max(1, sampleRate)
        ' The order matters: coefficients and centres both depend on the new rate. Reset then
        ' clears the envelopes that BuildBands copied over.
        UpdateEnvCoeffs() : BuildBands() : Reset()
    End Sub

    Private Function NextNoise() As Single
        Dim s = _noiseState
        ' Xorshift white noise: uniform drive input, with frequency distribution handled by band-splitting filters
        s = s Xor (s << 13) : s = s Xor (s >> 17) : s = s Xor (s << 5)
        _noiseState = s
        Return CSng(s / 4294967295.0 * 2.0 - 1.0)
    End Function

    Public Sub Process(left As Single(), right As Single(), frames As Integer) Implements IAudioEffect.Process
        ' While skipped, the filters and envelopes do not advance. They resume from their old
        ' values when processing starts again.
        If Bypassed OrElse _mix <= 0 OrElse frames <= 0 Then Exit Sub
        Dim s = _set
        If s Is Nothing Then Exit Sub
        Dim n = s.Count, mixAmt = _mix, dry = 1.0F - mixAmt, width = _stereoWidth
        Dim attackC = _attackCoef, releaseC = _releaseCoef
        For i = 0 To frames - 1
            ' A null right buffer makes the analysis input equal to the left channel alone.
            Dim L = left(i), R = If(right IsNot Nothing, right(i), L)
            Dim mono = (L + R) * 0.5
            Dim noise = NextNoise()
            Dim wetL As Double = 0.0, wetR As Double = 0.0
            For b = 0 To n - 1
                Dim ana = CSng(Math.Abs(s.Ana(b).Process(mono)))
                Dim env = s.Env(b)
                ' Rectified band output drives a follower that rises at the attack rate and falls
                ' at the release rate.
                If ana > env Then env += CSng(attackC * (ana - env)) Else env += CSng(releaseC * (ana - env))
                s.Env(b) = env
                Dim synOut = s.Syn(b).Process(noise) * s.SynGain(b) * env
                ' Band index maps to a pan of -0.5 to +0.5, scaled by width. With width 1, band 0
                ' gets gains of 1 (left) and 0 (right), and the top band is mirrored. Width 0
                ' gives both channels a gain of 1.
                Dim pan = (b / CDbl(Math.Max(1, n - 1)) - 0.5) * width
                wetL += synOut * Math.Min(1.0, 1.0 - 2.0 * pan)
                wetR += synOut * Math.Min(1.0, 1.0 + 2.0 * pan)
            Next
            ' Mix the summed, trimmed wet bands with the dry signal
            left(i) = CSng(dry * L + mixAmt * wetL * OutputTrim)
            ' With no right buffer, wetR is computed but never written anywhere.
            If right IsNot Nothing Then right(i) = CSng(dry * R + mixAmt * wetR * OutputTrim)
        Next
    End Sub

    Public Sub Reset() Implements IAudioEffect.Reset
        Dim s = _set
        If s Is Nothing Then Exit Sub
        ' The noise generator's state is kept, so the noise sequence continues rather than
        ' restarting.
        Array.Clear(s.Env, 0, s.Env.Length)
        For i = 0 To s.Count - 1
            s.Ana(i).Clear() : s.Syn(i).Clear()
        Next
    End Sub
End Class
