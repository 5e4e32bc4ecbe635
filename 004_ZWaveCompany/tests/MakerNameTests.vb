' Tests ZW_Company's naming of maker codes: code 881 yields short and long names, and
' Express_Controls with arguments 4 and 1 takes BravoBex's long name, unlike 4 and 2. An unlisted
' code such as 13 yields an empty name.
Imports Xunit
Imports ZWave_Company

Public Class MakerNameTests

    <Fact>
    Public Sub MakerCodeGivesItsNames()
        Dim maker As ZW_Company.MFG = CType(881, ZW_Company.MFG)
        Assert.Equal("Aeotec", ZW_Company.NameShort(maker))
        Assert.Equal("Aeotec Limited", ZW_Company.NameLong(maker))
    End Sub

    <Fact>
    Public Sub OneProductOfExpressControlsIsNamedAsTheOtherMaker()
        Dim maker As ZW_Company.MFG = ZW_Company.MFG.Express_Controls
        Assert.Equal(ZW_Company.MFG.BravoBex.LongName, ZW_Company.NameLong(maker, 4, 1))
        Assert.NotEqual(ZW_Company.NameLong(maker, 4, 1), ZW_Company.NameLong(maker, 4, 2))
    End Sub

    <Fact>
    Public Sub UnlistedCodeHasNoName()
        Assert.Equal("", CType(13, ZW_Company.MFG).ShortName)
    End Sub

End Class
