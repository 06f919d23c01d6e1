Public Class SmokeTests
    <Fact>
    Public Sub PeakSmootherHoldsAPeak()
        Dim p As New PeakSmoother(0.25F)
        Assert.True(p.Update(0.5F, 0.01F) > 0F)
    End Sub
End Class
