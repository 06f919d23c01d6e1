''' <summary>
''' Moves a value toward a target with a one-pole exponential filter, taking one step per NextValue
''' call. SetTarget changes only the goal, while Reset jumps both value and target. Alpha is 1 -
''' exp(-1 / (sampleRate * seconds)) and is recomputed whenever the rate or the time changes. At
''' 48000 Hz and 20 ms, alpha is about 0.00104, so 960 steps cover about 63% of a jump.
''' </summary>
Public Class ParamSmoother
    Private _sampleRate As Integer
    Private _timeMs As Single   ' smoothing time in ms
    Private _alpha As Single
    Private _value As Single
    Private _target As Single

    Public Sub New(ByVal sampleRate As Integer, Optional ByVal timeMs As Single = 20.0F, Optional ByVal initial As Single = 0.0F)
        _sampleRate = Math.Max(1, sampleRate)
        _timeMs = Math.Max(0.1F, timeMs)
        RecomputeAlpha()
        _value = initial
        _target = initial
    End Sub

    Public Sub Reset(ByVal newValue As Single)
        _value = newValue
        _target = newValue
    End Sub

    Public Property TimeMs As Single
        Get
            Return _timeMs
        End Get
        Set(ByVal value As Single)
            _timeMs = Math.Max(0.1F, value)
            RecomputeAlpha()
        End Set
    End Property

    Public Sub UpdateSampleRate(ByVal sampleRate As Integer)
        _sampleRate = Math.Max(1, sampleRate)
        RecomputeAlpha()
    End Sub

    Private Sub RecomputeAlpha()
        Dim tSec As Double = Math.Max(0.000001, _timeMs / 1000.0)
        _alpha = CSng(1.0 - Math.Exp(-1.0 / (_sampleRate * tSec)))
    End Sub

    Public Sub SetTarget(ByVal target As Single)
        _target = target
    End Sub

    Public Function NextValue() As Single
        _value += _alpha * (_target - _value)
        Return _value
    End Function

    Public ReadOnly Property Value As Single
        Get
            Return _value
        End Get
    End Property
End Class
