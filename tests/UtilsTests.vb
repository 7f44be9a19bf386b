Imports Xunit

Public Class UtilsTests
    <Fact>
    Public Sub FormatSizeFromByteStepsBy1024AndRounds()
        Assert.Equal("1023 B", Utils.Utils.FormatSizeFromByte(1023, 2))
        Assert.Equal("1.5 KB", Utils.Utils.FormatSizeFromByte(1536, 2))
        ' 1153434 / 1048576 is about 1.1000, so one decimal gives 1.1 MB; 25490000 / 1048576 is
        ' about 24.309, giving 24.31.
        Assert.Equal("1.1 MB", Utils.Utils.FormatSizeFromByte(1153434, 1))
        Assert.Equal("24.31 MB", Utils.Utils.FormatSizeFromByte(25490000, 2))
        ' 2199023255552 is 2^41 bytes; GB is the top unit, so it shows as 2048 GB.
        Assert.Equal("2048 GB", Utils.Utils.FormatSizeFromByte(2199023255552, 2))
    End Sub

    <Fact>
    Public Sub Md5IsHexOfUtf8Text()
        Assert.Equal("5d41402abc4b2a76b9719d911017c592", Utils.Utils.md5("hello", 32))
    End Sub

    <Fact>
    Public Sub GetLangFallsBackToDefaultOnlyWhenKeyIsNotSet()
        ' Lang's items are shared, so this text stays set for later tests in the same process.
        Utils.Lang.SetLang("button_cancel", "Abbrechen")
        Assert.Equal("Abbrechen", Utils.Lang.GetLang("button_cancel", "Cancel"))
        Assert.Equal("Updates are being installed...", Utils.Lang.GetLang("no_such_text", "Updates are being installed..."))
    End Sub

    <Fact>
    Public Sub Base64DecoderReadsUtf8()
        Assert.Equal("Mise à jour 更新", Utils.Base64.Decoder("TWlzZSDDoCBqb3VyIOabtOaWsA=="))
    End Sub
End Class
