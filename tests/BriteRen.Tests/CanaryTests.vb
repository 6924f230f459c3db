Imports System.IO
Imports System.Reflection
Imports LabTech.Interfaces
Imports Xunit

''' <summary>The tray host's part for the tests: records each CallServicePlugin call.</summary>
Public Class TrayHostDouble
    Implements ITrayHost

    Public ReadOnly Calls As New Concurrent.ConcurrentQueue(Of List(Of Object))

    Public Function CallServicePlugin(ComputerId As Integer, PluginNumber As Integer, Parameters As Object) As Object Implements ITrayHost.CallServicePlugin
        Dim call1 As New List(Of Object) From {PluginNumber}
        call1.AddRange(CType(Parameters, IEnumerable(Of Object)))
        Calls.Enqueue(call1)
        Return Nothing
    End Function
End Class

Public Class CanaryTests
    Inherits BriteRenTest

    Private ReadOnly TrayHost As New TrayHostDouble
    Private ReadOnly Canary As New TraySetCanary
    Private ReadOnly Tray As ITray = Canary
    Private ReadOnly Docs As String = Path.Combine(Dir, "docs")
    Private ReadOnly CanaryText As String = TWRansomMonitorService.MalWareWatchCanaryText.WordDocument

    Public Sub New()
        Directory.CreateDirectory(Docs)
        Tray.Initialize(TrayHost)
        ResetThrottle()
    End Sub

    Public Overrides Sub Dispose()
        Tray.MessageFromService(New Object() {"*UNDO*"})
        MyBase.Dispose()
    End Sub

    Private Shared Sub ResetThrottle()
        GetType(TraySetCanary).GetField("LastTimeAlerted", BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, Nothing)
    End Sub

    Private Shared Function CallPrivate(target As Object, name As String, ParamArray args() As Object) As Object
        Return GetType(TraySetCanary).GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.Static).Invoke(target, args)
    End Function

    Private Shared Sub WaitUntil(condition As Func(Of Boolean))
        Dim limit As Date = Now.AddSeconds(15)
        While Not condition() AndAlso Now < limit
            Threading.Thread.Sleep(100)
        End While
        Assert.True(condition())
    End Sub

    Private Function Bait(name As String) As String
        Return Path.Combine(Docs, name)
    End Function

    Private Function HoldsCanary(name As String) As Boolean
        Return File.Exists(Bait(name)) AndAlso File.ReadAllText(Bait(name)) = CanaryText
    End Function

    ''' <summary>
    ''' Overwrites a bait from another process, as ransomware would; a write from this process
    ''' would meet Mono's in-process sharing checks when the tray rewrites the bait.
    ''' </summary>
    Private Shared Sub Tamper(file As String)
        Process.Start("sh", "-c ""printf encrypted > '" & file & "'""").WaitForExit()
    End Sub

    Private Function SetUp(Optional customPath As String = "", Optional customName As String = "") As Object
        Return Tray.MessageFromService(New Object() {Docs, customPath, customName, True, False, "Ticket", 4, False})
    End Function

    <Fact>
    Public Sub SetUpMakesFourBaitsOrFailsOnBadCall()
        Assert.Equal("Success", SetUp())
        For Each name In {"A-BriteRen-X47.pdf", "A-BriteRen-X48.docx", "A-BriteRen-X49.xlsx", "A-BriteRen-X50.mdb"}
            Assert.Equal(CanaryText, File.ReadAllText(Bait(name)))
        Next
        Assert.Equal("Failed", Tray.MessageFromService(New Object() {Docs}))
    End Sub

    <Fact>
    Public Sub CustomPathAndNameAreUsed()
        Assert.Equal("Success", SetUp("\Finance", "Budget"))
        Assert.Equal(CanaryText, File.ReadAllText(Path.Combine(Docs, "Finance", "Budget.xlsx")))
        Assert.False(File.Exists(Bait("A-BriteRen-X49.xlsx")))
    End Sub

    <Fact>
    Public Sub ChangedBaitIsRewrittenAndAlertedButTouchIsNot()
        SetUp()
        File.SetLastWriteTime(Bait("A-BriteRen-X47.pdf"), Now.AddMinutes(1))
        Threading.Thread.Sleep(3000)
        Assert.Empty(TrayHost.Calls)

        ' A tamper raises several events, each on its own thread; the alerts after the first fall
        ' in the throttle window.
        Tamper(Bait("A-BriteRen-X48.docx"))
        WaitUntil(Function() TrayHost.Calls.Count = 1 AndAlso HoldsCanary("A-BriteRen-X48.docx"))
        Assert.Equal(New Object() {9090, "Ticket", 4, Bait("A-BriteRen-X48.docx"), "changed"}, TrayHost.Calls.First)
    End Sub

    <Fact>
    Public Sub DeletedBaitIsRemadeAndRenameIsAlertedWithSecondGroup()
        SetUp()
        File.Delete(Bait("A-BriteRen-X47.pdf"))
        WaitUntil(Function() TrayHost.Calls.Count = 1 AndAlso File.Exists(Bait("A-BriteRen-X47.pdf")))
        Assert.Equal("deleted", TrayHost.Calls.First()(4))

        ResetThrottle()
        ' Mono's watcher reports a rename out of its filter as Deleted, so the rename comes as
        ' Windows' watcher gives it.
        CallPrivate(Canary, "TraySystemWatcher_Changed", Nothing, New RenamedEventArgs(WatcherChangeTypes.Renamed, Docs, "moved.xlsx", "A-BriteRen-X49.xlsx"))
        Assert.Equal(2, TrayHost.Calls.Count)
        Dim renamed As List(Of Object) = TrayHost.Calls.Last
        Assert.Equal(9, renamed.Count)
        Assert.Equal("renamed", renamed(4))
        Assert.Equal("was Renamed to 'moved.xlsx'", renamed(8))
    End Sub

    <Fact>
    Public Sub BaitHeldBySyncClientIsLeftAlone()
        SetUp("/iCloud Drive")
        Dim bait As String = Path.Combine(Docs & "/iCloud Drive", "A-BriteRen-X48.docx")
        Using syncClient As New FileStream(bait, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
            Process.Start("touch", """" & bait & """").WaitForExit()
            Threading.Thread.Sleep(3000)
        End Using
        Assert.Contains("Change caused by cloud sync - ignoring", LogText())
        Assert.Empty(TrayHost.Calls)
    End Sub

    <Fact>
    Public Sub SecondAlertWithinTenSecondsIsSuppressed()
        SetUp()
        Tamper(Bait("A-BriteRen-X48.docx"))
        WaitUntil(Function() TrayHost.Calls.Count = 1)
        Tamper(Bait("A-BriteRen-X50.mdb"))
        WaitUntil(Function() HoldsCanary("A-BriteRen-X50.mdb"))
        Threading.Thread.Sleep(1000)
        Assert.Equal(1, TrayHost.Calls.Count)
    End Sub

    <Fact>
    Public Sub UndoStopsWatchingAndUserUndoRemovesUnchangedBaits()
        SetUp()
        Assert.Null(Tray.MessageFromService(New Object() {"*UNDO*"}))
        Tamper(Bait("A-BriteRen-X48.docx"))
        Threading.Thread.Sleep(3000)
        Assert.Empty(TrayHost.Calls)
        Assert.Equal("encrypted", File.ReadAllText(Bait("A-BriteRen-X48.docx")))

        Tray.MessageFromService(New Object() {"*USERUNDO*"})
        Assert.Equal({"A-BriteRen-X48.docx"}, Directory.GetFiles(Docs).Select(Function(f) Path.GetFileName(f)))
    End Sub

    <Fact>
    Public Sub DocumentsPathIsNothingWithoutWindowsShell()
        Dim getPath As ITray = New TrayGetPath
        getPath.Initialize(TrayHost)
        Assert.Null(getPath.MessageFromService(Nothing))
        Assert.Contains("Error in TrayPath", LogText())
    End Sub

    <Fact>
    Public Sub BaitRules()
        Using stream As New MemoryStream(Text.Encoding.ASCII.GetBytes("123456789"))
            Assert.Equal("CBF43926", New CRC32().GetCrc32String(stream))
        End Using
        Assert.Equal(1, CallPrivate(Nothing, "ConvertFilenameToId", "x.PDF"))
        Assert.Equal(2, CallPrivate(Nothing, "ConvertFilenameToId", "x.docx"))
        Assert.Equal(3, CallPrivate(Nothing, "ConvertFilenameToId", "x.xlsx"))
        Assert.Equal(4, CallPrivate(Nothing, "ConvertFilenameToId", "x.mdb"))
        Assert.Equal(-1, CallPrivate(Nothing, "ConvertFilenameToId", "x.txt"))
        Assert.Equal(-1, CallPrivate(Nothing, "ConvertFilenameToId", "df"))

        File.WriteAllText(Bait("other.pdf"), "other")
        Assert.True(CallPrivate(Canary, "HoneyPotCheck", Docs, "other.pdf"))
        Assert.Equal(CanaryText, File.ReadAllText(Bait("other.pdf")))
        Assert.False(CallPrivate(Canary, "HoneyPotCheck", Nothing, "other.pdf"))
    End Sub
End Class
