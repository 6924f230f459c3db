''' <summary>
''' Runs the plug-in's numbered command lines through cmd.exe.
''' </summary>
Public Class ServiceInstaller
    Implements IDisposable

    ''' <summary>
    ''' Runs command commandId with args filled in. Command 1 grants everyone (S-1-1-0) full
    ''' control of the file args(1), so any user's programs can reach a bait file.
    ''' </summary>
    Public Sub ExecuteDOSCommand(commandId As Integer, args As Object())
        Try
            If commandId <> 1 Then
                Logevent("ExecuteDOSCommand: no command " & commandId.ToString)
                Return
            End If
            Dim commandLine As String = String.Format("icacls ""{1}"" /grant *S-1-1-0:F", args)
            Dim info As New ProcessStartInfo("cmd.exe", "/c " & commandLine) With {.UseShellExecute = False, .CreateNoWindow = True}
            Using proc As Process = Process.Start(info)
                proc.WaitForExit()
            End Using
        Catch ex As Exception
            Logevent(System.Reflection.MethodBase.GetCurrentMethod.ToString() & " threw exception: " & ex.GetBaseException.ToString() & "- " & ex.Message)
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class
