Imports ServerManager
Imports Xunit

Public Class SettingEncTests

    <Fact>
    Public Sub StoredPassword_ReadsBackWithTheSameKeyOnly()
        Dim stored As String = modSettingEnc.EncryptStr("s3cret", "OM")
        Assert.NotEqual("s3cret", stored)
        Assert.Equal("s3cret", modSettingEnc.DecryptStr(stored, "OM"))
        Assert.NotEqual("s3cret", modSettingEnc.DecryptStr(stored, "other"))
    End Sub

End Class
