' Plays one audio file through NAudio. Load opens the file with an AudioFileReader and binds it to
' a WaveOutEvent output, Play and StopPlayback drive that output, and Dispose releases both. The
' output is created once and reused across loads, while each load replaces and disposes the
' previous reader.
Imports System.IO
Imports NAudio.Wave

Public Class WavPlayer
    Implements IDisposable

    Private _output As IWavePlayer
    Private _reader As AudioFileReader
    Private _path As String
    Public ReadOnly Property IsPlaying As Boolean
        Get
            Return _output IsNot Nothing AndAlso _reader IsNot Nothing AndAlso
                   _output.PlaybackState = PlaybackState.Playing
        End Get
    End Property

    Public Property Volume As Single
        Get
            ' Reports 1 with no file loaded; setting before Load is ignored, and values are
            ' clamped to 0..1.
            Return If(_reader Is Nothing, 1.0F, _reader.Volume)
        End Get
        Set(value As Single)
            If _reader IsNot Nothing Then _reader.Volume = Math.Max(0F, Math.Min(1F, value))
        End Set
    End Property

    Public Sub Load(path As String)
        StopPlayback()
        DisposeReader()
        _path = path
        _reader = New AudioFileReader(_path)
        If _output Is Nothing Then _output = New WaveOutEvent() With {.DesiredLatency = 100}
        _output.Init(_reader)
    End Sub

    Public Sub Play()
        If _reader Is Nothing OrElse _output Is Nothing Then Return
        ' Rewinding first makes Play always restart from the beginning instead of resuming.
        _reader.Position = 0
        _output.Play()
    End Sub

    Public Sub StopPlayback()
        If _output IsNot Nothing Then
            Try : _output.Stop() : Catch : End Try
        End If
        If _reader Is Nothing Then Return
        Try : _reader.Position = 0 : Catch : End Try
    End Sub

    Private Sub DisposeReader()
        If _reader Is Nothing Then Return
        Try : _reader.Dispose() : Catch : End Try
        _reader = Nothing
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        StopPlayback()
        DisposeReader()
        If _output IsNot Nothing Then
            Try : _output.Dispose() : Catch : End Try
            _output = Nothing
        End If
    End Sub
End Class
