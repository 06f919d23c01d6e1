Imports System.Windows
Imports System.Windows.Navigation

''' <summary>
''' A friendly three-step guided tour for first-time users: hear yourself
''' clearly, hear the processed voice in your headphones, and get it into the
''' app where you want to sound different (OBS, Discord, Zoom...).
'''
''' The wizard drives the same MainViewModel the rest of the app uses, so any
''' choice made here carries through to the main window. It mutes the app
''' while open so the user is never surprised by their own voice, and the mute
''' is released automatically when the wizard is closed.
''' </summary>
Partial Public Class SetupWizard
    Inherits Window

    Private ReadOnly _vm As MainViewModel
    ''' <summary>
    ''' ShowStep clamps this, so it is always 0 to 2; Back and Next rely on that.
    ''' </summary>
    Private _step As Integer = 0

    ''' <summary>
    ''' Indexed by _step, so it must hold exactly three entries, one per step panel.
    ''' </summary>
    Private ReadOnly _titles As String() = {
        "Your microphone",
        "Where your voice goes",
        "Pick your sound"
    }

    Public Sub New(vm As MainViewModel)
        InitializeComponent()
        _vm = vm
        DataContext = vm

        ' First, get the engine running so levels can actually be measured.
        _vm.TemporarilyMuted = True
        ' Mute is set before Start, so the engine never plays through the speakers while it spins
        ' up for level measurement.
        If Not _vm.IsRunning Then _vm.Start()
        ShowStep(0)
    End Sub

    Private Sub ShowStep(index As Integer)
        ' Clamping makes Back on the first step or Next past the last harmless; for example,
        ' ShowStep(-1) shows step 0.
        _step = Math.Max(0, Math.Min(2, index))
        Step1.Visibility = If(_step = 0, Visibility.Visible, Visibility.Collapsed)
        Step2.Visibility = If(_step = 1, Visibility.Visible, Visibility.Collapsed)
        Step3.Visibility = If(_step = 2, Visibility.Visible, Visibility.Collapsed)
        StepLabel.Text = $"Step {_step + 1} of 3"
        StepTitle.Text = _titles(_step)
        BackButton.IsEnabled = (_step > 0)
        NextButton.Content = If(_step = 2, "Finish", "Next")

        ' The user needs to hear what the processed voice sounds like on the
        ' final page; on the earlier pages the app stays muted so nothing plays
        ' out of their speakers unexpectedly.
        _vm.TemporarilyMuted = (_step < 2)

        ' Arrive at the cable step with a sensible default already in place so
        ' a first-time user who clicks Next got the right setup. On later
        ' visits, leave a choice they have already made alone.
        If _step = 1 AndAlso Not RouteCable.IsChecked AndAlso Not RouteDirect.IsChecked Then
            UpdateCableStatus(selectDefaultRoute:=True)
        ElseIf _step = 1 Then
            UpdateCableStatus(selectDefaultRoute:=False)
        End If
    End Sub

    ''' <summary>Looks for a virtual cable and reports what it found.</summary>
    ''' <param name="selectDefaultRoute">When True this is the wizard's first
    ''' visit, so also pick a route. When False the user is simply revisiting
    ''' the step and their choice is left exactly as they made it.</param>
    Private Sub UpdateCableStatus(selectDefaultRoute As Boolean)
        Dim cable As DeviceInfo = _vm.FindVirtualCable()
        If cable IsNot Nothing Then
            CableStatus.Text = $"✓ Found {cable.Name}. Your processed voice will be sent there." & Environment.NewLine &
                $"In OBS, Discord or Zoom, choose ""{RecordNameFor(cable)}"" as your microphone."
            CableStatus.Foreground = FindResource("Brush.Accent")
            CableInstall.Visibility = Visibility.Collapsed
            RescanButton.Visibility = Visibility.Collapsed
        Else
            CableStatus.Text = "No virtual audio cable found. A virtual cable lets OBS, Discord and other apps use Phantom Syren as a microphone."
            CableStatus.Foreground = FindResource("Brush.TextPrimary")
            CableInstall.Visibility = Visibility.Visible
            RescanButton.Visibility = Visibility.Visible
        End If

        If selectDefaultRoute Then
            ' Prefer a cable when one is present, otherwise send heard audio
            ' straight to the speakers.
            If cable IsNot Nothing OrElse _vm.OutputIsVirtualCable Then
                ' Checking a radio button raises Route_Changed, which shows the matching panel and
                ' moves the output.
                RouteCable.IsChecked = True
            Else
                RouteDirect.IsChecked = True
            End If
        ElseIf RouteCable.IsChecked AndAlso cable IsNot Nothing Then
            ' Revisiting the step (possibly after installing a cable) while the
            ' user has cable mode selected: keep the output on the cable they
            ' found, but never disturb a "Hear in my headphones" choice.
            _vm.SelectedOutputDevice = cable
        End If
    End Sub

    ''' <summary>The recording-device name minted alongside the cable's
    ''' playback end, so the user can pick the mic from a DAW- or
    ''' meeting-app-style device list.</summary>
    Private Shared Function RecordNameFor(cable As DeviceInfo) As String
        ' Matching is case-insensitive; a cable whose name contains neither substring gets the
        ' generic phrase.
        If cable.Name.IndexOf("CABLE Input", StringComparison.OrdinalIgnoreCase) >= 0 Then
            Return "CABLE Output"
        End If
        If cable.Name.IndexOf("Voicemeeter", StringComparison.OrdinalIgnoreCase) >= 0 Then
            Return "Voicemeeter Out"
        End If
        Return "the matching recording device"
    End Function

    Private Sub Route_Changed(sender As Object, e As RoutedEventArgs)
        Dim toCable As Boolean? = RouteCable.IsChecked

        CablePanel.Visibility = If(toCable, Visibility.Visible, Visibility.Collapsed)
        DirectPanel.Visibility = If(toCable, Visibility.Collapsed, Visibility.Visible)

        If toCable Then
            Dim cable As DeviceInfo = _vm.FindVirtualCable()
            ' When no cable is found, the output is left where it was.
            If cable IsNot Nothing Then
                _vm.SelectedOutputDevice = cable
            End If
        Else
            ' Direct listening: if the output is still a cable, get audio back
            ' onto the speakers.
            If _vm.OutputIsVirtualCable Then
                ' Prefer the monitor device when it has an Id, otherwise fall back to the first
                ' output that is not a virtual cable.
                _vm.SelectedOutputDevice = If(_vm.SelectedMonitorDevice IsNot Nothing AndAlso _vm.SelectedMonitorDevice.Id IsNot Nothing,
                    _vm.SelectedMonitorDevice,
                    _vm.OutputDevices.FirstOrDefault(Function(dev) Not _vm.IsVirtualCable(dev)))
                ' Cleared once it has been promoted to the main output, so the same device is not
                ' also used as the monitor.
                _vm.SelectedMonitorDevice = Nothing
            End If
        End If
    End Sub

    ''' <summary>Re-scans the audio devices, for a just-installed virtual
    ''' cable, and reports what was found.</summary>
    Private Sub Rescan_Click(sender As Object, e As RoutedEventArgs)
        _vm.RefreshDevices()
        ' False, so a rescan never overrides the route the user picked; only a cable-mode output
        ' is moved onto the found cable.
        UpdateCableStatus(selectDefaultRoute:=False)
    End Sub

    Private Sub OpenLink(sender As Object, e As RequestNavigateEventArgs)
        Try
            ' UseShellExecute hands the URL to the default browser; without it, Process.Start
            ' cannot open a URL. Failures are swallowed so the wizard stays open.
            Process.Start(New ProcessStartInfo(e.Uri.AbsoluteUri) With {.UseShellExecute = True})
        Catch
        End Try
        ' Marks the request handled so it goes no further.
        e.Handled = True
    End Sub

#Region "Auto level"

    ''' <summary>
    ''' Listens for a few seconds and sets the input gain from what we hear,
    ''' so nobody has to fiddle with a gain slider.
    ''' </summary>
    Private Async Sub AutoLevel_Click(sender As Object, e As RoutedEventArgs)
        ' Disabled so a second click cannot start an overlapping calibration; Finally re-enables
        ' it even if calibration throws.
        AutoLevelButton.IsEnabled = False
        Try
            ' Started before the countdown so listening and the on-screen count run together; the
            ' result is awaited afterwards.
            Dim calibration As Task(Of Double?) = _vm.CalibrateInputAsync(5.0)

            ' Keep the user informed while the engine listens, counting down.
            For remaining As Integer = 5 To 1 Step -1
                LevelStatus.Text = $"Listening… sing or talk at your loudest ({remaining})"
                ' The countdown is only a display; the real wait is the calibration task awaited
                ' below.
                Await Task.Delay(1000)
            Next

            Dim gainDb As Double? = Await calibration

            ' No value means calibration heard no usable signal.
            If gainDb.HasValue Then
                ' The format shows a sign except at zero; for example, 4.2 shows "+4.2", -1.5
                ' shows "-1.5" and 0 shows "0".
                LevelStatus.Text = $"✓ Done — input gain set to {gainDb.Value:+0.0;-0.0;0} dB. Your loudest notes now peak around -6 dB, leaving room before clipping."
            Else
                LevelStatus.Text = "Couldn't hear your microphone. Check it's the one selected above, plugged in and not muted in Windows, then try again."
            End If
        Finally
            AutoLevelButton.IsEnabled = True
        End Try
    End Sub

#End Region

    Private Sub Back_Click(sender As Object, e As RoutedEventArgs)
        ShowStep(_step - 1)
    End Sub

    Private Sub Next_Click(sender As Object, e As RoutedEventArgs)
        If _step < 2 Then
            ShowStep(_step + 1)
        Else
            ' Finish and Skip both just close; OnClosed does the saving, so every way of closing
            ' counts as completing first run.
            Close()
        End If
    End Sub

    Private Sub Skip_Click(sender As Object, e As RoutedEventArgs)
        Close()
    End Sub

    Protected Overrides Sub OnClosed(e As EventArgs)
        ' Runs on every close path, including Skip and the title-bar button, so the mute is always
        ' lifted and first run is marked done.
        _vm.TemporarilyMuted = False
        _vm.FirstRunCompleted = True
        _vm.SaveSettings()
        MyBase.OnClosed(e)
    End Sub

End Class
