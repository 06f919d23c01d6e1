' Estimates the fundamental frequency of a sample stream with the YIN method. Push fills an
' 8192-sample ring. Configure sets the window, the lag range and the FFT size and must run first,
' or Detect returns 0. Detect copies the newest window, gets lag correlations from CrossCorrelate
' and builds the difference and normalised difference curves. It then picks a lag and refines it,
' returning sample rate over lag in Hz, or 0 for no pitch.
Imports System.Threading

''' <summary>
''' De Cheveigné &amp; Kawahara 2002 "YIN" fundamental-frequency estimator.
''' Cumulative mean normalised difference function with parabolic interpolation,
''' computed via FFT cross-correlation (O(N log N) per hop). Call <see cref="Push"/>
''' per sample; call <see cref="Detect"/> once per analysis hop. Single-instance,
''' not thread safe.
''' </summary>
Public NotInheritable Class YinPitchDetector

    Public Const HistorySize As Integer = 8192
    Private Const HistoryMask As Integer = HistorySize - 1
    Private Const Threshold As Double = 0.12

    Private ReadOnly _ana(HistorySize - 1) As Single
    Private _anaPos As Integer

    Private _sampleRate As Integer = 48000
    Private _windowSamples As Integer
    Private _minLag, _maxLag As Integer

    Private _yinBuf(), _yinCmn(), _yinDiff() As Single

    Private _fftN As Integer
    Private _fftRe(), _fftIm() As Double
    Private _fftCos(), _fftSin() As Double
    Private _fftRev() As Integer

    Public ReadOnly Property WindowSamples As Integer
        Get
            Return _windowSamples
        End Get
    End Property

    Public Sub Configure(sampleRate As Integer, minPitchHz As Integer,
                         maxPitchHz As Integer, windowMs As Integer)
        _sampleRate = Math.Max(1, sampleRate)
        ' At 48000 Hz, 50 to 1000 Hz and 40 ms, lagNeeded is 1936, so the window grows from 1920
        ' to 1936 samples to span two periods of the lowest pitch. In that case minLag is 48,
        ' maxLag is 960 and the FFT size is 2048.
        Dim lagNeeded As Integer = CInt(Math.Ceiling(2.0 * _sampleRate / Math.Max(1, minPitchHz))) + 16
        _windowSamples = Math.Max(256, Math.Min(Math.Max(CInt(windowMs * _sampleRate / 1000.0), lagNeeded), HistorySize))
        _minLag = Math.Max(2, CInt(_sampleRate / Math.Max(maxPitchHz, 1)))
        _maxLag = Math.Max(_minLag + 2, CInt(_sampleRate / Math.Max(1, minPitchHz)))
        _maxLag = Math.Min(_maxLag, _windowSamples \ 2)
        ReDim _yinBuf(_windowSamples - 1)
        ReDim _yinCmn(_maxLag + 1)
        ReDim _yinDiff(_maxLag + 1)
        BuildFftTables(_windowSamples)
    End Sub

    Public Sub Clear()
        _anaPos = 0
        Array.Clear(_ana, 0, HistorySize)
    End Sub

    Public Sub Push(x As Single)
        _ana(_anaPos) = x
        _anaPos = (_anaPos + 1) And HistoryMask
    End Sub

    Public Function Detect() As Double
        Dim n As Integer = _windowSamples
        If n < 128 OrElse _maxLag < 2 OrElse _yinBuf Is Nothing Then Return 0.0

        ' The mask also wraps a negative difference, so the copy starts n samples behind the write
        ' position, oldest first.
        Dim start As Integer = (_anaPos - n) And HistoryMask
        Dim energy As Double = 0.0
        For i = 0 To n - 1
            Dim x As Single = _ana((start + i) And HistoryMask)
            _yinBuf(i) = x
            energy += CDbl(x) * CDbl(x)
        Next
        ' Mean square below 1e-6, an RMS under 0.001, counts as silence.
        If energy / n < 1.0E-06 Then Return 0.0

        Dim runSum As Double = 0.0
        _yinCmn(0) = 1.0F
        Dim w As Integer = n - _maxLag
        CrossCorrelate(n, w)
        Dim e1 As Double = 0.0
        For i = 0 To w - 1
            e1 += _yinBuf(i) * CDbl(_yinBuf(i))
        Next
        Dim eW As Double = e1
        Dim scale As Double = 1.0 / _fftN

        For tau = 1 To _maxLag
            Dim xt As Double = _yinBuf(tau - 1)
            Dim xw As Double = _yinBuf(tau + w - 1)
            eW += xw * xw - xt * xt
            ' d(tau) is the sum over i < w of (x[i] - x[i+tau])^2, expanded as e1 + eW - 2r(tau).
            ' Scale undoes the unscaled inverse FFT, and rounding can push d slightly negative.
            Dim d As Double = e1 + eW - 2.0 * _fftRe(tau) * scale
            If d < 0.0 Then d = 0.0
            runSum += d
            _yinDiff(tau) = CSng(d)
            ' Dividing by the running mean over lags 1..tau stops small lags from winning.
            _yinCmn(tau) = CSng(If(runSum = 0.0, 1.0, d * tau / runSum))
        Next

        Dim bestLag As Integer = -1
        For tau = _minLag To _maxLag
            ' Takes the first lag under 0.12 and walks to the bottom of its dip, favouring the
            ' period over its multiples.
            If _yinCmn(tau) < Threshold Then
                While tau + 1 <= _maxLag AndAlso _yinCmn(tau + 1) < _yinCmn(tau)
                    tau += 1
                End While
                bestLag = tau
                Exit For
            End If
        Next
        If bestLag < 0 Then
            Dim minVal As Double = Double.MaxValue
            For tau = _minLag To _maxLag
                If _yinCmn(tau) < minVal Then minVal = _yinCmn(tau) : bestLag = tau
            Next
            ' Without a threshold hit, the global minimum counts only if it is at most 0.3.
            If minVal > 0.3 Then Return 0.0
        End If
        If bestLag <= 0 Then Return 0.0

        Do While bestLag < _maxLag AndAlso _yinDiff(bestLag + 1) < _yinDiff(bestLag)
            bestLag += 1
        Loop
        Do While bestLag > Math.Max(1, _minLag) AndAlso _yinDiff(bestLag - 1) < _yinDiff(bestLag)
            bestLag -= 1
        Loop
        ' A minimum pushed to maxLag sits on the edge of the search range and is rejected.
        If bestLag >= _maxLag Then Return 0.0

        Dim refined As Double = bestLag
        If bestLag > 1 AndAlso bestLag < _maxLag Then
            Dim a As Double = _yinDiff(bestLag - 1), b As Double = _yinDiff(bestLag), c As Double = _yinDiff(bestLag + 1)
            Dim denom As Double = a - 2.0 * b + c
            ' With bestLag 100 and a, b, c of 4, 1, 2, denom is 4 and the offset is 0.25, giving
            ' 48000 / 100.25 ≈ 478.8 Hz.
            If Math.Abs(denom) > 1.0E-12 Then refined += 0.5 * (a - c) / denom
        End If
        Return _sampleRate / refined
    End Function

    ''' <summary>
    ''' The real part holds the first w samples and the imaginary part all n, so one complex FFT
    ''' yields both spectra. The inverse of their conjugate product is r(tau) = sum over i &lt; w of
    ''' x[i] * x[i+tau]. Because w - 1 + maxLag = n - 1, no lag wraps.
    ''' </summary>
    Private Sub CrossCorrelate(n As Integer, w As Integer)
        Dim fftLen = _fftN, re = _fftRe, im = _fftIm
        For i = 0 To fftLen - 1
            re(i) = If(i < w, CDbl(_yinBuf(i)), 0.0)
            im(i) = If(i < n, CDbl(_yinBuf(i)), 0.0)
        Next
        Fft(re, im, False)
        For k = 0 To fftLen \ 2
            Dim m As Integer = (fftLen - k) And (fftLen - 1)
            Dim ar As Double = re(k), ai As Double = im(k)
            Dim br As Double = re(m), bi As Double = -im(m)
            ' wrE + i*wrO is the first signal's spectrum and wiO + i*mr the second's, separated by
            ' the mirror symmetry of real-input transforms.
            Dim wrE As Double = 0.5 * (ar + br), wrO As Double = 0.5 * (ai + bi)
            Dim wiE As Double = 0.5 * (ar - br), wiO As Double = 0.5 * (ai - bi)
            Dim mr As Double = -wiE
            Dim pr As Double = wrE * wiO + wrO * mr
            Dim pi As Double = wrE * mr - wrO * wiO
            re(k) = pr : im(k) = pi
            re(m) = pr : im(m) = -pi
        Next
        Fft(re, im, True)
    End Sub

    ''' <summary>
    ''' Iterative radix-2 transform in place: a bit-reversal reorder, then butterflies of doubling
    ''' size. The inverse flips the twiddle sign and does not divide by N.
    ''' </summary>
    Private Sub Fft(re() As Double, im() As Double, inverse As Boolean)
        Dim N = _fftN, rev = _fftRev
        For i = 0 To N - 1
            Dim j As Integer = rev(i)
            If j > i Then
                Dim t = re(i) : re(i) = re(j) : re(j) = t
                t = im(i) : im(i) = im(j) : im(j) = t
            End If
        Next
        Dim sgn As Double = If(inverse, 1.0, -1.0)
        Dim size As Integer = 2
        Do While size <= N
            Dim half As Integer = size \ 2, stride As Integer = N \ size
            Dim start As Integer = 0
            Do While start < N
                For j = 0 To half - 1
                    Dim c As Double = _fftCos(j * stride), s As Double = sgn * _fftSin(j * stride)
                    Dim p As Integer = start + j, q As Integer = p + half
                    Dim tr As Double = re(q) * c - im(q) * s
                    Dim ti As Double = re(q) * s + im(q) * c
                    re(q) = re(p) - tr : im(q) = im(p) - ti
                    re(p) += tr : im(p) += ti
                Next
                start += size
            Loop
            size <<= 1
        Loop
    End Sub

    Private Sub BuildFftTables(minSize As Integer)
        Dim n As Integer = 1
        Dim logN As Integer = 0
        Do While n < minSize
            n <<= 1 : logN += 1
        Loop
        If n = _fftN AndAlso _fftRe IsNot Nothing Then Return
        _fftN = n
        ReDim _fftRe(n - 1), _fftIm(n - 1)
        ReDim _fftCos(n \ 2 - 1), _fftSin(n \ 2 - 1)
        For k = 0 To n \ 2 - 1
            _fftCos(k) = Math.Cos(2.0 * Math.PI * k / n)
            _fftSin(k) = Math.Sin(2.0 * Math.PI * k / n)
        Next
        ReDim _fftRev(n - 1)
        For i = 0 To n - 1
            Dim r As Integer = 0, t As Integer = i
            For b = 0 To logN - 1
                ' For N = 8, index 1 (001) becomes 4 (100).
                r = (r << 1) Or (t And 1) : t >>= 1
            Next
            _fftRev(i) = r
        Next
    End Sub
End Class
