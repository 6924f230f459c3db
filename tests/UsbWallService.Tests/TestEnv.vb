Imports System.IO
Imports Microsoft.Win32
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each test runs in a temp working directory, where a folder named "E:\" is a pen (the
''' System.Management stand-in) and the service's log is the file "%windir%\temp\USBlog.txt".
''' The mask and the store key are Mono's registry; all is cleaned after.
''' </summary>
Public MustInherit Class UsbWallTest
    Implements IDisposable

    Protected Const ExplorerPath As String = "Software\Microsoft\Windows\CurrentVersion\Policies\Explorer"
    Protected Const StorePath As String = "Software\LabTech\Plugins\BriteRen\store"
    Protected ReadOnly WorkDir As String = Path.Combine(Path.GetTempPath(), "usbwall" & Guid.NewGuid.ToString("N"))
    Private ReadOnly StartDir As String = Environment.CurrentDirectory
    Private ReadOnly Services As New List(Of ServiceUnderTest)

    Protected Sub New()
        Directory.CreateDirectory(WorkDir)
        Environment.CurrentDirectory = WorkDir
        Environment.SetEnvironmentVariable("windir", Nothing)
        Environment.SetEnvironmentVariable("SystemDrive", "C:")
        Registry.LocalMachine.CreateSubKey(ExplorerPath).Close()
        Registry.LocalMachine.DeleteSubKeyTree(StorePath, False)
        Registry.LocalMachine.CreateSubKey(StorePath).Close()
        AuthCheck.Enhanced = False
        AuthCheck.SiteKey = String.Empty
        USBWallService.WatchMode = False
        USBWallService.FswKillSignal = False
        USBWallService.DriveWatchList.Clear()
        FileSpy.AuthenticatedList.Clear()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each service In Services
            service.StopService()
        Next
        Environment.CurrentDirectory = StartDir
        Using key = Registry.LocalMachine.OpenSubKey(ExplorerPath, True)
            key.DeleteValue("NoViewOnDrive", False)
        End Using
        Registry.LocalMachine.DeleteSubKeyTree(StorePath, False)
        Directory.Delete(WorkDir, True)
    End Sub

    ''' <summary>A service with its drive detection started, as OnStart starts it.</summary>
    Protected Function StartedService() As ServiceUnderTest
        Dim service As New ServiceUnderTest
        service.StartDetection()
        Services.Add(service)
        Return service
    End Function

    ''' <summary>Makes pen "E:\" in the working directory, with a stamp when given.</summary>
    Protected Function Pen(letter As String, Optional stamp As String = Nothing) As String
        Dim root As String = Path.Combine(WorkDir, letter & ":\")
        Directory.CreateDirectory(root)
        If stamp IsNot Nothing Then File.WriteAllText(Path.Combine(root, AuthCheck.StampFileName), stamp)
        Return root
    End Function

    ''' <summary>
    ''' A pen whose stamp cannot be read while the returned stream holds it; closing the stream
    ''' unlocks the pen at once.
    ''' </summary>
    Protected Function BitlockedPen(letter As String, serial As String) As FileStream
        Dim root As String = Pen(letter, serial)
        Return New FileStream(Path.Combine(root, AuthCheck.StampFileName), FileMode.Open, FileAccess.ReadWrite, FileShare.None)
    End Function

    Protected Shared Sub Approve(ParamArray serials() As String)
        Using key = Registry.LocalMachine.OpenSubKey(StorePath, True)
            key.SetValue("XMLUsbPens", "<NewDataSet><Table>" & String.Concat(serials.Select(Function(s) "<serial>" & s & "</serial>")) & "</Table></NewDataSet>")
        End Using
    End Sub

    Protected Shared Function Mask() As Integer
        Using key = Registry.LocalMachine.OpenSubKey(ExplorerPath)
            Return CInt(key.GetValue("NoViewOnDrive", 0))
        End Using
    End Function

    ''' <summary>
    ''' The service's log, read by another process: Mono checks file sharing within a process,
    ''' where a read at the moment of a write would make the service drop that line.
    ''' </summary>
    Protected Function LogText() As String
        Dim logFile As String = Path.Combine(WorkDir, "%windir%\temp\USBlog.txt")
        If Not File.Exists(logFile) Then Return ""
        Using reader As Process = Process.Start(New ProcessStartInfo("cat", """" & logFile & """") With {.UseShellExecute = False, .RedirectStandardOutput = True})
            Return reader.StandardOutput.ReadToEnd()
        End Using
    End Function

    Protected Shared Sub WaitUntil(condition As Func(Of Boolean), Optional seconds As Integer = 15)
        Dim limit As Date = Now.AddSeconds(seconds)
        While Not condition() AndAlso Now < limit
            Threading.Thread.Sleep(100)
        End While
        Assert.True(condition())
    End Sub
End Class

Public Class ServiceUnderTest
    Inherits USBWallService

    Public Sub StopService()
        OnStop()
    End Sub
End Class
