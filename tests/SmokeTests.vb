Public Class SmokeTests
    <Fact>
    Public Sub Runs()
        Assert.True(UtilityLibrary.CommonUtility.isFileName("a.png"))
    End Sub
End Class
