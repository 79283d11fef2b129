Imports Xunit
Imports quadelio

Public Class GeneralTests
    <Fact>
    Public Sub RoundTakesHalfAwayFromZero()
        Assert.Equal(13.0, General.Misc.Round(12.5, 0))
        Assert.Equal(-1.3, General.Misc.Round(-1.25, 1))
    End Sub
End Class
