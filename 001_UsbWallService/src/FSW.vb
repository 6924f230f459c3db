Imports System.Threading

''' <summary>
''' Watches a bitlocked pen until its stamp can be read, then evaluates it again.
''' </summary>
Public Class FSW
    Public Shared TargetDrive As String

    ''' <summary>
    ''' Thread target: about once a second reads the stamp of TargetDrive. Once it is no longer
    ''' "bitlocked" the drive is evaluated again with BitlockerDelayed. FswKillSignal (set when the
    ''' pen is removed) ends the watch early and is cleared.
    ''' </summary>
    Public Shared Sub StartWatch()
        Dim drive As String = TargetDrive
        Log("Watching " & drive & " for unlock")
        Do
            If USBWallService.FswKillSignal Then
                USBWallService.FswKillSignal = False
                USBWallService.DriveWatchList.Remove(drive.ToUpper)
                Log("Watch on " & drive & " ended")
                Exit Do
            End If
            ' A pen that is gone is left to the removal event, which ends the watch.
            If IO.Directory.Exists(AuthCheck.PenRoot(drive)) AndAlso AuthCheck.GetDataFromPenStamp(drive, AuthCheck.SiteKey) <> "bitlocked" Then
                Log("Drive " & drive & " unlocked")
                USBWallService.DriveWatchList.Remove(drive.ToUpper)
                Using w As New USBWallService
                    w.EvaluateDriveForLock(drive, True)
                End Using
                Exit Do
            End If
            Thread.Sleep(1000)
        Loop
    End Sub
End Class
