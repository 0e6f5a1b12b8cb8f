Imports Xunit

Public Class ItemConfigTests
    Private ReadOnly row As New Global.ItemConfig.ItemConfig()

    <Fact>
    Public Sub SettingHexWritesTheRowAfterSetDefault()
        row.SetDefault()
        row.ReadPos = 10
        row.ReadBytes = 4
        Assert.Equal("0A04010000000000", row.SettingHex())
    End Sub
End Class
