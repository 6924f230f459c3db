' Runs as a Windows service that decides, drive by drive, whether removable volumes may be used.
' OnStart reads one mode flag from the command line. In the locking modes it then runs each drive
' returned by CheckUsbPorts through EvaluateDriveForLock and starts a WMI watcher, whose arrival
' and removal events feed the same evaluation. Shared state ties the parts together: AuthCheck
' holds the mode and a cached site key, FileSpy.AuthenticatedList holds approved drives, and
' DriveWatchList with FswKillSignal track drives reported as bitlocked. OnStop resets an Explorer
' drive policy and stops the watcher and file handler.
Imports System.IO
Imports System.IO.Pipes
Imports System.Management
Imports System.Reflection
Imports System.ServiceProcess
Imports System.Threading
Imports Microsoft.Win32

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Public Class USBWallService
    Inherits System.ServiceProcess.ServiceBase

    ''' <summary>
    ''' Set in CheckForEnhancedLogs from a registry value; nothing in this class sets it back to
    ''' False.
    ''' </summary>
    Friend Shared EnhancedLogs As Boolean = False
    ''' <summary>
    ''' Set from the command-line flag; when True, startup and device events are only observed and
    ''' logged, and no drive is evaluated or locked here.
    ''' </summary>
    Friend Shared WatchMode As Boolean = False
    ''' <summary>
    ''' Upper-case drive names ("E:") of drives found bitlocked; the removal handler also compares
    ''' in upper case, so the letter case WMI reports does not matter.
    ''' </summary>
    Friend Shared DriveWatchList As New List(Of String)
    ''' <summary>
    ''' Set True by the removal handler when a drive on DriveWatchList is removed without having
    ''' been approved.
    ''' </summary>
    Friend Shared FswKillSignal As Boolean = False
    Friend Shared ExemptDriveList As New List(Of String)
    ''' <summary>
    ''' Loaded from the registry during OnStart and consulted by the insertion handler, which then
    ''' skips optical drives.
    ''' </summary>
    Friend ExceptCD As Boolean = False
    ''' <summary>
    ''' WithEvents lets the Handles clause on NewPenDetectedInPort attach to whichever watcher
    ''' StartDetection assigns here.
    ''' </summary>
    Private WithEvents m_MediaConnectWatcher As ManagementEventWatcher
    Private cmdArgs() As String
    ''' <summary>
    ''' Holds only the most recently started thread; each bitlocked drive replaces it.
    ''' </summary>
    Private trd As Thread

#Region " Service Start and Stop "

    Protected Overrides Sub OnStart(ByVal cmdArgs() As String)
        Try
            Log(vbCrLf)
            Log("--------------------")
            Log("Service starting.  Update 9.44")
            ' Command is the process command line, and the text after the first hyphen is the
            ' flag. For example "... -fips" splits into "... " and "fips". With no hyphen, CLP(1)
            ' throws, CommandArg stays empty, and the Case Else ends the process.
            Dim CLP() As String = Command.Split("-")
            Dim CommandArg As String = String.Empty
            Try
                CommandArg = CLP(1)
            Catch ex As Exception
                Log("No CLP")
            End Try
            Log("CLP: " + CommandArg)

            ' Trimming matters because anything after a second hyphen is cut off and leaves a
            ' trailing space: "-fips -x" gives "fips ".
            Select Case CommandArg.Trim.ToLower
                Case "wall"
                    AuthCheck.Enhanced = False
                    Log("Standard encryption flag found")
                Case "fips"
                    AuthCheck.Enhanced = True
                    Log("Enhanced encryption flag found")
                Case "watchmode"
                    USBWallService.WatchMode = True
                    Log("USB Watch mode enabled")
                Case Else
                    Log("No flag found - terminating service")
                    ' Exit ends the whole process with code -1, so nothing after this in OnStart
                    ' runs.
                    Environment.Exit(-1)
            End Select

            ' In watch mode CheckUsbPorts is still called but its result is discarded. In the
            ' other modes the no-argument LockDrive runs before any single drive is judged.
            If USBWallService.WatchMode = False Then
                LockDrive()
                CheckForCDRomException()
                For Each drive In CheckUsbPorts()
                    EvaluateDriveForLock(drive)
                Next
            Else
                CheckUsbPorts()
            End If

            'This firstcall will create the "USB Wall" event source if it doesn't exist
            If Not EventLog.SourceExists("USB Wall") Then
                EventLog.CreateEventSource("USBWallService", "USB Wall")
            End If

            ' Runs after the startup evaluations, so their logging happens with EnhancedLogs still
            ' False.
            CheckForEnhancedLogs()

            StartDetection()
            FileSpy.StartFileHandler()
        Catch ex As Exception
            ' Any failure above is only logged; the service keeps running in whatever state the
            ' earlier steps left.
            Log(MethodBase.GetCurrentMethod.ToString + " threw exception: " + ex.GetBaseException.ToString + "- " + ex.Message)
        End Try
    End Sub

    Protected Overrides Sub OnStop()
        ' NoViewOnDrive is the Explorer policy bitmask of hidden drives, and writing 0 hides none.
        Using RegKey As RegistryKey = Registry.LocalMachine.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Policies\Explorer", True)
            RegKey.SetValue("NoViewOnDrive", 0, RegistryValueKind.DWord)
        End Using

        m_MediaConnectWatcher.Stop()

        FileSpy.StopFileHandler()

        Log("Service stopped." + vbCrLf)
        MyBase.Dispose()
    End Sub

#End Region

#Region " USB Monitor Methods "

    ''' <summary>
    ''' Subscribes to WMI volume events on the local machine. EventType 2 is an arrival and 3 a
    ''' removal, the only two values NewPenDetectedInPort acts on. The watcher is assigned before
    ''' Start, so the handler is hooked in time. Failures are logged and leave the field unchanged.
    ''' </summary>
    Public Sub StartDetection()

        Dim realScope As ManagementScope
        Dim options As New ConnectionOptions

        Try
            options.Locale = "MS_409"
            realScope = New ManagementScope("\\.\root\cimv2", options)
            realScope.Connect()
            Dim q As New WqlEventQuery("SELECT * FROM Win32_VolumeChangeEvent WHERE EventType = 2 OR EventType = 3")
            m_MediaConnectWatcher = New ManagementEventWatcher
            m_MediaConnectWatcher.Query = q
            m_MediaConnectWatcher.Start()
        Catch ex As Exception
            Log(MethodBase.GetCurrentMethod.ToString + " threw exception: " + ex.GetBaseException.ToString + "- " + ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the stamp from the drive and runs it through an ordered chain of tests. Each failing
    ''' test locks the drive and returns, and only a drive that passes them all is added to
    ''' FileSpy.AuthenticatedList. With BitlockerDelayed, an approved drive also gets
    ''' LockDrive(drive, True), the same call the removal handler makes.
    ''' </summary>
    Public Sub EvaluateDriveForLock(DriveLetter As String, Optional BitlockerDelayed As Boolean = False)
        ' CheckUsbPorts gives "E:\", events give "E:"; Driv and the lists want "E:".
        DriveLetter = DriveLetter.TrimEnd("\"c)
        Log("Evaluating drive " + DriveLetter)
        Try

            Dim serial As String = String.Empty

            If AuthCheck.Enhanced = True Then
                Log("Enhanced evaluation.")
                ' The site key is fetched once and cached in AuthCheck.SiteKey. While the fetch
                ' keeps failing, each enhanced evaluation retries it and locks the drive
                ' meanwhile.
                If String.IsNullOrEmpty(AuthCheck.SiteKey) Then
                    AuthCheck.SiteKey = String.Empty
                    Try
                        AuthCheck.SiteKey = GetSiteKey()
                    Catch ex As Exception
                        Log("Did not get key from BriteRen " + ex.Message)
                    End Try
                    If String.IsNullOrEmpty(AuthCheck.SiteKey) Then
                        LockDrive(DriveLetter, False)
                        Log("Drive " + DriveLetter + " Locked - no key.")
                        Exit Sub
                    Else
                        Log("Key request successful")
                    End If
                End If

                serial = AuthCheck.GetDataFromPenStamp(DriveLetter, AuthCheck.SiteKey)
            Else
                Log("Standard check")
                serial = AuthCheck.GetDataFromPenStamp(DriveLetter)
            End If

            ' The "bitlocked" marker is checked first because it is a non-empty string that would
            ' otherwise reach the stamp tests.
            If serial = "bitlocked" Then
                Log("Drive " + DriveLetter + " currently bitlocked.  Waiting for unlock event")
                ' Stored upper-case to match the comparison in the removal handler.
                DriveWatchList.Add(DriveLetter.ToUpper)
                LockDrive(DriveLetter, False)

                FSW.TargetDrive = DriveLetter
                trd = New Thread(AddressOf FSW.StartWatch)
                trd.IsBackground = True
                trd.Start()
                Exit Sub
            ElseIf String.IsNullOrEmpty(serial) Then
                LockDrive(DriveLetter, False)
                Log("Drive " + DriveLetter + " Locked - no stamp.")
                Exit Sub
            ElseIf AuthCheck.StampIsValid(serial, DriveLetter) = False AndAlso AuthCheck.Enhanced = False Then
                LockDrive(DriveLetter, False)
                Log("Drive " + DriveLetter + " Locked - invalid stamp.")
                Exit Sub
            ElseIf AuthCheck.SerialIsApproved(serial) = False Then
                LockDrive(DriveLetter, False)
                Log("Drive " + DriveLetter + " Locked - unapproved stamp.")
                Exit Sub
            Else
                Log("Drive " + DriveLetter + " is approved for use.")
                ' Keyed by the "E:" form that WMI removal events also carry, so the removal
                ' handler can find the entry.
                FileSpy.AuthenticatedList.Add(DriveLetter, serial)

                If BitlockerDelayed = True Then
                    LockDrive(DriveLetter, True)
                End If
            End If

        Catch ex As Exception
            Log(MethodBase.GetCurrentMethod.ToString + " threw exception: " + ex.GetBaseException.ToString + "- " + ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Asks a local named-pipe server for the key and reads one line. A connection not made within
    ''' 2000 ms returns an empty string, and a stream that ends early yields Nothing. Other errors
    ''' are logged and return whatever was read, so callers test the result with IsNullOrEmpty.
    ''' </summary>
    Private Shared Function GetSiteKey() As String
        Dim siteKey As String = String.Empty
        Try
            Using Pipe As New NamedPipeClientStream(".", "{af281300-3541-4d49-9c31-005efd500a0d}", PipeDirection.InOut, PipeOptions.None)
                If Not Pipe.IsConnected Then
                    Try
                        Pipe.Connect(2000)
                    Catch ex As Exception
                        Return String.Empty
                    End Try
                End If
                Dim MyStream As New StreamReader(Pipe)
                siteKey = MyStream.ReadLine()
                Pipe.Close()
            End Using
        Catch ex As Exception
            Log(MethodBase.GetCurrentMethod.ToString + " threw exception: " + ex.GetBaseException.ToString + "- " + ex.Message)
        End Try
        Return siteKey
    End Function

    ''' <summary>
    ''' Dispatches on the WMI event type. Arrivals are evaluated; removals either drop the drive
    ''' from the approved list or call LockDrive with True. In watch mode both stop after logging.
    ''' </summary>
    Private Sub NewPenDetectedInPort(sender As Object, e As EventArrivedEventArgs) Handles m_MediaConnectWatcher.EventArrived
        Try
            Log("Device change detected")
            Dim eTypeI As Integer = CInt(e.NewEvent.Properties("EventType").Value)
            Dim USBDrive As String = e.NewEvent.Properties("DriveName").Value.ToString

            If String.IsNullOrEmpty(USBDrive) Then
                Log("Drive not found")
                Exit Sub
            End If

            If eTypeI = 2 Then
                Log("Drive " + USBDrive + " inserted.")
                If USBWallService.WatchMode = True Then
                    Exit Sub
                End If
                If ExceptCD = True Then
                    If IsCDRom(USBDrive) Then
                        Log("Ignoring CDRom")
                        Exit Sub
                    End If
                End If
                EvaluateDriveForLock(USBDrive)
            End If

            If eTypeI = 3 Then
                Log("Drive " + USBDrive + " removed.")
                If USBWallService.WatchMode = True Then
                    Log("WatchMode active, unlock action supressed")
                    Exit Sub
                End If
                ' An approved drive is only forgotten on removal. Any other drive gets
                ' LockDrive(..., True), and a drive on the watch list also raises FswKillSignal.
                If FileSpy.AuthenticatedList.ContainsKey(USBDrive) = True Then
                    FileSpy.AuthenticatedList.Remove(USBDrive)
                Else
                    LockDrive(USBDrive, True)
                    If DriveWatchList.Contains(USBDrive.ToUpper) Then
                        Log("Compare successful")
                        FswKillSignal = True
                    End If
                End If
            End If
        Catch ex As Exception
            Log(MethodBase.GetCurrentMethod.ToString + " threw exception: " + ex.GetBaseException.ToString + "- " + ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The name of DriveType.CDRom, lower-cased, is "cdrom". Any error yields False, so the drive
    ''' is evaluated as usual.
    ''' </summary>
    Private Function IsCDRom(ByVal drive As String) As Boolean
        Dim result As Boolean = False
        Try
            Dim USBDI As New DriveInfo(drive)
            If USBDI.DriveType.ToString.ToLower = "cdrom" Then
                result = True
            End If
        Catch ex As Exception
            Log(MethodBase.GetCurrentMethod.ToString + " threw exception: " + ex.GetBaseException.ToString + "- " + ex.Message)
        End Try
        Return result
    End Function

    Private Sub CheckForCDRomException()
        Try
            ' The registry view follows the OS bitness so that a 32-bit build still reads the
            ' 64-bit hive. A missing key leaves USBKey as Nothing, and the resulting exception is
            ' logged with ExceptCD left False. A missing value does not compare equal to "1".
            Using BaseKey = RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, IIf(Environment.Is64BitOperatingSystem, RegistryView.Registry64, RegistryView.Registry32))
                Using USBKey = BaseKey.OpenSubKey("Software\LabTech\Plugins\BriteRen\Store")
                    If USBKey.GetValue("CDExcept") = "1" Then
                        ExceptCD = True
                        Log("CDRom64 exception applied.")
                    End If
                End Using
            End Using
        Catch ex As Exception
            Log(MethodBase.GetCurrentMethod.ToString + " threw exception: " + ex.GetBaseException.ToString + "- " + ex.Message)
        End Try
    End Sub

    Private Sub CheckForEnhancedLogs()
        Try
            Using BaseKey = RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, IIf(Environment.Is64BitOperatingSystem, RegistryView.Registry64, RegistryView.Registry32))
                Using USBKey = BaseKey.OpenSubKey("Software\LabTech\Plugins\BriteRen\Store")
                    ' Only the exact lower-case string "true" turns enhanced logging on.
                    If USBKey.GetValue("EnhancedLogs") = "true" Then
                        USBWallService.EnhancedLogs = True
                        Log("Enhanced logs active.")
                    End If
                End Using
            End Using
        Catch ex As Exception
            Log(MethodBase.GetCurrentMethod.ToString + " threw exception: " + ex.GetBaseException.ToString + "- " + ex.Message)
        End Try
    End Sub

#End Region

#Region " Code to run as service "

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    'UserService overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Finally ensures the base class is disposed even if disposing the component container
        ' throws.
        Try
            If disposing Then
                If Not (components Is Nothing) Then
                    components.Dispose()
                End If
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'The main entry point for the process
    <MTAThread()>
    <System.Diagnostics.DebuggerNonUserCode()>
    Shared Sub Main()
        ' ServiceBase.Run blocks until the service control manager stops every listed service.
        Dim ServicesToRun() As ServiceBase

        'More than one NT Service may run within the same process. To add
        'another service to this process, change the following line to
        'create a second service object.
        ServicesToRun = New ServiceBase() {New USBWallService()}

        ServiceBase.Run(ServicesToRun)
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.  Do not modify it
    'using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
        Me.ServiceName = "Service1"
    End Sub

#End Region

End Class
