''' <summary>
''' Checks the packing and parsing of short MIDI messages held in one integer, with status in the
''' low byte, the first data byte next and the second above it. Built messages parse back into kind,
''' channel, number and value, note-off reads as a note of value zero, and other statuses are
''' refused.
''' </summary>
Public Class MidiFootControllerTests
    Private Shared Function Parse(raw As Integer) As MidiMessageInfo
        Dim info As MidiMessageInfo
        ' TryParse fills info through its ByRef argument, and Parse fails the test whenever it
        ' returns False.
        Assert.True(MidiFootController.TryParse(raw, info))
        Return info
    End Function

    <Fact>
    Public Sub BuiltMessagesParseBackIntoTheirInfo()
        ' &H6407B0 splits into status B0 (control change on channel 1), number 07, and value 64
        ' hex, which is 100.
        Assert.Equal(&H6407B0, MidiFootController.ControlChangeRaw(1, 7, 100))
        Assert.Equal(New MidiMessageInfo With {.Kind = MidiTriggerKind.ControlChange, .Channel = 1, .Number = 7, .Value = 100}, Parse(&H6407B0))
        Assert.Equal(New MidiMessageInfo With {.Kind = MidiTriggerKind.Note, .Channel = 16, .Number = 60, .Value = 90},
                     Parse(MidiFootController.NoteOnRaw(16, 60, 90)))
        ' Program Change has no value byte and always reads as 127.
        Assert.Equal(New MidiMessageInfo With {.Kind = MidiTriggerKind.ProgramChange, .Channel = 3, .Number = 5, .Value = 127},
                     Parse(MidiFootController.ProgramChangeRaw(3, 5)))
        ' Channels outside 1-16 wrap.
        Assert.Equal(1, Parse(MidiFootController.ControlChangeRaw(17, 1, 1)).Channel)
    End Sub

    <Fact>
    Public Sub NoteOffReadsAsANoteAtZeroAndOtherMessagesAreDropped()
        ' &H404081 carries status 81, note-off on channel 2, with note 40 hex (64), and its value
        ' reads as 0.
        Assert.Equal(New MidiMessageInfo With {.Kind = MidiTriggerKind.Note, .Channel = 2, .Number = 64, .Value = 0}, Parse(&H404081))
        Dim info As MidiMessageInfo
        ' Pitch bend status E0 and the single system byte F8 both give False.
        Assert.False(MidiFootController.TryParse(&H4000E0, info))
        Assert.False(MidiFootController.TryParse(&HF8, info))
    End Sub
End Class
