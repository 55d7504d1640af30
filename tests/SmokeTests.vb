Public Class SmokeTests
    <Fact>
    Public Sub CalculateFormCreates()
        Using f As New InterestApp_After.Calculate()
            Assert.NotNull(f)
        End Using
    End Sub
End Class
