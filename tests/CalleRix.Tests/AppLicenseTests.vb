''' <summary>
''' Checks that activating a licence key is refused with a non-empty message, which becomes the
''' current status's message, and that a later refresh raises StatusChanged while the program stays
''' on the free version.
''' </summary>
Public Class AppLicenseTests
    <Fact>
    Public Async Function AKeyIsRefusedAndTheProgramStaysFree() As Task
        Assert.Null(AppLicense.InitError)
        Dim result = Await AppLicense.Client.ActivateAsync("ABCD-1234-EFGH-5678")
        Assert.False(result.Success)
        Assert.False(String.IsNullOrWhiteSpace(result.Message))
        Assert.Equal(result.Message, AppLicense.Status.Message)

        Dim changed = False
        ' The handler is attached after activation, so only RefreshAsync can set changed.
        AddHandler AppLicense.StatusChanged, Sub() changed = True
        Await AppLicense.RefreshAsync()
        Assert.True(changed)
        Assert.False(AppLicense.IsPro)
        Assert.Equal("Free version", AppLicense.BadgeText())
    End Function
End Class
