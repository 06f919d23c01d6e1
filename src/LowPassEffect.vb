' Applies a one-pole low-pass filter to each channel, with separate memory for left and right. The
' cutoff glides to new values through a 30 ms smoother, and the coefficients are recomputed from
' the smoothed value on every sample. Prepare must run before Process, because it clears the
' filter memories, builds the smoother and computes the first coefficients. A right buffer that is
' the same array as left is filtered only once.
Imports System.Runtime.CompilerServices
Imports System.ComponentModel
Imports System

''' <summary>One-pole low-pass filter per channel (smooth rolloff, musical).</summary>
Public Class LowPassEffect
    Implements IAudioEffect
    Private ReadOnly _id As Guid = Guid.NewGuid()
    Public ReadOnly Property Id As Guid Implements IAudioEffect.Id
        Get
            Return _id
        End Get
    End Property
    Public Property Name As String Implements IAudioEffect.Name
    Public Property Bypassed As Boolean Implements IAudioEffect.Bypassed

    Private _cutoffHz As Single = 8000.0F
    Public Property CutoffHz As Single
        Get
            Return _cutoffHz
        End Get
        Set(value As Single)
            Dim v As Single = Math.Max(20.0F, Math.Min(20000.0F, value))
            ' Single.Epsilon is the smallest positive Single, so only an exactly equal value is
            ' ignored.
            If Math.Abs(v - _cutoffHz) > Single.Epsilon Then
                _cutoffHz = v
                _cutSmoother?.SetTarget(_cutoffHz)
                ' If the smoother is not yet created, update immediately
                If _sampleRate > 0 AndAlso _cutSmoother Is Nothing Then UpdateCoeffs(_cutoffHz)
            End If
        End Set
    End Property

    Private _sampleRate As Integer
    Private _a As Double, _b As Double
    Private _yl As Double, _yr As Double
    Private _cutSmoother As ParamSmoother   ' null before Prepare()

    Public Sub New()
        Name = "Low Pass"
    End Sub

    Public Sub Prepare(sampleRate As Integer, blockSize As Integer, channels As Integer) Implements IAudioEffect.Prepare
        ' The rate is floored at 1 for the coefficient math, but the smoother receives the raw
        ' sampleRate.
        _sampleRate = Math.Max(1, sampleRate)
        _yl = 0.0 : _yr = 0.0
        _cutSmoother = New ParamSmoother(sampleRate, 30.0F, _cutoffHz)
        UpdateCoeffs(_cutoffHz)
    End Sub

    Private Sub UpdateCoeffs(targetHz As Single)
        If _sampleRate <= 0 Then Return
        Dim fc As Double = Math.Max(20.0, Math.Min(20000.0, CDbl(targetHz)))
        ' At 8000 Hz cutoff and 48000 Hz rate, a = exp(-1.047), about 0.351, and b is about 0.649.
        ' Because b = 1 - a, the gain at DC is exactly 1.
        _a = Math.Exp(-2.0 * Math.PI * fc / _sampleRate)
        _b = 1.0 - _a
    End Sub

    Public Sub Process(left As Single(), right As Single(), frames As Integer) Implements IAudioEffect.Process
        If Bypassed OrElse frames <= 0 Then Return
        For i As Integer = 0 To frames - 1
            ' Update one-pole coefficient each sample so drags are smooth
            Dim hz As Single = _cutSmoother.NextValue()
            ' Exp runs once per sample here, even when the cutoff is steady.
            UpdateCoeffs(hz)
            ' One-pole LP: y = b*x + a*y_prev  (a=0 → instant, a→1 → heavy smoothing)
            Dim xl As Double = CDbl(left(i))
            _yl = _b * xl + _a * _yl
            left(i) = CSng(_yl)
            If right IsNot Nothing AndAlso right IsNot left Then
                ' right(i) is read without a length check, so right must hold at least frames
                ' elements.
                Dim xr As Double = CDbl(right(i))
                _yr = _b * xr + _a * _yr
                right(i) = CSng(_yr)
            End If
        Next
    End Sub

    Public Sub Reset() Implements IAudioEffect.Reset
        _yl = 0.0 : _yr = 0.0
        ' Snapping the smoother to the current cutoff stops a glide from carrying over. _a and _b
        ' keep their last values until the next Process.
        _cutSmoother?.Reset(_cutoffHz)
    End Sub
End Class
