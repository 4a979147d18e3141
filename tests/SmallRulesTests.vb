Imports HelpersAutoprov

Public Class SmallRulesTests

    <Fact>
    Public Sub AprDate_FormatsWithHyphensAndMapsUnsetDate()
        Assert.Equal("2026-03-04T05-06-07", Formatting.AprDate(New Date(2026, 3, 4, 5, 6, 7)))
        Assert.Equal("1899-12-31T00-00-00", Formatting.AprDate(Nothing))
    End Sub

    <Fact>
    Public Sub IsValidCpuId_MatchesOneSharedIdButNotTheZeroId()
        Assert.True(Common.IsValidCpuId("AA;BB", "CC;BB"))
        Assert.False(Common.IsValidCpuId("0000000000000000", "0000000000000000"))
        Assert.False(Common.IsValidCpuId("AA", "BB"))
    End Sub

End Class
