Imports System.IO
Imports LabTech.Interfaces
Imports Xunit

Public Class PluginTests
    Inherits BriteRenTest

    <Fact>
    Public Sub AgentReadsPluginIdentity()
        Dim plugin As IPlugin = New PluginMain
        Assert.Equal("BriteRen", plugin.Name)
        Assert.Equal(2, plugin.Version)
        Assert.Contains(plugin.Author, plugin.About)
        Assert.True(plugin.IsCompatible(Nothing) And plugin.IsLicensed() And plugin.IsLicensed(Nothing) And plugin.Install(Nothing) And plugin.Remove(Nothing))
    End Sub

    <Fact>
    Public Sub ConfigStoresEachSection()
        Dim config As IConfig = New clsConfig
        config.Initialize(Host)
        Dim key As String = NewKey()
        Assert.True(config.ProcessConfigData(FullConfig("0", key)))

        Assert.Contains("<twnEnableUAC>1</twnEnableUAC>", StoreValue("XMLDataConfig"))
        Assert.Equal("1", ConfigData.Rows(0)("twnEnableUAC"))
        Assert.Contains("<ScHost>sc.test</ScHost>", StoreValue("ScInfo"))
        Dim scInfo As New Xml.XmlDocument
        scInfo.LoadXml(StoreValue("ScInfo"))
        Assert.Equal("https://sc.test/?a=1&b=2", scInfo.SelectSingleNode("//ScUrl").InnerText)
        Assert.Contains("<BadApp>a.exe</BadApp>" & vbCrLf & "<BadApp>b.exe</BadApp>", StoreValue("XMLBadware"))
        Assert.Contains("<serial>PEN-1</serial>" & vbCrLf & "<serial>PEN-2</serial>", StoreValue("XMLUsbPens"))
        Assert.Equal("Defender", StoreValue("AVScanOverride"))
        Assert.Equal("/quick", StoreValue("AVScanParameters"))
        Assert.Equal("WS", File.ReadAllText(Path.Combine(Dir, "LTSvc", "TWFWCfg.wfw")))
        Assert.Equal("SV", File.ReadAllText(Path.Combine(Dir, "LTSvc", "TWFWCfgSrv.wfw")))
        Assert.Contains("<Table7>CORP\svc</Table7>", StoreValue("ADExceptsDataConfig"))
        Assert.Equal("30", StoreValue("IsolateTimeout"))
        Assert.Equal("C", StoreValue("TWMMCustomPath"))
        Assert.Equal(key, _SiteKeyI)
        Assert.True(UseFips)
    End Sub

    <Fact>
    Public Sub LockedFirewallFileSkipsOnlyItsOwnSection()
        Dim config As IConfig = New clsConfig
        config.Initialize(Host)
        Using locked As New FileStream(Path.Combine(Dir, "LTSvc", "TWFWCfg.wfw"), FileMode.Create, FileAccess.ReadWrite, FileShare.None)
            Assert.True(config.ProcessConfigData(FullConfig("0", NewKey())))
        End Using
        Assert.Equal("SV", File.ReadAllText(Path.Combine(Dir, "LTSvc", "TWFWCfgSrv.wfw")))
        Assert.Equal("30", StoreValue("IsolateTimeout"))
        Assert.Contains("Policy twnEnableUAC=1", LogText())
    End Sub

    <Fact>
    Public Sub EmptyConfigIsStoredAndPolicyCheckRuns()
        Dim config As IConfig = New clsConfig
        config.Initialize(Host)
        Assert.True(config.ProcessConfigData("<NewDataSet><Table></Table></NewDataSet>"))
        Assert.Contains("<LocationId>9</LocationId>", StoreValue("XMLDataConfig"))
        Assert.Equal("0", ConfigData.Rows(0)("twnEnableUsbWall"))
        Assert.Contains("Policy twnEnableUAC=0: Not applied", LogText())
    End Sub

    <Fact>
    Public Sub NothingAndMissingSectionsKeepTheirRules()
        Dim config As IConfig = New clsConfig
        config.Initialize(Host)
        config.ProcessConfigData(FullConfig("0", NewKey()))
        ' "Nothing" in Table, Table1, Table2, Table5 and SiteKeyI; Table3, Table4, Table6, Table7
        ' and Table8's RmCustomPath missing.
        config.ProcessConfigData("<NewDataSet><Table><LocationId>Nothing</LocationId></Table><Table1><ScHost>Nothing</ScHost></Table1>" &
                                 "<Table2><BadApp>Nothing</BadApp></Table2><Table5><Cfg>Nothing</Cfg></Table5><Table8><UseFips>1</UseFips></Table8></NewDataSet>")
        Assert.Contains("<LocationId>9</LocationId>", StoreValue("XMLDataConfig"))
        Assert.Equal("<NewDataSet><Table></Table></NewDataSet>", StoreValue("ScInfo"))
        Assert.Equal("<NewDataSet><Table></Table></NewDataSet>", StoreValue("XMLBadware"))
        Assert.Equal("<NewDataSet><Table></Table></NewDataSet>", StoreValue("XMLUsbPens"))
        Assert.Equal("<NewDataSet><Table></Table></NewDataSet>", StoreValue("ADExceptsDataConfig"))
        Assert.Equal("Defender", StoreValue("AVScanOverride"))
        Assert.Null(StoreValue("TWMMCustomPath"))
        Assert.Null(StoreValue("IsolateTimeout"))
        Assert.Contains("Workstation FW Config is Not a valid Base64 String", LogText())
    End Sub

    <Fact>
    Public Sub IsBase64AcceptsOnlyWholeBase64()
        Assert.True(clsConfig.IsBase64("V1M="))
        Assert.False(clsConfig.IsBase64(Nothing))
        Assert.False(clsConfig.IsBase64("V1M"))
        Assert.False(clsConfig.IsBase64("V1 ="))
        Assert.False(clsConfig.IsBase64("V1M*"))
    End Sub
End Class
