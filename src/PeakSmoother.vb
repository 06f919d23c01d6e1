' Follows a level with instant attack and exponential release; Update is fed a peak and the
' seconds elapsed since the previous call.
Imports System.Runtime.CompilerServices

Public Class PeakSmoother
    Private _value As Single = 0F
    Private _releaseTau As Single = 0.3F

    Public Sub New(Optional ByVal releaseTauSeconds As Single = 0.3F)
        _releaseTau = Math.Max(0.01F, releaseTauSeconds)
    End Sub

    Public Property ReleaseTauSeconds As Single
        Get
            Return _releaseTau
        End Get
        Set(ByVal value As Single)
            _releaseTau = Math.Max(0.01F, value)
        End Set
    End Property

    Public ReadOnly Property Value As Single
        Get
            Return _value
        End Get
    End Property

    Public Sub Reset()
        _value = 0F
    End Sub

    ''' <summary>
    ''' Update with a new non-negative sample/peak. Returns the current smoothed value.
    ''' </summary>
    Public Function Update(ByVal inputPeak As Single, ByVal dtSeconds As Single) As Single
        If inputPeak > _value Then
            _value = inputPeak
        Else
            ' Multiplies by exp(-dt/tau): with tau 0.3 s and dt 0.3 s the value falls to about
            ' 37%, and a negative dt is treated as zero, giving no decay.
            Dim decay As Single = CSng(Math.Exp(-Math.Max(0.0, dtSeconds) / _releaseTau))
            _value *= decay
            ' Flushes values below 1e-9 to zero so the tail ends at exactly zero.
            If _value < 1.0E-09F Then _value = 0F
        End If
        Return _value
    End Function
End Class
