' Holds bindable view-model objects for pedal slots and MIDI action assignments, each raising
' PropertyChanged so a bound UI can refresh. PedalSlot stores a slot's name, saved chain text,
' active flag and labels, and derives IsEmpty and DisplayName from them, so its setters also
' announce the derived properties. MidiActionBinding keeps a learnable assignment of kind, channel
' and number, and tests incoming messages against it with Matches. It formats the assignment
' through the shared Describe and flattens it into MidiBindingData for saving, where Number -1
' marks an unassigned action.
Imports System.ComponentModel

''' <summary>
''' One of the ten pedalboard switches. Holds the saved chain and whether
''' it is the one currently engaged.
''' </summary>
Public Class PedalSlot
    Implements INotifyPropertyChanged

    Private _name As String
    Private _chainJson As String
    Private _isActive As Boolean
    Private _midiLabel As String
    Private _hotkeyLabel As String

    Public Sub New(index As Integer)
        ' _Index is the backing field of the ReadOnly Index auto-property, so the position is
        ' fixed once the slot is constructed.
        _Index = index
    End Sub

    ''' <summary>Zero-based position.</summary>
    Public ReadOnly Property Index As Integer
    ''' <summary>One-based position.</summary>
    Public ReadOnly Property Number As Integer
        Get
            Return Index + 1
        End Get
    End Property

    ''' <summary>Custom label for the pedal face.</summary>
    Public Property Name As String
        Get
            Return _name
        End Get
        Set(value As String)
            ' VB string equality treats Nothing and "" as equal, so changing Name from Nothing to
            ' "" raises no notification.
            If _name = value Then Return
            _name = value
            Raise("Name")
            ' DisplayName is derived from Name, so bindings to it must be told to re-read as well.
            Raise("DisplayName")
        End Set
    End Property

    ''' <summary>The saved chain JSON, or Nothing for an empty slot.</summary>
    Public Property ChainJson As String
        Get
            Return _chainJson
        End Get
        Set(value As String)
            ' There is no equality guard here, so every assignment raises all three notifications
            ' even when the text is unchanged.
            _chainJson = value
            Raise("ChainJson")
            Raise("IsEmpty")
            Raise("DisplayName")
        End Set
    End Property

    Public ReadOnly Property IsEmpty As Boolean
        Get
            ' Both Nothing and "" count as empty.
            Return String.IsNullOrEmpty(_chainJson)
        End Get
    End Property

    ''' <summary>A custom name wins; otherwise "Pedal" and the slot number.</summary>
    Public ReadOnly Property DisplayName As String
        Get
            ' Emptiness is checked before the name, so an empty slot shows "Empty" even if it has
            ' a custom name; a filled slot at index 2 with a blank name shows "Pedal 3".
            If IsEmpty Then Return "Empty"
            Return If(String.IsNullOrWhiteSpace(_name), $"Pedal {Number}", _name)
        End Get
    End Property

    Public Property IsActive As Boolean
        Get
            Return _isActive
        End Get
        Set(value As Boolean)
            If _isActive = value Then Return
            _isActive = value
            Raise("IsActive")
        End Set
    End Property

    Public Property MidiLabel As String
        Get
            Return _midiLabel
        End Get
        Set(value As String)
            If _midiLabel = value Then Return
            _midiLabel = value
            Raise("MidiLabel")
        End Set
    End Property

    Public Property HotkeyLabel As String
        Get
            Return _hotkeyLabel
        End Get
        Set(value As String)
            ' Unlike MidiLabel, this setter has no guard, so it notifies on every assignment.
            _hotkeyLabel = value
            Raise("HotkeyLabel")
        End Set
    End Property

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private Sub Raise(name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub
End Class

''' <summary>
''' Serialisable MIDI assignment for one action.
''' Number = -1 means unassigned.
''' </summary>
Public Class MidiBindingData
    Public Property Action As String
    Public Property Kind As MidiTriggerKind
    Public Property Channel As Integer
    Public Property Number As Integer
End Class

''' <summary>
''' Live MIDI assignment for one non-pedal action.
''' </summary>
Public Class MidiActionBinding
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Indexed by note number Mod 12 in Describe, starting from C.
    ''' </summary>
    Private Shared ReadOnly NoteNames As String() =
        {"C", "C#", "D", "D#", "E", "F", "F#", "G", "G#", "A", "A#", "B"}

    Private _hasBinding As Boolean
    Private _kind As MidiTriggerKind
    Private _channel As Integer
    Private _number As Integer
    Private _isLearning As Boolean

    Public Sub New(action As String, displayName As String)
        Me.Action = action
        Me.DisplayName = displayName
    End Sub

    Public ReadOnly Property Action As String
    Public ReadOnly Property DisplayName As String
    Public ReadOnly Property HasBinding As Boolean
        Get
            Return _hasBinding
        End Get
    End Property
    Public ReadOnly Property Kind As MidiTriggerKind
        Get
            Return _kind
        End Get
    End Property
    Public ReadOnly Property Channel As Integer
        Get
            Return _channel
        End Get
    End Property
    Public ReadOnly Property Number As Integer
        Get
            Return _number
        End Get
    End Property

    Public Property IsLearning As Boolean
        Get
            Return _isLearning
        End Get
        Set(value As Boolean)
            If _isLearning = value Then Return
            _isLearning = value
            Raise("IsLearning")
            Raise("BindingText")
            Raise("LearnButtonText")
        End Set
    End Property

    ''' <summary>The Learn button toggles, so while armed it offers to cancel.</summary>
    Public ReadOnly Property LearnButtonText As String
        Get
            Return If(_isLearning, "Cancel", "Learn")
        End Get
    End Property

    ''' <summary>Stays True while armed too: a second click on the armed row cancels learning.</summary>
    Public ReadOnly Property LearnEnabled As Boolean = True

    ''' <summary>
    ''' All fields are set before RaiseAll, so listeners never see a half-updated assignment;
    ''' IsLearning is left untouched here.
    ''' </summary>
    Public Sub Assign(kind As MidiTriggerKind, channel As Integer, number As Integer)
        _hasBinding = True
        _kind = kind
        _channel = channel
        _number = number
        RaiseAll()
    End Sub

    Public Sub Clear()
        ' Only the flag is reset; the old kind, channel and number stay stored, but Matches,
        ' ShortText, BindingText and ToData all check the flag first.
        _hasBinding = False
        RaiseAll()
    End Sub

    Public Function Matches(info As MidiMessageInfo) As Boolean
        ' A stored channel of 0 accepts any channel: a binding to CC 64 on channel 0 matches CC 64
        ' on channel 3, while a binding on channel 2 matches channel 2 only.
        Return _hasBinding AndAlso info.Kind = _kind AndAlso
               info.Number = _number AndAlso
               (_channel = 0 OrElse _channel = info.Channel)
    End Function

    ''' <summary>The assignment, or an empty string when unassigned.</summary>
    Public ReadOnly Property ShortText As String
        Get
            If Not _hasBinding Then Return ""
            Return Describe(_kind, _channel, _number)
        End Get
    End Property

    ''' <summary>The assignment, including the learning and unassigned states.</summary>
    Public ReadOnly Property BindingText As String
        Get
            If _isLearning Then Return "Press a footswitch…"
            If Not _hasBinding Then Return "Not assigned"
            Return Describe(_kind, _channel, _number)
        End Get
    End Property

    Public Shared Function Describe(kind As MidiTriggerKind, channel As Integer,
                                     number As Integer) As String
        Dim text As String
        Select Case kind
            Case MidiTriggerKind.ProgramChange
                ' Program numbers are shown one-based, so number 0 reads "Program 1".
                text = $"Program {number + 1}"
            Case MidiTriggerKind.ControlChange
                text = $"CC {number}"
            Case Else
                ' Note 60 gives 60 Mod 12 = 0 ("C") and 60 \ 12 - 1 = 4, so it reads "Note C4".
                text = $"Note {NoteNames(number Mod 12)}{number \ 12 - 1}"
        End Select
        ' Channel 0 adds no suffix; channel 10 appends " · ch 10".
        If channel > 0 Then text &= $" · ch {channel}"
        Return text
    End Function

    Public Function ToData() As MidiBindingData
        ' For an unassigned action, Kind and Channel keep their defaults and only Number -1 marks
        ' the state.
        If Not _hasBinding Then Return New MidiBindingData With {.Action = Action, .Number = -1}
        Return New MidiBindingData With {
            .Action = Action, .Kind = _kind, .Channel = _channel, .Number = _number}
    End Function

    ''' <summary>
    ''' Raises every property Assign or Clear can change; IsLearning is not included, since neither
    ''' method alters it.
    ''' </summary>
    Private Sub RaiseAll()
        Raise("HasBinding")
        Raise("Kind")
        Raise("Channel")
        Raise("Number")
        Raise("ShortText")
        Raise("BindingText")
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Private Sub Raise(name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub
End Class
