Imports System.Threading
Imports NAudio.Wave

''' <summary>
''' Backing track of cover mode: the whole file decoded to stereo float at the
''' engine's rate. The audio thread reads it block by block (ReadBlock), the UI
''' thread seeks, plays/pauses and sets the volume at the same time.
''' </summary>
Public NotInheritable Class BackingTrack
    Private ReadOnly _l() As Single
    Private ReadOnly _r() As Single
    Private ReadOnly _sampleRate As Integer
    Private ReadOnly _title As String

    ' Position, IsPlaying and Volume cross threads; the sample data never changes.
    Private _position As Long
    Private _isPlaying As Boolean
    Private _volume As Single = 1.0F

    Private Sub New(left() As Single, right() As Single, sampleRate As Integer, title As String)
        _l = left
        _r = right
        _sampleRate = sampleRate
        _title = title
    End Sub

    Public ReadOnly Property Title As String
        Get
            Return _title
        End Get
    End Property

    Public ReadOnly Property SampleRate As Integer
        Get
            Return _sampleRate
        End Get
    End Property

    Public ReadOnly Property Frames As Long
        Get
            Return _l.Length
        End Get
    End Property

    Public ReadOnly Property Duration As TimeSpan
        Get
            Return TimeSpan.FromSeconds(_l.Length / CDbl(Math.Max(1, _sampleRate)))
        End Get
    End Property

    ''' <summary>Play position in frames; the UI seeks, the audio thread advances it.</summary>
    Public Property Position As Long
        Get
            Return Interlocked.Read(_position)
        End Get
        Set(value As Long)
            Interlocked.Exchange(_position, Math.Max(0L, Math.Min(Frames, value)))
        End Set
    End Property

    Public Property IsPlaying As Boolean
        Get
            Return Volatile.Read(_isPlaying)
        End Get
        Set(value As Boolean)
            Volatile.Write(_isPlaying, value)
        End Set
    End Property

    Public ReadOnly Property AtEnd As Boolean
        Get
            Return Position >= Frames
        End Get
    End Property

    Public Property Volume As Single
        Get
            Return Volatile.Read(_volume)
        End Get
        Set(value As Single)
            Volatile.Write(_volume, value)
        End Set
    End Property

    ''' <summary>Decodes <paramref name="path"/> to stereo float at <paramref name="sampleRate"/>.</summary>
    Public Shared Function Load(path As String, sampleRate As Integer) As BackingTrack
        Dim l As New List(Of Single)()
        Dim r As New List(Of Single)()
        Dim fileRate As Integer
        Using reader As New AudioFileReader(path)
            fileRate = reader.WaveFormat.SampleRate
            Dim ch = reader.WaveFormat.Channels
            Dim buf(fileRate * ch - 1) As Single
            Do
                Dim n = reader.Read(buf, 0, buf.Length)
                If n <= 0 Then Exit Do
                ' A mono file plays on both sides; channels beyond the second are dropped.
                For i = 0 To n - ch Step ch
                    l.Add(buf(i))
                    r.Add(If(ch > 1, buf(i + 1), buf(i)))
                Next
            Loop
        End Using
        Dim track As New BackingTrack(l.ToArray(), r.ToArray(), fileRate, IO.Path.GetFileNameWithoutExtension(path))
        Return If(fileRate = sampleRate, track, track.Resample(sampleRate))
    End Function

    ''' <summary>The same track at another rate; title, volume and position carry over.</summary>
    Public Function Resample(sampleRate As Integer) As BackingTrack
        Dim n = CLng(Math.Round(_l.Length * CDbl(sampleRate) / _sampleRate))
        Dim t As New BackingTrack(ResampleChannel(_l, sampleRate, n), ResampleChannel(_r, sampleRate, n), sampleRate, _title)
        t.Volume = Volume
        t.Position = CLng(Position * CDbl(sampleRate) / _sampleRate)
        Return t
    End Function

    Private Function ResampleChannel(src() As Single, sampleRate As Integer, n As Long) As Single()
        Dim rs As New SincResampler(_sampleRate, sampleRate)
        Dim dst(CInt(n) - 1) As Single
        Dim count = 0
        Dim y As Single
        ' The first output is centred on input HalfTaps - 1, so as many zeros go in first to
        ' line it up with frame 0; trailing zeros flush the last taps.
        For i = 0 To src.Length + 2 * SincResampler.HalfTaps - 2
            Dim k = i - (SincResampler.HalfTaps - 1)
            rs.Push(If(k >= 0 AndAlso k < src.Length, src(k), 0F))
            While count < n AndAlso rs.TryPull(y)
                dst(count) = y
                count += 1
            End While
        Next
        Return dst
    End Function

    ''' <summary>Fills <paramref name="left"/>/<paramref name="right"/> from Position, scaled by
    ''' Volume, silence past the end. Returns the frame the block started at.</summary>
    Public Function ReadBlock(left() As Single, right() As Single, frames As Integer) As Long
        Dim start = Position
        Dim vol = Volume
        For i = 0 To frames - 1
            Dim f = start + i
            If f < _l.Length Then
                left(i) = _l(CInt(f)) * vol
                right(i) = _r(CInt(f)) * vol
            Else
                left(i) = 0F
                right(i) = 0F
            End If
        Next
        ' A seek from the UI during the block wins over the advance.
        Interlocked.CompareExchange(_position, Math.Min(CLng(_l.Length), start + frames), start)
        Return start
    End Function

    ''' <summary>One frame, unscaled; silence outside the track.</summary>
    Public Sub SampleAt(frame As Long, ByRef l As Single, ByRef r As Single)
        If frame < 0 OrElse frame >= _l.Length Then
            l = 0F
            r = 0F
        Else
            l = _l(CInt(frame))
            r = _r(CInt(frame))
        End If
    End Sub

    ''' <summary>Key of the whole track from its chroma (octave-folded semitone energies).</summary>
    Public Function EstimateKey() As KeyEstimate
        Dim det As New KeyDetector(KeyDetector.Source.Polyphonic)
        ' 0.2 s frames resolve about 5 Hz, enough to part the semitones from C3 (130.8 Hz) up.
        Dim size = Math.Max(256, _sampleRate \ 5)
        Dim win(size - 1) As Double
        For i = 0 To size - 1
            win(i) = 0.5 - 0.5 * Math.Cos(2.0 * Math.PI * i / (size - 1))
        Next
        Dim x(size - 1) As Double
        Dim chroma(11) As Double
        For start = 0 To _l.Length - size Step size
            For i = 0 To size - 1
                x(i) = 0.5 * (_l(start + i) + _r(start + i)) * win(i)
            Next
            Array.Clear(chroma, 0, 12)
            Dim sum As Double = 0
            ' MIDI 48..83 (C3..B5), three octaves folded onto 12 pitch classes.
            For note = 48 To 83
                Dim w = 2.0 * Math.PI * 440.0 * Math.Pow(2.0, (note - 69) / 12.0) / _sampleRate
                Dim c = 2.0 * Math.Cos(w)
                Dim s1 As Double = 0, s2 As Double = 0
                For i = 0 To size - 1
                    Dim s0 = x(i) + c * s1 - s2
                    s2 = s1
                    s1 = s0
                Next
                Dim p = s1 * s1 + s2 * s2 - c * s1 * s2
                chroma(note Mod 12) += p
                sum += p
            Next
            ' Silent frames add nothing; the others count one frame each.
            If sum <= 1.0E-06 Then Continue For
            For i = 0 To 11
                chroma(i) /= sum
            Next
            det.AddChroma(chroma, 1.0)
        Next
        Return det.Estimate()
    End Function
End Class
