Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports Microsoft.Win32

''' <summary>
''' The main window: plain controls over one MainViewModel. Buttons call the view model, file
''' dialogs pick the paths, and the three dialogs (setup wizard, licence, MIDI) open from here.
''' </summary>
Partial Public Class MainWindow
    Inherits Window

    Private ReadOnly _vm As New MainViewModel()
    Private _licenseOpen As Boolean

    Public Sub New()
        InitializeComponent()
        DataContext = _vm
        AddHandler _vm.ProFeatureRequested, AddressOf OnProFeatureRequested
    End Sub

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)
        ' First run: the wizard opens over the main window; it marks first run done when it closes.
        If Not _vm.FirstRunCompleted Then
            Dim wizard As New SetupWizard(_vm) With {.Owner = Me}
            wizard.ShowDialog()
        End If
        If _vm.AutoStartOnLaunch AndAlso _vm.CanStart Then StartAudio()
    End Sub

    Protected Overrides Sub OnClosed(e As EventArgs)
        ' Saves the settings and the chain, stops audio and releases the devices.
        _vm.Shutdown()
        MyBase.OnClosed(e)
    End Sub

    ' ── Dialogs ─────────────────────────────────────────────────────────────

    ''' <summary>
    ''' The view model raises this while a setter or a click is still running, so the window is
    ''' shown once that has finished; only one licence window is open at a time.
    ''' </summary>
    Private Sub OnProFeatureRequested(sender As Object, feature As String)
        Dispatcher.BeginInvoke(New Action(Sub() ShowLicense(feature)))
    End Sub

    Private Sub ShowLicense(feature As String)
        If _licenseOpen Then Return
        _licenseOpen = True
        Try
            Dim w As New LicenseWindow(_vm, feature) With {.Owner = Me}
            w.ShowDialog()
        Finally
            _licenseOpen = False
        End Try
    End Sub

    Private Sub License_Click(sender As Object, e As RoutedEventArgs)
        ShowLicense(Nothing)
    End Sub

    Private Sub MidiSettings_Click(sender As Object, e As RoutedEventArgs)
        Dim w As New MidiSettingsWindow(_vm) With {.Owner = Me}
        w.ShowDialog()
    End Sub

    ' ── Audio ───────────────────────────────────────────────────────────────

    Private Sub StartAudio()
        Try
            _vm.Start()
        Catch ex As Exception
            MessageBox.Show(Me, "Audio could not start: " & ex.Message, "Start", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub Start_Click(sender As Object, e As RoutedEventArgs)
        StartAudio()
    End Sub

    Private Sub Stop_Click(sender As Object, e As RoutedEventArgs)
        _vm.Stop()
    End Sub

    Private Sub RefreshDevices_Click(sender As Object, e As RoutedEventArgs)
        _vm.RefreshDevices()
    End Sub

    Private Async Sub AutoLevel_Click(sender As Object, e As RoutedEventArgs)
        AutoLevelButton.IsEnabled = False
        AutoLevelStatus.Text = "Listening… sing or talk at your loudest"
        Try
            Dim gainDb = Await _vm.CalibrateInputAsync(5.0)
            AutoLevelStatus.Text = If(gainDb.HasValue,
                                      $"Input gain set to {gainDb.Value:+0.0;-0.0;0} dB",
                                      "Couldn't hear the microphone.")
        Finally
            AutoLevelButton.IsEnabled = True
        End Try
    End Sub

    ' ── Effect chain (Advanced view) ────────────────────────────────────────

    Private Shared Function ItemOf(sender As Object) As Object
        Return TryCast(sender, FrameworkElement)?.DataContext
    End Function

    ' MoveEffect ignores a move past either end.
    Private Sub MoveUp_Click(sender As Object, e As RoutedEventArgs)
        Dim i = _vm.Effects.IndexOf(TryCast(ItemOf(sender), EffectItemViewModel))
        _vm.MoveEffect(i, i - 1)
    End Sub

    Private Sub MoveDown_Click(sender As Object, e As RoutedEventArgs)
        Dim i = _vm.Effects.IndexOf(TryCast(ItemOf(sender), EffectItemViewModel))
        _vm.MoveEffect(i, i + 1)
    End Sub

    ''' <summary>
    ''' Fills an effect's panel the first time it is expanded: a VST plug-in shows its parameters
    ''' and an editor button; any other effect gets one editor per public setting (check box,
    ''' list or text box) bound straight to the effect.
    ''' </summary>
    Private Sub Effect_Expanded(sender As Object, e As RoutedEventArgs)
        Dim expander = DirectCast(sender, Expander)
        Dim panel = DirectCast(expander.Content, StackPanel)
        Dim item = TryCast(expander.DataContext, EffectItemViewModel)
        If item Is Nothing OrElse panel.Children.Count > 0 Then Return

        Dim vst = TryCast(item.Effect, VstEffect)
        If vst IsNot Nothing Then
            ' The plug-in loads when audio starts, so both follow the effect's own notifications.
            Dim editorButton As New Button With {.Content = "Open editor", .HorizontalAlignment = HorizontalAlignment.Left, .Tag = vst}
            editorButton.SetBinding(Button.IsEnabledProperty, New Binding("HasEditor") With {.Source = vst})
            AddHandler editorButton.Click, AddressOf OpenVstEditor_Click
            panel.Children.Add(editorButton)
            Dim parameters As New ItemsControl With {.ItemTemplate = DirectCast(FindResource("VstParameterTemplate"), DataTemplate)}
            parameters.SetBinding(ItemsControl.ItemsSourceProperty, New Binding("Parameters") With {.Source = vst})
            panel.Children.Add(parameters)
            Return
        End If

        ' The settings a preset saves are the effect's own settings.
        For Each p In MainViewModel.GetPresetProperties(item.Effect.GetType())
            Dim editor As FrameworkElement
            Dim target As DependencyProperty
            If p.PropertyType Is GetType(Boolean) Then
                editor = New CheckBox()
                target = CheckBox.IsCheckedProperty
            ElseIf p.PropertyType.IsEnum Then
                editor = New ComboBox With {.ItemsSource = [Enum].GetValues(p.PropertyType)}
                target = ComboBox.SelectedItemProperty
            Else
                editor = New TextBox()
                target = TextBox.TextProperty
            End If
            editor.SetBinding(target, New Binding(p.Name) With {.Source = item.Effect, .Mode = BindingMode.TwoWay})
            Dim row As New DockPanel With {.Margin = New Thickness(0, 0, 0, 2)}
            row.Children.Add(New TextBlock With {.Text = p.Name, .Width = 160})
            row.Children.Add(editor)
            panel.Children.Add(row)
        Next
    End Sub

    ''' <summary>
    ''' Shows the plug-in's own editor in a window of its own. The editor is taken out of the
    ''' window before it closes, so the plug-in's editor can be shown again later.
    ''' </summary>
    Private Sub OpenVstEditor_Click(sender As Object, e As RoutedEventArgs)
        Dim vst = DirectCast(DirectCast(sender, Button).Tag, VstEffect)
        If vst.EditorVisible Then Return
        vst.EditorVisible = True
        Dim w As New Window With {.Title = vst.Name, .Owner = Me, .SizeToContent = SizeToContent.WidthAndHeight,
                                  .ResizeMode = ResizeMode.NoResize, .Content = vst.EditorControl}
        AddHandler w.Closing, Sub()
                                  w.Content = Nothing
                                  vst.EditorVisible = False
                              End Sub
        w.Show()
    End Sub

    Private Sub AddVst_Click(sender As Object, e As RoutedEventArgs)
        ' AddVst asks for the plug-in file itself.
        _vm.AddVst()
    End Sub

    Private Sub SavePreset_Click(sender As Object, e As RoutedEventArgs)
        Dim dlg As New SaveFileDialog With {.Filter = "Chain preset (*.json)|*.json", .Title = "Save chain preset"}
        If dlg.ShowDialog(Me) <> True Then Return
        Try
            _vm.SavePreset(dlg.FileName)
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, "Save preset", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub LoadPreset_Click(sender As Object, e As RoutedEventArgs)
        Dim dlg As New OpenFileDialog With {.Filter = "Chain preset (*.json)|*.json|All files|*.*", .Title = "Load chain preset"}
        If dlg.ShowDialog(Me) <> True Then Return
        Try
            _vm.LoadPreset(dlg.FileName)
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, "Load preset", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ' ── Voice ───────────────────────────────────────────────────────────────

    Private Async Sub FindKey_Click(sender As Object, e As RoutedEventArgs)
        ' The result and progress are shown through KeyDetectStatus.
        Await _vm.DetectKeyFromSingingAsync()
    End Sub

    ' ── Cover mode ──────────────────────────────────────────────────────────

    Private Async Sub LoadTrack_Click(sender As Object, e As RoutedEventArgs)
        Dim dlg As New OpenFileDialog With {
            .Filter = "Audio files|*.mp3;*.wav;*.m4a;*.aac;*.wma;*.flac;*.aiff|All files|*.*",
            .Title = "Load backing track"
        }
        If dlg.ShowDialog(Me) <> True Then Return
        Try
            Await _vm.LoadTrackAsync(dlg.FileName)
        Catch ex As Exception
            MessageBox.Show(Me, "The track could not be loaded: " & ex.Message, "Backing track", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub PlayPauseTrack_Click(sender As Object, e As RoutedEventArgs)
        _vm.PlayPauseTrack()
    End Sub

    Private Sub StopTrack_Click(sender As Object, e As RoutedEventArgs)
        _vm.StopTrack()
    End Sub

    Private Sub UseTrackKey_Click(sender As Object, e As RoutedEventArgs)
        _vm.UseTrackKey()
    End Sub

    Private Sub StartTake_Click(sender As Object, e As RoutedEventArgs)
        ' A take that cannot start says why through TakeStatus or the licence window.
        _vm.StartTake()
    End Sub

    Private Sub FinishTake_Click(sender As Object, e As RoutedEventArgs)
        _vm.FinishTake()
    End Sub

    Private Sub OpenTakesFolder_Click(sender As Object, e As RoutedEventArgs)
        _vm.OpenTakesFolder()
    End Sub

    ' ── Recording ───────────────────────────────────────────────────────────

    Private Function PickWavPath(title As String) As String
        Dim dlg As New SaveFileDialog With {.Filter = "WAV file (*.wav)|*.wav", .Title = title}
        Return If(dlg.ShowDialog(Me) = True, dlg.FileName, Nothing)
    End Function

    Private Sub BrowsePre_Click(sender As Object, e As RoutedEventArgs)
        Dim path = PickWavPath("Record the dry voice to")
        If path IsNot Nothing Then _vm.PreRecordPath = path
    End Sub

    Private Sub BrowsePost_Click(sender As Object, e As RoutedEventArgs)
        Dim path = PickWavPath("Record the processed voice to")
        If path IsNot Nothing Then _vm.PostRecordPath = path
    End Sub

    Private Sub PlayPre_Click(sender As Object, e As RoutedEventArgs)
        _vm.PlayPreRecording()
    End Sub

    Private Sub PlayPost_Click(sender As Object, e As RoutedEventArgs)
        _vm.PlayPostRecording()
    End Sub

    ' ── Pedalboard ──────────────────────────────────────────────────────────

    Private Shared Function PedalIndex(sender As Object) As Integer
        Dim slot = TryCast(ItemOf(sender), PedalSlot)
        Return If(slot Is Nothing, -1, slot.Index)
    End Function

    Private Sub ActivatePedal_Click(sender As Object, e As RoutedEventArgs)
        _vm.ActivatePedal(PedalIndex(sender))
    End Sub

    Private Sub SaveToPedal_Click(sender As Object, e As RoutedEventArgs)
        Dim name = If(String.IsNullOrWhiteSpace(PedalNameBox.Text), _vm.SuggestedPedalName, PedalNameBox.Text)
        _vm.SaveToPedal(PedalIndex(sender), name)
    End Sub

    Private Sub RenamePedal_Click(sender As Object, e As RoutedEventArgs)
        _vm.RenamePedal(PedalIndex(sender), PedalNameBox.Text)
    End Sub

    Private Sub ClearPedal_Click(sender As Object, e As RoutedEventArgs)
        _vm.ClearPedal(PedalIndex(sender))
    End Sub

    Private Sub LearnPedal_Click(sender As Object, e As RoutedEventArgs)
        ' Opens the MIDI window with learn armed on this pedal.
        Dim w As New MidiSettingsWindow(_vm, PedalIndex(sender)) With {.Owner = Me}
        w.ShowDialog()
    End Sub

End Class
