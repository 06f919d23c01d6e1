' Stand-in for the licence state, result and status types of the Prilerio.Licensing library: only
' the members the program reads.

Public Enum LicenseState
    Unlicensed
    Activated
    Verified
    Expired
End Enum

Public Class LicenseResult
    Public ReadOnly Property Success As Boolean
    Public ReadOnly Property Message As String

    Public Sub New(success As Boolean, message As String)
        Me.Success = success
        Me.Message = message
    End Sub
End Class

Public Class LicenseStatus
    Public ReadOnly Property State As LicenseState
    Public ReadOnly Property Message As String
    Public ReadOnly Property MaskedKey As String
    Public ReadOnly Property Tier As String
    Public ReadOnly Property SeatsTotal As Integer
    Public ReadOnly Property SeatsUsed As Integer
    Public ReadOnly Property ExpiresAt As DateTimeOffset?

    Public ReadOnly Property IsLicensed As Boolean
        Get
            Return State = LicenseState.Activated
        End Get
    End Property

    Public Sub New(state As LicenseState, message As String)
        Me.State = state
        Me.Message = message
    End Sub
End Class
