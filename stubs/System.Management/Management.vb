' Stand-in for Windows' WMI (System.Management) and the USB devices behind it, since Mono's
' System.Management throws NotImplementedException. Only the types and members that
' 001_UsbWallService calls are here.
' Its devices: each folder in the process's working directory whose name is a drive root,
' literally "E:\", is a removable volume "E:". The three queries of CheckUsbPorts walk it as
' disk drive, partition and logical disk; ManagementEventWatcher polls the folder and raises
' Win32_VolumeChangeEvent EventType 2 when such a folder appears and 3 when it goes.
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Threading

Namespace System.Management

    Public Class ConnectionOptions
        Public Property Locale As String
    End Class

    Public Class ManagementScope
        Public Sub New(path As String, options As ConnectionOptions)
        End Sub

        Public Sub Connect()
        End Sub
    End Class

    Public Class ObjectQuery
        Public Sub New(query As String)
            QueryString = query
        End Sub

        Public Property QueryString As String
    End Class

    Public Class WqlEventQuery
        Inherits ObjectQuery

        Public Sub New(query As String)
            MyBase.New(query)
        End Sub
    End Class

    Public Class PropertyData
        Public Property Value As Object
    End Class

    Public Class ManagementObject
        Public ReadOnly Property Properties As New Dictionary(Of String, PropertyData)(StringComparer.OrdinalIgnoreCase)

        Default Public ReadOnly Property Item(propertyName As String) As Object
            Get
                Return Properties(propertyName).Value
            End Get
        End Property

        Friend Sub New(ParamArray nameValues() As Object)
            For i As Integer = 0 To nameValues.Length - 2 Step 2
                Properties(CStr(nameValues(i))) = New PropertyData With {.Value = nameValues(i + 1)}
            Next
        End Sub
    End Class

    Public Class ManagementObjectCollection
        Inherits List(Of ManagementObject)
    End Class

    Public Class ManagementObjectSearcher
        Private ReadOnly query As ObjectQuery

        Public Sub New(scope As ManagementScope, query As ObjectQuery)
            Me.query = query
        End Sub

        ''' <summary>
        ''' Win32_DiskDrive gives one disk per pen folder, "ASSOCIATORS OF {Win32_DiskDrive...}" its
        ''' partition and "ASSOCIATORS OF {Win32_DiskPartition...}" its logical disk.
        ''' </summary>
        Public Function [Get]() As ManagementObjectCollection
            Dim result As New ManagementObjectCollection
            Dim text As String = query.QueryString
            If Regex.IsMatch(text, "^\s*SELECT .* FROM Win32_DiskDrive\s*$", RegexOptions.IgnoreCase) Then
                For Each drive In PenFolders.Present()
                    result.Add(New ManagementObject("DeviceID", "Disk " & drive, "MediaType", "Removable Media"))
                Next
                Return result
            End If
            Dim m As Match = Regex.Match(text, "\{(Win32_DiskDrive|Win32_DiskPartition)\.DeviceID='[^']*?([A-Za-z]:)'\}", RegexOptions.IgnoreCase)
            If m.Success AndAlso PenFolders.Present().Contains(m.Groups(2).Value.ToUpper) Then
                Dim drive As String = m.Groups(2).Value.ToUpper
                If m.Groups(1).Value.ToLower = "win32_diskdrive" Then
                    result.Add(New ManagementObject("DeviceID", "Partition " & drive))
                Else
                    result.Add(New ManagementObject("Name", drive))
                End If
            End If
            Return result
        End Function
    End Class

    Public Class EventArrivedEventArgs
        Inherits EventArgs

        Public Property NewEvent As ManagementObject
    End Class

    Public Delegate Sub EventArrivedEventHandler(sender As Object, e As EventArrivedEventArgs)

    Public Class ManagementEventWatcher
        Private running As Boolean
        Public Property Query As ObjectQuery
        Public Event EventArrived As EventArrivedEventHandler

        Public Sub Start()
            running = True
            Dim seen As List(Of String) = PenFolders.Present()
            Dim poller As New Thread(
                Sub()
                    While running
                        Thread.Sleep(500)
                        Dim now As List(Of String) = PenFolders.Present()
                        For Each drive In now.Except(seen)
                            Raise(2, drive)
                        Next
                        For Each drive In seen.Except(now)
                            Raise(3, drive)
                        Next
                        seen = now
                    End While
                End Sub)
            poller.IsBackground = True
            poller.Start()
        End Sub

        Public Sub [Stop]()
            running = False
        End Sub

        Private Sub Raise(eventType As Integer, drive As String)
            If Not running Then Return
            RaiseEvent EventArrived(Me, New EventArrivedEventArgs With {.NewEvent = New ManagementObject("EventType", eventType, "DriveName", drive)})
        End Sub
    End Class

    Friend Module PenFolders
        ''' <summary>The drives ("E:") whose folder "E:\" stands in the working directory.</summary>
        Function Present() As List(Of String)
            Return Directory.GetDirectories(Directory.GetCurrentDirectory()).
                Select(Function(d) Path.GetFileName(d)).
                Where(Function(n) Regex.IsMatch(n, "^[A-Za-z]:\\$")).
                Select(Function(n) n.Substring(0, 2).ToUpper).ToList()
        End Function
    End Module

End Namespace
