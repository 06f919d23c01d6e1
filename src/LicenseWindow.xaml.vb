' Code-behind for the licence dialog, which shows the current licence state and lets the user
' activate a key, re-check it, deactivate it, or open the vendor's purchase and account pages.
' Refresh rebuilds every panel, headline and button state from AppLicense.Status,
' AppLicense.InitError and the _busy flag, so each change of state ends with a call to it. The
' activate, check and deactivate handlers all send their client call through RunAsync. RunAsync
' marks the page busy, clears old errors, awaits the call, reports any exception, then has the
' view model reapply the licence state and refreshes the page.
Imports System.Windows
Imports System.Windows.Input
Imports Prilerio.Licensing

Partial Public Class LicenseWindow

    ''' <summary>
    ''' After each licence operation, RunAsync asks this view model to apply the new licence state
    ''' to the rest of the app.
    ''' </summary>
    Private ReadOnly _vm As MainViewModel
    ''' <summary>
    ''' True while RunAsync awaits a client call; Refresh reads it to disable the key box and action
    ''' buttons.
    ''' </summary>
    Private _busy As Boolean

    ''' <summary>feature = the Pro thing the user bumped into (Nothing = opened
    ''' from the menu/nag). It becomes the reason line at the top.</summary>
    Public Sub New(vm As MainViewModel, Optional feature As String = Nothing)
        InitializeComponent()
        _vm = vm
        ' A missing or blank feature leaves the reason line unchanged.
        If Not String.IsNullOrWhiteSpace(feature) Then
            ReasonText.Text = $"{feature} is part of Phantom Syren Pro."
            ReasonText.Visibility = Visibility.Visible
        End If
        ' Runs before Loaded fires, so ActivatePanel's visibility is already set when the Loaded
        ' handler checks it.
        Refresh()

        AddHandler Loaded, Sub()
                               ' Focus on the key box when there's a box to type into.
                               If ActivatePanel.Visibility = Visibility.Visible Then
                                   KeyBox.Focus()
                               End If
                           End Sub
    End Sub

    ' ── Page state ──────────────────────────────────────────────────────────

    Private Sub Refresh()
        Dim initError = AppLicense.InitError
        Dim st = AppLicense.Status
        ' A null status counts as not activated, so the page shows its free-version layout.
        Dim activated = st IsNot Nothing AndAlso st.IsLicensed

        ' An activated licence hides the feature card, the key entry and Buy, and shows
        ' Deactivate.
        FeaturesCard.Visibility = If(activated, Visibility.Collapsed, Visibility.Visible)
        ActivatePanel.Visibility = If(activated, Visibility.Collapsed, Visibility.Visible)
        ' A licence that still needs verifying gets the Check button too.
        LicensedPanel.Visibility = If(activated OrElse (st IsNot Nothing AndAlso st.State = LicenseState.Verified),
                                      Visibility.Visible, Visibility.Collapsed)
        DeactivateButton.Visibility = If(activated, Visibility.Visible, Visibility.Collapsed)
        BuyButton.Visibility = If(activated, Visibility.Collapsed, Visibility.Visible)

        ' Headline + note under the card.
        If initError IsNot Nothing Then
            ' An initialisation error takes priority over any status, even a licensed one.
            StatusTitle.Text = "Licensing unavailable"
            StatusText.Text = initError
        ElseIf st Is Nothing Then
            StatusTitle.Text = "Free version"
            StatusText.Text = ""
        Else
            Select Case st.State
                Case LicenseState.Activated : StatusTitle.Text = "✓ Pro is active on this PC"
                Case LicenseState.Verified : StatusTitle.Text = "Licence needs to be verified"
                Case LicenseState.Expired : StatusTitle.Text = "Licence no longer valid"
                Case Else : StatusTitle.Text = "Free version"
            End Select
            ' Unlicensed gets a fixed prompt, while every other state shows the client's own
            ' message.
            StatusText.Text =
                If(st.State = LicenseState.Unlicensed, "Enter your licence key to unlock Pro on this computer.", st.Message)
        End If

        ' Licence details, only relevant once a key is active.
        If activated Then
            Dim lines As New List(Of String) From {$"Key: {st.MaskedKey}"}
            If Not String.IsNullOrWhiteSpace(st.Tier) Then lines.Add($"Edition: {st.Tier}")
            ' A seat total of zero means unlimited; for example, 2 used of 5 prints "Computers: 2
            ' of 5".
            lines.Add(If(st.SeatsTotal = 0,
                         $"Computers: {st.SeatsUsed} (unlimited)",
                         $"Computers: {st.SeatsUsed} of {st.SeatsTotal}"))
            If st.ExpiresAt.HasValue Then
                ' The expiry is converted to local time before it is formatted as day, short month
                ' and year.
                lines.Add($"Works offline until {st.ExpiresAt.Value.ToLocalTime():d MMM yyyy} (renews automatically when online)")
            End If
            DetailsText.Text = String.Join(Environment.NewLine, lines)
            DetailsText.Visibility = Visibility.Visible
        Else
            DetailsText.Visibility = Visibility.Collapsed
        End If

        ' Activate and Check also stay disabled after an initialisation error, while Deactivate
        ' and the key box depend only on _busy.
        ActivateButton.IsEnabled = Not _busy AndAlso initError Is Nothing
        CheckButton.IsEnabled = Not _busy AndAlso initError Is Nothing
        DeactivateButton.IsEnabled = Not _busy
        KeyBox.IsEnabled = Not _busy
    End Sub

    Private Sub ShowError(message As String)
        ErrorText.Text = message
        ' Passing Nothing or an empty string hides the error line, which is how RunAsync clears a
        ' stale error.
        ErrorText.Visibility = If(String.IsNullOrEmpty(message), Visibility.Collapsed, Visibility.Visible)
    End Sub

    ' ── Buttons ─────────────────────────────────────────────────────────────

    Private Sub Buy_Click(sender As Object, e As RoutedEventArgs)
        OpenUrl("https://vendor.example/?p=50")
    End Sub

    Private Sub Account_Click(sender As Object, e As RoutedEventArgs)
        OpenUrl("https://vendor.example/my-account/software-vault/")
    End Sub

    Private Sub OpenUrl(url As String)
        Try
            ' UseShellExecute makes the shell open the address with its default handler rather
            ' than run it as a program.
            Process.Start(New ProcessStartInfo(url) With {.UseShellExecute = True})
        Catch ex As Exception
            ' No default browser: show the address instead.
            ShowError("Couldn't open the browser. Visit " & url)
        End Try
    End Sub

    Private Sub Close_Click(sender As Object, e As RoutedEventArgs)
        Close()
    End Sub

    ' ── Activate / check / deactivate ──────────────────────────────────────

    Private Async Function RunAsync(work As Func(Of Task(Of LicenseResult))) As Task(Of LicenseResult)
        ' The busy flag is set and Refresh is called before the await, so the controls are
        ' disabled while the request runs.
        _busy = True
        ShowError(Nothing)
        Cursor = Cursors.Wait
        Refresh()
        Try
            Return Await work()
        Catch ex As Exception
            ShowError("Something went wrong: " & ex.Message)
            ' Nothing tells the caller that the error has already been shown, so it returns
            ' without adding another message.
            Return Nothing
        Finally
            _busy = False
            Cursor = Nothing
            ' Because this is in Finally, it runs after both success and failure, so the app state
            ' is re-synced and the controls re-enabled either way.
            _vm.ApplyLicenseState()
            Refresh()
        End Try
    End Function

    Private Async Sub Activate_Click(sender As Object, e As RoutedEventArgs)
        Dim key = KeyBox.Text.Trim()
        If key.Length = 0 Then
            ShowError("Paste your licence key first.")
            Return
        End If
        Dim client = AppLicense.Client
        ' Without a client the click does nothing and shows no message.
        If client Is Nothing Then Return

        Dim result = Await RunAsync(Function() client.ActivateAsync(key))
        If result Is Nothing Then Return

        If result.Success Then
            ' The panels themselves were already switched by the Refresh inside RunAsync.
            KeyBox.Clear()
            ReasonText.Visibility = Visibility.Collapsed
        Else
            ShowError(result.Message)
        End If
    End Sub

    Private Async Sub Check_Click(sender As Object, e As RoutedEventArgs)
        Dim client = AppLicense.Client
        If client Is Nothing Then Return
        Dim result = Await RunAsync(Function() client.ValidateAsync())
        ' A successful check needs no message because the refreshed headline already shows the
        ' outcome.
        If result IsNot Nothing AndAlso Not result.Success Then ShowError(result.Message)
    End Sub

    Private Async Sub Deactivate_Click(sender As Object, e As RoutedEventArgs)
        ' Only OK continues; Cancel or closing the box leaves the licence in place.
        If MessageBox.Show(Me,
                           "Remove Pro from this computer? You can activate it again later with the same key.",
                           "Deactivate", MessageBoxButton.OKCancel, MessageBoxImage.Question) <> MessageBoxResult.OK Then
            Return
        End If
        Dim client = AppLicense.Client
        If client Is Nothing Then Return
        Dim result = Await RunAsync(Function() client.DeactivateAsync())
        If result IsNot Nothing AndAlso Not result.Success Then ShowError(result.Message)
    End Sub

End Class
