Imports System.IO
Imports Xunit

''' <summary>The service as a user starts it: mono-service in the working directory.</summary>
Public Class ServiceRunTests
    Inherits UsbWallTest

    Private Const LockFile As String = "/tmp/UsbWallService.exe.lock"

    ''' <summary>
    ''' Starts the service as the README does. A lock left by a service that ended itself (no
    ''' flag) would keep mono-service from starting, so a stale one is removed first.
    ''' </summary>
    Private Function StartService(flag As String) As Integer
        If File.Exists(LockFile) AndAlso Not Directory.Exists("/proc/" & File.ReadAllText(LockFile).Trim) Then File.Delete(LockFile)
        For Each part In {"UsbWallService.exe", "System.Management.dll"}
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, part), Path.Combine(WorkDir, part))
        Next
        Dim info As New ProcessStartInfo("mono-service", Path.Combine(WorkDir, "UsbWallService.exe") & " " & flag) With {.WorkingDirectory = WorkDir, .UseShellExecute = False}
        Process.Start(info).WaitForExit()
        WaitUntil(Function() LogText().Contains("FileSpy starting") OrElse LogText().Contains("terminating"))
        Return Integer.Parse(File.ReadAllText(LockFile).Trim)
    End Function

    <Fact>
    Public Sub StartSweepsPresentPensAndStopClearsMask()
        Approve("PEN-1")
        Using store = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(StorePath, True)
            store.SetValue("CDExcept", "1")
            store.SetValue("EnhancedLogs", "true")
        End Using
        Pen("E")
        Pen("F", "PEN-1")
        Dim pid As Integer = StartService("-wall")
        WaitUntil(Function() LogText().Contains("FileSpy watching F:"))
        Dim log As String = LogText()
        Assert.Contains("Standard encryption flag found", log)
        Assert.Contains("CDRom64 exception applied.", log)
        Assert.Contains("Enhanced logs active.", log)
        Assert.Contains("Drive E: Locked - no stamp.", log)
        Assert.Contains("Drive F: is approved for use.", log)
        Assert.Equal(16, Mask())

        Process.Start("kill", pid.ToString).WaitForExit()
        WaitUntil(Function() LogText().Contains("Service stopped."))
        Assert.Contains("FileSpy stopped", LogText())
        Assert.Equal(0, Mask())
    End Sub

    <Fact>
    Public Sub UnknownFlagEndsTheProcess()
        Dim pid As Integer = StartService("-bogus")
        WaitUntil(Function() Not Directory.Exists("/proc/" & pid))
        Assert.Contains("No flag found - terminating service", LogText())
        Assert.DoesNotContain("FileSpy starting", LogText())
    End Sub
End Class

''' <summary>Drive events through the service's own watcher, as OnStart starts it.</summary>
Public Class DetectionTests
    Inherits UsbWallTest

    <Fact>
    Public Sub InsertedPenIsLockedUnlessApproved()
        Approve("PEN-1")
        StartedService()
        Pen("E")
        WaitUntil(Function() Mask() = 16)
        Pen("F", "PEN-1")
        WaitUntil(Function() FileSpy.AuthenticatedList.ContainsKey("F:"))
        Assert.Equal("PEN-1", FileSpy.AuthenticatedList("F:"))
        Assert.Equal(16, Mask())
    End Sub

    <Fact>
    Public Sub RemovedPenIsForgottenOrUnlocked()
        Approve("PEN-1")
        StartedService()
        Pen("E")
        Pen("F", "PEN-1")
        WaitUntil(Function() Mask() = 16 AndAlso FileSpy.AuthenticatedList.ContainsKey("F:"))
        Directory.Delete(Path.Combine(WorkDir, "F:\"), True)
        WaitUntil(Function() Not FileSpy.AuthenticatedList.ContainsKey("F:"))
        Assert.Equal(16, Mask())
        Directory.Delete(Path.Combine(WorkDir, "E:\"), True)
        WaitUntil(Function() Mask() = 0)
    End Sub

    <Fact>
    Public Sub WatchModeReportsButLocksNothing()
        USBWallService.WatchMode = True
        StartedService()
        Pen("E")
        WaitUntil(Function() LogText().Contains("Drive E: inserted."))
        Directory.Delete(Path.Combine(WorkDir, "E:\"), True)
        WaitUntil(Function() LogText().Contains("unlock action supressed"))
        Assert.Equal(0, Mask())
    End Sub

    <Fact>
    Public Sub BitlockedPenIsWatchedThenApprovedOnceReadable()
        Approve("PEN-1")
        StartedService()
        Dim bitlocker As FileStream = BitlockedPen("E", "PEN-1")
        WaitUntil(Function() Mask() = 16 AndAlso USBWallService.DriveWatchList.Contains("E:"))
        bitlocker.Dispose()
        WaitUntil(Function() FileSpy.AuthenticatedList.ContainsKey("E:") AndAlso Mask() = 0)
    End Sub

    <Fact>
    Public Sub RemovingBitlockedPenEndsItsWatch()
        StartedService()
        Using BitlockedPen("E", "PEN-1")
            WaitUntil(Function() Mask() = 16)
            Directory.Delete(Path.Combine(WorkDir, "E:\"), True)
            WaitUntil(Function() LogText().Contains("Watch on E: ended"))
        End Using
        Assert.False(USBWallService.FswKillSignal)
        Assert.DoesNotContain("E:", USBWallService.DriveWatchList)
        Assert.Equal(0, Mask())
    End Sub

    <Fact>
    Public Sub StopClearsMaskAndStopsFileSpy()
        Dim service As ServiceUnderTest = StartedService()
        FileSpy.StartFileHandler()
        Pen("E")
        WaitUntil(Function() Mask() = 16)
        service.StopService()
        Assert.Equal(0, Mask())
        Assert.Contains("FileSpy stopped", LogText())
        Assert.Equal(0, Mask())
    End Sub

    <Fact>
    Public Sub FileSpyLogsActivityOnApprovedPens()
        Dim root As String = Pen("E", "PEN-1")
        FileSpy.AuthenticatedList.Add("E:", "PEN-1")
        FileSpy.StartFileHandler()
        WaitUntil(Function() LogText().Contains("FileSpy watching E:"))
        File.WriteAllText(Path.Combine(root, "report.txt"), "x")
        WaitUntil(Function() LogText().Contains("FileSpy E: serial PEN-1: Created"))
        FileSpy.AuthenticatedList.Remove("E:")
        WaitUntil(Function() Not LogText().EndsWith("watching E::::" & vbLf))
        FileSpy.StopFileHandler()
        File.Delete(Path.Combine(root, "report.txt"))
        Threading.Thread.Sleep(1000)
        Assert.DoesNotContain("Deleted", LogText())
    End Sub

    <Fact>
    Public Sub EnhancedModeReadsStampWithKeyFromBriteRen()
        Dim key As String = NewKey()
        Dim config As LabTech.Interfaces.IConfig = New BriteRen.clsConfig
        config.ProcessConfigData("<NewDataSet><Table><LocationId>5</LocationId><twnEnableUsbWall>1</twnEnableUsbWall></Table><Table3><Serial>PEN-1</Serial></Table3>" &
                                 "<Table8><RmCustomPath>Nothing</RmCustomPath><RmCustomName>Nothing</RmCustomName><RmStaticPath>Nothing</RmStaticPath><IsolateTimeout>Nothing</IsolateTimeout>" &
                                 "<IsolateMsgTitle>Nothing</IsolateMsgTitle><IsolateMsgBody>Nothing</IsolateMsgBody><IsolateRestoreTitle>Nothing</IsolateRestoreTitle><IsolateRestoreBody>Nothing</IsolateRestoreBody>" &
                                 "<TWAdminNotice>Nothing</TWAdminNotice><UseFips>1</UseFips><SiteKeyI>" & key & "</SiteKeyI><AltName>Nothing</AltName></Table8></NewDataSet>")
        AuthCheck.Enhanced = True
        Pen("E", Encrypt("PEN-1", key))
        Pen("F", Encrypt("PEN-1", NewKey()))
        Dim service As New USBWallService
        service.EvaluateDriveForLock("E:\")
        service.EvaluateDriveForLock("F:\")
        Assert.Equal(key, AuthCheck.SiteKey)
        Assert.True(FileSpy.AuthenticatedList.ContainsKey("E:"))
        Assert.Equal(32, Mask())

        BriteRen.TW_Undo.ExecuteLocationUndo("5", Nothing)
        AuthCheck.SiteKey = String.Empty
        Pen("G", Encrypt("PEN-1", key))
        service.EvaluateDriveForLock("G:")
        Assert.Contains("Drive G: Locked - no key.", LogText())
        Assert.Equal(96, Mask())
    End Sub
End Class
