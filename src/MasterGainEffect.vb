' Applies one adjustable gain, set in decibels, to a left/right buffer pair in place. The GainDb
' setter converts it to a linear factor once and raises PropertyChanged, so Process only
' multiplies. Prepare recomputes the same factor, and Bypassed skips processing entirely.
Option Strict On
Option Explicit On

Imports System.ComponentModel
Imports System.Runtime.CompilerServices

Public Class MasterGainEffect
    Implements IAudioEffect
    Implements INotifyPropertyChanged

    Private _id As Guid = Guid.NewGuid()
    Public ReadOnly Property Id As Guid Implements IAudioEffect.Id
        Get
            Return _id
        End Get
    End Property

    Public Property Name As String = "Master Input" Implements IAudioEffect.Name
    Public Property Bypassed As Boolean = False Implements IAudioEffect.Bypassed

    ' dB gain and internal linear gain
    Private _gainDb As Single = 0.0F
    Public Property GainDb As Single
        Get
            Return _gainDb
        End Get
        Set(value As Single)
            ' Assigning the same value does nothing: there is no recompute and no change
            ' notification.
            If _gainDb <> value Then
                _gainDb = value
                ' update linear immediately so processing is cheap
                _gainLin = DbToLin(_gainDb)
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(GainDb)))
            End If
        End Set
    End Property

    ''' <summary>
    ''' This is the linear factor Process multiplies by; it starts at 1 to match the 0 dB default.
    ''' </summary>
    Private _gainLin As Single = 1.0F

    Public Sub Prepare(sampleRate As Integer, blockSize As Integer, channels As Integer) Implements IAudioEffect.Prepare
        ' Compute linear gain from current dB value
        _gainLin = DbToLin(GainDb)
    End Sub

    Public Sub Process(left() As Single, right() As Single, frames As Integer) Implements IAudioEffect.Process
        If Bypassed Then Return

        ' Apply gain with boundary checks
        Dim gain = _gainLin
        For i = 0 To frames - 1
            left(i) *= gain
            ' Right is scaled only when it is present, is not the same array as left, and is long
            ' enough for this frame; when both names refer to one array, the samples are scaled
            ' once, not twice.
            If right IsNot Nothing AndAlso right IsNot left AndAlso right.Length > i Then
                right(i) *= gain
            End If
        Next
    End Sub

    Public Sub Reset() Implements IAudioEffect.Reset
        ' Nothing to reset; GainDb is kept so settings persist.
    End Sub

    ''' <summary>
    ''' Converts decibels to an amplitude ratio, 10^(dB/20): -6 dB gives about 0.501, 0 dB gives 1,
    ''' and +20 dB gives 10.
    ''' </summary>
    Private Shared Function DbToLin(db As Single) As Single
        Return CSng(Math.Pow(10.0, db / 20.0))
    End Function

    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
End Class
