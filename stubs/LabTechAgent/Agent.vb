' Stand-in for the RMM agent that loads the BriteRen plug-in, and for the agent's server: the
' host's part and no more. It implements the host interfaces and drives the plug-in's own
' classes from the command line:
'   plugin                 the identity the agent reads (PluginMain)
'   config FILE            clsConfig.Initialize, then ProcessConfigData with FILE's text; then it
'                          stays up until its standard input ends; a line "undo ID" runs
'                          TW_Undo.ExecuteLocationUndo
'   undo ID                TW_Undo.ExecuteLocationUndo
'   canary DOCPATH [CUSTOMPATH CUSTOMNAME ALERTONDELETE HIDE ACTION TEMPLATE]
'                          the tray host's part for TraySetCanary (9092); a line *UNDO* or
'                          *USERUNDO* on standard input goes to it; it ends with its input
'   docpath                TrayGetPath (9093)
' The server's keys come from ServerKeys.ini beside this program.
Imports System.Collections.Specialized
Imports System.IO
Imports BriteRen
Imports LabTech.Interfaces

Public Class Agent
    Implements IControlCenter, IServiceHost2, IServiceHost3, IServiceHost4, ITrayHost

    ' The server's column for each key name that the plug-in asks for.
    Private Shared ReadOnly KeyColumns As New Dictionary(Of String, String) From {
        {"KeyI", "SiteKeyI"}, {"KeyII", "SiteKeyII"}, {"KeyIII", "XferKey"}}

    ''' <summary>
    ''' Answers as the server would: the asked keys from the key table, as a one-row data set
    ''' followed by "|||".
    ''' </summary>
    Public Function IGatherProcessSendData(Data As NameValueCollection, CommandNumber As Integer) As String Implements IServiceHost4.IGatherProcessSendData
        Console.WriteLine("IGatherProcessSendData(" & CommandNumber & "): " & String.Join(", ", Data.AllKeys))
        Dim table As New Dictionary(Of String, String)
        For Each line In File.ReadAllLines(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ServerKeys.ini"))
            Dim parts() As String = line.Split({"="c}, 2)
            If parts.Length = 2 AndAlso Not line.StartsWith(";") Then table(parts(0).Trim) = parts(1).Trim
        Next
        Dim reply As String = "<NewDataSet><Table>"
        For Each name In Data.AllKeys.Where(Function(k) KeyColumns.ContainsKey(k))
            Dim column As String = KeyColumns(name)
            Dim value As String = String.Empty
            table.TryGetValue(column, value)
            reply &= "<" & column & ">" & Security.SecurityElement.Escape(value) & "</" & column & ">"
        Next
        Return reply & "</Table></NewDataSet>|||"
    End Function

    Public Function CallServicePlugin(ComputerId As Integer, PluginNumber As Integer, Parameters As Object) As Object Implements ITrayHost.CallServicePlugin
        Dim values As New List(Of String)
        For Each value In CType(Parameters, IEnumerable)
            values.Add(CStr(value))
        Next
        Console.WriteLine("CallServicePlugin(" & ComputerId & ", " & PluginNumber & "): " & String.Join(" | ", values))
        Return Nothing
    End Function

    Public Shared Function Main(args() As String) As Integer
        Dim host As New Agent
        Select Case If(args.Length > 0, args(0), "")
            Case "plugin"
                Dim plugin As IPlugin = New PluginMain
                Console.WriteLine("Name: " & plugin.Name)
                Console.WriteLine("About: " & plugin.About)
                Console.WriteLine("Author: " & plugin.Author)
                Console.WriteLine("Version: " & plugin.Version)
                Console.WriteLine("IsCompatible: " & plugin.IsCompatible(host))
                Console.WriteLine("IsLicensed: " & plugin.IsLicensed() & " " & plugin.IsLicensed(host))
                Console.WriteLine("Install: " & plugin.Install(host))
                Console.WriteLine("Remove: " & plugin.Remove(host))
            Case "config"
                Dim config As IConfig = New clsConfig
                config.Initialize(host)
                Console.WriteLine("ProcessConfigData: " & config.ProcessConfigData(File.ReadAllText(args(1))))
                Dim line As String = Console.ReadLine()
                While line IsNot Nothing
                    If line.StartsWith("undo ") Then TW_Undo.ExecuteLocationUndo(line.Substring(5).Trim, host)
                    line = Console.ReadLine()
                End While
            Case "undo"
                TW_Undo.ExecuteLocationUndo(args(1), host)
                Console.WriteLine("Undo sent for " & args(1))
            Case "canary"
                Dim tray As ITray = New TraySetCanary
                tray.Initialize(host)
                Dim arg = Function(i As Integer) If(args.Length > i, args(i), "")
                Dim reply = tray.MessageFromService(New Object() {arg(1), arg(2), arg(3), arg(4) = "true", arg(5) = "true", arg(6), Val(arg(7)), False})
                Console.WriteLine("MessageFromService: " & CStr(reply))
                Dim line As String = Console.ReadLine()
                While line IsNot Nothing
                    If line = "*UNDO*" OrElse line = "*USERUNDO*" Then Console.WriteLine("MessageFromService(" & line & "): " & CStr(tray.MessageFromService(New Object() {line})))
                    line = Console.ReadLine()
                End While
            Case "docpath"
                Dim tray As ITray = New TrayGetPath
                tray.Initialize(host)
                Console.WriteLine("MessageFromService: " & If(CStr(tray.MessageFromService(Nothing)), "(Nothing)"))
            Case Else
                Console.WriteLine("usage: LabTechAgent.exe plugin | config FILE | undo ID | canary DOCPATH [CUSTOMPATH CUSTOMNAME ALERTONDELETE HIDE ACTION TEMPLATE] | docpath")
                Return 1
        End Select
        Return 0
    End Function
End Class
