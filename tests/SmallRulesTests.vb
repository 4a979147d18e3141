Imports HelpersAutoprov

Public Class SmallRulesTests

    <Fact>
    Public Sub AprDate_FormatsWithHyphensAndMapsUnsetDate()
        ' Date and time are joined by T, and the time parts are separated by hyphens instead of
        ' colons.
        Assert.Equal("2026-03-04T05-06-07", Formatting.AprDate(New Date(2026, 3, 4, 5, 6, 7)))
        ' An unset date (Nothing) is mapped to a fixed date instead of being formatted as it is.
        Assert.Equal("1899-12-31T00-00-00", Formatting.AprDate(Nothing))
    End Sub

    <Fact>
    Public Sub IsValidCpuId_MatchesOneSharedIdButNotTheZeroId()
        ' IDs are lists separated by semicolons, and one ID in common (BB) is enough for a match.
        Assert.True(Common.IsValidCpuId("AA;BB", "CC;BB"))
        Assert.False(Common.IsValidCpuId("0000000000000000", "0000000000000000"))
        Assert.False(Common.IsValidCpuId("AA", "BB"))
    End Sub

    <Fact>
    Public Sub IsMelvaRex_MatchesTheListExactly_SuperAdminIsBelowDealer()
        Assert.True(Common.IsMelvaRex("www.myprovisioning.de"))
        ' The name must equal an entry in the list, and Nothing gives False instead of throwing.
        Assert.False(Common.IsMelvaRex("MelvaRex"))
        Assert.False(Common.IsMelvaRex(Nothing))
        ' Agent type 0 passes but Dealer does not, and the user name must match as well.
        Assert.True(Common.IsMelvaRexSuperAdmin("melvarex", CType(0, Enums.AgentType)))
        Assert.False(Common.IsMelvaRexSuperAdmin("melvarex", Enums.AgentType.Dealer))
        Assert.False(Common.IsMelvaRexSuperAdmin("customer", CType(0, Enums.AgentType)))
    End Sub

    <Fact>
    Public Sub System_GetFilePath_KeepsDrivePathsAndPutsOthersUnderTheApplication()
        Using New PageRequest("/Autoprov2016", "license.aspx")
            ' Paths with a drive stay unchanged. A relative path is joined under the application's
            ' physical folder with "/", and "ab" comes back unchanged.
            Assert.Equal("C:\data\x.xml", Common.System_GetFilePath("C:\data\x.xml"))
            Assert.Equal(Path.Combine(Root, "web") & "/App_Data\x.xml", Common.System_GetFilePath("App_Data\x.xml"))
            Assert.Equal("ab", Common.System_GetFilePath("ab"))
        End Using
    End Sub

    <Fact>
    Public Sub GetTableName_IsTheMemberName()
        Assert.Equal("ninja_keys_license_codes_phoneids", DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_codes_phoneids))
        ' An enum value with no member gives Nothing instead of a number as text.
        Assert.Null(DB.GetTableName(CType(9999, AutoprovConsts.dbTables)))
    End Sub

End Class
