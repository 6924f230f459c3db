Imports LabTech.Interfaces
Imports Xunit

Public Class PolicyTests
    Inherits BriteRenTest

    <Fact>
    Public Sub UsbWallKeyIsServedUntilLocationUndo()
        Dim key As String = NewKey()
        Dim config As IConfig = New clsConfig
        config.Initialize(Host)
        config.ProcessConfigData(FullConfig("1", key))
        Assert.Equal(key, ReadKeyFromPipe())
        Assert.Equal(key, ReadKeyFromPipe())

        TW_Undo.ExecuteLocationUndo("12", Host)
        Assert.Equal("True", StoreValue("LastPolicyStatus12"))
        Assert.Throws(Of TimeoutException)(Function() ReadKeyFromPipe())
    End Sub

    <Fact>
    Public Sub KeyComesFromServerWhenConfigHasNoneAndStopsWhenPolicyIsOff()
        Dim key As String = NewKey()
        Host.Reply = "<NewDataSet><Table><SiteKeyI>" & key & "</SiteKeyI></Table></NewDataSet>|||"
        Dim config As IConfig = New clsConfig
        config.Initialize(Host)
        config.ProcessConfigData(FullConfig("1", "Nothing"))
        Assert.Equal(key, ReadKeyFromPipe())

        config.ProcessConfigData(FullConfig("0", "Nothing"))
        Assert.Throws(Of TimeoutException)(Function() ReadKeyFromPipe())
    End Sub

    <Fact>
    Public Sub PolicyWithoutCodeIsNotApplied()
        Dim result As PolicyResult = BriteRenPolicy.PolicyAction(New Policy With {.ID = 3, .FieldName = "twnEnableUAC", .Value = "1"}, Host)
        Assert.False(result.MadeaChange)
        Assert.False(result.Failed)
        Assert.StartsWith("Not applied", result.Message)
    End Sub

    <Fact>
    Public Sub UsbWallWithoutAnyKeyFails()
        UseFips = True
        Dim result As PolicyResult = BriteRenPolicy.PolicyAction(New Policy With {.ID = 3, .FieldName = "twnEnableUsbWall", .Value = "1"}, Host)
        Assert.True(result.Failed)
        Assert.Throws(Of TimeoutException)(Function() ReadKeyFromPipe())
    End Sub
End Class

Public Class ServerDataTests
    Inherits BriteRenTest

    <Fact>
    Public Sub GetKeyReadsEachKeyType()
        Host.Reply = "<NewDataSet><Table><SiteKeyI>k1</SiteKeyI><SiteKeyII>k2</SiteKeyII><XferKey>k3</XferKey></Table></NewDataSet>|||"
        Using server As New ServerData
            Assert.Equal("k1", server.GetKey(Host, "I"))
            Assert.Equal("k2", server.GetKey(Host, "II"))
            Assert.Equal("k3", server.GetKey(Host, "III"))
        End Using
        Assert.Equal(3, Host.Calls)
    End Sub

    <Fact>
    Public Sub GetKeyRetriesBadFormatThreeTimesAndEmptyKeySixTimes()
        Using server As New ServerData
            Host.Reply = "no separator"
            Assert.Equal("", server.GetKey(Host, "I"))
            Assert.Equal(3, Host.Calls)

            Host.Calls = 0
            Host.Reply = "<NewDataSet><Table><SiteKeyI></SiteKeyI></Table></NewDataSet>|||"
            Assert.Equal("", server.GetKey(Host, "I"))
            Assert.Equal(6, Host.Calls)

            Assert.Equal("", server.GetKey(Nothing, "I"))
        End Using
    End Sub
End Class

Public Class TextConvertTests
    Inherits BriteRenTest

    <Fact>
    Public Sub RoundTripAndFailures()
        Dim key As String = NewKey()
        Using converter As New TWMath.TextConvert
            Dim secret As String = converter.CreateString("PEN-1", key)
            Assert.Equal(2, secret.Split(","c).Length)
            Assert.Equal("PEN-1", converter.ReadString(secret, key))
            Assert.Equal("", converter.ReadString(secret, NewKey()))
            Assert.Equal("", converter.ReadString(secret.Replace(",", ""), key))
            Assert.Equal("", converter.ReadString("", key))
        End Using
    End Sub
End Class
