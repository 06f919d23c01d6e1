''' <summary>
''' Band-limited arbitrary-ratio resampler: sinc interpolated, Blackman windowed,
''' cutoff lowered to the output Nyquist when downsampling. Linear interpolation
''' between the precomputed phase rows. Filter table is built once per instance
''' at construction (one instance per thread).
''' </summary>
Public NotInheritable Class SincResampler

    ''' <summary>
    ''' Each output sums 2 * HalfTaps = 32 inputs, 16 on each side of the read position.
    ''' </summary>
    Public Const HalfTaps As Integer = 16
    Private Const Phases As Integer = 128
    Private Const RingSize As Integer = 64
    Private Const RingMask As Integer = 63

    Private ReadOnly _step As Double
    ''' <summary>
    ''' Phases + 1 rows let TryPull blend rows idx and idx + 1 even when idx is 127.
    ''' </summary>
    Private ReadOnly _table(Phases, 2 * HalfTaps - 1) As Single
    Private ReadOnly _ring(RingSize - 1) As Single
    Private _written As Long
    Private _t As Double

    Public Sub New(inRate As Integer, outRate As Integer)
        _step = inRate / outRate
        ' Downsampling 48000 to 44100 gives _step 1.088 and a cutoff of 0.9188 * 0.95 ≈ 0.873 of
        ' the input Nyquist; upsampling keeps 0.95.
        Dim cutoff As Double = Math.Min(1.0, outRate / inRate) * 0.95
        For p = 0 To Phases
            Dim frac As Double = p / Phases
            Dim sum As Double = 0
            For j = 0 To 2 * HalfTaps - 1
                Dim u As Double = frac - (j - HalfTaps + 1)
                Dim w As Double = cutoff * Sinc(cutoff * u) * Blackman(u)
                _table(p, j) = CSng(w)
                sum += w
            Next
            ' Scaling each row to sum 1 gives a constant input unity gain at every phase.
            For j = 0 To 2 * HalfTaps - 1
                _table(p, j) = CSng(_table(p, j) / sum)
            Next
        Next
        ' Starting at 15 places the first window over inputs 0 through 31.
        _t = HalfTaps - 1
    End Sub

    Private Shared Function Sinc(u As Double) As Double
        If Math.Abs(u) < 1.0E-09 Then Return 1.0
        Return Math.Sin(Math.PI * u) / (Math.PI * u)
    End Function

    Private Shared Function Blackman(x As Double) As Double
        Dim n As Double = x / HalfTaps
        If Math.Abs(n) >= 1.0 Then Return 0.0
        Return 0.42 + 0.5 * Math.Cos(Math.PI * n) + 0.08 * Math.Cos(2.0 * Math.PI * n)
    End Function

    Public Sub Push(x As Single)
        _ring(CInt(_written And RingMask)) = x
        _written += 1
    End Sub

    ' Call while _t >= HalfTaps - 1; y stays untouched until it returns True.
    Public Function TryPull(ByRef y As Single) As Boolean
        Dim li As Long = CLng(Math.Floor(_t))
        ' Needs input li + 16 written, and the 64-slot ring must still hold li - 15, so pulls have
        ' to keep pace with pushes.
        If li + HalfTaps > _written - 1 Then Return False

        ' The fraction of _t, scaled by 128, selects a row and the blend weight toward the next
        ' row.
        Dim pos As Double = (_t - li) * Phases
        Dim idx As Integer = CInt(Math.Floor(pos))
        Dim fr As Single = CSng(pos - idx)
        Dim acc As Single = 0
        Dim n0 As Long = li - HalfTaps + 1
        For j = 0 To 2 * HalfTaps - 1
            Dim c As Single = _table(idx, j) + fr * (_table(idx + 1, j) - _table(idx, j))
            acc += c * _ring(CInt((n0 + j) And RingMask))
        Next
        y = acc
        _t += _step
        Return True
    End Function

    Public Sub Reset()
        Array.Clear(_ring, 0, RingSize)
        _written = 0
        _t = HalfTaps - 1
    End Sub
End Class
