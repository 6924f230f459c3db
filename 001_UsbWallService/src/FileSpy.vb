Imports System.IO
Imports System.Threading

''' <summary>
''' Logs file activity on every approved pen while the service runs.
''' </summary>
Public Class FileSpy
    ' Approved drives ("E:") and their serials.
    Public Shared AuthenticatedList As New Dictionary(Of String, String)
    Private Shared Watchers As New Dictionary(Of String, FileSystemWatcher)
    Private Shared SyncTimer As Timer

    Public Shared Sub StartFileHandler()
        Log("FileSpy starting")
        SyncTimer = New Timer(AddressOf SyncWatchers, Nothing, 0, 1000)
    End Sub

    Public Shared Sub StopFileHandler()
        SyncLock Watchers
            If SyncTimer IsNot Nothing Then SyncTimer.Dispose()
            SyncTimer = Nothing
            For Each watcher In Watchers.Values
                watcher.Dispose()
            Next
            Watchers.Clear()
        End SyncLock
        Log("FileSpy stopped")
    End Sub

    ''' <summary>
    ''' Keeps one watcher per approved drive's root, in step with AuthenticatedList.
    ''' </summary>
    Private Shared Sub SyncWatchers(state As Object)
        Try
            SyncLock Watchers
                ' A sync that was under way when the handler stopped adds nothing.
                If SyncTimer Is Nothing Then Return
                Dim approved As List(Of String) = AuthenticatedList.Keys.ToList
                For Each drive In Watchers.Keys.Except(approved).ToList
                    Watchers(drive).Dispose()
                    Watchers.Remove(drive)
                Next
                For Each drive In approved.Except(Watchers.Keys).ToList
                    Dim watcher As New FileSystemWatcher(AuthCheck.PenRoot(drive)) With {.IncludeSubdirectories = True}
                    AddHandler watcher.Created, AddressOf FileActivity
                    AddHandler watcher.Changed, AddressOf FileActivity
                    AddHandler watcher.Deleted, AddressOf FileActivity
                    AddHandler watcher.Renamed, AddressOf FileActivity
                    watcher.EnableRaisingEvents = True
                    Watchers.Add(drive, watcher)
                    Log("FileSpy watching " & drive)
                Next
            End SyncLock
        Catch ex As Exception
            Log(Reflection.MethodBase.GetCurrentMethod.ToString & " threw exception: " & ex.Message)
        End Try
    End Sub

    Private Shared Sub FileActivity(sender As Object, e As FileSystemEventArgs)
        Dim drive As String = Watchers.FirstOrDefault(Function(w) w.Value Is sender).Key
        Dim serial As String = String.Empty
        If drive IsNot Nothing Then AuthenticatedList.TryGetValue(drive, serial)
        Dim what As String = e.ChangeType.ToString & " " & e.FullPath
        If TypeOf e Is RenamedEventArgs Then what &= " (was " & CType(e, RenamedEventArgs).OldFullPath & ")"
        Log("FileSpy " & drive & " serial " & serial & ": " & what)
    End Sub
End Class
