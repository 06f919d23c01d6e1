Imports System.Windows

Public Class MidiSettingsWindow

    Private ReadOnly _vm As MainViewModel

    ''' <summary>
    ''' learnPedalIndex: when >= 0 the window will immediately arm MIDI learn on that
    ''' pedal slot so the user can simply press a knob/button on their controller without
    ''' first locating the Learn button in the grid.  Pass -1 (default) to open normally.
    ''' </summary>
    Public Sub New(vm As MainViewModel, Optional learnPedalIndex As Integer = -1)
        InitializeComponent()
        _vm = vm
        DataContext = vm

        ' Enumerate devices fresh each time the window opens.
        vm.RefreshMidiDevices()

        ' Arm learn for the requested pedal slot.
        If learnPedalIndex >= 0 Then
            ' A negative index, the default, leaves learn unarmed.
            vm.StartMidiLearnForPedal(learnPedalIndex)
        End If
    End Sub

    Private Shared Function BindingOf(sender As Object) As MidiActionBinding
        Dim fe = TryCast(sender, FrameworkElement)
        ' Returns Nothing when the sender is not a FrameworkElement or its DataContext is not a
        ' MidiActionBinding. The click handlers then ignore the click.
        Return TryCast(fe?.DataContext, MidiActionBinding)
    End Function

    Private Sub Learn_Click(sender As Object, e As RoutedEventArgs)
        Dim b = BindingOf(sender)
        If b Is Nothing Then Return
        ' The Learn button toggles, so a second click on the armed row cancels learning.
        If b.IsLearning Then
            _vm.CancelMidiLearn()
        Else
            _vm.StartMidiLearn(b.Action)
        End If
    End Sub

    Private Sub Clear_Click(sender As Object, e As RoutedEventArgs)
        Dim b = BindingOf(sender)
        If b Is Nothing Then Return
        _vm.ClearMidiBinding(b.Action)
    End Sub

    Private Sub Refresh_Click(sender As Object, e As RoutedEventArgs)
        _vm.RefreshMidiDevices()
    End Sub

    Private Sub Reset_Click(sender As Object, e As RoutedEventArgs)
        _vm.ResetMidiBindingsToDefault(True)
    End Sub

    ''' <summary>Esc cancels learning, as the window's text says.</summary>
    Protected Overrides Sub OnPreviewKeyDown(e As Input.KeyEventArgs)
        If e.Key = Input.Key.Escape AndAlso _vm.IsMidiLearning Then
            _vm.CancelMidiLearn()
            e.Handled = True
        End If
        MyBase.OnPreviewKeyDown(e)
    End Sub

    Private Sub Close_Click(sender As Object, e As RoutedEventArgs)
        Me.Close()
    End Sub

    ''' <summary>
    ''' OnClosed runs for every way of closing, including the title bar, so settings are saved on
    ''' each close.
    ''' </summary>
    Protected Overrides Sub OnClosed(e As EventArgs)
        ' Cancel any pending learn so a stray user press can not pollute bindings after close.
        _vm.CancelMidiLearn()
        _vm.SaveSettings()
        MyBase.OnClosed(e)
    End Sub

End Class
