Imports NAudio.Midi

''' <summary>
''' Listens on a MIDI device for foot-controller messages and can send messages
''' back to an output device. Incoming messages are reported via
''' <see cref="MessageReceived"/>; the host maps them onto toggles.
''' </summary>
Public NotInheritable Class MidiFootController
    Implements IDisposable

#Region " Input "
    Private _in As MidiIn
    Private _deviceName As String

    ' Every raw message we recently sent. A device that echoes back what it
    ' receives would otherwise feed our own sends into the input. The echo
    ' arrives only milliseconds later, so a short time-window dedup is reliable.
    Private Const EchoWindowMs As Double = 250
    Private ReadOnly _recentlySent As New Queue(Of (Raw As Integer, At As Date))
    Private ReadOnly _sentLock As New Object()

    ''' <summary>A (channel, number, value) seen on the controller.</summary>
    Public Event MessageReceived As Action(Of MidiMessageInfo)
    ''' <summary>Raised if the input device fails or has to be stopped.</summary>
    Public Event DeviceError As Action(Of String)

    Public ReadOnly Property DeviceName As String
        Get
            Return _deviceName
        End Get
    End Property

    Public Shared Function GetDeviceNames() As List(Of String)
        Dim names As New List(Of String)
        Try
            For d = 0 To MidiIn.NumberOfDevices - 1
                names.Add(MidiIn.DeviceInfo(d).ProductName)
            Next
        Catch
        End Try
        Return names
    End Function

    Public ReadOnly Property IsOpen As Boolean
        Get
            Return _in IsNot Nothing
        End Get
    End Property

    Public Function Open(name As String) As Boolean
        ' Any open device is closed first, so a failed Open leaves nothing open.
        Close()
        If String.IsNullOrEmpty(name) Then Return False
        Try
            For d = 0 To MidiIn.NumberOfDevices - 1
                ' Names compare exactly; with duplicate names the lowest device index wins.
                If String.Equals(MidiIn.DeviceInfo(d).ProductName, name, StringComparison.Ordinal) Then
                    Dim mi As New MidiIn(d)
                    ' Handlers attach before Start so no early message is missed.
                    AddHandler mi.MessageReceived, AddressOf OnMessage
                    AddHandler mi.ErrorReceived, AddressOf OnError
                    ' Held before Start, so a failed Start is closed by the catch below.
                    _in = mi
                    mi.Start()
                    _deviceName = name
                    Return True
                End If
            Next
        Catch ex As Exception
            ' Clears anything opened before the failure; the reason goes out through DeviceError.
            Close()
            RaiseEvent DeviceError(ex.Message)
        End Try
        Return False
    End Function

    Public Sub Close()
        ' Fields are cleared before stopping, so IsOpen is already False and a second Close
        ' returns at once.
        Dim mi = _in
        _in = Nothing
        _deviceName = Nothing
        If mi Is Nothing Then Return
        ' Detaching before Stop and Dispose keeps late driver callbacks from raising events.
        RemoveHandler mi.MessageReceived, AddressOf OnMessage
        RemoveHandler mi.ErrorReceived, AddressOf OnError
        Try : mi.Stop() : Catch : End Try
        Try : mi.Dispose() : Catch : End Try
    End Sub

    ''' <summary>
    ''' Runs on the thread NAudio calls back on; MessageReceived is raised there, not on the UI
    ''' thread.
    ''' </summary>
    Private Sub OnMessage(sender As Object, e As MidiInMessageEventArgs)
        Dim info As New MidiMessageInfo()
        ' Echo check comes first so our own sends never reach MessageReceived, whatever their
        ' kind.
        If IsEcho(e.RawMessage, Date.UtcNow) Then Return
        If Not TryParse(e.RawMessage, info) Then Return
        RaiseEvent MessageReceived(info)
    End Sub

    ''' <summary>True if this raw MIDI message matches something we just sent,
    ''' i.e. it's almost certainly an echo of our own output.</summary>
    Public Function IsEcho(raw As Integer, now As Date) As Boolean
        ' Same 24-bit mask as RecordSent, so status and both data bytes must match exactly.
        Dim key As Integer = raw And &HFFFFFF
        SyncLock _sentLock
            ' Entries are in send order, so pruning stops at the first one younger than 250 ms; an
            ' echo arriving 300 ms after its send is reported as real input.
            While _recentlySent.Count > 0 AndAlso (now - _recentlySent.Peek().At).TotalMilliseconds > EchoWindowMs
                _recentlySent.Dequeue()
            End While
            If _recentlySent.Count = 0 Then Return False
            Dim consumed As Boolean = False
            ' Only the oldest matching entry is removed, so sending the same message twice absorbs
            ' two echoes, not one.
            Dim kept As New List(Of (Integer, Date))
            For Each s In _recentlySent
                If Not consumed AndAlso s.Raw = key Then
                    consumed = True
                    ' one-shot: every sent message matches its own echo exactly once.
                Else
                    kept.Add(s)
                End If
            Next
            If consumed Then
                _recentlySent.Clear()
                ' Rebuilt in original order so the age pruning above stays valid.
                For Each k In kept : _recentlySent.Enqueue(k) : Next
            End If
            Return consumed
        End SyncLock
    End Function
#End Region

#Region " Output "
    Private _out As MidiOut
    Private _outName As String

    Public Shared Function GetOutputNames() As List(Of String)
        Dim names As New List(Of String)
        Try
            For d = 0 To MidiOut.NumberOfDevices - 1
                names.Add(MidiOut.DeviceInfo(d).ProductName)
            Next
        Catch
        End Try
        Return names
    End Function

    Public ReadOnly Property OutputName As String
        Get
            Return _outName
        End Get
    End Property

    Public ReadOnly Property IsOutputOpen As Boolean
        Get
            Return _out IsNot Nothing
        End Get
    End Property

    Public Function OpenOutput(name As String) As Boolean
        CloseOutput()
        If String.IsNullOrEmpty(name) Then Return False
        Try
            For d = 0 To MidiOut.NumberOfDevices - 1
                If String.Equals(MidiOut.DeviceInfo(d).ProductName, name, StringComparison.Ordinal) Then
                    _out = New MidiOut(d)
                    _outName = name
                    Return True
                End If
            Next
        Catch
            CloseOutput()
        End Try
        Return False
    End Function

    Public Sub CloseOutput()
        Dim mo = _out
        _out = Nothing
        _outName = Nothing
        If mo Is Nothing Then Return
        Try : mo.Dispose() : Catch : End Try
    End Sub

    ''' <summary>Send a raw MIDI message if output is open.</summary>
    Public Sub Send(raw As Integer)
        ' Read once so the null check and the Send use the same instance.
        Dim mo = _out
        If mo Is Nothing Then Return
        ' Record BEFORE sending — the echo can arrive essentially instantly,
        ' so the record has to be in the queue first.
        RecordSent(raw, Date.UtcNow)
        Try
            mo.Send(raw)
        Catch
            ' The already recorded send stays queued until it ages out of the window.
            CloseOutput()
        End Try
    End Sub

    Private Sub RecordSent(raw As Integer, time As Date)
        SyncLock _sentLock
            ' At most 64 entries are kept; beyond 64 sends inside 250 ms the oldest are dropped
            ' and their echoes pass through as input.
            _recentlySent.Enqueue((raw And &HFFFFFF, time))
            ' Hard cap to guard against runaway growth if nothing ever consumes sends.
            While _recentlySent.Count > 64 : _recentlySent.Dequeue() : End While
        End SyncLock
    End Sub

    ''' <summary>Build a raw Control Change message. channel 1-16, controller 0-127, value 0-127.</summary>
    Public Shared Function ControlChangeRaw(channel As Integer, controller As Integer, value As Integer) As Integer
        ' Channel 1, controller 7, value 100 gives &HB0 Or &H700 Or &H640000 = &H6407B0.
        ' Out-of-range channels wrap: 17 becomes channel 1, 0 becomes 16.
        Return (&HB0 Or ((channel - 1) And &HF)) Or ((controller And &H7F) << 8) Or ((value And &H7F) << 16)
    End Function

    ''' <summary>Build a raw Note On message. channel 1-16, note 0-127, velocity 1-127.</summary>
    Public Shared Function NoteOnRaw(channel As Integer, note As Integer, velocity As Integer) As Integer
        ' Velocity 0 is not blocked by the mask; TryParse reads it as a Note with Value 0, the
        ' same as a Note Off.
        Return (&H90 Or ((channel - 1) And &HF)) Or ((note And &H7F) << 8) Or ((velocity And &H7F) << 16)
    End Function

    ''' <summary>Build a raw Program Change message. channel 1-16, program 0-127.</summary>
    Public Shared Function ProgramChangeRaw(channel As Integer, program As Integer) As Integer
        ' Program Change carries only one data byte, so the top byte stays 0.
        Return (&HC0 Or ((channel - 1) And &HF)) Or ((program And &H7F) << 8)
    End Function
#End Region

    Private Sub OnError(sender As Object, e As MidiInMessageEventArgs)
        ' Only fixed text is passed on; nothing from e reaches DeviceError.
        RaiseEvent DeviceError("MIDI input error")
    End Sub

    ''' <summary>Decode a raw MIDI message into channel-voice info, or False.</summary>
    Public Shared Function TryParse(raw As Integer, ByRef info As MidiMessageInfo) As Boolean
        Dim status As Integer = raw And &HFF
        Dim number As Integer = (raw >> 8) And &H7F
        Dim value As Integer = (raw >> 16) And &H7F
        Dim channel As Integer = (status And &HF) + 1
        Select Case status And &HF0
            Case &HC0
                ' Program Change has no value byte, so it is always reported with Value 127.
                info = New MidiMessageInfo() With {.Kind = MidiTriggerKind.ProgramChange, .Channel = channel, .Number = number, .Value = 127}
                Return True
            Case &HB0
                info = New MidiMessageInfo() With {.Kind = MidiTriggerKind.ControlChange, .Channel = channel, .Number = number, .Value = value}
                Return True
            Case &H90
                info = New MidiMessageInfo() With {.Kind = MidiTriggerKind.Note, .Channel = channel, .Number = number, .Value = value}
                Return True
            Case &H80
                ' Note Off is reported as a Note with Value 0, indistinguishable from Note On with
                ' velocity 0.
                info = New MidiMessageInfo() With {.Kind = MidiTriggerKind.Note, .Channel = channel, .Number = number, .Value = 0}
                Return True
            Case Else
                ' Aftertouch, pitch bend and system messages are dropped.
                Return False
        End Select
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Closes input and output; each close does nothing when that side is already closed.
        Close()
        CloseOutput()
    End Sub
End Class
