''' <summary>
''' Checks licence part lookup, expiry, record-count limits and developer rights against licences
''' built in memory. The License helper wraps the given parts in a PartsInfo. Expiry dates are
''' written relative to today in yyyy-MM-dd form, so the outcomes hold on whatever day the tests
''' run.
''' </summary>
Public Class LicenseTests

    Private Shared Function License(ParamArray parts() As PartInfo) As LicenseInfo
        Return New LicenseInfo With {.AvailableParts = New PartsInfo With {.AvailableParts = parts}}
    End Function

    <Fact>
    Public Sub PartExpiry()
        ' A part expiring yesterday or today counts as expired, and one expiring in 30 days is
        ' valid. A part with no date reads back as Never and passes.
        Dim lic As LicenseInfo = License(
            New PartInfo With {.ID = "00001", .Expires = Today.AddDays(-1).ToString("yyyy-MM-dd")},
            New PartInfo With {.ID = "00002", .Expires = Today.ToString("yyyy-MM-dd")},
            New PartInfo With {.ID = "00003", .Expires = Today.AddDays(30).ToString("yyyy-MM-dd")},
            New PartInfo With {.ID = "00004"})
        Assert.Equal("Never", LicenseHelper.LicensePart(lic, "00004").Expires)
        For Each id As String In {"00001", "00002"}
            Assert.Throws(Of Exception)(Sub() LicenseHelper.CheckPartExpiry(id, lic))
            Assert.False(LicenseHelper.CheckExpiry(id, lic))
        Next
        For Each id As String In {"00003", "00004"}
            LicenseHelper.CheckPartExpiry(id, lic)
            Assert.True(LicenseHelper.CheckExpiry(id, lic))
        Next
        ' An unknown part ID passes CheckPartExpiry without throwing, yet CheckExpiry returns
        ' False for it.
        LicenseHelper.CheckPartExpiry("99999", lic)
        Assert.False(LicenseHelper.CheckExpiry("99999", lic))
    End Sub

    <Fact>
    Public Sub PartsAndAmounts()
        Dim lic As LicenseInfo = License(New PartInfo With {.ID = "00001", .Name = "Base", .Amount = "2", .PageAmount = "1"})
        ' The part is resolved from the ID at the start of the text, here 00001 before the markup.
        ' A missing ID or a Nothing licence gives Nothing.
        Assert.Equal("Base", LicenseHelper.GetPartFromXML("00001<Table/>", lic).Name)
        Assert.Null(LicenseHelper.LicensePart(lic, "00002"))
        Assert.Null(LicenseHelper.LicensePart(Nothing, "00001"))
        Dim two As New List(Of RecordInfo) From {New RecordInfo, New RecordInfo}
        ' Amount 2 allows two table records, while PageAmount 1 rejects the same two for pages. A
        ' third record then exceeds the table limit. Part 00002 is not in the licence, so its
        ' check does not throw.
        LicenseHelper.CheckTableAmountInLicense("00001", two, lic)
        Assert.Throws(Of Exception)(Sub() LicenseHelper.CheckPageAmountInLicense("00001", two, lic))
        two.Add(New RecordInfo)
        Assert.Throws(Of Exception)(Sub() LicenseHelper.CheckTableAmountInLicense("00001", two, lic))
        LicenseHelper.CheckTableAmountInLicense("00002", two, lic)
    End Sub

    <Fact>
    Public Sub DeveloperChecks()
        Dim lic As LicenseInfo = License(New PartInfo With {.ID = "00001", .Developer = "True"}, New PartInfo With {.ID = "00002", .Developer = "False"})
        ' Part 00001 has Developer True, so tables and pages pass. An object with no LicensePart
        ' also passes, while part 00002 with Developer False throws for both kinds.
        LicenseHelper.CheckDeveloperInLicense(New TableInfo With {.LicensePart = "00001"}, lic)
        LicenseHelper.CheckDeveloperInLicense(New PageInfo With {.LicensePart = "00001"}, lic)
        LicenseHelper.CheckDeveloperInLicense(New TableInfo, lic)
        Assert.Throws(Of Exception)(Sub() LicenseHelper.CheckDeveloperInLicense(New TableInfo With {.LicensePart = "00002"}, lic))
        Assert.Throws(Of Exception)(Sub() LicenseHelper.CheckDeveloperInLicense(New PageInfo With {.LicensePart = "00002"}, lic))
        Assert.True(InfoHelper.CheckDeveloper("00001", lic))
        ' With the third argument False, a non-developer part or an unknown part returns False
        ' instead of throwing.
        Assert.False(InfoHelper.CheckDeveloper("00002", lic, False))
        Assert.False(InfoHelper.CheckDeveloper("00003", lic, False))
        Assert.Throws(Of Exception)(Function() InfoHelper.CheckDeveloper("00002", lic))
        Assert.Throws(Of Exception)(Function() InfoHelper.CheckDeveloper("00003", lic))
        ' With True, GetPart returns Nothing for part 00002, whose Developer is False.
        Assert.NotNull(lic.GetPart("00001", True))
        Assert.Null(lic.GetPart("00002", True))
    End Sub

End Class
