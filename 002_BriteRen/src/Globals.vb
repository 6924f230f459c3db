Imports LabTech.Interfaces
Imports Microsoft.Win32

''' <summary>
''' The plug-in's shared state and its log.
''' </summary>
Public Module Globals
    ' Set from the store key's EnhancedLogs value, the same "true" that the USB wall reads.
    Public ShowEnhancedLogs As Boolean = False
    ' The main configuration (the Table section of the config data) as XML.
    Public XMLDataConfig As String = String.Empty
    ' XMLDataConfig as a table of one row, one column per policy field.
    Public ConfigData As DataTable
    ' The site key from config (Table8/SiteKeyI); kept in memory only.
    Public _SiteKeyI As String = String.Empty
    ' Set when config gives UseFips: the USB wall runs in enhanced mode and needs the key.
    Public UseFips As Boolean = False
    Public AltAdminName As String = String.Empty

    ''' <summary>
    ''' Fills ConfigData from XMLDataConfig, or from the store key's XMLDataConfig when memory
    ''' has none, and ShowEnhancedLogs from the store key.
    ''' </summary>
    Public Sub LoadAgentProperties(host As IServiceHost3)
        Using storeKey As RegistryKey = Registry.LocalMachine.OpenSubKey("Software\LabTech\Plugins\BriteRen\store")
            If storeKey IsNot Nothing Then
                ShowEnhancedLogs = CStr(storeKey.GetValue("EnhancedLogs", "")) = "true"
                If String.IsNullOrEmpty(XMLDataConfig) Then XMLDataConfig = CStr(storeKey.GetValue("XMLDataConfig", ""))
            End If
        End Using
        Dim configSet As New DataSet
        If Not String.IsNullOrEmpty(XMLDataConfig) Then configSet.ReadXml(New IO.StringReader(XMLDataConfig))
        If configSet.Tables.Count > 0 Then
            ConfigData = configSet.Tables(0)
        Else
            ConfigData = New DataTable("Table")
        End If
    End Sub

    Private ReadOnly LogLock As New Object

    Public Sub Logevent(Message As String)
        Dim _logFile As IO.StreamWriter = Nothing
        Threading.Monitor.Enter(LogLock)
        Try
            ' Opened and closed on every call; every failure is swallowed, so logging never
            ' throws into callers.
            _logFile = New IO.StreamWriter(Environment.ExpandEnvironmentVariables("%windir%\LTSvc\BriteRen.txt"), True)
            _logFile.WriteLine(Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString & " " & Now & vbTab & " - " & Message)
            _logFile.Close()
            _logFile = Nothing
        Catch ex As Exception
        Finally
            Try
                If _logFile IsNot Nothing Then _logFile.Close()
            Catch
            End Try
            Threading.Monitor.Exit(LogLock)
        End Try
    End Sub
End Module
