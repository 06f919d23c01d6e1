''' <summary>
''' Checks MidiActionBinding: matching incoming messages against an assigned trigger, clearing it,
''' the text Describe gives for a trigger, and the learn-mode texts along with their change
''' notifications. Msg builds every message with value 127, so only kind, channel and number vary.
''' </summary>
Public Class MidiBindingTests
    Private Shared Function Msg(kind As MidiTriggerKind, channel As Integer, number As Integer) As MidiMessageInfo
        Return New MidiMessageInfo With {.Kind = kind, .Channel = channel, .Number = number, .Value = 127}
    End Function

    <Fact>
    Public Sub AssignedActionMatchesItsTrigger()
        Dim b As New MidiActionBinding("Pedal1", "Pedal 1")
        ' A new binding matches nothing.
        Assert.False(b.Matches(Msg(MidiTriggerKind.ProgramChange, 1, 0)))
        ' Channel 0 stands for any channel here: messages on channels 1 and 16 both match below,
        ' while a different kind or number does not.
        b.Assign(MidiTriggerKind.ProgramChange, 0, 0)
        Assert.True(b.Matches(Msg(MidiTriggerKind.ProgramChange, 1, 0)))
        Assert.True(b.Matches(Msg(MidiTriggerKind.ProgramChange, 16, 0)))
        Assert.False(b.Matches(Msg(MidiTriggerKind.ControlChange, 1, 0)))
        Assert.False(b.Matches(Msg(MidiTriggerKind.ProgramChange, 1, 1)))
    End Sub

    <Fact>
    Public Sub ChannelBindingMatchesOnlyThatChannel()
        Dim b As New MidiActionBinding("Pedal1", "Pedal 1")
        ' Bound to channel 2, a message on channel 3 with the same number must not match.
        b.Assign(MidiTriggerKind.ControlChange, 2, 64)
        Assert.True(b.Matches(Msg(MidiTriggerKind.ControlChange, 2, 64)))
        Assert.False(b.Matches(Msg(MidiTriggerKind.ControlChange, 3, 64)))
        b.Clear()
        Assert.False(b.Matches(Msg(MidiTriggerKind.ControlChange, 2, 64)))
        ' After Clear, the stored data carries −1 as its number.
        Assert.Equal(-1, b.ToData().Number)
    End Sub

    <Fact>
    Public Sub DescribeNamesProgramsOneBasedAndNotesByPitch()
        ' Programs are shown one-based, so 0 gives "Program 1", the CC text adds channel 2, and
        ' note 61 names as C#4, which puts 60 at C4.
        Assert.Equal("Program 1", MidiActionBinding.Describe(MidiTriggerKind.ProgramChange, 0, 0))
        Assert.Equal("CC 64 · ch 2", MidiActionBinding.Describe(MidiTriggerKind.ControlChange, 2, 64))
        Assert.Equal("Note C#4", MidiActionBinding.Describe(MidiTriggerKind.Note, 0, 61))
    End Sub

    <Fact>
    Public Sub LearningTurnsTheButtonIntoCancelAndTellsTheView()
        Dim b As New MidiActionBinding("Pedal1", "Pedal 1")
        Dim raised As New List(Of String)
        ' Each PropertyChanged name is recorded so the test can check that the view is told.
        AddHandler b.PropertyChanged, Sub(s, e) raised.Add(e.PropertyName)
        Assert.Equal("Learn", b.LearnButtonText)
        b.IsLearning = True
        Assert.Equal("Cancel", b.LearnButtonText)
        Assert.Equal("Press a footswitch…", b.BindingText)
        Assert.Contains("LearnButtonText", raised)
        b.IsLearning = False
        Assert.Equal("Learn", b.LearnButtonText)
        ' When learning ends on a binding that has no trigger, the text shows "Not assigned".
        Assert.Equal("Not assigned", b.BindingText)
    End Sub
End Class
