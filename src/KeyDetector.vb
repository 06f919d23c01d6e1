''' <summary>Result of key detection.</summary>
Public Structure KeyEstimate
    ''' <summary>
    ''' Must stay 0..11: Name and RelativeName index NoteNames with it directly.
    ''' </summary>
    Public Tonic As Integer        ' 0..11 pitch class (C=0)
    Public IsMinor As Boolean
    Public Correlation As Double   ' similarity of best fit (-1..1)
    Public Margin As Double        ' correlation gap to the runner-up — a confidence proxy
    Public NotesHeard As Double    ' total weight consumed
    Public AltTonic As Integer              ' runner-up pitch class (0..11)
    Public AltIsMinor As Boolean            ' runner-up mode flag

    ''' <summary>Margin above which we trust the estimate and can auto-lock the key.</summary>
    Public Const ConfidentMargin As Double = 0.2

    Public ReadOnly Property IsConfident As Boolean
        Get
            ' Inclusive: a margin of exactly 0.2 counts as confident.
            Return Margin >= ConfidentMargin
        End Get
    End Property

    Public ReadOnly Property AltName As String
        Get
            Return $"{KeyDetector.NoteNames(AltTonic)} {If(AltIsMinor, "minor", "major")}"
        End Get
    End Property

    Public ReadOnly Property Name As String
        Get
            Return $"{KeyDetector.NoteNames(Tonic)} {If(IsMinor, "minor", "major")}"
        End Get
    End Property

    ''' <summary>The relative key (e.g. D minor ↔ F major).</summary>
    Public ReadOnly Property RelativeName As String
        Get
            If IsMinor Then
                ' Relative major lies 3 semitones up: D minor (2) gives 5 = F major.
                Return $"{KeyDetector.NoteNames((Tonic + 3) Mod 12)} major"
            Else
                ' Relative minor lies 9 semitones up: F major (5) gives 14 Mod 12 = 2 = D minor.
                Return $"{KeyDetector.NoteNames((Tonic + 9) Mod 12)} minor"
            End If
        End Get
    End Property
End Structure

''' <summary>
''' Infers the key from detected pitches by correlating the pitch-class histogram
''' against major/minor key profiles across all 12 tonics × 2 modes.
''' Feed it pitches (<see cref="AddPitch"/>) or pre-chromagrams (<see cref="AddChroma"/>);
'''   call <see cref="Estimate"/> any time. Thread-safe.
''' </summary>
Public NotInheritable Class KeyDetector
    Public Enum Source
        Melody = 0        ' Aarden-Essen — tuned for monophonic melodic content
        Polyphonic = 1    ' Krumhansl-Kessler — for the original mixed audio
    End Enum

    Public Shared ReadOnly NoteNames() As String = {"C", "C#", "D", "D#", "E", "F", "F#", "G", "G#", "A", "A#", "B"}

    ' K-K key profiles (Krumhansl & Kessler), starting on the tonic.
    Private Shared ReadOnly KkMajor() As Double = {
        6.35, 2.23, 3.48, 2.33, 4.38, 4.09, 2.52, 5.19, 2.39, 3.66, 2.29, 2.88}
    Private Shared ReadOnly KkMinor() As Double = {
        6.33, 2.68, 3.52, 5.38, 2.60, 3.53, 2.54, 4.75, 3.98, 2.69, 3.34, 3.17}

    ' Aarden-Essen profiles, trained on melodic lines; the better model for
    ' monophonic vocals/solos.
    Private Shared ReadOnly AeMajor() As Double = {
        17.7661, 0.145624, 14.9265, 0.160186, 19.8049, 11.3587, 0.291248, 22.062, 0.145624, 8.15494, 0.232998, 4.95122}
    Private Shared ReadOnly AeMinor() As Double = {
        18.2648, 0.737619, 14.0499, 16.8599, 0.702494, 14.4362, 0.702494, 18.6161, 4.56621, 1.93186, 7.37619, 1.75623}

    Private ReadOnly _source As Source
    Private ReadOnly _hist(11) As Double
    Private ReadOnly _lock As New Object()
    Private _weight As Double

    Public Sub New(Optional source As Source = Source.Melody)
        _source = source
    End Sub

    Public ReadOnly Property TotalWeight As Double
        Get
            SyncLock _lock
                Return _weight
            End SyncLock
        End Get
    End Property

    Public Sub Clear()
        SyncLock _lock
            System.Array.Clear(_hist, 0, 12)
            _weight = 0
        End SyncLock
    End Sub

    ''' <summary>Add a detected pitch with the given <paramref name="weight"/>.</summary>
    Public Sub AddPitch(f0 As Double, weight As Double)
        ' Non-positive f0 would give a NaN or infinite log, and CInt would then throw. A valid f0
        ' maps to the nearest MIDI note, e.g. 261.63 Hz to 69 + 12*log2(0.5946) = 60, so pc 0 (C).
        ' The extra +12 Mod 12 handles notes below 0, e.g. 7 Hz rounds to -3 and lands on 9.
        If f0 <= 0 OrElse weight <= 0 Then Return
        ' Fold into the 0..11 pitch class so the octave doesn't matter.
        Dim pc = (CInt(69.0 + 12.0 * Math.Log(f0 / 440.0, 2)) Mod 12 + 12) Mod 12
        SyncLock _lock
            _hist(pc) += weight
            _weight += weight
        End SyncLock
    End Sub

    ''' <summary>Add a 12-bin octave-folded chroma vector scaled by <paramref name="weight"/>.</summary>
    Public Sub AddChroma(chroma() As Double, weight As Double)
        ' Entries past index 11 are ignored.
        If chroma Is Nothing OrElse chroma.Length < 12 OrElse weight <= 0 Then Return
        SyncLock _lock
            For i = 0 To 11
                _hist(i) += chroma(i) * weight
            Next
            ' Weight grows by the frame weight, not by the chroma's sum, so NotesHeard counts
            ' weighted frames here.
            _weight += weight
        End SyncLock
    End Sub

    ''' <summary>Correlate the pitch-class histogram against profiles for every tonic/mode.</summary>
    Public Function Estimate() As KeyEstimate
        Dim h(11) As Double
        Dim total As Double
        SyncLock _lock
            ' Snapshot under the lock; the 24 correlations then run without holding it, so adders
            ' never wait on them.
            System.Array.Copy(_hist, h, 12)
            total = _weight
        End SyncLock

        ' Pick the chosen source's reference profiles.
        Dim maj() As Double = If(_source = Source.Melody, AeMajor, KkMajor)
        Dim min() As Double = If(_source = Source.Melody, AeMinor, KkMinor)
        ' 24 candidate correlations: indices 0..11 = major tonics, 12..23 = minor tonics
        Dim corrs(23) As Double
        For tonic = 0 To 11
            corrs(tonic) = Correlate(h, maj, tonic)
            corrs(12 + tonic) = Correlate(h, min, tonic)
        Next

        Dim bestIdx = 0
        For i = 1 To 23
            ' Strict > keeps the lowest index on ties, so an empty histogram (all correlations 0)
            ' reports C major with margin 0.
            If corrs(i) > corrs(bestIdx) Then bestIdx = i
        Next
        Dim best = corrs(bestIdx)
        Dim isMin = bestIdx >= 12
        Dim bestTonic = bestIdx Mod 12

        ' The RELATIVE key shares the same notes (D minor vs F major),
        '   so it always scores close to the best fit.
        Dim relativeIdx = If(isMin, (bestTonic + 3) Mod 12, 12 + (bestTonic + 9) Mod 12)

        ' Runner-up = best score excluding the main key AND its relative.
        ' This is what gives a meaningful confidence margin.
        Dim altScore = Double.MinValue
        ' relativeIdx: a minor best at tonic t excludes major t+3, a major best excludes minor
        ' index 12 + (t+9) Mod 12, e.g. C major (0) excludes 21 = A minor.
        Dim altIdx = 0
        For i = 0 To 23
            ' 22 candidates remain and correlations are finite, so altScore is always replaced by
            ' a real score.
            If i = bestIdx OrElse i = relativeIdx Then Continue For
            If corrs(i) > altScore Then
                altScore = corrs(i)
                altIdx = i
            End If
        Next

        ' Margin is never negative, since best is the maximum over all 24 candidates.
        Return New KeyEstimate With {
            .Tonic = bestTonic,
            .IsMinor = isMin,
            .Correlation = best,
            .Margin = best - altScore,
            .NotesHeard = total,
            .AltTonic = altIdx Mod 12,
            .AltIsMinor = altIdx >= 12
        }
    End Function

    ''' <summary>Pearson correlation between the pitch-class histogram rotated to
    ''' <paramref name="tonic"/> and a key profile.</summary>
    Private Shared Function Correlate(h() As Double, profile() As Double, tonic As Integer) As Double
        Dim mh As Double = 0, mp As Double = 0
        For i = 0 To 11
            mh += h(i)
            mp += profile(i)
        Next
        mh /= 12 : mp /= 12
        Dim ss As Double = 0, hh As Double = 0, pp As Double = 0
        For i = 0 To 11
            ' Profile entry i (i semitones above the tonic) is compared with bin tonic+i; for
            ' tonic 2 (D), profile(0) pairs with h(2) and profile(11) with h(1).
            Dim a = h((i + tonic) Mod 12) - mh
            Dim b = profile(i) - mp
            ss += a * b : hh += a * a : pp += b * b
        Next
        ' A flat histogram, including an empty one, has zero variance; return 0 instead of
        ' dividing by zero.
        If hh <= 0 OrElse pp <= 0 Then Return 0
        Return ss / Math.Sqrt(hh * pp)
    End Function
End Class
