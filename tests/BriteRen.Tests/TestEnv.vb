Imports System.Collections.Specialized
Imports System.IO
Imports System.IO.Pipes
Imports LabTech.Interfaces
Imports Microsoft.Win32
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each test gets a temp folder as %windir% (with LTSvc), a fresh store key and fresh globals;
''' the key server is stopped and the store key removed after.
''' </summary>
Public MustInherit Class BriteRenTest
    Implements IDisposable

    Protected Const StorePath As String = "Software\LabTech\Plugins\BriteRen\store"
    Protected ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "briteren" & Guid.NewGuid.ToString("N"))
    Protected ReadOnly Host As New HostDouble

    Protected Sub New()
        Directory.CreateDirectory(Path.Combine(Dir, "LTSvc"))
        Environment.SetEnvironmentVariable("windir", Dir)
        Registry.LocalMachine.DeleteSubKeyTree(StorePath, False)
        Registry.LocalMachine.CreateSubKey(StorePath).Close()
        XMLDataConfig = String.Empty
        _SiteKeyI = String.Empty
        UseFips = False
    End Sub

    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        BriteRenPolicy.PolicyAction(New Policy With {.Value = "*UNDO*"}, Nothing)
        Registry.LocalMachine.DeleteSubKeyTree(StorePath, False)
        Directory.Delete(Dir, True)
    End Sub

    Protected Shared Function StoreValue(name As String) As String
        Using key = Registry.LocalMachine.OpenSubKey(StorePath)
            Return CStr(key.GetValue(name))
        End Using
    End Function

    Protected Function LogText() As String
        Return File.ReadAllText(Path.Combine(Dir, "LTSvc", "BriteRen.txt"))
    End Function

    Protected Shared Function NewKey() As String
        Using aes = Security.Cryptography.Aes.Create()
            Return Convert.ToBase64String(aes.Key)
        End Using
    End Function

    ''' <summary>What the USB wall's GetSiteKey reads: the first line on the key pipe.</summary>
    Protected Shared Function ReadKeyFromPipe() As String
        Using pipe As New NamedPipeClientStream(".", BriteRenPolicy.KeyPipeName, PipeDirection.InOut)
            pipe.Connect(2000)
            Using reader As New StreamReader(pipe)
                Return reader.ReadLine()
            End Using
        End Using
    End Function

    ''' <summary>A config with every section; Table8 gives UseFips and the site key.</summary>
    Protected Shared Function FullConfig(usbWall As String, siteKey As String) As String
        Return "<NewDataSet><Table><LocationId>12</LocationId><twnEnableUAC>1</twnEnableUAC><twnEnableUsbWall>" & usbWall & "</twnEnableUsbWall></Table>" &
            "<Table1><ScHost>sc.test</ScHost><ScUrl>https://sc.test/?a=1&amp;b=2</ScUrl></Table1><Table2><BadApp>a.exe,b.exe</BadApp></Table2>" &
            "<Table3><Serial>PEN-1</Serial></Table3><Table3><Serial>PEN-2</Serial></Table3>" &
            "<Table4><AVName>Defender</AVName><AVParams>/quick</AVParams></Table4>" &
            "<Table5><Cfg>V1M=</Cfg></Table5><Table6><Cfg>U1Y=</Cfg></Table6><Table7><Except>CORP\svc</Except></Table7>" &
            "<Table8><RmCustomPath>C</RmCustomPath><RmCustomName>N</RmCustomName><RmStaticPath>S</RmStaticPath><IsolateTimeout>30</IsolateTimeout>" &
            "<IsolateMsgTitle>T</IsolateMsgTitle><IsolateMsgBody>B</IsolateMsgBody><IsolateRestoreTitle>RT</IsolateRestoreTitle><IsolateRestoreBody>RB</IsolateRestoreBody>" &
            "<TWAdminNotice>Nothing</TWAdminNotice><UseFips>1</UseFips><SiteKeyI>" & siteKey & "</SiteKeyI><AltName>Nothing</AltName></Table8></NewDataSet>"
    End Function
End Class

''' <summary>The agent's side for the tests: answers key requests with Reply and counts them.</summary>
Public Class HostDouble
    Implements IServiceHost2, IServiceHost3, IServiceHost4

    Public Reply As String = String.Empty
    Public Calls As Integer

    Public Function IGatherProcessSendData(Data As NameValueCollection, CommandNumber As Integer) As String Implements IServiceHost4.IGatherProcessSendData
        Calls += 1
        Return Reply
    End Function
End Class
