' Runs stereo float buffers through a three-band equalizer: a low shelf, a peaking mid band and a
' high shelf, each a biquad filter, applied in series to every sample. The parameter setters clamp
' their values and, once Prepare has stored a sample rate, recompute the coefficients of all three
' filters. Both channels share the coefficients in the three Biquad objects, but each channel
' keeps its own history in six BiquadState fields so left and right never mix. Prepare must run
' before Process, because until then every coefficient is zero and Process outputs silence.
Imports System

Public Class EqualizerEffect
    Implements IAudioEffect

    ' Identity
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

    ' -------- Parameters --------
    ' Defaults: flat frequencies chosen for broad usefulness.
    ' Note: low default is 120 Hz (helps tame proximity).
    Private _lowGainDb As Single = 0.0F ' dB
    Public Property LowGainDb As Single
        Get
            Return _lowGainDb
        End Get
        Set(value As Single)
            ' The comparison uses the value before clamping. Setting 30 dB when the gain is
            ' already 24 dB still passes, clamps back to 24 and recomputes the coefficients.
            If _lowGainDb <> value Then
                _lowGainDb = Math.Max(-24.0F, Math.Min(24.0F, value))
                ' _sampleRate stays zero until Prepare, and a zero rate would make w0 non-finite.
                ' An early value is only stored, and Prepare computes from it later.
                If _sampleRate > 0 Then ComputeCoeffs()
            End If
        End Set
    End Property

    Private _midGainDb As Single = 0.0F ' dB
    Public Property MidGainDb As Single
        Get
            Return _midGainDb
        End Get
        Set(value As Single)
            If _midGainDb <> value Then
                _midGainDb = Math.Max(-24.0F, Math.Min(24.0F, value))
                If _sampleRate > 0 Then ComputeCoeffs()
            End If
        End Set
    End Property

    Private _highGainDb As Single = 0.0F ' dB
    Public Property HighGainDb As Single
        Get
            Return _highGainDb
        End Get
        Set(value As Single)
            If _highGainDb <> value Then
                _highGainDb = Math.Max(-24.0F, Math.Min(24.0F, value))
                If _sampleRate > 0 Then ComputeCoeffs()
            End If
        End Set
    End Property

    Private _lowFreq As Single = 120.0F ' Hz
    Public Property LowFreq As Single
        Get
            Return _lowFreq
        End Get
        Set(value As Single)
            ' Clamps before comparing, so a value that clamps to the current frequency causes no
            ' recompute. The low band allows 20–400 Hz.
            Dim f As Single = Math.Max(20.0F, Math.Min(400.0F, value))
            If _lowFreq <> f Then
                _lowFreq = f
                If _sampleRate > 0 Then ComputeCoeffs()
            End If
        End Set
    End Property

    Private _midFreq As Single = 1000.0F ' Hz
    Public Property MidFreq As Single
        Get
            Return _midFreq
        End Get
        Set(value As Single)
            ' The mid band allows 300–3000 Hz, which overlaps the low band's upper range.
            Dim f As Single = Math.Max(300.0F, Math.Min(3000.0F, value))
            If _midFreq <> f Then
                _midFreq = f
                If _sampleRate > 0 Then ComputeCoeffs()
            End If
        End Set
    End Property

    Private _highFreq As Single = 8000.0F ' Hz
    Public Property HighFreq As Single
        Get
            Return _highFreq
        End Get
        Set(value As Single)
            ' The high band allows 4000–16000 Hz.
            Dim f As Single = Math.Max(4000.0F, Math.Min(16000.0F, value))
            If _highFreq <> f Then
                _highFreq = f
                If _sampleRate > 0 Then ComputeCoeffs()
            End If
        End Set
    End Property

    ' -------- Internal --------
    Private _sampleRate As Integer

    ' RBJ coeffs: b0,b1,b2,a1,a2 scaled by a0
    Private ls As New Biquad() ' low shelf
    ''' <summary>
    ''' These objects hold only coefficients and are shared by both channels. All filter memory
    ''' lives in the BiquadState fields below.
    ''' </summary>
    Private mp As New Biquad() ' mid peaking
    Private hs As New Biquad() ' high shelf

    ' Per-channel state
    Private lsL As BiquadState
    ''' <summary>
    ''' BiquadState is a structure, so each field is its own history. ProcessSample takes it ByRef,
    ''' so its updates land in these fields and not in a copy.
    ''' </summary>
    Private lsR As BiquadState
    Private mpL As BiquadState
    Private mpR As BiquadState
    Private hsL As BiquadState
    Private hsR As BiquadState

    Public Sub New()
        Name = "EQ (3-band)"
    End Sub

    ' -------- Lifecycle --------
    Public Sub Prepare(sampleRate As Integer, blockSize As Integer, channels As Integer) Implements IAudioEffect.Prepare
        ' The rate must be stored before ComputeCoeffs, because every coefficient depends on it.
        ' Reset then clears history that was built up under the old coefficients.
        _sampleRate = sampleRate
        ComputeCoeffs()
        Reset()
    End Sub

    ' -------- DSP --------
    Private Sub ComputeCoeffs()
        ' Low-shelf
        ls.SetLowShelf(_sampleRate, _lowFreq, 0.707F, _lowGainDb)
        ' Mid peaking
        mp.SetPeak(_sampleRate, _midFreq, 1.0F, _midGainDb)
        ' High-shelf
        hs.SetHighShelf(_sampleRate, _highFreq, 0.707F, _highGainDb)
    End Sub

    Public Sub Process(left As Single(), right As Single(), frames As Integer) Implements IAudioEffect.Process
        If Bypassed Then Exit Sub

        ' left needs at least frames elements. right is skipped when it is Nothing or shorter than
        ' the frame index. It is also skipped when it is the same array as left, because filtering
        ' that array twice would run it through both channel histories.
        For i As Integer = 0 To frames - 1
            ' Left channel
            Dim sampleL As Single = left(i)
            ' Cascade: low → mid → high
            sampleL = ls.ProcessSample(sampleL, lsL)
            sampleL = mp.ProcessSample(sampleL, mpL)
            sampleL = hs.ProcessSample(sampleL, hsL)
            ' Each filter's output feeds the next, so the band gains combine. With all gains at 0
            ' dB, each stage is unity and the sample is unchanged.
            left(i) = sampleL

            ' Right channel (if present)
            If right IsNot Nothing AndAlso right IsNot left AndAlso right.Length > i Then
                Dim sampleR As Single = right(i)
                sampleR = ls.ProcessSample(sampleR, lsR)
                sampleR = mp.ProcessSample(sampleR, mpR)
                sampleR = hs.ProcessSample(sampleR, hsR)
                right(i) = sampleR
            End If
        Next
    End Sub

    Public Sub Reset() Implements IAudioEffect.Reset
        ' Clears only the delay lines and leaves the coefficients as they are, so no recompute is
        ' needed afterwards.
        lsL.Clear() : lsR.Clear()
        mpL.Clear() : mpR.Clear()
        hsL.Clear() : hsR.Clear()
    End Sub

    ' -------- Biquad + state (RBJ "Audio EQ Cookbook") --------
    Private Class Biquad
        ' Normalized coefficients (a0 = 1 after normalization)
        Public b0 As Double, b1 As Double, b2 As Double
        Public a1 As Double, a2 As Double

        ''' <summary>
        ''' A = 10^(gainDb/40) is the square root of the linear gain. At 0 dB, A = 1 gives b0n = a0n
        ''' = 2+2α, b1n = a1n = −4cos w0 and b2n = a2n = 2−2α, an identity filter. At +24 dB, A ≈
        ''' 3.98.
        ''' </summary>
        Public Sub SetLowShelf(fs As Integer, f0 As Single, q As Single, gainDb As Single)
            Dim A As Double = Math.Pow(10.0, gainDb / 40.0)
            ' w0 is the corner as radians per sample. For example, 120 Hz at 48000 Hz gives
            ' 2π·120/48000 ≈ 0.0157, and with q = 0.707 alpha ≈ sin(0.0157)/1.414 ≈ 0.0111.
            Dim w0 As Double = 2.0 * Math.PI * f0 / fs
            Dim cos_w0 As Double = Math.Cos(w0)
            Dim sin_w0 As Double = Math.Sin(w0)
            Dim alpha As Double = sin_w0 / (2.0 * q)
            Dim two_sqrtA_alpha As Double = 2.0 * Math.Sqrt(A) * alpha

            Dim b0n As Double = A * ((A + 1) - (A - 1) * cos_w0 + two_sqrtA_alpha)
            Dim b1n As Double = 2.0 * A * ((A - 1) - (A + 1) * cos_w0)
            Dim b2n As Double = A * ((A + 1) - (A - 1) * cos_w0 - two_sqrtA_alpha)
            Dim a0n As Double = (A + 1) + (A - 1) * cos_w0 + two_sqrtA_alpha
            Dim a1n As Double = -2.0 * ((A - 1) + (A + 1) * cos_w0)
            Dim a2n As Double = (A + 1) + (A - 1) * cos_w0 - two_sqrtA_alpha

            Normalize(b0n, b1n, b2n, a0n, a1n, a2n)
        End Sub

        ''' <summary>
        ''' Mirrors the low shelf with the signs of the (A−1)·cos w0 terms and of b1/a1 flipped, so
        ''' the gain applies above f0. At A = 1, numerator and denominator again match, giving
        ''' unity.
        ''' </summary>
        Public Sub SetHighShelf(fs As Integer, f0 As Single, q As Single, gainDb As Single)
            Dim A As Double = Math.Pow(10.0, gainDb / 40.0)
            Dim w0 As Double = 2.0 * Math.PI * f0 / fs
            Dim cos_w0 As Double = Math.Cos(w0)
            Dim sin_w0 As Double = Math.Sin(w0)
            Dim alpha As Double = sin_w0 / (2.0 * q)
            Dim two_sqrtA_alpha As Double = 2.0 * Math.Sqrt(A) * alpha

            Dim b0n As Double = A * ((A + 1) + (A - 1) * cos_w0 + two_sqrtA_alpha)
            Dim b1n As Double = -2.0 * A * ((A - 1) + (A + 1) * cos_w0)
            Dim b2n As Double = A * ((A + 1) + (A - 1) * cos_w0 - two_sqrtA_alpha)
            Dim a0n As Double = (A + 1) - (A - 1) * cos_w0 + two_sqrtA_alpha
            Dim a1n As Double = 2.0 * ((A - 1) - (A + 1) * cos_w0)
            Dim a2n As Double = (A + 1) - (A - 1) * cos_w0 - two_sqrtA_alpha

            Normalize(b0n, b1n, b2n, a0n, a1n, a2n)
        End Sub

        ''' <summary>
        ''' The peak uses alpha·A above and alpha/A below, so the gain at f0 is (1+αA)/(1+α/A)·… and
        ''' reduces to unity when A = 1. The caller passes q = 1.
        ''' </summary>
        Public Sub SetPeak(fs As Integer, f0 As Single, q As Single, gainDb As Single)
            Dim A As Double = Math.Pow(10.0, gainDb / 40.0)
            Dim w0 As Double = 2.0 * Math.PI * f0 / fs
            Dim cos_w0 As Double = Math.Cos(w0)
            Dim sin_w0 As Double = Math.Sin(w0)
            Dim alpha As Double = sin_w0 / (2.0 * q)

            Dim b0n As Double = 1 + alpha * A
            Dim b1n As Double = -2 * cos_w0
            Dim b2n As Double = 1 - alpha * A
            Dim a0n As Double = 1 + alpha / A
            Dim a1n As Double = -2 * cos_w0
            Dim a2n As Double = 1 - alpha / A

            Normalize(b0n, b1n, b2n, a0n, a1n, a2n)
        End Sub

        ''' <summary>
        ''' Dividing once here lets ProcessSample run with no division per sample, because a0 is
        ''' implied to be 1.
        ''' </summary>
        Private Sub Normalize(b0n As Double, b1n As Double, b2n As Double, a0n As Double, a1n As Double, a2n As Double)
            ' Divide by a0 so that we store a1' = a1/a0, a2' = a2/a0, b*=/a0
            b0 = b0n / a0n : b1 = b1n / a0n : b2 = b2n / a0n
            a1 = a1n / a0n : a2 = a2n / a0n
        End Sub

        ''' <summary>
        ''' Direct form I. The input history is kept separately from the output history. y is stored
        ''' as a Double before the cast, so the feedback path keeps full precision.
        ''' </summary>
        Public Function ProcessSample(x As Single, ByRef st As BiquadState) As Single
            ' y[n] = b0*x[n] + b1*x[n-1] + b2*x[n-2] - a1*y[n-1] - a2*y[n-2]
            Dim y As Double = (b0 * x) + (b1 * st.x1) + (b2 * st.x2) - (a1 * st.y1) - (a2 * st.y2)
            st.x2 = st.x1 : st.x1 = x
            st.y2 = st.y1 : st.y1 = y
            Return CType(y, Single)
        End Function
    End Class

    ''' <summary>
    ''' Being a value type, a fresh field already has all four values at zero, so histories start
    ''' silent even before Reset. Clear restores that state.
    ''' </summary>
    Private Structure BiquadState
        Public x1 As Double, x2 As Double
        Public y1 As Double, y2 As Double
        Public Sub Clear()
            x1 = 0 : x2 = 0 : y1 = 0 : y2 = 0
        End Sub
    End Structure

End Class
