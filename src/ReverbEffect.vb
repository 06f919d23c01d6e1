''' <summary>
''' A stereo reverb: each channel passes through a pre-delay, then a bank of eight parallel damped
''' feedback combs whose outputs are summed, then four allpasses in series. The wet result is mixed
''' with the dry input, and the two channels are cross-fed according to Width. Prepare stores the
''' sample rate and builds the filters; if they are missing when Process runs, Process builds them
''' itself, assuming 48000 Hz when no rate was given. Parameter setters clamp their values and push
''' them into the filters. Reset clears the buffers without reallocating them.
''' </summary>
Public Class ReverbEffect
    Implements IAudioEffect

    Private _id As Guid = Guid.NewGuid()

    Public ReadOnly Property Id As Guid Implements IAudioEffect.Id
        Get
            Return _id
        End Get
    End Property
    Public Property Name As String Implements IAudioEffect.Name
    Public Property Bypassed As Boolean Implements IAudioEffect.Bypassed

    Private _roomSize As Single = 0.35F
    Public Property RoomSize As Single
        Get
            Return _roomSize
        End Get
        Set(value As Single)
            ' Before the network exists, UpdateFeedback only refreshes the wet gain; InitNetwork
            ' applies the stored room size to the combs later.
            _roomSize = Math.Max(0.0F, Math.Min(1.0F, value))
            UpdateFeedback()
        End Set
    End Property

    Private _damping As Single = 0.3F
    Public Property Damping As Single
        Get
            Return _damping
        End Get
        Set(value As Single)
            _damping = Math.Max(0.0F, Math.Min(1.0F, value))
            UpdateDamp()
        End Set
    End Property

    Private _wet As Single = 0.12F
    Public Property Wet As Single
        Get
            Return _wet
        End Get
        Set(value As Single)
            _wet = Math.Max(0.0F, Math.Min(1.0F, value))
        End Set
    End Property

    Private _dry As Single = 1.0F
    Public Property Dry As Single
        Get
            Return _dry
        End Get
        Set(value As Single)
            _dry = Math.Max(0.0F, Math.Min(1.0F, value))
        End Set
    End Property

    Private _width As Single = 0.7F
    Public Property Width As Single
        Get
            Return _width
        End Get
        Set(value As Single)
            _width = Math.Max(0.0F, Math.Min(1.0F, value))
        End Set
    End Property

    Private _preDelayMs As Single = 15.0F
    Public Property PreDelayMs As Single
        Get
            Return _preDelayMs
        End Get
        Set(value As Single)
            ' UpdatePreDelay allocates new, empty delay lines, so changing this setting drops any
            ' audio still held in the pre-delay.
            _preDelayMs = Math.Max(0.0F, Math.Min(100.0F, value))
            UpdatePreDelay()
        End Set
    End Property

    Private _sampleRate As Integer

    Private _combsL As List(Of Comb)
    Private _combsR As List(Of Comb)
    Private _allpassL As List(Of Allpass)
    Private _allpassR As List(Of Allpass)
    Private _preDelayL As DelayLine
    Private _preDelayR As DelayLine

    Private Const NetworkGainAtDefaults As Double = 16.0
    ''' <summary>
    ''' This scales the wet gain to exactly 1/16 at the default room size and damping. At those
    ''' defaults f = 0.525 * 0.85 = 0.44625 and LoopCompensation ≈ 0.895, so this factor ≈ 1/(0.895
    ''' * 16) ≈ 0.0698.
    ''' </summary>
    Private Shared ReadOnly _wetCalibration As Double = 1.0 / (LoopCompensation(0.35F, 0.3F) * NetworkGainAtDefaults)
    Private _wetGain As Single = 1.0F

    Private Class Comb
        Public buf() As Single
        Public idx As Integer
        Public filterStore As Single
        Public feedback As Single
        Public damp1 As Single
        Public damp2 As Single

        Public Sub New(length As Integer)
            ReDim buf(length - 1)
            idx = 0
            filterStore = 0
            feedback = 0
            damp1 = 0
            damp2 = 0
        End Sub

        ''' <summary>
        ''' The comb's delay equals the buffer length. The oldest sample passes through a one-pole
        ''' lowpass, where damp1 weights the previous filter state and damp2 weights the new sample.
        ''' The filtered value, scaled by feedback, is added to the input and written back into the
        ''' slot just read.
        ''' </summary>
        Public Function Process(input As Single) As Single
            Dim output As Single = buf(idx)

            filterStore = (output * damp2) + (filterStore * damp1)

            buf(idx) = input + (filterStore * feedback)

            idx += 1
            If idx >= buf.Length Then idx = 0

            Return output
        End Function

        Public Sub Mute()
            Array.Clear(buf, 0, buf.Length)
            filterStore = 0
            idx = 0
        End Sub
    End Class

    Private Class Allpass
        Public buf() As Single
        Public idx As Integer
        Public feedback As Single = 0.5F

        Public Sub New(length As Integer)
            ReDim buf(length - 1)
            idx = 0
        End Sub

        Public Function Process(input As Single) As Single
            Dim bufOut As Single = buf(idx)
            ' This is a Schroeder allpass: the output is the delayed value minus the input, and
            ' the input plus half the delayed value is stored back.
            Dim output As Single = -input + bufOut

            buf(idx) = input + (bufOut * feedback)

            idx += 1
            If idx >= buf.Length Then idx = 0

            Return output
        End Function

        Public Sub Mute()
            Array.Clear(buf, 0, buf.Length)
            idx = 0
        End Sub
    End Class

    Private Class DelayLine
        Public buf() As Single
        Public idx As Integer

        Public Sub New(length As Integer)
            ' The length is raised to at least 1, so the smallest line still delays its input by
            ' one sample.
            ReDim buf(Math.Max(1, length) - 1)
        End Sub

        Public Function Process(input As Single) As Single
            Dim output As Single = buf(idx)
            buf(idx) = input
            idx += 1
            If idx >= buf.Length Then idx = 0
            Return output
        End Function

        Public Sub Mute()
            Array.Clear(buf, 0, buf.Length)
            idx = 0
        End Sub
    End Class

    Public Sub New()
        Name = "Reverb"
    End Sub

    Public Sub Prepare(sampleRate As Integer, blockSize As Integer, channels As Integer) Implements IAudioEffect.Prepare
        _sampleRate = sampleRate
        InitNetwork()
    End Sub

    Private Sub InitNetwork()
        Dim combLengths() As Integer = {1116, 1188, 1277, 1356, 1422, 1491, 1557, 1617}
        Dim allpassLengths() As Integer = {556, 441, 341, 225}
        Dim stereoSpread As Integer = 23

        ' The scale factor never drops below 1, so rates under 44100 Hz keep the base lengths. At
        ' 48000 Hz the scale is about 1.088, so the 1116-sample comb becomes CInt(1214.7) = 1215.
        Dim scale As Double = Math.Max(1.0, _sampleRate / 44100.0)

        _combsL = New List(Of Comb)
        _combsR = New List(Of Comb)
        _allpassL = New List(Of Allpass)
        _allpassR = New List(Of Allpass)

        For Each baseLen In combLengths
            Dim lenL As Integer = Math.Max(4, CInt(baseLen * scale))
            ' The right channel adds the stereo spread before scaling, giving slightly longer
            ' delays than the left so the two channels decorrelate.
            Dim lenR As Integer = Math.Max(4, CInt((baseLen + stereoSpread) * scale))
            _combsL.Add(New Comb(lenL))
            _combsR.Add(New Comb(lenR))
        Next

        For Each baseLen In allpassLengths
            Dim lenL As Integer = Math.Max(4, CInt(baseLen * scale))
            Dim lenR As Integer = Math.Max(4, CInt((baseLen + stereoSpread) * scale))
            _allpassL.Add(New Allpass(lenL))
            _allpassR.Add(New Allpass(lenR))
        Next

        ' These calls run after the lists are filled, so the clamped parameter values reach every
        ' new comb and the pre-delay is sized for the current sample rate.
        UpdateFeedback()
        UpdateDamp()
        UpdatePreDelay()
    End Sub

    Private Shared Function LoopCompensation(room As Single, damping As Single) As Double
        ' f is the comb feedback reduced by half the damping. At room 1 and damping 0, f = 0.98
        ' and the result is sqrt(0.0396) ≈ 0.199. Longer, less damped tails therefore get a
        ' smaller wet gain.
        Dim f As Double = (0.28 + (room * 0.7)) * (1.0 - (0.5 * damping))
        Return Math.Sqrt(Math.Max(0.0001, 1.0 - (f * f)))
    End Function

    Private Sub UpdateWetGain()
        _wetGain = CSng(LoopCompensation(_roomSize, _damping) * _wetCalibration)
    End Sub

    Private Sub UpdateFeedback()
        UpdateWetGain()
        If _combsL IsNot Nothing Then
            Dim feedback As Single = 0.28F + (_roomSize * 0.7F)
            For i = 0 To _combsL.Count - 1
                _combsL(i).feedback = feedback
                _combsR(i).feedback = feedback
            Next
        End If
    End Sub

    Private Sub UpdateDamp()
        UpdateWetGain()
        If _combsL IsNot Nothing Then
            Dim d1 As Single = _damping
            Dim d2 As Single = 1.0F - _damping
            For i = 0 To _combsL.Count - 1
                _combsL(i).damp1 = d1
                _combsL(i).damp2 = d2
                _combsR(i).damp1 = d1
                _combsR(i).damp2 = d2
            Next
        End If
    End Sub

    Private Sub UpdatePreDelay()
        If _sampleRate > 0 Then
            ' For example, 15 ms at 48000 Hz gives 720 samples.
            Dim samples As Integer = Math.Max(1, CInt((_preDelayMs * _sampleRate) / 1000.0))
            _preDelayL = New DelayLine(samples)
            _preDelayR = New DelayLine(samples)
        End If
    End Sub

    Public Sub Process(left As Single(), right As Single(), frames As Integer) Implements IAudioEffect.Process
        If Bypassed OrElse frames <= 0 Then Return

        ' A missing pre-delay also triggers a rebuild, because UpdatePreDelay makes no delay lines
        ' while the sample rate is unknown.
        If _combsL Is Nothing OrElse _combsL.Count = 0 OrElse _preDelayL Is Nothing Then
            If _sampleRate <= 0 Then _sampleRate = 48000
            InitNetwork()
        End If

        ' The delay lines are read into locals once per block, so a PreDelayMs change made while a
        ' block runs takes effect on the next block.
        Dim preL As DelayLine = _preDelayL
        Dim preR As DelayLine = _preDelayR
        ' Width splits the wet level between the same-side path and the cross-fed path. At width 1
        ' the cross term is 0; at width 0 both terms are equal and the wet signal is mono. At the
        ' default 0.7 the factors are 0.85 and 0.15.
        Dim wet1 As Single = _wet * _wetGain * (0.5F + 0.5F * _width)
        Dim wet2 As Single = _wet * _wetGain * (0.5F - 0.5F * _width)
        Dim dry As Single = _dry

        For i = 0 To frames - 1
            Dim inL As Single = left(i)
            ' When right is Nothing the effect runs as mono: the left sample feeds both channels
            ' and only left is written back. left must hold at least frames samples.
            Dim inR As Single = If(right IsNot Nothing, right(i), inL)

            Dim inputL As Single = preL.Process(inL)
            Dim inputR As Single = preR.Process(inR)

            Dim outL As Single = 0.0F
            Dim outR As Single = 0.0F

            For c = 0 To _combsL.Count - 1
                outL += _combsL(c).Process(inputL)
                outR += _combsR(c).Process(inputR)
            Next

            For a = 0 To _allpassL.Count - 1
                outL = _allpassL(a).Process(outL)
                outR = _allpassR(a).Process(outR)
            Next

            ' The dry term uses the input before the pre-delay, so only the wet signal is delayed.
            Dim lOut As Single = outL * wet1 + outR * wet2 + inL * dry
            Dim rOut As Single = outR * wet1 + outL * wet2 + inR * dry

            left(i) = lOut
            If right IsNot Nothing Then right(i) = rOut
        Next
    End Sub

    Public Sub Reset() Implements IAudioEffect.Reset
        ' Each list is checked separately, so Reset does nothing for any part of the network that
        ' has not been built yet.
        If _combsL IsNot Nothing Then
            For Each c In _combsL : c.Mute() : Next
        End If
        If _combsR IsNot Nothing Then
            For Each c In _combsR : c.Mute() : Next
        End If
        If _allpassL IsNot Nothing Then
            For Each a In _allpassL : a.Mute() : Next
        End If
        If _allpassR IsNot Nothing Then
            For Each a In _allpassR : a.Mute() : Next
        End If
        If _preDelayL IsNot Nothing Then _preDelayL.Mute()
        If _preDelayR IsNot Nothing Then _preDelayR.Mute()
    End Sub
End Class
