' Hides and reveals drive letters through Explorer's NoViewOnDrive bitmask under HKLM, lists
' drives on non-fixed disks, reads an approval list string from the registry, and writes a
' rotating log. LockDrive reads the current mask through GetCurrentLock and turns the letter into
' one bit with Driv. It then sets or clears that bit and writes the DWORD back; WriteNoViewReg
' creates the value as zero when it is absent. When an unlock names a bit that is not set,
' LockDrive clears the whole mask and rebuilds it by re-evaluating each drive from CheckUsbPorts.
' CheckUsbPorts also fills UsbWallService.ExemptDriveList, state shared with the service, and
' every routine reports through Log, which lets one writer at a time use the file.
Imports Microsoft.Win32

Module OsOperations

    ''' <summary>
    ''' UnlockDrive has three states: False sets the drive's bit, True clears it, and Nothing (with
    ''' driveletter Nothing) writes zero, which unhides every drive. Nothing is written while
    ''' UsbWallService.WatchMode is True, and errors are logged rather than thrown.
    ''' </summary>
    Public Sub LockDrive(Optional driveletter As String = Nothing, Optional UnlockDrive As Boolean? = Nothing)
        If Not UsbWallService.WatchMode Then
            ' When UnlockDrive is Nothing, both Not UnlockDrive and UnlockDrive evaluate to
            ' Nothing, so neither log line runs and the reset call with a Nothing letter gets past
            ' here.
            If Not UnlockDrive Then Log("Locking drive " & driveletter.ToString)
            If UnlockDrive Then Log("Unlocking drive " & driveletter.ToString)
            Try
                'Prevent locking of the systemdrive
                Dim systemdrive As String = System.Environment.ExpandEnvironmentVariables("%SystemDrive%")
                ' The comparison is exact text, so only a letter written in the same form as
                ' %SystemDrive%, such as "C:", is refused here.
                If Not driveletter Is Nothing AndAlso systemdrive = driveletter Then
                    Log("SystemDrive can not be locked")
                    Return
                End If
                Dim curlock As Integer = GetCurrentLock()
                Dim NewLock As Integer = 0

                If Not driveletter Is Nothing Then
                    ' Driv gives 0 for any text not of the form "X:". A zero bit leaves the mask
                    ' unchanged when locking and also passes the unlock check below, so the mask
                    ' is written back as it was.
                    NewLock = Driv(driveletter)
                End If

                Dim LockVal As Integer = 0

                ' -1 is GetCurrentLock's failure value, returned for example when the Explorer
                ' policies key does not exist yet.
                If curlock = -1 Then
                    'No value - reg not found - create Reg key - will write zero below
                    WriteNoViewReg()
                    curlock = 0
                End If

                ' A DWORD with its top bit set reads back as a negative Integer, and such a value
                ' is treated as an empty mask.
                If (curlock < -1) Then
                    curlock = 0
                End If

                Using key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Policies\Explorer", True)

                    ' Worked example: NoViewOnDrive is 48 (E: 16 + F: 32). Unlocking F: gives
                    ' 48 - 32 = 16, and locking G: gives 48 Or 64 = 112. Locking a drive that is
                    ' already locked leaves the mask as it is.
                    If UnlockDrive Then 'Unlock Drive
                        LockVal = curlock - NewLock
                        ' Example: with mask 16 (E: only), unlocking F: gives 16 And 32 = 0, not
                        ' 32. Plain subtraction would then yield -16, so instead the whole mask is
                        ' cleared and rebuilt.
                        If (curlock And NewLock) <> NewLock Then
                            'Trying to unlock a drive that was not locked - start over
                            Log("Unlock request results in negative value - resetting")
                            ' This recursive call takes the UnlockDrive-is-Nothing branch and
                            ' writes 0 before the drives are re-evaluated.
                            LockDrive(Nothing, Nothing)
                            Dim WorkingDriveList = CheckUsbPorts()
                            If WorkingDriveList.Count > 0 Then
                                ' Each drive now found on a non-fixed disk is passed to
                                ' EvaluateDriveForLock with False, so the mask is rebuilt from the
                                ' drives present rather than from the stale value.
                                Using w As USBWallService = New USBWallService
                                    For Each drive In WorkingDriveList
                                        w.EvaluateDriveForLock(drive, False)
                                    Next
                                End Using
                            End If
                            Return
                        End If

                    Else
                        If Not UnlockDrive Then 'Lock Drive
                            LockVal = curlock Or NewLock
                        ElseIf UnlockDrive Is Nothing Then
                            LockVal = 0
                            Log("Clearing NoViewOnDrive value")
                        End If
                    End If
                    key.SetValue("NoViewOnDrive", LockVal, Microsoft.Win32.RegistryValueKind.DWord)
                End Using
            Catch ex As Exception
                Log(System.Reflection.MethodInfo.GetCurrentMethod.ToString & " threw exception: " & ex.GetBaseException.ToString & "- " & ex.Message)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Returns the mask as an Integer. It returns 0 when the value is missing (after creating it)
    ''' or is not stored as an Integer, and -1 when reading throws, which LockDrive takes as a cue
    ''' to create the value.
    ''' </summary>
    Private Function GetCurrentLock() As Integer
        Dim result As Integer = 0
        Try
            Using key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Policies\Explorer")

                Dim LockVal As Object = key.GetValue("NoViewOnDrive")
                If Not LockVal Is Nothing Then
                    If TypeOf LockVal Is Integer Then
                        result = CInt(LockVal)
                    End If
                Else
                    ' A missing value is created as zero so the next write finds it, and result
                    ' stays 0.
                    WriteNoViewReg()
                End If
            End Using

        Catch ex As Exception
            Log(System.Reflection.MethodInfo.GetCurrentMethod.ToString & " threw exception: " & ex.GetBaseException.ToString & "- " & ex.Message)
            Return -1
        End Try
        Return result
    End Function

    ''' <summary>
    ''' CreateSubKey opens or creates the policies key path. The key is closed and reopened writable
    ''' to set NoViewOnDrive to DWORD 0, overwriting any existing mask.
    ''' </summary>
    Private Sub WriteNoViewReg()
        Log("Creating reg value")
        Try
            Microsoft.Win32.Registry.LocalMachine.CreateSubKey("Software\Microsoft\Windows\CurrentVersion\Policies\Explorer").Close()

            Using key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Policies\Explorer", True)
                key.SetValue("NoViewOnDrive", 0, Microsoft.Win32.RegistryValueKind.DWord)
            End Using
        Catch ex As Exception
            Log(System.Reflection.MethodInfo.GetCurrentMethod.ToString & " threw exception: " & ex.GetBaseException.ToString & "- " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the stored approval list text, or an empty string when neither lookup finds it or a
    ''' read throws.
    ''' </summary>
    Public Function GetApproveList() As String
        Dim apList As String = String.Empty
        Try
            Dim rval As Microsoft.Win32.RegistryValueKind = CType(Microsoft.Win32.Registry.LocalMachine.GetValue("SOFTWARE\LabTech\Plugins\BriteRen\store\XMLUsbPens", Nothing), Microsoft.Win32.RegistryValueKind)
            ' When the first read returns Nothing, converting it gives 0, which is
            ' RegistryValueKind.Unknown, so the lookup through the 64-bit view runs.
            If rval = RegistryValueKind.Unknown Then
                Log("GetApproveList using secondary lookup")
                ' Opening the base key with RegistryView.Registry64 reads the 64-bit view even
                ' from a 32-bit process, where HKLM\SOFTWARE would otherwise be redirected.
                Using baseKey = RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, RegistryView.Registry64), splitKey = baseKey.OpenSubKey("SOFTWARE\LabTech\Plugins\BriteRen\store")
                    If Not splitKey Is Nothing Then
                        apList = CType(splitKey.GetValue("XMLUsbPens"), String)
                    End If
                End Using
            Else
                apList = CType(rval, String)
            End If
        Catch ex As Exception
            Log(System.Reflection.MethodInfo.GetCurrentMethod.ToString & " threw exception: " & ex.GetBaseException.ToString & "- " & ex.Message)
        End Try
        Return apList
    End Function


    ''' <summary>
    ''' Walks WMI from each physical disk to its partitions and on to their logical disks. It
    ''' returns the letters, with a trailing backslash such as "E:\", of disks whose MediaType does
    ''' not contain "fixed"; on any error it logs and returns the letters gathered so far.
    ''' </summary>
    Public Function CheckUsbPorts() As List(Of String)
        Dim usbDrives As List(Of String) = New List(Of String)
        Try
            'Add exclusion for the system drive
            Dim ExemptDrive As String = System.Environment.ExpandEnvironmentVariables("%SystemDrive%") & "\"
            ' The system drive goes into the shared ExemptDriveList on each call, in the same
            ' "C:\" form the letters below take.
            UsbWallService.ExemptDriveList.Add(ExemptDrive)
            Log("CheckUSB found system drive " & ExemptDrive & " and EXCLUDED it")

            Log("Checking USB ports for existing drives")
            ' MS_409 requests the US English locale, so text such as MediaType, tested below for
            ' "fixed", comes back in that locale.
            Dim options As New Management.ConnectionOptions() With {.Locale = "MS_409"}
            Dim scope As New Management.ManagementScope("\\.\root\cimv2", options)
            scope.Connect()
            Dim query As New Management.ObjectQuery("SELECT * FROM Win32_DiskDrive")
            Dim searcher As New Management.ManagementObjectSearcher(scope, query)
            Dim oReturnCollection As Management.ManagementObjectCollection = searcher.Get()
            For Each oReturn As Management.ManagementObject In oReturnCollection
                Dim driveDeviceId As String = oReturn.Item("DeviceId").ToString
                Dim query2 As New Management.ObjectQuery("ASSOCIATORS OF {Win32_DiskDrive.DeviceID='" & driveDeviceId & "'} WHERE AssocClass = Win32_DiskDriveToDiskPartition")
                Dim searcher2 As New Management.ManagementObjectSearcher(scope, query2)
                Dim oReturnCollection2 As Management.ManagementObjectCollection = searcher2.Get()
                For Each oReturn2 As Management.ManagementObject In oReturnCollection2
                    ' MediaType belongs to the physical disk, so every partition and letter on one
                    ' disk gets the same verdict.
                    Dim oMediaType As String = oReturn.Item("MediaType").ToString
                    Dim oDeviceId As String = oReturn2.Item("DeviceID").ToString
                    Dim query3 As New Management.ObjectQuery("ASSOCIATORS OF {Win32_DiskPartition.DeviceID='" & oDeviceId & "'} WHERE AssocClass = Win32_LogicalDiskToPartition")
                    Dim searcher3 As New Management.ManagementObjectSearcher(scope, query3)
                    Dim oReturnCollection3 As Management.ManagementObjectCollection = searcher3.Get()
                    For Each oReturn3 As Management.ManagementObject In oReturnCollection3
                        Dim oDriveLetter As String = oReturn3.Item("Name").ToString & "\"
                        If Not oMediaType.ToLower.Contains("fixed") Then
                            'Only add drives attached via a USB port
                            Log("CheckUSB found and added " & oDriveLetter)
                            ' A logical disk with an empty Name would give just "\", and that
                            ' entry is skipped.
                            If oDriveLetter <> "\" Then usbDrives.Add(oDriveLetter)
                        Else
                            'Exclude Fixed Drives
                            If ExemptDrive = oDriveLetter Then
                                Log("CheckUSB already EXCLUDED " & oDriveLetter)
                            Else
                                Log("CheckUSB found and EXCLUDED " & oDriveLetter)
                                ' Fixed-disk letters other than the system drive are exempted as
                                ' well, so internal volumes stay out of the lock list.
                                UsbWallService.ExemptDriveList.Add(oDriveLetter)
                            End If
                        End If
                    Next
                Next
            Next
        Catch ex As Exception
            Log(System.Reflection.MethodInfo.GetCurrentMethod.ToString & " threw exception: " & ex.GetBaseException.ToString & "- " & ex.Message)
        End Try
        Return usbDrives
    End Function

    ' TextConvert, shared with BriteRen, logs through Logevent.
    Public Sub Logevent(Message As String)
        Log(Message)
    End Sub

    ' Callers on several threads (drive events, FSW, FileSpy) take turns, or the file is
    ' refused to the second writer and its line lost.
    Private ReadOnly LogLock As New Object

    ''' <summary>
    ''' Each call opens the file in append mode under LogLock and writes one line: the assembly
    ''' version, the time, a tab, and the message ending in ":::". It then closes the file.
    ''' </summary>
    Public Sub Log(Message As String)
        Dim _logFile As IO.StreamWriter = Nothing
        Threading.Monitor.Enter(LogLock)
        Try
            _logFile = New IO.StreamWriter(System.Environment.ExpandEnvironmentVariables("%windir%\temp\USBlog.txt"), True)
            _logFile.WriteLine(System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString & " " & Now & vbTab & " - " & Message & ":::")
            ' Once the file exceeds 900000 bytes it is closed and renamed to USBlogOld.txt,
            ' replacing the previous old file, so at most two logs exist.
            If _logFile.BaseStream.Length > 900000 Then
                _logFile.Close()
                If IO.File.Exists(System.Environment.ExpandEnvironmentVariables("%windir%\temp\USBlogOld.txt")) Then
                    IO.File.Delete(System.Environment.ExpandEnvironmentVariables("%windir%\temp\USBlogOld.txt"))
                End If
                IO.File.Move(System.Environment.ExpandEnvironmentVariables("%windir%\temp\USBlog.txt"), System.Environment.ExpandEnvironmentVariables("%windir%\temp\USBlogOld.txt"))
            Else
                _logFile.Close()
            End If
            ' Clearing the reference stops the Finally block from closing the writer a second
            ' time.
            _logFile = Nothing
        Catch ex As Exception
        Finally
            ' Logging failures are swallowed, so a log problem never breaks the caller. The lock
            ' is released in every case because Enter sits before the Try.
            Try
                If Not _logFile Is Nothing Then
                    _logFile.Close()
                End If
            Catch
            End Try
            Threading.Monitor.Exit(LogLock)
        End Try
    End Sub

    ''' <summary>
    ''' Maps "A:" to "Z:", in any case, to the bit 2^n, where n is the letter's zero-based place in
    ''' the alphabet, which is the layout NoViewOnDrive uses; for example "g:" is the seventh
    ''' letter, giving 2^6 = 64. Anything else, including "E:\" with a backslash, returns 0.
    ''' </summary>
    Public Function Driv(ByVal Drive As String) As Integer
        If Drive.ToUpper = "A:" Then Return 1
        If Drive.ToUpper = "B:" Then Return 2
        If Drive.ToUpper = "C:" Then Return 4
        If Drive.ToUpper = "D:" Then Return 8
        If Drive.ToUpper = "E:" Then Return 16
        If Drive.ToUpper = "F:" Then Return 32
        If Drive.ToUpper = "G:" Then Return 64
        If Drive.ToUpper = "H:" Then Return 128
        If Drive.ToUpper = "I:" Then Return 256
        If Drive.ToUpper = "J:" Then Return 512
        If Drive.ToUpper = "K:" Then Return 1024
        If Drive.ToUpper = "L:" Then Return 2048
        If Drive.ToUpper = "M:" Then Return 4096
        If Drive.ToUpper = "N:" Then Return 8192
        If Drive.ToUpper = "O:" Then Return 16384
        If Drive.ToUpper = "P:" Then Return 32768
        If Drive.ToUpper = "Q:" Then Return 65536
        If Drive.ToUpper = "R:" Then Return 131072
        If Drive.ToUpper = "S:" Then Return 262144
        If Drive.ToUpper = "T:" Then Return 524288
        If Drive.ToUpper = "U:" Then Return 1048576
        If Drive.ToUpper = "V:" Then Return 2097152
        If Drive.ToUpper = "W:" Then Return 4194304
        If Drive.ToUpper = "X:" Then Return 8388608
        If Drive.ToUpper = "Y:" Then Return 16777216
        If Drive.ToUpper = "Z:" Then Return 33554432
        Return 0
    End Function

End Module
