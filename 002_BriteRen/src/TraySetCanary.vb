' Keeps four decoy files in a folder and watches them so that tampering can be reported to the
' host service. MessageFromService receives the folder, naming and alert settings, makes or
' repairs the decoys through HoneyPotCheck and MakeHoneyPot, then points one FileSystemWatcher at
' each decoy through ApplyHandlers. Each watcher event goes to TraySystemWatcher_Changed, which
' mutes the watcher that fired and lets FileChangeEvaluate compare the file against the expected
' CRC or canary text, rewrite the decoy and call CallServiceOps. It re-arms the watcher only on a
' True result. The file names, folder, alert settings and watchers are instance state shared by
' these steps, while the alert throttle is shared by all instances; an undo command stops and
' disposes the watchers and can delete decoys whose CRC still matches.
Imports System
Imports System.Diagnostics
Imports System.IO
Imports System.ServiceProcess
Imports System.Management
Imports System.Security.AccessControl
Imports LabTech.Interfaces
Imports BriteRen.TWRansomMonitorService
Imports BriteRen.Globals

Public Class TraySetCanary : Implements ITray, IDisposable
    Private ReadOnly Property CommandNumber As Integer Implements ITray.CommandNumber
        Get
            Return 9092
        End Get
    End Property
    ''' <summary>
    ''' Set by Initialize and cleared by Decommision and Dispose. CallServiceOps sends alerts
    ''' through it, so an alert raised while it is Nothing fails inside that method's Try and
    ''' returns Nothing.
    ''' </summary>
    Dim trayHost As ITrayHost
    Dim AssignedAlertAction As String = String.Empty
    Dim strDocPath As String = String.Empty
    Dim strCustomPath As String = String.Empty
    Dim strCustomFileName As String = String.Empty
    Dim DetectionReason As String = String.Empty
    Dim DetectionAction As String = String.Empty
    Dim AlertOnDelete As Boolean = False
    Dim DeleteRunning As Boolean = False
    Dim HandlerChangesRunning As Object = False
    Dim HideBaitFiles As Boolean = False
    Dim ReceivedAlertAction As String = String.Empty
    ''' <summary>
    ''' Template id received as parameter 6 and forwarded unchanged with each alert. It stays -1
    ''' until the first configuration message arrives.
    ''' </summary>
    Dim ReceivedAlertTemplate As Integer = -1
    Dim IsFirstRunAfterNewUpdate As Boolean = False
    ''' <summary>
    ''' Set by a full wipe in KillHandles after the watchers are disposed. MessageFromService checks
    ''' it to build fresh watchers before applying handlers again.
    ''' </summary>
    Dim HaveDisposedHandlers As Boolean = False
    ''' <summary>
    ''' Expected CRC string of an untouched decoy, compared with the computed CRC in CrcIsOriginal
    ''' and ConditionalDelete. An empty value makes both refuse to match.
    ''' </summary>
    Dim CrcValue As String = "6D312247"
    ''' <summary>
    ''' Folder where the decoys were last placed. It is kept so that a user undo can delete them
    ''' after strDocPath has been overwritten by the undo sentinel.
    ''' </summary>
    Dim LastBaitFolder As String = String.Empty

#Region " WATCHERS "
    ''' <summary>
    ''' One watcher per decoy, numbered to match the ids from ConvertFilenameToId: 1 pdf, 2 docx, 3
    ''' xlsx, 4 mdb. Because the fields are WithEvents, assigning a new instance to any of them
    ''' re-attaches the Handles clause of TraySystemWatcher_Changed.
    ''' </summary>
    Private WithEvents TraySystemWatcher1 As New FileSystemWatcher()
    Private WithEvents TraySystemWatcher2 As New FileSystemWatcher()
    Private WithEvents TraySystemWatcher3 As New FileSystemWatcher()
    Private WithEvents TraySystemWatcher4 As New FileSystemWatcher()
#End Region

#Region " Fake file names "
    ''' <summary>
    ''' Default decoy names. MessageFromService replaces all four when a custom base name arrives,
    ''' and the replacement stays in force for later messages that carry no custom name.
    ''' </summary>
    Dim PdfName As String = "A-BriteRen-X47.pdf"
    Dim DocxName As String = "A-BriteRen-X48.docx"
    Dim XlsxName As String = "A-BriteRen-X49.xlsx"
    Dim MdbName As String = "A-BriteRen-X50.mdb"
#End Region

    Private disposedValue As Boolean

    Private Shared ReadOnly _instance As New Lazy(Of TraySetCanary)(Function() New TraySetCanary(), System.Threading.LazyThreadSafetyMode.ExecutionAndPublication)
    Private Shared MonitorIsActive As Boolean = True
    ''' <summary>
    ''' Shared across instances so the 10 second alert throttle in CallServiceOps applies to the
    ''' whole process. It is read and written only under AlertThrottleLock.
    ''' </summary>
    Private Shared LastTimeAlerted As Nullable(Of DateTime) = Nothing
    Private Shared ReadOnly AlertThrottleLock As New Object

    Private ReadOnly Property Name As String Implements ITray.Name
        Get
            Return "Briteren TraySetCanary Plugin"
        End Get
    End Property

    ''' <summary>
    ''' Full teardown: a wipe through KillHandles disables, detaches and disposes all four watchers,
    ''' then the host reference is dropped. The cleanup runs once, because disposedValue blocks
    ''' repeats.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                KillHandles(0, True)
                trayHost = Nothing
            End If
        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
    End Sub
#End Region

    Private Function CreateTrayMenu() As System.Windows.Forms.MenuItem() Implements ITray.CreateTrayMenu
        Return Nothing
    End Function

    Private Sub Decommision() Implements ITray.Decommision
        trayHost = Nothing
    End Sub




    Private Sub Initialize(ByVal host As ITrayHost) Implements ITray.Initialize
        trayHost = host
    End Sub

    ''' <summary>
    ''' Receives configuration from the service as a positional array: 0 base folder or an undo
    ''' sentinel, 1 subfolder appended as is, 2 custom base name, 3 alert on delete and rename, 4
    ''' hide decoys, 5 alert action, 6 alert template, 7 first run after update. Returns "Success",
    ''' "Failed" when any step throws, or Nothing for an undo.
    ''' </summary>
    Private Function MessageFromService(ByVal parameters As Object) As Object Implements ITray.MessageFromService

        Dim resp As String = "Success"
        Try
            strDocPath = parameters(0)

            ' Both sentinels switch the monitor off and wipe the watchers. Only *USERUNDO* also
            ' deletes the decoys from LastBaitFolder, and only those whose CRC still matches.
            If strDocPath = "*UNDO*" OrElse strDocPath = "*USERUNDO*" Then
                Logevent("Tray received Undo command")
                RansomwareMonitorIsActive = False
                KillHandles(0, True)
                If strDocPath = "*USERUNDO*" Then RemoveBaitFiles()
                Return Nothing
            End If
            strCustomPath = parameters(1)
            strCustomFileName = parameters(2)
            ' Elements are converted implicitly to the field types. A value that cannot convert
            ' throws here, and the call returns "Failed" with the watchers unchanged.
            AlertOnDelete = parameters(3)
            HideBaitFiles = parameters(4)
            ReceivedAlertAction = parameters(5)
            ReceivedAlertTemplate = parameters(6)
            IsFirstRunAfterNewUpdate = parameters(7)

            ' After a wipe the old watchers are disposed, so new ones are made. Because the fields
            ' are WithEvents, the assignment binds the event handler to them again.
            If HaveDisposedHandlers Then
                TraySystemWatcher1 = New FileSystemWatcher()
                TraySystemWatcher2 = New FileSystemWatcher()
                TraySystemWatcher3 = New FileSystemWatcher()
                TraySystemWatcher4 = New FileSystemWatcher()
                HaveDisposedHandlers = False
                Logevent("Handles recast")
            End If

            Dim FullPath As String = strDocPath
            If Not String.IsNullOrEmpty(strCustomPath) Then
                FullPath = strDocPath & strCustomPath
            End If
            LastBaitFolder = FullPath


            ' A base name of "Q" gives Q.pdf, Q.docx, Q.xlsx and Q.mdb. ConvertFilenameToId still
            ' maps these to watchers by their endings.
            If Not String.IsNullOrEmpty(strCustomFileName) Then
                PdfName = strCustomFileName & ".pdf"
                DocxName = strCustomFileName & ".docx"
                XlsxName = strCustomFileName & ".xlsx"
                MdbName = strCustomFileName & ".mdb"
            End If

            'Check if it already exists
            Dim DecoyPDFScheduled As Boolean = HoneyPotCheck(FullPath, PdfName)
            Dim DecoyDOCXScheduled As Boolean = HoneyPotCheck(FullPath, DocxName)
            Dim DecoyXLSXScheduled As Boolean = HoneyPotCheck(FullPath, XlsxName)
            Dim DecoyMDBScheduled As Boolean = HoneyPotCheck(FullPath, MdbName)

            ' Hidden when decoys are to be hidden, otherwise Normal, which also clears a Hidden
            ' flag left by an earlier message. It is applied only to decoys that HoneyPotCheck
            ' reports as present, and to the folder only when a custom subfolder was given.
            Dim newAttributes As FileAttribute = FileAttribute.Normal
            If HideBaitFiles = True Then newAttributes = FileAttribute.Hidden

            If DecoyPDFScheduled Then File.SetAttributes(FullPath & "\" & PdfName, newAttributes)
            If DecoyDOCXScheduled Then File.SetAttributes(FullPath & "\" & DocxName, newAttributes)
            If DecoyXLSXScheduled Then File.SetAttributes(FullPath & "\" & XlsxName, newAttributes)
            If DecoyMDBScheduled Then File.SetAttributes(FullPath & "\" & MdbName, newAttributes)

            Dim DirInfo As DirectoryInfo = New DirectoryInfo(FullPath)
            If Not String.IsNullOrEmpty(strCustomPath) Then DirInfo.Attributes = newAttributes


            Dim FileNamesInPlay As String() = {PdfName, DocxName, XlsxName, MdbName}
            ' All watchers are muted before being re-pointed, because ApplyHandlers changes Filter
            ' and Path and then enables all four again.
            KillHandles(0)
            ApplyHandlers(FileNamesInPlay, FullPath)
            RansomwareMonitorIsActive = True

        Catch ex As Exception
            Logevent(System.Reflection.MethodBase.GetCurrentMethod.ToString() & " threw exception: " & ex.GetBaseException.ToString() & "- " & ex.Message)
            resp = "Failed"
        End Try

        Return resp
    End Function

    ''' <summary>
    ''' Expects four names in watcher order (pdf, docx, xlsx, mdb) and one folder. A shorter array
    ''' throws, which is only logged, and the watchers stay disabled. Subfolders are not watched, so
    ''' only the decoys directly in strDirPath raise events.
    ''' </summary>
    Private Sub ApplyHandlers(ByVal strFileName() As String, ByVal strDirPath As String)
        RansomwareMonitorIsActive = True
        Try
            'premake four file watcher objects with correct dir and file names
            TraySystemWatcher1.IncludeSubdirectories = False
            TraySystemWatcher1.Filter = strFileName(0)
            TraySystemWatcher1.Path = strDirPath
            TraySystemWatcher2.IncludeSubdirectories = False
            TraySystemWatcher2.Filter = strFileName(1)
            TraySystemWatcher2.Path = strDirPath
            TraySystemWatcher3.IncludeSubdirectories = False
            TraySystemWatcher3.Filter = strFileName(2)
            TraySystemWatcher3.Path = strDirPath
            TraySystemWatcher4.IncludeSubdirectories = False
            TraySystemWatcher4.Filter = strFileName(3)
            TraySystemWatcher4.Path = strDirPath

            'set it up to only watch finename, lastwrite(changes), and creation(deletions)
            TraySystemWatcher1.NotifyFilter = NotifyFilters.FileName Or
                                      NotifyFilters.LastWrite Or
                                      NotifyFilters.CreationTime
            TraySystemWatcher2.NotifyFilter = NotifyFilters.FileName Or
                                              NotifyFilters.LastWrite Or
                                              NotifyFilters.CreationTime
            TraySystemWatcher3.NotifyFilter = NotifyFilters.FileName Or
                                              NotifyFilters.LastWrite Or
                                              NotifyFilters.CreationTime
            TraySystemWatcher4.NotifyFilter = NotifyFilters.FileName Or
                                              NotifyFilters.LastWrite Or
                                              NotifyFilters.CreationTime

            'begin watching.
            TraySystemWatcher1.EnableRaisingEvents = True
            TraySystemWatcher2.EnableRaisingEvents = True
            TraySystemWatcher3.EnableRaisingEvents = True
            TraySystemWatcher4.EnableRaisingEvents = True

            Logevent("Ransomware Tray Monitor Handles Applied")
        Catch ex As Exception
            Logevent(System.Reflection.MethodBase.GetCurrentMethod.ToString() & " threw exception: " & ex.GetBaseException.ToString() & "- " & ex.Message)
        End Try
    End Sub
    'KILL HANDLES
    Private Sub KillHandles(ByVal TargetWatcherId As Integer, Optional ByVal FullWipe As Boolean = False)
        ' Id 0 disables all four watchers and ids 1 to 4 disable one. Any other id, such as the -1
        ' from an unknown extension, disables nothing. FullWipe also detaches the handler from
        ' every event and disposes all four watchers, which then cannot be used until
        ' MessageFromService replaces them.
        Try


            Select Case TargetWatcherId
                Case 0
                    TraySystemWatcher1.EnableRaisingEvents = False
                    TraySystemWatcher2.EnableRaisingEvents = False
                    TraySystemWatcher3.EnableRaisingEvents = False
                    TraySystemWatcher4.EnableRaisingEvents = False
                Case 1
                    TraySystemWatcher1.EnableRaisingEvents = False
                Case 2
                    TraySystemWatcher2.EnableRaisingEvents = False
                Case 3
                    TraySystemWatcher3.EnableRaisingEvents = False
                Case 4
                    TraySystemWatcher4.EnableRaisingEvents = False

                Case Else
                    Logevent("KillHandles received bad value")
            End Select

            Logevent("Tray Handles suppressed")

            If FullWipe = True Then
                Logevent("Ransomware tray running UNDO")
                RemoveHandler TraySystemWatcher1.Changed, AddressOf TraySystemWatcher_Changed
                RemoveHandler TraySystemWatcher1.Deleted, AddressOf TraySystemWatcher_Changed
                RemoveHandler TraySystemWatcher1.Renamed, AddressOf TraySystemWatcher_Changed
                RemoveHandler TraySystemWatcher2.Changed, AddressOf TraySystemWatcher_Changed
                RemoveHandler TraySystemWatcher2.Deleted, AddressOf TraySystemWatcher_Changed
                RemoveHandler TraySystemWatcher2.Renamed, AddressOf TraySystemWatcher_Changed
                RemoveHandler TraySystemWatcher3.Changed, AddressOf TraySystemWatcher_Changed
                RemoveHandler TraySystemWatcher3.Deleted, AddressOf TraySystemWatcher_Changed
                RemoveHandler TraySystemWatcher3.Renamed, AddressOf TraySystemWatcher_Changed
                RemoveHandler TraySystemWatcher4.Changed, AddressOf TraySystemWatcher_Changed
                RemoveHandler TraySystemWatcher4.Deleted, AddressOf TraySystemWatcher_Changed
                RemoveHandler TraySystemWatcher4.Renamed, AddressOf TraySystemWatcher_Changed
                TraySystemWatcher1.Dispose()
                TraySystemWatcher2.Dispose()
                TraySystemWatcher3.Dispose()
                TraySystemWatcher4.Dispose()
                HaveDisposedHandlers = True
                Logevent("Tray handles are removed")
            End If
        Catch ex As Exception
            Logevent(System.Reflection.MethodBase.GetCurrentMethod.ToString() & " threw exception: " & ex.GetBaseException.ToString() & "- " & ex.Message)
        End Try
    End Sub

    'REMOVECANARYFILES
    Private Sub RemoveBaitFiles(Optional ByVal NameOverride As String = "")
        ' Deletes the decoys under their current names from LastBaitFolder, each through the CRC
        ' check in ConditionalDelete. A file that differs from the canary, such as a user's own
        ' file with the same name, is left alone.
        Try

            ConditionalDelete(LastBaitFolder & "\" & PdfName)
            ConditionalDelete(LastBaitFolder & "\" & DocxName)
            ConditionalDelete(LastBaitFolder & "\" & XlsxName)
            ConditionalDelete(LastBaitFolder & "\" & MdbName)

        Catch ex As Exception
            Logevent(System.Reflection.MethodBase.GetCurrentMethod.ToString() & " threw exception: " & ex.GetBaseException.ToString() & "- " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Deletion needs both a known expected CRC and a computed CRC that matches it. A missing file,
    ''' an unreadable file (GetCRC returns empty) or a mismatch only logs and returns.
    ''' </summary>
    Private Sub ConditionalDelete(ByVal FileName As String)
        Try
            Logevent("Deleting: " & FileName)
            If Not (File.Exists(FileName)) Then
                Logevent("Don't see file - aborting")
                Exit Sub
            End If

            Dim LastCrc As String = GetCRC(FileName)

            If String.IsNullOrEmpty(CrcValue) OrElse String.IsNullOrEmpty(LastCrc) Then
                Logevent("Bad CRC Value - Aborting")
                Exit Sub
            End If

            If LastCrc = CrcValue Then
                File.Delete(FileName)
                Logevent("Deleted: " & FileName)
            Else
                Logevent("Target file does not match CRC - Aborting")
            End If
        Catch ex As Exception
            Logevent(System.Reflection.MethodBase.GetCurrentMethod.ToString & " threw exception " & ex.GetBaseException.ToString() & "- " & ex.Message)
        End Try
    End Sub


#Region "Calculate CRC for givenpath"
    ''' <summary>
    ''' Computes the file's CRC string with the CRC32 helper, opening the file read-only while
    ''' allowing other readers. Any failure is logged and yields an empty string.
    ''' </summary>
    Private Function GetCRC(ByVal filepath As String) As String
        Dim FoundCRC As String = String.Empty
        Try
            Dim MyCRC32 As New CRC32
            Using MyFileStream As FileStream = New FileStream(filepath, FileMode.Open, FileAccess.Read, FileShare.Read, 8192)
                FoundCRC = MyCRC32.GetCrc32String(MyFileStream)
            End Using
        Catch ex As Exception
            Logevent(System.Reflection.MethodBase.GetCurrentMethod.ToString & " threw exception " & ex.GetBaseException.ToString() & "- " & ex.Message)
        End Try
        Logevent("FoundCRC = " & FoundCRC)
        Return FoundCRC
    End Function
#End Region

#Region "Check CrcValue against CRC for givenpath.  False means no match"
    ''' <summary>
    ''' An unreadable file throws to the caller, which decides whether a sync client holds it.
    ''' </summary>
    Private Function CrcIsOriginal(ByVal filepath As String) As Boolean
        ' Returns True only when the computed CRC equals CrcValue; an empty CrcValue returns False
        ' without opening the file. Unlike GetCRC, a read failure is rethrown after logging so
        ' that FileChangeEvaluate can inspect the message.
        Dim Result As Boolean = False
        If String.IsNullOrEmpty(CrcValue) Then
            Logevent("CRC Compare against null value")
            Return False
        End If

        Try
            Dim MyCRC32 As New CRC32
            Dim FoundCRC As String
            Using MyFileStream As FileStream = New FileStream(filepath, FileMode.Open, FileAccess.Read, FileShare.Read, 8192)
                FoundCRC = MyCRC32.GetCrc32String(MyFileStream)
            End Using
            If FoundCRC = CrcValue Then
                Result = True
            End If
        Catch ex As Exception
            Logevent(System.Reflection.MethodBase.GetCurrentMethod.ToString & " threw exception " & ex.GetBaseException.ToString() & "- " & ex.Message)
            Throw
        End Try
        Logevent("CrcIsOriginal = " & Result.ToString)
        Return Result
    End Function
#End Region

#Region " Main file/directory watcher routine "
    Private Sub TraySystemWatcher_Changed(ByVal sender As Object, ByVal e As FileSystemEventArgs) Handles TraySystemWatcher1.Changed, TraySystemWatcher2.Changed, TraySystemWatcher3.Changed, TraySystemWatcher4.Changed, TraySystemWatcher1.Deleted, TraySystemWatcher2.Deleted, TraySystemWatcher3.Deleted, TraySystemWatcher4.Deleted, TraySystemWatcher1.Renamed, TraySystemWatcher2.Renamed, TraySystemWatcher3.Renamed, TraySystemWatcher4.Renamed
        Try
            ' The id comes from the last four characters of e.Name: "A-BriteRen-X47.pdf" gives
            ' ".pdf" and id 1, "x.docx" gives "docx" and id 2. Any other ending, or a name under
            ' four characters, gives -1. In that case KillHandles only logs a bad value and no
            ' watcher is turned back on.
            Dim ExtensionId As Integer = ConvertFilenameToId(e.Name)
            ' Only the watcher that fired is muted, so rewrites that FileChangeEvaluate makes to
            ' that decoy raise no further events from it. The other three watchers keep running.
            KillHandles(ExtensionId)

            ' The watcher is turned back on only for a True result. A False result, such as when
            ' the monitor is inactive or the fallback check finds the canary text intact, leaves
            ' it off until the next configuration message runs ApplyHandlers.
            If FileChangeEvaluate(e, ExtensionId) = True Then
                If ExtensionId = 1 Then TraySystemWatcher1.EnableRaisingEvents = True
                If ExtensionId = 2 Then TraySystemWatcher2.EnableRaisingEvents = True
                If ExtensionId = 3 Then TraySystemWatcher3.EnableRaisingEvents = True
                If ExtensionId = 4 Then TraySystemWatcher4.EnableRaisingEvents = True

            End If

        Catch ex As Exception
            Logevent(System.Reflection.MethodBase.GetCurrentMethod.ToString() & " threw exception: " & ex.GetBaseException.ToString() & "- " & ex.Message)
        End Try
    End Sub
#End Region

#Region " Core logic for file event handlers "
    ''' <summary>
    ''' Decides how to react to one event and returns True when the watcher that fired should be
    ''' re-armed. Changed alerts and rewrites only when the CRC no longer matches. Deleted always
    ''' recreates the file and alerts only with AlertOnDelete. Renamed alerts only with
    ''' AlertOnDelete and recreates nothing here. The alert path and cause are stored in MonitorInit
    ''' before branching.
    ''' </summary>
    Private Function FileChangeEvaluate(ByVal e As FileSystemEventArgs, ByVal ExtensionId As Integer) As Boolean
        Dim Result As Boolean = False

        Try
            Logevent("TRAY CAUGHT FILE EVENT " & e.ChangeType.ToString())
            If RansomwareMonitorIsActive = False Then
                Logevent("Monitor is in inactive state : aborting")
                Return False
            End If

            If e Is Nothing Then Return True

            MonitorInit.AlertFile = e.FullPath
            MonitorInit.AlertCause = e.ChangeType.ToString.ToLower

            If e.ChangeType = WatcherChangeTypes.Changed Then
                Logevent("Change being evaluated")

                Dim IsOriginal As Boolean = False
                ' A read error whose message mentions cloud or sync is taken as a sync client
                ' holding the file: there is no alert, and True re-arms the watcher. Any other
                ' read error is swallowed and leaves IsOriginal False, so the decoy is rewritten
                ' and an alert is raised.
                Try
                    IsOriginal = CrcIsOriginal(e.FullPath)
                Catch ex As Exception
                    If ex.Message.ToLower.Contains("cloud") OrElse ex.Message.ToLower.Contains("sync") Then
                        Logevent("Change caused by cloud sync - ignoring")
                        Return True
                    End If
                    'Wasnt our business so let it slide by
                End Try

                If IsOriginal = False Then
                    Logevent("Tray taking action on CHANGED")
                    Dim strPathToRegen As String = IO.Path.GetDirectoryName(e.FullPath)
                    ' UpdateInPlace mutes the watcher for this extension and deletes the altered
                    ' file before the canary text is written again.
                    MakeHoneyPot(strPathToRegen, e.Name, True)
                    CallServiceOps(e)
                End If

            ElseIf e.ChangeType = WatcherChangeTypes.Deleted Then
                Logevent("Deletion being evaluated")
                Dim strPathToRegen As String = IO.Path.GetDirectoryName(e.FullPath)
                ' Recreated without UpdateInPlace because there is nothing to delete. The watcher
                ' for this extension is still muted by TraySystemWatcher_Changed during the write.
                MakeHoneyPot(strPathToRegen, e.Name, False)

                If AlertOnDelete = True Then
                    Logevent("Tray taking action on DELETED")
                    CallServiceOps(e)
                End If

            ElseIf e.ChangeType = WatcherChangeTypes.Renamed Then
                Logevent("Rename being evaluated")
                If AlertOnDelete = True Then
                    Logevent("Taking action on RENAMED")
                    Logevent("FileName: " & e.Name)
                    ' RenameEvent makes CallServiceOps add the old path as a second group of
                    ' entries. This branch does not restore the renamed file.
                    CallServiceOps(e, True)
                End If

            Else
                Logevent("Other change detected: " & e.ChangeType.ToString)
            End If

            Result = True
        Catch ex As Exception
            Logevent(System.Reflection.MethodBase.GetCurrentMethod.ToString & " threw exception " & ex.GetBaseException.ToString() & "- " & ex.Message)
            ' Fallback when the main evaluation threw for a Changed event. After about a second,
            ' the file is read as text and compared with the canary text instead of by CRC. A
            ' mismatch deletes, recreates, alerts and returns True, while a match leaves Result
            ' False.
            If e.ChangeType = WatcherChangeTypes.Changed Then
                Logevent("Tray waiting one sec")
                wait(1)
                Try
                    Dim TargetFileContents As String = ReadTargetFile(e.FullPath)
                    If TargetFileContents <> MalWareWatchCanaryText.WordDocument Then
                        Logevent("Tray taking action on CHANGED")
                        If File.Exists(e.FullPath) = True Then
                            File.Delete(e.FullPath)
                        End If
                        Dim strPathToRegen As String = IO.Path.GetDirectoryName(e.FullPath)
                        MakeHoneyPot(strPathToRegen, e.Name, True)
                        CallServiceOps(e)
                        Result = True
                    End If

                Catch ex2 As Exception
                    Logevent(System.Reflection.MethodBase.GetCurrentMethod.ToString & " threw exception " & ex2.GetBaseException.ToString() & "- " & ex2.Message)
                End Try
            End If
        End Try
        Return Result
    End Function
#End Region

#Region " Routine that calls the service to confirm the change "
    ''' <summary>
    ''' Sends one alert to the host unless the monitor is inactive or another alert went out less
    ''' than 10000 ms earlier. Returns the host's reply, or Nothing when the alert is suppressed or
    ''' the call throws.
    ''' </summary>
    Private Function CallServiceOps(ByVal e As FileSystemEventArgs, Optional ByVal RenameEvent As Boolean = False) As Object
        Dim Result As Object = Nothing
        Try
            Logevent("==Calling Service Ops==")
            If RansomwareMonitorIsActive = False Then
                Logevent("Last check ticket supression")
                Return Nothing
            End If

            'Suppress so we dont spam tickets
            SyncLock AlertThrottleLock
                ' The timestamp is checked and set under one lock, so two events racing on
                ' different watchers cannot both pass. Example: an alert at t = 0 s proceeds, one
                ' at t = 4 s is suppressed without moving the timestamp, and one at t = 11 s
                ' proceeds and restarts the window.
                If LastTimeAlerted Is Nothing Then
                    LastTimeAlerted = DateTime.Now
                    GoTo ProceedToAlert
                End If

                Dim TimeSinceLastAlert As TimeSpan = DateTime.Now - LastTimeAlerted.Value
                If TimeSinceLastAlert.TotalMilliseconds < 10000 Then
                    Logevent("Alert suppressed")
                    Return Nothing
                End If

ProceedToAlert:
                LastTimeAlerted = DateTime.Now
            End SyncLock
            ' Entries are positional: action, template, full path, then the lower-case change
            ' type, such as "changed" or "deleted".
            Dim serviceParams As List(Of Object) = New List(Of Object)

            serviceParams.Add(ReceivedAlertAction)
            serviceParams.Add(ReceivedAlertTemplate)
            serviceParams.Add(e.FullPath)
            serviceParams.Add(e.ChangeType.ToString.ToLower)

            ' A rename appends a second group of four entries in the same order, so the list holds
            ' eight. The last entry holds text naming the new file name in place of a change type.
            If RenameEvent = True Then

                ' For a rename e.Name is the new name, so the folder is joined with the old name to
                ' report the original path. For example, "C:\Docs\b.pdf" renamed from "a.pdf"
                ' gives "C:\Docs" and then "C:\Docs\a.pdf".
                Dim tmpDocPath As String = IO.Path.GetDirectoryName(e.FullPath)
                Dim tmpFileName As String = CType(e, RenamedEventArgs).OldName
                serviceParams.Add(ReceivedAlertAction)
                serviceParams.Add(ReceivedAlertTemplate)
                serviceParams.Add(tmpDocPath & "\" & tmpFileName)
                serviceParams.Add("was Renamed to '" & e.Name & "'")
            End If

            Result = trayHost.CallServicePlugin(0, 9090, serviceParams)

        Catch ex As Exception
            Logevent(System.Reflection.MethodBase.GetCurrentMethod.ToString & " threw exception: " & ex.GetBaseException.ToString() & "- " & ex.Message)
        End Try
        Return Result
    End Function
#End Region

#Region " Quick timer function "
    ''' <summary>
    ''' Blocks the calling thread while pumping Windows Forms messages between sleeps. For seconds =
    ''' 1 the loop runs i from 0 to 100, giving 101 sleeps of 10 ms, about 1.01 s plus message
    ''' handling.
    ''' </summary>
    Private Sub wait(ByVal seconds As Integer)
        Try
            For i As Integer = 0 To seconds * 100 ' 100 steps of 10 ms per second.
                System.Threading.Thread.Sleep(10)       ' Allows your code to wait 10 miliseconds,
                System.Windows.Forms.Application.DoEvents() ' while still processing other events.
            Next
        Catch ex As Exception
            Logevent(System.Reflection.MethodBase.GetCurrentMethod.ToString & " threw exception: " & ex.GetBaseException.ToString() & "- " & ex.Message)
        End Try
    End Sub
#End Region

#Region " ReadTargetFile loads the content of documents for innert comparison "
    ''' <summary>
    ''' Reads the whole file as text while letting other processes keep it open for reading and
    ''' writing. Any failure is logged and returns an empty string.
    ''' </summary>
    Private Shared Function ReadTargetFile(ByVal strTargetFile As String) As String
        Dim strTargetFileText As String = String.Empty
        Try
            Using TargetStream As New FileStream(strTargetFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                Using Reader = New StreamReader(TargetStream)
                    strTargetFileText = Reader.ReadToEnd()
                End Using
            End Using
        Catch ex As Exception
            Logevent(System.Reflection.MethodBase.GetCurrentMethod.ToString & " threw exception " & ex.GetBaseException.ToString() & "- " & ex.Message)
        End Try
        Return strTargetFileText
    End Function
#End Region

#Region " HoneyPotCheck "
    ''' <summary>
    ''' Returns True when the decoy is present after the call: an existing file whose text differs
    ''' from the canary text is rewritten in place, and a missing one is created and checked again.
    ''' A Nothing or empty path (VB string comparison treats both as Nothing), a creation that
    ''' leaves no file, or any exception returns False. Path.GetFileName strips any folder part, so
    ''' "sub\x.pdf" is checked as "x.pdf".
    ''' </summary>
    Private Function HoneyPotCheck(ByVal HomePathToCheck As String, ByVal shortFileName As String) As Boolean
        Try
            If HomePathToCheck = Nothing Then Return False
            shortFileName = Path.GetFileName(shortFileName)
            If File.Exists(HomePathToCheck & "\" & shortFileName) Then
                Dim ExistingText As String = ReadTargetFile(HomePathToCheck & "\" & shortFileName)
                If ExistingText <> MalWareWatchCanaryText.WordDocument Then
                    Logevent("Overwriting existing file " & shortFileName)
                    MakeHoneyPot(HomePathToCheck, shortFileName, True)
                End If
                Logevent("TRAY MALWAREPROTECTION files EXIST")
                Return True
            Else
                Logevent("TRAY MALWAREPROTECTION files DO NOT EXIST!  Creating: " & shortFileName)
                MakeHoneyPot(HomePathToCheck, shortFileName, False)
                If File.Exists(HomePathToCheck & "\" & shortFileName) Then
                    Logevent("TRAY MALWAREPROTECTION files CREATED and confirmed EXIST")
                    Return True
                Else
                    Logevent("TRAY MALWAREPROTECTION files CREATED but still do not EXIST")
                    Return False
                End If
            End If
        Catch ex As Exception
            Logevent(System.Reflection.MethodBase.GetCurrentMethod.ToString() & " threw exception: " & ex.GetBaseException.ToString() & "- " & ex.Message)
            Return False
        End Try
    End Function
#End Region

#Region "Make decoy files"
    ''' <summary>
    ''' Writes the canary text to the decoy, creating the folder if needed, and hides the file when
    ''' HideBaitFiles is set. UpdateInPlace is for a file that already exists: it mutes that
    ''' extension's watcher and deletes the file first. On any failure the method waits about a
    ''' second and retries the plain write once, logging if that also fails.
    ''' </summary>
    Private Sub MakeHoneyPot(ByVal HomePath As String, ByVal FileNameAndType As String, Optional ByVal UpdateInPlace As Boolean = False)
        Try

            If Directory.Exists(HomePath) = False Then
                Directory.CreateDirectory(HomePath)
            End If

            Dim FullName As String = Trim(HomePath & "\" & FileNameAndType)
            'Since there is file change handling going on with many of these honeypot files
            'for updates, switch off the associated handler BEFORE deleting it.  It will be 
            'resumed in that box when the changed file is found.
            If UpdateInPlace Then
                Dim ExtensionId As Integer = ConvertFilenameToId(FileNameAndType)
                KillHandles(ExtensionId)
                File.Delete(FullName)
            End If


            File.WriteAllText(FullName, MalWareWatchCanaryText.WordDocument)
            If HideBaitFiles = True Then
                File.SetAttributes(HomePath & "\" & FileNameAndType, System.IO.FileAttributes.Hidden)
            End If

            Using ServiceObject As New ServiceInstaller
                ServiceObject.ExecuteDOSCommand(1, {0, HomePath & "\" & FileNameAndType})
            End Using
            File.GetAccessControl(FullName)
            Dim NewAccessControl As FileSystemAccessRule = New FileSystemAccessRule(1, FileSystemRights.FullControl, AccessControlType.Allow)


        Catch ex As Exception
            ' When FileNameAndType is Nothing, the retry writes to HomePath itself.
            Try
                wait(1)
                Dim FullName As String
                If FileNameAndType IsNot Nothing Then
                    FullName = Trim(HomePath & "\" & FileNameAndType)
                Else
                    FullName = Trim(HomePath)
                End If
                File.WriteAllText(FullName, MalWareWatchCanaryText.WordDocument)

            Catch ex1 As Exception
                Logevent(System.Reflection.MethodBase.GetCurrentMethod.ToString & " threw exception: " & ex.GetBaseException.ToString() & "- " & ex1.Message)
            End Try
        End Try

    End Sub
#End Region

#Region " File ID translator "

    ''' <summary>
    ''' Maps a name to a watcher id by its last four characters, ignoring case: "Report.PDF" gives
    ''' ".pdf" and 1, "a.xlsx" gives 3, and "ab" is too short and gives -1, as do other endings. A
    ''' Nothing name throws inside the Try and also gives -1.
    ''' </summary>
    Private Shared Function ConvertFilenameToId(ByVal strFileName As String) As Integer
        Dim FileIdNumber As Integer = -1
        Try
            Dim strFileType As String = String.Empty
            If strFileName.Length > 3 Then
                strFileType = strFileName.Substring(strFileName.Length - 4).ToLower()
            End If

            If strFileType.ToLower = ".pdf" Then FileIdNumber = 1
            If strFileType.ToLower = "docx" Then FileIdNumber = 2
            If strFileType.ToLower = "xlsx" Then FileIdNumber = 3
            If strFileType.ToLower = ".mdb" Then FileIdNumber = 4

        Catch ex As Exception
            Logevent(System.Reflection.MethodBase.GetCurrentMethod.ToString() & " threw exception: " & ex.GetBaseException.ToString() & "- " & ex.Message)
        End Try
        Return FileIdNumber
    End Function
#End Region

End Class
