' Applies a one-pole high-pass filter to stereo float buffers, with a cutoff that glides to new
' values. Setting CutoffHz hands the new value to a ParamSmoother created in Prepare. Process
' pulls one smoothed value per frame and rebuilds the coefficient from it. Both channels share
' that coefficient but keep separate previous input and output values. Prepare must run before
' Process, because Process calls the smoother without a Nothing check.
Imports System

Public Class HighPassEffect
    Implements IAudioEffect

    ' Identity
    Private _id As Guid = Guid.NewGuid()
    Public ReadOnly Property Id As Guid Implements IAudioEffect.Id
        Get
            Return _id
        End Get
    End Property

    Private _Name As String
    Public Property Name As String Implements IAudioEffect.Name
        Get
            Return _Name
        End Get
        Set(value As String)
            _Name = value
        End Set
    End Property

    Private _Bypassed As Boolean
    Public Property Bypassed As Boolean Implements IAudioEffect.Bypassed
        Get
            Return _Bypassed
        End Get
        Set(value As Boolean)
            _Bypassed = value
        End Set
    End Property

    ' Param
    Private _cutoffHz As Single = 80.0F
    Public Property CutoffHz As Single
        Get
            Return _cutoffHz
        End Get
        Set(value As Single)
            ' Before Prepare the smoother is Nothing and the rate is zero, so the value is only
            ' stored. Prepare then seeds the smoother with it.
            If _cutoffHz <> value Then
                _cutoffHz = value
                _cutSmoother?.SetTarget(_cutoffHz)
                If _sampleRate > 0 AndAlso _cutSmoother Is Nothing Then
                    Recompute() 'compute directly if no ramp yet
                End If
            End If
        End Set
    End Property

    ' Internal
    Private _alpha As Single
    Private _yPrevL As Single, _yPrevR As Single
    Private _xPrevL As Single, _xPrevR As Single
    Private _sampleRate As Integer
    Private _cutSmoother As ParamSmoother

    Public Sub New()
        Name = "High-Pass"
    End Sub

    Public Sub Prepare(sampleRate As Integer, blockSize As Integer, channels As Integer) Implements IAudioEffect.Prepare
        _sampleRate = sampleRate
        _cutSmoother = New ParamSmoother(sampleRate, 30.0F, _cutoffHz)
        RecomputeFrom(_cutoffHz)
        _yPrevL = 0.0F : _yPrevR = 0.0F
        _xPrevL = 0.0F : _xPrevR = 0.0F
    End Sub

    ' Call when cutoff or sample rate changes
    Private Sub Recompute()
        RecomputeFrom(_cutoffHz)
    End Sub

    Private Sub RecomputeFrom(cutHz As Single)
        ' RC = 1/(2π·fc), with fc floored at 10 Hz, and alpha = RC/(RC+dt). At 80 Hz and 48000 Hz,
        ' RC ≈ 0.001989 and dt ≈ 0.0000208, giving alpha ≈ 0.9896.
        Dim RC As Single = CSng(1.0R / (2.0R * Math.PI * Math.Max(10.0F, cutHz)))
        Dim dt As Single = 1.0F / _sampleRate
        _alpha = RC / (RC + dt)
    End Sub

    Public Sub Process(left As Single(), right As Single(), frames As Integer) Implements IAudioEffect.Process
        If Bypassed Then Exit Sub

        For i As Integer = 0 To frames - 1
            ' The coefficient is rebuilt on every frame from the smoothed cutoff, so a cutoff
            ' change ramps in rather than stepping.
            Dim target As Single = _cutSmoother.NextValue()

            RecomputeFrom(target)

            ' Left
            Dim xl = left(i)
            ' y[n] = α·(y[n−1] + x[n] − x[n−1]). A constant input makes the difference term zero,
            ' so the output decays toward zero by a factor of alpha each frame.
            Dim yl = _alpha * (_yPrevL + xl - _xPrevL)
            _yPrevL = yl : _xPrevL = xl
            left(i) = yl

            ' Right
            If right IsNot Nothing AndAlso right IsNot left AndAlso right.Length > i Then
                Dim xr = right(i)
                Dim yr = _alpha * (_yPrevR + xr - _xPrevR)
                _yPrevR = yr : _xPrevR = xr
                right(i) = yr
            End If
        Next
    End Sub

    ''' <summary>
    ''' Zeroes both channels' histories and passes the current cutoff to the smoother's Reset. The
    ''' ?. means no smoother call is made before Prepare.
    ''' </summary>
    Public Sub Reset() Implements IAudioEffect.Reset
        _yPrevL = 0.0F : _yPrevR = 0.0F
        _xPrevL = 0.0F : _xPrevR = 0.0F
        _cutSmoother?.Reset(_cutoffHz)
    End Sub

End Class
