' Tracks a backing song's playback for UI binding and records "takes" of the vocal sung over it.
' The properties read the current track, and a 100 ms dispatcher timer keeps re-raising their
' change notifications. StartTake checks the track's sample rate, converts the estimated device
' and effect-chain latency into frame offsets, opens three WAV recorders and hooks the engine's
' PreBuffer and PostBuffer events. Both handlers count frames from the track position of the first
' buffer, and they share the take fields and the scratch arrays. When the post-chain counter
' passes the end frame, FinishTake runs on the UI thread. It unhooks the handlers, closes the
' files and converts two of them to MP3 in the background.
Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.CompilerServices
Imports NAudio.Wave
Imports NAudio.Wave.SampleProviders
Imports NAudio.MediaFoundation
Imports Jacobi.Vst.Core
Imports NAudio.Midi
Imports Prilerio.Licensing
Imports System.Text.Json

Partial Public Class MainViewModel
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' A set PHANTOMSYREN_SETTINGS_DIR variable replaces the per-user ApplicationData folder, and
    ''' both JSON files below live in the chosen directory.
    ''' </summary>
    Private Shared ReadOnly SettingsDir As String = If(Environment.GetEnvironmentVariable("PHANTOMSYREN_SETTINGS_DIR"),
        Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Phantom Syren"))
    Private Shared ReadOnly SettingsPath As String = Path.Combine(SettingsDir, "settings.json")
    Private Shared ReadOnly ChainPath As String = Path.Combine(SettingsDir, "chain.json")

#Region "Backing tracks & takes"

    ''' <summary>
    ''' _trackBusy is True while a track is being prepared, and it blocks play, takes and the title
    ''' text; _trackKey stays Nothing until a key estimate exists.
    ''' </summary>
    Private _track As BackingTrack
    Private _trackBusy As Boolean
    Private _trackTimer As System.Windows.Threading.DispatcherTimer
    Private _trackKey As KeyEstimate?

    Public ReadOnly Property HasTrack As Boolean
        Get
            Return _track IsNot Nothing
        End Get
    End Property

    Public ReadOnly Property TrackTitle As String
        Get
            If _trackBusy Then Return "Loading track…"
            Return If(_track?.Title, "No backing track — load a song to sing over")
        End Get
    End Property

    Public ReadOnly Property TrackLengthSeconds As Double
        Get
            ' Floored at one second, so a slider bound to it never gets a zero range; with no
            ' track it is also 1.0.
            Return If(_track IsNot Nothing, Math.Max(1.0, _track.Duration.TotalSeconds), 1.0)
        End Get
    End Property

    Public Property TrackPositionSeconds As Double
        Get
            ' Position counts frames, so 88200 frames at 44100 Hz reads as 2.0 seconds.
            Return If(_track Is Nothing, 0.0, CDbl(_track.Position) / _track.SampleRate)
        End Get
        Set(value As Double)
            ' Seeks are ignored during a take, because the take handlers tie recorded frames to
            ' track frames.
            If _track IsNot Nothing AndAlso Not _takeActive Then
                _track.Position = CLng(value * _track.SampleRate)
                OnPropertyChanged(NameOf(TrackPositionSeconds))
                OnPropertyChanged(NameOf(TrackTimeText))
            End If
        End Set
    End Property

    Public ReadOnly Property TrackTimeText As String
        Get
            If _track Is Nothing Then Return ""
            Dim pos = TimeSpan.FromSeconds(TrackPositionSeconds)
            ' For example, 75 s into a 200 s track shows "1:15 / 3:20".
            Return $"{pos:m\:ss} / {_track.Duration:m\:ss}"
        End Get
    End Property

    Public ReadOnly Property IsTrackPlaying As Boolean
        Get
            Return _track IsNot Nothing AndAlso _track.IsPlaying
        End Get
    End Property

    Public Property TrackVolume As Single
        Get
            Return _trackVolume
        End Get
        Set(value As Single)
            ' Clamped to 0–1, so 1.5 stores 1.0; the value is kept even with no track loaded.
            _trackVolume = Math.Max(0.0F, Math.Min(1.0F, value))
            If _track IsNot Nothing Then _track.Volume = _trackVolume
            OnPropertyChanged(NameOf(TrackVolume))
        End Set
    End Property

    ''' <summary>
    ''' Holds no local state and reads and writes the engine's flag directly.
    ''' </summary>
    Public Property SendTrackToStream As Boolean
        Get
            Return _engine.SendTrackToMain
        End Get
        Set(value As Boolean)
            _engine.SendTrackToMain = value
            OnPropertyChanged(NameOf(SendTrackToStream))
        End Set
    End Property

    Public ReadOnly Property TrackKeyText As String
        Get
            Return If(_trackKey Is Nothing, Nothing, $"Track key: {_trackKey.Value.Name}")
        End Get
    End Property

    Public ReadOnly Property HasTrackKey As Boolean
        Get
            Return _trackKey IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' Raised on every timer tick and after track changes, so position and play state refresh
    ''' without per-sample notifications.
    ''' </summary>
    Private Sub RaiseTrackChanged()
        OnPropertyChanged(NameOf(HasTrack))
        OnPropertyChanged(NameOf(TrackTitle))
        OnPropertyChanged(NameOf(TrackLengthSeconds))
        OnPropertyChanged(NameOf(TrackPositionSeconds))
        OnPropertyChanged(NameOf(TrackTimeText))
        OnPropertyChanged(NameOf(IsTrackPlaying))
        OnPropertyChanged(NameOf(TrackKeyText))
        OnPropertyChanged(NameOf(HasTrackKey))
    End Sub

    ''' <summary>
    ''' Does nothing until a key has been estimated for the track.
    ''' </summary>
    Public Sub UseTrackKey()
        If _trackKey Is Nothing Then Exit Sub
        ApplyDetectedKey(_trackKey.Value)
        KeyDetectStatus = $"Key set from the track: {_trackKey.Value.Name}"
    End Sub

    Private Sub EnsureTrackTimer()
        ' Builds the timer only once and skips it when no WPF Application exists. The guard also
        ' keeps the TrackFinished handler from being added twice.
        If _trackTimer IsNot Nothing OrElse System.Windows.Application.Current Is Nothing Then Exit Sub
        _trackTimer = New System.Windows.Threading.DispatcherTimer With {.Interval = TimeSpan.FromMilliseconds(100)}
        AddHandler _trackTimer.Tick, Sub() RaiseTrackChanged()
        _trackTimer.Start()
        AddHandler _engine.TrackFinished, Sub() RaiseTrackChanged()
    End Sub

    Public Sub PlayPauseTrack()
        ' Works on a local copy, so a track swapped meanwhile doesn't change this call.
        Dim t = _track
        If t Is Nothing OrElse _trackBusy Then Exit Sub
        ' Only starting playback needs Pro; pausing is always allowed.
        If Not t.IsPlaying AndAlso Not RequirePro("Cover mode (backing tracks and takes)") Then Exit Sub
        If Not IsRunning Then Start()
        If t.IsPlaying Then
            t.IsPlaying = False
        Else
            ' A finished track restarts from the beginning.
            If t.AtEnd Then t.Position = 0
            t.IsPlaying = True
        End If
        OnPropertyChanged(NameOf(IsTrackPlaying))
    End Sub

    Public Sub StopTrack()
        ' During a take, Stop ends and saves the take instead of just rewinding.
        If _takeActive Then
            FinishTake()
            Exit Sub
        End If
        Dim t = _track
        If t Is Nothing Then Exit Sub
        t.IsPlaying = False
        t.Position = 0
        RaiseTrackChanged()
    End Sub

#End Region

#Region "Takes"

    Private _takeStatus As String
    Public Property TakeStatus As String
        Get
            Return _takeStatus
        End Get
        Private Set(value As String)
            _takeStatus = value
            OnPropertyChanged(NameOf(TakeStatus))
        End Set
    End Property

    Private _lastTakeFolder As String
    Public ReadOnly Property HasLastTake As Boolean
        Get
            Return _lastTakeFolder IsNot Nothing
        End Get
    End Property

    Private _takeOffsetMs As Integer
    Public Property TakeLatencyOffsetMs As Integer
        Get
            Return _takeOffsetMs
        End Get
        Set(value As Integer)
            ' Clamped to −200…300 ms, so 500 becomes 300.
            _takeOffsetMs = Math.Max(-200, Math.Min(300, value))
            OnPropertyChanged(NameOf(TakeLatencyOffsetMs))
        End Set
    End Property

    Private _takeActive As Boolean
    ''' <summary>
    ''' Wet is the stereo vocal after the chain, dry is the mono vocal before it, and mix is the wet
    ''' vocal plus the track.
    ''' </summary>
    Private _takeWet, _takeDry, _takeMix As WavTapRecorder
    Private _takeBase As String
    ''' <summary>
    ''' The offsets are how many track frames to drop before a recorder is written; _takeEndFrame is
    ''' the post-chain frame count at which the take stops.
    ''' </summary>
    Private _takeWetOffset, _takeDryOffset, _takeEndFrame As Long
    Private _takeTrack As BackingTrack

    Public ReadOnly Property IsTakeRecording As Boolean
        Get
            Return _takeActive
        End Get
    End Property

    Private Shared ReadOnly Property TakesFolder As String
        Get
            Dim dir = Environment.GetEnvironmentVariable("PHANTOMSYREN_TAKES_DIR")
            If Not String.IsNullOrEmpty(dir) Then Return dir
            Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "Phantom Syren", "Takes")
        End Get
    End Property

    ''' <summary>
    ''' Adds one output block, the input delay (one block on ASIO, otherwise the WASAPI setting) and
    ''' a processing block. For example, 256 frames at 48000 Hz is 5.33 ms a block, so WASAPI at 10
    ''' ms gives 20.67 ms.
    ''' </summary>
    Public ReadOnly Property EstimatedIoLatencyMs As Double
        Get
            ' The engine's actual figures are used when it runs, and the configured ones
            ' otherwise; Max(1) avoids dividing by zero.
            Dim sr = Math.Max(1, If(IsRunning, _engine.ActualSampleRate, SampleRate))
            Dim block = If(IsRunning, _engine.ActualBufferSize, BufferSize)
            Dim blockMs = 1000.0 * block / sr
            Dim nextInput = If(UseAsio, blockMs, CDbl(WasapiLatencyMs))
            Return blockMs + nextInput + blockMs
        End Get
    End Property

    ''' <summary>
    ''' Converts the denoiser's milliseconds into samples (10 ms at 48000 Hz is 480) and adds each
    ''' active autotune's latency. Bypassed ones and ones at zero amount add nothing, and the total
    ''' is rounded to whole samples.
    ''' </summary>
    Private Function ChainLatencySamples(sr As Integer) As Long
        Dim samples As Double = 0
        If NoiseRemovalEnabled Then samples += Denoiser.LatencyMs * sr / 1000.0
        For Each a In AutoTunes()
            If Not a.Bypassed AndAlso a.Amount > 0.0F Then samples += a.LatencySamples
        Next
        Return CLng(samples)
    End Function

    Public Function StartTake() As Boolean
        Dim t = _track
        If t Is Nothing OrElse _trackBusy OrElse _takeActive Then Return False
        If Not RequirePro("Cover mode (backing tracks and takes)") Then Return False
        If Not IsRunning Then Start()
        Dim sr = _engine.ActualSampleRate
        ' A track at another rate is resampled and the take is refused; the user retries once it
        ' matches.
        If t.SampleRate <> sr Then
            TakeStatus = "Preparing the track for this audio device… try again in a moment."
            SyncTrackRate()
            Return False
        End If
        ' For example, 20.67 ms with no user offset at 48000 Hz is 992 frames. The wet offset adds
        ' the chain latency, and both are clamped at zero because a negative user offset can push
        ' them below it.
        Dim io = CLng((EstimatedIoLatencyMs + _takeOffsetMs) * sr / 1000.0)
        Return StartTakeCore(t, sr, Math.Max(0L, io), Math.Max(0L, io + ChainLatencySamples(sr)))
    End Function

    Private Function StartTakeCore(t As BackingTrack, sr As Integer, dryOffset As Long, wetOffset As Long) As Boolean
        ' Pauses the track before setup, so playback restarts from frame 0 only after the handlers
        ' are hooked.
        t.IsPlaying = False
        Directory.CreateDirectory(TakesFolder)
        ' Every character not allowed in a file name becomes an underscore.
        Dim safe = String.Join("_", t.Title.Split(Path.GetInvalidFileNameChars()))
        _takeBase = Path.Combine(TakesFolder, $"{safe} {DateTime.Now:yyyy-MM-dd HHmmss}")
        _takeDryOffset = dryOffset
        _takeWetOffset = wetOffset
        ' Records the whole track plus the wet delay plus a 1.5 s tail, e.g. 992 + 72000 extra
        ' frames at 48000 Hz.
        _takeEndFrame = t.Frames + _takeWetOffset + CLng(1.5 * sr)
        _takeTrack = t
        ' −1 means not yet anchored; the first buffer with a known track position sets each
        ' counter.
        _takeFramePre = -1
        _takeFramePost = -1
        _takeWet = New WavTapRecorder(1024)
        _takeDry = New WavTapRecorder(1024)
        _takeMix = New WavTapRecorder(1024)
        _takeMix.Start(_takeBase & " - Mix.wav", sr, 2, True)
        _takeWet.Start(_takeBase & " - Vocal.wav", sr, 2, True)
        _takeDry.Start(_takeBase & " - Vocal (dry).wav", sr, 1, True)
        ' If any file failed to open, all three are stopped so no partial set is left recording.
        If Not _takeMix.IsRecording OrElse Not _takeWet.IsRecording OrElse Not _takeDry.IsRecording Then
            _takeMix.Stop() : _takeWet.Stop() : _takeDry.Stop()
            TakeStatus = "Couldn't create the take files in " & TakesFolder
            Return False
        End If
        ' The handlers exit until _takeActive is set, so buffers arriving in between are ignored.
        AddHandler _engine.PreBuffer, AddressOf OnTakePre
        AddHandler _engine.PostBuffer, AddressOf OnTakePost
        _takeActive = True
        TakeStatus = "● Recording take…"
        OnPropertyChanged(NameOf(IsTakeRecording))
        t.Position = 0
        t.IsPlaying = True
        OnPropertyChanged(NameOf(IsTrackPlaying))
        Return True
    End Function

    ''' <summary>
    ''' Only grows, and all four arrays keep one length; both handlers reuse them.
    ''' </summary>
    Private Sub EnsureScratch(frames As Integer)
        If _scratchL.Length < frames Then
            ReDim _scratchL(frames - 1)
            ReDim _scratchR(frames - 1)
            ReDim _scratchML(frames - 1)
            ReDim _scratchMR(frames - 1)
        End If
    End Sub

    Private Sub OnTakePre(sender As Object, e As AudioBufferEventArgs)
        Dim dry = _takeDry
        If Not _takeActive OrElse dry Is Nothing Then Exit Sub
        If _takeFramePre < 0 Then
            If e.TrackPosition < 0 Then Exit Sub
            _takeFramePre = e.TrackPosition
        End If
        EnsureScratch(e.Frames)
        ' Drops the frames still inside the dry offset, clamped to the buffer. With offset 992 and
        ' 256-frame buffers, the buffer at frame 768 skips 224 and keeps 32, so the file starts at
        ' the sound sung over track frame 0.
        Dim skip As Integer = CInt(Math.Max(0L, Math.Min(CLng(e.Frames), _takeDryOffset - _takeFramePre)))
        Dim keep = e.Frames - skip
        If keep > 0 Then
            For i = 0 To keep - 1
                Dim l As Single = e.Left(skip + i)
                ' Stereo input is averaged to mono, matching the dry file's single channel.
                If e.Right IsNot Nothing Then l = 0.5F * (l + e.Right(skip + i))
                _scratchL(i) = l
            Next
            dry.Write(_scratchL, _scratchL, keep)
        End If
        ' The counter advances by the whole buffer, skipped frames included, so it keeps tracking
        ' the track position.
        _takeFramePre += e.Frames
    End Sub

    Private Sub OnTakePost(sender As Object, e As AudioBufferEventArgs)
        Dim wet = _takeWet
        Dim mix = _takeMix
        Dim t = _takeTrack
        If Not _takeActive OrElse wet Is Nothing OrElse mix Is Nothing OrElse t Is Nothing Then Exit Sub
        If _takeFramePost < 0 Then
            If e.TrackPosition < 0 Then Exit Sub
            _takeFramePost = e.TrackPosition
        End If
        EnsureScratch(e.Frames)
        ' Same alignment as the dry path, but using the larger wet offset that includes the chain
        ' latency.
        Dim skip As Integer = CInt(Math.Max(0L, Math.Min(CLng(e.Frames), _takeWetOffset - _takeFramePost)))
        Dim keep = e.Frames - skip
        If keep > 0 Then
            Dim vol = t.Volume
            For i = 0 To keep - 1
                Dim l As Single = e.Left(skip + i)
                ' Mono input is copied to both channels.
                Dim r As Single = If(e.Right IsNot Nothing, e.Right(skip + i), l)
                _scratchL(i) = l
                _scratchR(i) = r
                Dim tl, tr As Single
                ' Pairs each vocal frame with the track frame it was sung over: counter 1024 minus
                ' offset 992 reads track frame 32. Volume is read once per buffer.
                t.SampleAt(_takeFramePost + skip + i - _takeWetOffset, tl, tr)
                _scratchML(i) = l + tl * vol
                _scratchMR(i) = r + tr * vol
            Next
            wet.Write(_scratchL, _scratchR, keep)
            mix.Write(_scratchML, _scratchMR, keep)
        End If
        _takeFramePost += e.Frames
        ' The flag is cleared here so later buffers are ignored, and finishing is posted because
        ' it raises UI notifications.
        If _takeFramePost >= _takeEndFrame Then
            _takeActive = False
            PostToUi(Sub() FinishTake())
        End If
    End Sub

    Public Sub FinishTake()
        ' Later calls return at once, since the recorders are cleared below; a StopTrack racing
        ' the posted finish only saves once.
        If _takeWet Is Nothing Then Exit Sub
        _takeActive = False
        RemoveHandler _engine.PreBuffer, AddressOf OnTakePre
        RemoveHandler _engine.PostBuffer, AddressOf OnTakePost
        If _takeTrack IsNot Nothing Then _takeTrack.IsPlaying = False
        ' Read before Stop, while the recorders still hold their counters.
        Dim lost = _takeMix.DroppedBlocks + _takeWet.DroppedBlocks + _takeDry.DroppedBlocks
        _takeMix.Stop() : _takeWet.Stop() : _takeDry.Stop()
        _takeMix = Nothing : _takeWet = Nothing : _takeDry = Nothing
        Dim base = _takeBase
        ' Remembered so OpenTakesFolder opens where this take went.
        _lastTakeFolder = Path.GetDirectoryName(base)
        OnPropertyChanged(NameOf(IsTakeRecording))
        OnPropertyChanged(NameOf(IsTrackPlaying))
        OnPropertyChanged(NameOf(HasLastTake))
        Dim warn = If(lost > 0, " — warning: some audio was dropped (disk too slow); try saving to a faster drive", "")
        TakeStatus = $"Saved take: {Path.GetFileName(base)} (making MP3…){warn}"
        ' Each WAV is deleted only when its MP3 succeeded; the dry vocal always stays WAV.
        Task.Run(Sub()
                     If TryMakeMp3(base & " - Vocal.wav", base & " - Vocal.mp3") Then File.Delete(base & " - Vocal.wav")
                     If TryMakeMp3(base & " - Mix.wav", base & " - Mix.mp3") Then File.Delete(base & " - Mix.wav")
                     PostToUi(Sub() TakeStatus = $"Saved take: {Path.GetFileName(base)}{warn}")
                 End Sub)
    End Sub

    ''' <summary>
    ''' Converts float samples to 16-bit PCM and encodes at 256 kbps. Any exception returns False,
    ''' so the caller keeps the WAV.
    ''' </summary>
    Private Shared Function TryMakeMp3(wavPath As String, mp3Path As String) As Boolean
        Try
            MediaFoundationApi.Startup()
            Using r As New WaveFileReader(wavPath)
                MediaFoundationEncoder.EncodeToMp3(New SampleToWaveProvider16(r.ToSampleProvider()), mp3Path, 256000)
            End Using
            Return True
        Catch
            Return False
        End Try
    End Function

    Public Sub OpenTakesFolder()
        ' Falls back to the default takes folder before any take, creating it so the shell has
        ' something to open; errors are swallowed.
        Dim dir = If(_lastTakeFolder, TakesFolder)
        Try
            Directory.CreateDirectory(dir)
            Process.Start(New ProcessStartInfo(dir) With {.UseShellExecute = True})
        Catch
        End Try
    End Sub

#End Region

End Class
