' Records audio to a WAV file while keeping disk writes off the calling thread. Start opens a
' WaveFileWriter, a bounded queue and a background worker. Write interleaves the left and right
' buffers into a fresh block and enqueues it, counting a drop instead of waiting when the queue is
' full. The worker converts each block to bytes and writes it. Stop closes the queue so the worker
' drains what is left.
Imports System.Collections.Concurrent
Imports System.IO
Imports System.Threading
Imports NAudio.Wave

Public Class WavTapRecorder
    Implements IAudioTapRecorder

    Private _path As String
    Private _sr, _channels As Integer
    Private _float As Boolean
    Private _writer As WaveFileWriter
    Private _queue As BlockingCollection(Of Single())
    Private _worker As Thread
    Private _running As Boolean
    Private _drops As Integer
    Private ReadOnly _capacity As Integer

    Public Event RecordingError As IAudioTapRecorder.RecordingErrorEventHandler _
        Implements IAudioTapRecorder.RecordingError

    Public Sub New(Optional queueBlocks As Integer = 64)
        _capacity = Math.Max(8, queueBlocks)
    End Sub

    Public ReadOnly Property DroppedBlocks As Integer Implements IAudioTapRecorder.DroppedBlocks
        Get
            Return _drops
        End Get
    End Property

    Public ReadOnly Property IsRecording As Boolean Implements IAudioTapRecorder.IsRecording
        Get
            Return _running AndAlso _writer IsNot Nothing
        End Get
    End Property

    Public Sub Start(path As String, sampleRate As Integer, channels As Integer,
                     Optional float32 As Boolean = True) Implements IAudioTapRecorder.Start
        [Stop]()
        _drops = 0
        _path = path
        _sr = sampleRate
        _channels = channels
        _float = float32
        Try
            Dim fmt As WaveFormat =
                If(float32,
                   WaveFormat.CreateIeeeFloatWaveFormat(sampleRate, channels),
                   New WaveFormat(sampleRate, 16, channels))
            _writer = New WaveFileWriter(path, fmt)
        Catch ex As Exception
            _writer = Nothing
            _running = False
            RaiseEvent RecordingError($"Failed to start recording: {ex.Message}")
            Return
        End Try
        _queue = New BlockingCollection(Of Single())(_capacity)
        _running = True
        ' The worker gets its own references, so a later Stop or Start that replaces the fields
        ' does not change what it drains or disposes.
        Dim q = _queue, w = _writer, f = float32
        _worker = New Thread(Sub() Worker(q, w, f)) With {
            .IsBackground = True, .Priority = ThreadPriority.BelowNormal
        }
        _worker.Start()
    End Sub

    Public Sub [Stop]() Implements IAudioTapRecorder.[Stop]
        _running = False
        Dim q = _queue, t = _worker, w = _writer
        _queue = Nothing
        _worker = Nothing
        _writer = Nothing
        ' Completing the queue lets the worker's loop end after the blocks already queued; the
        ' worker then disposes the writer itself.
        Try : q?.CompleteAdding() : Catch : End Try
        Dim joined = True
        Try
            If t IsNot Nothing AndAlso Not (t Is Thread.CurrentThread) Then joined = t.Join(2000)
        Catch
        End Try
        ' Disposes here only if no worker ran, the two-second join timed out, or Stop is running
        ' on the worker thread.
        If w IsNot Nothing AndAlso (t Is Nothing OrElse Not joined OrElse t Is Thread.CurrentThread) Then
            Try : w.Dispose() : Catch : End Try
        End If
    End Sub

    Public Sub Write(left() As Single, right() As Single, frames As Integer) Implements IAudioTapRecorder.Write
        Dim q = _queue
        If Not _running OrElse q Is Nothing Then Return
        Dim ch As Integer = Math.Max(1, _channels)
        If right Is Nothing Then right = left
        ' Three stereo frames fill six slots as L0 R0 L1 R1 L2 R2; with one channel only the left
        ' samples are used.
        Dim interleaved(frames * ch - 1) As Single
        Dim idx As Integer = 0
        For i = 0 To frames - 1
            interleaved(idx) = left(i) : idx += 1
            If ch > 1 Then interleaved(idx) = right(i) : idx += 1
            ' Channels past the second stay silent, so each frame keeps its own slots.
            idx = (i + 1) * ch
        Next
        Try
            ' A full queue fails TryAdd at once. InvalidOperationException comes when Stop
            ' completed the queue after the snapshot above, and the block is then discarded.
            If Not q.TryAdd(interleaved) Then Interlocked.Increment(_drops)
        Catch ex As InvalidOperationException
        End Try
    End Sub

    Private Sub Worker(queue As BlockingCollection(Of Single()), writer As WaveFileWriter, isFloat As Boolean)
        Dim err As String = Nothing
        Try
            For Each interleaved In queue.GetConsumingEnumerable()
                If interleaved Is Nothing Then Continue For
                If isFloat Then
                    Dim b(interleaved.Length * 4 - 1) As Byte
                    Buffer.BlockCopy(interleaved, 0, b, 0, b.Length)
                    writer.Write(b, 0, b.Length)
                Else
                    Dim b(interleaved.Length * 2 - 1) As Byte
                    Dim bi As Integer = 0
                    For i = 0 To interleaved.Length - 1
                        Dim s As Short =
                            CShort(Math.Max(-32768, Math.Min(32767, CInt(interleaved(i) * 32767.0F))))
                        b(bi) = CByte(s And &HFF)
                        b(bi + 1) = CByte((s >> 8) And &HFF)
                        bi += 2
                    Next
                    writer.Write(b, 0, b.Length)
                End If
            Next
        Catch ex As Exception
            err = ex.Message
        Finally
            Try : writer.Dispose() : Catch : End Try
        End Try
        If err IsNot Nothing Then
            ' Clearing _running stops further enqueuing; the event is raised on the worker thread.
            _running = False
            RaiseEvent RecordingError($"Recording error: {err}")
        End If
    End Sub
End Class
