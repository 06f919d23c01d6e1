' Stand-in for the client of the Prilerio.Licensing library, which asks its licence server to
' activate, validate and deactivate a key. There is no licence server here, so it always refuses:
' no key activates, nothing validates, there is no licence to deactivate, and the status stays
' Unlicensed. Each answer is kept as the status's message.

Public Class LicenseClient

    Private _status As New LicenseStatus(LicenseState.Unlicensed, "Not licensed.")

    Public ReadOnly Property Status As LicenseStatus
        Get
            Return _status
        End Get
    End Property

    Public Function ActivateAsync(key As String) As Task(Of LicenseResult)
        Return Refuse("The licence server could not be reached, so the key was not activated.")
    End Function

    Public Function ValidateAsync() As Task(Of LicenseResult)
        Return Refuse("There is no activated licence on this computer to check.")
    End Function

    Public Function DeactivateAsync() As Task(Of LicenseResult)
        Return Refuse("There is no licence on this computer to deactivate.")
    End Function

    Private Function Refuse(message As String) As Task(Of LicenseResult)
        _status = New LicenseStatus(LicenseState.Unlicensed, message)
        Return Task.FromResult(New LicenseResult(False, message))
    End Function

End Class
