Imports Prilerio.Licensing

''' <summary>
''' The program's one licensing client, shared by the main view model and the licence window.
''' Status is read from the client each time, so it shows the client's last answer.
''' </summary>
Public Class AppLicense

    Public Shared ReadOnly Property Client As LicenseClient
    ''' <summary>Why licensing could not start; Nothing when it started.</summary>
    Public Shared ReadOnly Property InitError As String
    Public Shared ReadOnly Property RecheckEvery As TimeSpan = TimeSpan.FromHours(1)

    Public Shared Event StatusChanged As EventHandler

    Shared Sub New()
        Try
            _Client = New LicenseClient()
        Catch ex As Exception
            _InitError = ex.Message
        End Try
    End Sub

    Public Shared ReadOnly Property Status As LicenseStatus
        Get
            Return Client?.Status
        End Get
    End Property

    Public Shared ReadOnly Property IsPro As Boolean
        Get
            Dim st = Status
            Return st IsNot Nothing AndAlso st.IsLicensed
        End Get
    End Property

    Public Shared Function BadgeText() As String
        Return If(IsPro, "Pro", "Free version")
    End Function

    ''' <summary>Asks the client to validate the licence, then tells listeners the status may have changed.</summary>
    Public Shared Async Function RefreshAsync() As Task
        If Client Is Nothing Then Return
        Await Client.ValidateAsync()
        RaiseEvent StatusChanged(Nothing, EventArgs.Empty)
    End Function

End Class
