Imports System.IO
Imports System.IO.Pipes
Imports System.Threading
Imports LabTech.Interfaces
Imports Microsoft.Win32

''' <summary>
''' Applies the policies of the main configuration. Only the USB wall (twnEnableUsbWall) has
''' code in this plug-in: with UseFips it serves the site key to the USB wall service.
''' </summary>
Public Class BriteRenPolicy
    ' The pipe that the USB wall service reads its key from (GetSiteKey).
    Public Const KeyPipeName As String = "{af281300-3541-4d49-9c31-005efd500a0d}"
    Private Shared KeyServer As Thread
    Private Shared ServedKey As String = String.Empty
    Private Shared KeyServerStop As Boolean = False

    ''' <summary>
    ''' Hands each policy field of the configuration row to PolicyAction and logs the result.
    ''' </summary>
    Public Shared Sub PolicyCheck(host As IServiceHost4, config As DataTable)
        If config Is Nothing OrElse config.Rows.Count = 0 Then
            Logevent("PolicyCheck: no configuration")
            Return
        End If
        Dim row As DataRow = config.Rows(0)
        Dim locationId As Integer = 0
        If config.Columns.Contains("LocationId") Then Integer.TryParse(CStr(row("LocationId")), locationId)
        For Each column As DataColumn In config.Columns
            If Not column.ColumnName.StartsWith("tw") OrElse column.ColumnName = "twtBriterenVersion" Then Continue For
            Dim pol As New Policy With {.ID = locationId, .FieldName = column.ColumnName, .Value = CStr(row(column)), .config = row}
            Dim result As PolicyResult = PolicyAction(pol, host)
            Logevent("Policy " & pol.FieldName & "=" & pol.Value & ": " & result.Message)
        Next
    End Sub

    ''' <summary>
    ''' Applies one policy, or with the value "*UNDO*" reverses what this plug-in applied.
    ''' </summary>
    Public Shared Function PolicyAction(pol As Policy, host As IServiceHost4) As PolicyResult
        Dim result As New PolicyResult With {.Policy = pol, .PreviousValue = If(KeyServer Is Nothing, "0", "1")}
        Try
            If pol.Value = "*UNDO*" OrElse (pol.FieldName = "twnEnableUsbWall" AndAlso (pol.Value <> "1" OrElse Not UseFips)) Then
                result.MadeaChange = StopKeyServer()
                result.Message = If(result.MadeaChange, "USB wall key server stopped", "Nothing to undo")
            ElseIf pol.FieldName = "twnEnableUsbWall" Then
                Dim key As String = _SiteKeyI
                If String.IsNullOrEmpty(key) Then
                    Using server As New ServerData
                        key = server.GetKey(host, "I")
                    End Using
                End If
                If String.IsNullOrEmpty(key) Then
                    result.Failed = True
                    result.Message = "USB wall: no site key to serve"
                Else
                    result.MadeaChange = StartKeyServer(key)
                    result.Message = "USB wall key server running"
                End If
            Else
                result.Message = "Not applied: no code for " & pol.FieldName & " in this plug-in"
            End If
        Catch ex As Exception
            result.Failed = True
            result.Message = "PolicyAction threw exception: " & ex.Message
            Logevent(result.Message)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Keeps the policy's last status in the store key.
    ''' </summary>
    Public Shared Sub SetLastPolicyStatus(policyId As Integer, status As Boolean)
        Using storeKey As RegistryKey = Registry.LocalMachine.OpenSubKey("Software\LabTech\Plugins\BriteRen\store", True)
            If storeKey IsNot Nothing Then storeKey.SetValue("LastPolicyStatus" & policyId.ToString, status.ToString)
        End Using
    End Sub

    Private Shared Function StartKeyServer(key As String) As Boolean
        Dim changed As Boolean = ServedKey <> key
        ServedKey = key
        If KeyServer IsNot Nothing Then Return changed
        KeyServerStop = False
        KeyServer = New Thread(AddressOf ServeKey) With {.IsBackground = True}
        KeyServer.Start()
        Logevent("USB wall key server started")
        Return True
    End Function

    Private Shared Function StopKeyServer() As Boolean
        If KeyServer Is Nothing Then Return False
        KeyServerStop = True
        ' A connection of our own wakes the server from WaitForConnection so it can end.
        Try
            Using wake As New NamedPipeClientStream(".", KeyPipeName, PipeDirection.InOut)
                wake.Connect(2000)
            End Using
        Catch ex As Exception
        End Try
        KeyServer.Join(5000)
        KeyServer = Nothing
        Logevent("USB wall key server stopped")
        Return True
    End Function

    ''' <summary>
    ''' Serves the key, one line per connection, until stopped. The next pipe instance is made
    ''' before the served one closes, so a client that connects meanwhile is not dropped.
    ''' </summary>
    Private Shared Sub ServeKey()
        Dim pipe As NamedPipeServerStream = Nothing
        While Not KeyServerStop
            Try
                If pipe Is Nothing Then pipe = New NamedPipeServerStream(KeyPipeName, PipeDirection.InOut, NamedPipeServerStream.MaxAllowedServerInstances)
                pipe.WaitForConnection()
                Dim served As NamedPipeServerStream = pipe
                pipe = Nothing
                If Not KeyServerStop Then pipe = New NamedPipeServerStream(KeyPipeName, PipeDirection.InOut, NamedPipeServerStream.MaxAllowedServerInstances)
                Using writer As New StreamWriter(served)
                    If Not KeyServerStop Then writer.WriteLine(ServedKey)
                End Using
            Catch ex As Exception
                Logevent("Key server threw exception: " & ex.Message)
                Thread.Sleep(1000)
            End Try
        End While
        If pipe IsNot Nothing Then pipe.Dispose()
    End Sub
End Class
