''' <summary>Structure for passing MIDI input messages to the UI layer.
''' Value is the 0-127 program number for PC, and the 0-127 CC value for CC.</summary>
Public Enum MidiTriggerKind
    ProgramChange
    ControlChange
    Note
End Enum

Public Structure MidiMessageInfo
    Public Kind As MidiTriggerKind
    ''' <summary>
    ''' Channel is 1-based here, while the MIDI status byte carries 0–15.
    ''' </summary>
    Public Channel As Integer  ' 1-16
    Public Number As Integer   ' PC: program number (0-127) / CC: CC number / Note: note number
    ''' <summary>
    ''' For Note messages, a velocity of 0 conventionally means note-off.
    ''' </summary>
    Public Value As Integer    ' PC: 0-127 program / CC: 0-127 CC value / Note: velocity
End Structure
