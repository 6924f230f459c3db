' Takes the host's configuration dataset as an XML string, splits it by table, and stores each
' part as a value under the plugin's store key in HKEY_LOCAL_MACHINE. Two of the tables are
' instead decoded from Base64 into binary files under %windir%\LTSvc. ProcessConfigData handles
' Table and Table1 through Table8 in order, each in its own Try block, so a failure that block
' catches does not stop the sections after it. It then calls LoadAgentProperties and
' BriteRenPolicy.PolicyCheck with the host objects that Initialize stored, so Initialize must run
' first. StuffEmptyConfig supplies an all-zero main configuration when no usable data arrives, and
' IsBase64 and ConvertToASCIIUsingRegex validate or filter values before they are written.
Imports LabTech.Interfaces
Imports System.Xml
Imports Microsoft.Win32
Imports System.IO
Imports System.Text.RegularExpressions

''' <summary>
''' Implements the host's IConfig contract for this plugin. It receives config data, persists it
''' under Software\LabTech\Plugins\BriteRen\store and triggers the policy check.
''' </summary>
Public Class clsConfig
    Implements LabTech.Interfaces.IConfig

    ''' <summary>
    ''' Both fields are set to the same host object passed to Initialize, seen through two interface
    ''' types; aspHost is the one ProcessConfigData hands to the policy check.
    ''' </summary>
    Private objHost As LabTech.Interfaces.IServiceHost3
    Private aspHost As LabTech.Interfaces.IServiceHost4

    ReadOnly Property ConfigurationNumber As Integer Implements LabTech.Interfaces.IConfig.ConfigurationNumber
        Get
            Return 6552
        End Get
    End Property

    ''' <summary>
    ''' Only objHost is cleared, so aspHost still refers to the host after this call.
    ''' </summary>
    Sub Decommision() Implements LabTech.Interfaces.IConfig.Decommision
        objHost = Nothing
    End Sub

    ''' <summary>
    ''' InitEmbeddedDllHandler runs before the host is touched. Host arrives typed as IServiceHost2
    ''' but is assigned to IServiceHost3 and IServiceHost4 fields, a run-time conversion that throws
    ''' InvalidCastException if the object lacks either interface. A failure inside
    ''' LoadAgentProperties is only logged, so Initialize returns normally with both fields set.
    ''' </summary>
    Sub Initialize(ByVal Host As LabTech.Interfaces.IServiceHost2) Implements LabTech.Interfaces.IConfig.Initialize
        InitEmbeddedDllHandler()
        objHost = Host
        aspHost = Host

        Try
            LoadAgentProperties(objHost)
        Catch ex As Exception
            Logevent("PluginThird Wall v" & CStr(2) & " committed an error in " & ex.TargetSite.Name & " " & ex.Message)
        End Try
    End Sub

    ReadOnly Property Name As String Implements IConfig.Name
        Get
            Return "BriteRen config v" & CStr(2)
        End Get
    End Property


    ''' <summary>
    ''' Expects Data to be a serialized dataset with Table and Table1 to Table8 under NewDataSet.
    ''' Each builder string below starts as an open NewDataSet/Table header and is closed only after
    ''' its section appends rows. An XmlException from LoadXml on malformed Data is not caught here,
    ''' so it leaves the method before any section runs.
    ''' </summary>
    Function ProcessConfigData(ByVal Data As String) As Boolean Implements LabTech.Interfaces.IConfig.ProcessConfigData
        Dim XMLConfigData As String = "<NewDataSet>" & vbCrLf & "<Table>"
        Dim XMLScInfoData As String = "<NewDataSet>" & vbCrLf & "<Table>"
        Dim XMLAppsData As String = "<NewDataSet>" & vbCrLf & "<Table>"
        Dim XMLFWData As String = "<NewDataSet>" & vbCrLf & "<Table>"
        Dim XMLPenData As String = "<NewDataSet>" & vbCrLf & "<Table>"
        Dim XmlFisData As String = "<NewDataSet>" & vbCrLf & "<Table>"
        Dim XmlSvrFisData As String = "<NewDataSet>" & vbCrLf & "<Table>"
        Dim i As Integer

        ' Only the exact compact empty dataset string counts as no data; an empty dataset with
        ' whitespace between its tags goes through the sections instead. And evaluates both
        ' operands, but a VB string comparison treats Nothing as an empty string, so a Nothing
        ' Data does not throw here.
        If Not String.IsNullOrEmpty(Data) And Data <> "<NewDataSet><Table></Table></NewDataSet>" Then
            Dim xmldoc As New XmlDocument()
            xmldoc.LoadXml(Data)

            ' If Table is absent, SelectSingleNode returns Nothing and the HasChildNodes call
            ' below throws inside the Try, where this section logs it.
            Dim xmlnode As XmlNode = xmldoc.SelectSingleNode("/NewDataSet/Table")
            Try 'Main Config Process
                If xmlnode.HasChildNodes Then
                    ' The text "Nothing" in the first child marks an empty location; in that case
                    ' the fixed defaults from StuffEmptyConfig replace the rows.
                    If Not xmlnode.ChildNodes(0).InnerText = "Nothing" Then
                        For i = 0 To xmlnode.ChildNodes.Count - 1
                            ' Each child is copied as a flat name/text element. Any nested markup
                            ' is reduced to its text, because InnerText joins all descendant text.
                            XMLConfigData = XMLConfigData & vbCrLf & "<" & xmlnode.ChildNodes(i).Name & ">" & xmlnode.ChildNodes(i).InnerText & "</" & xmlnode.ChildNodes(i).Name & ">"
                            If xmlnode.ChildNodes(i).Name.ToLower() = "computeridx" Then
                                Logevent("==ComputerIDx== " & xmlnode.ChildNodes(i).InnerText)
                            End If
                        Next
                        XMLConfigData = XMLConfigData & "</Table>" + vbCrLf + "</NewDataSet>"
                        ' InnerText returns text with entities decoded, so ampersands are escaped
                        ' again once the string is assembled; for example, a value A&B is stored
                        ' as A&amp;B. Element names cannot contain ampersands, so replacing across
                        ' the whole string changes only values.
                        XMLConfigData = Replace(XMLConfigData, "&", "&amp;")
                    Else
                        Logevent("No Location Data. Using Empty Config")
                        XMLConfigData = StuffEmptyConfig()
                    End If

                    'Write data to .dll Config
                    XMLDataConfig = XMLConfigData

                    'Write to Registry
                    Dim RegistryKey As RegistryKey
                    ' XMLDataConfig was assigned just above, so it holds the new config even if
                    ' this write is skipped. OpenSubKey with write access returns Nothing when the
                    ' store key does not exist; the write is then skipped without creating the
                    ' key.
                    RegistryKey = Registry.LocalMachine.OpenSubKey("Software\LabTech\Plugins\BriteRen\store", True)
                    ' XMLConfigData is Nothing here only when StuffEmptyConfig failed and returned
                    ' Nothing.
                    If (RegistryKey IsNot Nothing) And (XMLConfigData IsNot Nothing) Then
                        Logevent("Writing Registry Key For Main Configuration...")
                        RegistryKey.SetValue("XMLDataConfig", XMLConfigData)
                        RegistryKey.Close()
                    End If
                End If
            Catch ex As Exception
                Logevent("ProcessConfigData-Main Config threw exception: " & ex.GetBaseException.ToString & "- " & ex.Message)
            End Try

            Try 'ScreenConnect Info Process
                ' Table1 is rebuilt the same way as Table, but the "Nothing" marker yields the
                ' compact empty dataset rather than defaults. Only NullReferenceException is
                ' caught in this section, which covers a missing Table1; any other exception
                ' propagates out of ProcessConfigData.
                Dim xmlnode1 As XmlNode = xmldoc.SelectSingleNode("/NewDataSet/Table1")
                If xmlnode1.HasChildNodes Then
                    If Not xmlnode1.ChildNodes(0).InnerText = "Nothing" Then
                        For i = 0 To xmlnode1.ChildNodes.Count - 1
                            XMLScInfoData = XMLScInfoData & vbCrLf & "<" & xmlnode1.ChildNodes(i).Name & ">" & xmlnode1.ChildNodes(i).InnerText & "</" & xmlnode1.ChildNodes(i).Name & ">"
                        Next
                        XMLScInfoData = XMLScInfoData & "</Table>" + vbCrLf + "</NewDataSet>"
                        XMLScInfoData = Replace(XMLScInfoData, "&", "&amp;")
                    Else
                        XMLScInfoData = "<NewDataSet><Table></Table></NewDataSet>"
                    End If

                    'Write to Registry
                    Dim RegistryKey As RegistryKey
                    RegistryKey = Registry.LocalMachine.OpenSubKey("Software\LabTech\Plugins\BriteRen\store", True)
                    If (RegistryKey IsNot Nothing) And (XMLScInfoData IsNot Nothing) Then
                        Logevent("Writing Registry Key For ScreenConnect...")
                        RegistryKey.SetValue("ScInfo", XMLScInfoData)
                        RegistryKey.Close()
                    End If
                End If
            Catch ex As NullReferenceException
                Logevent("ProcessConfigData-ScInfo threw exception: " & ex.GetBaseException.ToString & "- " & ex.Message)
            End Try

            Try 'Blacklisted Apps Process
                ' Each child's text is read as a comma-separated list and split into one element
                ' per item, all carrying the child's name. For example, <App>a.exe,b.exe</App>
                ' becomes <App>a.exe</App> and <App>b.exe</App>. Empty text still yields one empty
                ' element, because Split returns a single empty item for it.
                Dim xmlnode2 As XmlNode = xmldoc.SelectSingleNode("/NewDataSet/Table2")
                If xmlnode2.HasChildNodes Then
                    If Not xmlnode2.ChildNodes(0).InnerText = "Nothing" Then
                        For i = 0 To xmlnode2.ChildNodes.Count - 1
                            Dim NewString() As String = Split(xmlnode2.ChildNodes(i).InnerText, ",")
                            For Each value In NewString
                                XMLAppsData = XMLAppsData & vbCrLf & "<" & xmlnode2.ChildNodes(i).Name & ">" & value.ToString & "</" & xmlnode2.ChildNodes(i).Name & ">"
                            Next
                        Next
                        XMLAppsData = XMLAppsData & "</Table>" + vbCrLf + "</NewDataSet>"
                    Else
                        XMLAppsData = "<NewDataSet><Table></Table></NewDataSet>"
                    End If

                    'Write to Registry
                    If XMLAppsData IsNot Nothing Then
                        Logevent("Writing Registry Key For Blacklisted Apps...")
                        Dim RegistryKey As RegistryKey
                        ' CreateSubKey opens the store key or creates it if missing, so this value
                        ' is written even where the sections that use OpenSubKey skip theirs.
                        RegistryKey = Registry.LocalMachine.CreateSubKey("Software\LabTech\Plugins\BriteRen\store")
                        RegistryKey.SetValue("XMLBadware", XMLAppsData)
                        RegistryKey.Close()
                    End If
                End If
            Catch ex As NullReferenceException
                Logevent("ProcessConfigData-XMLBadware threw exception: " & ex.GetBaseException.ToString & "- " & ex.Message)
            End Try

            Try 'USB Pens Check
                ' SelectNodes returns one node per Table3 row, and each row's whole text becomes
                ' one serial entry. The returned list is never Nothing, so zero rows take the
                ' empty-dataset branch.
                Dim xmlnodeList As XmlNodeList = xmldoc.SelectNodes("/NewDataSet/Table3")
                If xmlnodeList.Count <> 0 Then
                    For i = 0 To xmlnodeList.Count - 1
                        XMLPenData = XMLPenData & vbCrLf & "<serial>" & xmlnodeList.Item(i).InnerText & "</serial>"
                    Next
                    XMLPenData = XMLPenData + vbCrLf + "</Table>" + vbCrLf + "</NewDataSet>"
                    ' Non-ASCII characters are stripped after the document is closed; the tags are
                    ' pure ASCII, so only serial values change.
                    XMLPenData = ConvertToASCIIUsingRegex(XMLPenData)
                Else
                    XMLPenData = "<NewDataSet><Table></Table></NewDataSet>"
                End If

                'Write to Registry
                Dim RegistryKey As RegistryKey
                ' The value is written even when there are zero rows, which replaces any earlier
                ' serial list with the empty dataset.
                RegistryKey = Registry.LocalMachine.OpenSubKey("Software\LabTech\Plugins\BriteRen\store", True)
                If (RegistryKey IsNot Nothing) And (XMLPenData IsNot Nothing) Then
                    RegistryKey.SetValue("XMLUsbPens", XMLPenData)
                    RegistryKey.Close()
                End If

            Catch ex As NullReferenceException
                Logevent("ProcessConfigData-XMLUsbPens threw exception: " & ex.GetBaseException.ToString & "- " & ex.Message)
            End Try

            Try 'Initial AV Scan Registry Values Process
                ' Position, not element name, decides meaning: children beyond the second are read
                ' but ignored. With only one child, the parameters value ends up empty and is
                ' therefore deleted.
                Dim xmlnode4 As XmlNode = xmldoc.SelectSingleNode("/NewDataSet/Table4") 'AVName at Child(0), AVParams at Child(1)
                Dim AVName As String
                Dim AVParams As String
                ' When Table4 has no children, neither value is written or deleted. A missing
                ' Table4 throws NullReferenceException, which this section catches and logs.
                If xmlnode4.HasChildNodes Then
                    Logevent("Writing Registry For Antivirus...")
                    AVName = String.Empty
                    AVParams = String.Empty
                    For i = 0 To xmlnode4.ChildNodes.Count - 1
                        If i = 0 Then
                            AVName = xmlnode4.ChildNodes(i).InnerText
                        End If
                        If i = 1 Then
                            AVParams = xmlnode4.ChildNodes(i).InnerText
                        End If
                    Next

                    'Write to Registry
                    Dim RegistryKey As RegistryKey
                    RegistryKey = Registry.LocalMachine.OpenSubKey("Software\LabTech\Plugins\BriteRen\store", True)
                    If (RegistryKey IsNot Nothing) And (XMLConfigData IsNot Nothing) Then
                        ' Empty text removes the stored value instead of storing an empty string.
                        ' DeleteValue with False does not throw when the value is already absent.
                        If Not String.IsNullOrEmpty(AVName) Then
                            RegistryKey.SetValue("AVScanOverride", AVName)
                        Else
                            RegistryKey.DeleteValue("AVScanOverride", False)
                        End If
                        If Not String.IsNullOrEmpty(AVParams) Then
                            RegistryKey.SetValue("AVScanParameters", AVParams)
                        Else
                            RegistryKey.DeleteValue("AVScanParameters", False)
                        End If

                        RegistryKey.Close()
                    End If
                End If
            Catch ex As NullReferenceException
                Logevent("ProcessConfigData-AVRegEntry threw exception: " & ex.GetBaseException.ToString & "- " & ex.Message)
            End Try

            Try 'Read Workstation Base64 TWFWCfg From Config, Write to .wfw File for Import After Install
                ' Only the last child's text survives, because each loop pass overwrites
                ' XmlFisData; with children X and Y, the file gets Y. The "Nothing" marker sets it
                ' to Nothing, which IsBase64 rejects, so that case is logged as invalid and no
                ' file is written.
                Dim xmlnode5 As XmlNode = xmldoc.SelectSingleNode("/NewDataSet/Table5")
                If xmlnode5 IsNot Nothing AndAlso xmlnode5.HasChildNodes Then
                    If Not xmlnode5.ChildNodes(0).InnerText = "Nothing" Then
                        For i = 0 To xmlnode5.ChildNodes.Count - 1
                            XmlFisData = xmlnode5.ChildNodes(i).InnerText
                        Next
                    Else
                        XmlFisData = Nothing
                    End If

                    If IsBase64(XmlFisData) Then
                        If XmlFisData IsNot Nothing Then
                            Logevent("Creating Workstation Firewall Config File on Remote...")
                            Dim bytes As Byte() = Convert.FromBase64String(XmlFisData)
                            ' FileMode.Create truncates an existing file, so each run replaces the
                            ' previous workstation file with the newly decoded bytes. If the LTSvc
                            ' folder under the Windows directory does not exist, the exception
                            ' goes to this section's handler.
                            Using stream As New FileStream(Environment.ExpandEnvironmentVariables("%windir%\LTSvc\TWFWCfg.wfw"), FileMode.Create)
                                Using writer As New BinaryWriter(stream)
                                    writer.Write(bytes)
                                End Using
                            End Using
                            Logevent("Workstation FW Config File Creation Complete!")
                        End If
                    Else
                        Logevent("Workstation FW Config is Not a valid Base64 String...Will Not Process")
                    End If
                End If
            Catch ex As Exception
                Logevent("ProcessConfigData-TWFWCfg threw exception: " & ex.GetBaseException.ToString & "- " & ex.Message)
            End Try

            Try 'Read Server Base64 TWFWCfg From Config, Write to .wfw File for Import After Install
                ' Works like the Table5 section but writes the server copy to a separate file
                ' name. Its handler logs under the same label as the workstation section.
                Dim xmlnode6 As XmlNode = xmldoc.SelectSingleNode("/NewDataSet/Table6")
                If xmlnode6 IsNot Nothing AndAlso xmlnode6.HasChildNodes Then
                    If Not xmlnode6.ChildNodes(0).InnerText = "Nothing" Then
                        For i = 0 To xmlnode6.ChildNodes.Count - 1
                            XmlSvrFisData = xmlnode6.ChildNodes(i).InnerText
                        Next
                    Else
                        XmlSvrFisData = Nothing
                    End If

                    If IsBase64(XmlSvrFisData) Then
                        If XmlSvrFisData IsNot Nothing Then
                            Logevent("Creating Server Firewall Config File on Remote...")
                            Dim bytes As Byte() = Convert.FromBase64String(XmlSvrFisData)
                            Using stream As New FileStream(Environment.ExpandEnvironmentVariables("%windir%\LTSvc\TWFWCfgSrv.wfw"), FileMode.Create)
                                Using writer As New BinaryWriter(stream)
                                    writer.Write(bytes)
                                End Using
                            End Using
                            Logevent("Server FW Config File Creation Complete!")
                        End If
                    Else
                        Logevent("Server FW Config is Not a valid Base64 String...Will Not Process")
                    End If
                End If
            Catch ex As Exception
                Logevent("ProcessConfigData-TWFWCfg threw exception: " & ex.GetBaseException.ToString & "- " & ex.Message)
            End Try

            Try 'ADExcepts_Data Process 
                ' Each Table7 node becomes one row tagged with the node's own name, Table7,
                ' holding all its descendant text joined together. For example, a Table7 with
                ' children <a>x</a><b>y</b> yields <Table7>xy</Table7>.
                Dim xmlnode7 As XmlNodeList = xmldoc.SelectNodes("/NewDataSet/Table7")
                If xmlnode7.Count <> 0 Then
                    For i = 0 To xmlnode7.Count - 1
                        XMLFWData = XMLFWData & vbCrLf & "<" & xmlnode7.Item(i).Name + ">" & xmlnode7.Item(i).InnerText & "</" & xmlnode7.Item(i).Name + ">"
                    Next
                    XMLFWData = XMLFWData + vbCrLf + "</Table>" + vbCrLf + "</NewDataSet>"
                    ' Ampersands are escaped before non-ASCII characters are removed; the order
                    ' does not matter because escaping adds only ASCII characters.
                    XMLFWData = Replace(XMLFWData, "&", "&amp;")
                    XMLFWData = ConvertToASCIIUsingRegex(XMLFWData)
                Else
                    XMLFWData = "<NewDataSet><Table></Table></NewDataSet>"
                End If

                'Write to Registry
                Dim RegistryKey As RegistryKey
                RegistryKey = Registry.LocalMachine.OpenSubKey("Software\LabTech\Plugins\BriteRen\store", True)
                If (RegistryKey IsNot Nothing) And (XMLFWData IsNot Nothing) Then
                    RegistryKey.SetValue("ADExceptsDataConfig", XMLFWData)
                    RegistryKey.Close()
                End If

            Catch ex As Exception
                Logevent("ProcessConfigData-Firewall rules threw exception: " & ex.GetBaseException.ToString & "- " & ex.Message)
            End Try

            Try 'TW Properties
                ' Each property is looked up by element name under Table8, and only the first
                ' match of each is used.
                Dim xmlnodeTWMMCustomPath As XmlNodeList = xmldoc.SelectNodes("/NewDataSet/Table8/RmCustomPath")
                Dim xmlnodeTWMMCustomName As XmlNodeList = xmldoc.SelectNodes("/NewDataSet/Table8/RmCustomName")
                Dim xmlnodeTWMMStaticPath As XmlNodeList = xmldoc.SelectNodes("/NewDataSet/Table8/RmStaticPath")
                Dim xmlnodeIsoTimeout As XmlNodeList = xmldoc.SelectNodes("/NewDataSet/Table8/IsolateTimeout")
                Dim xmlnodeIsoMsgTitle As XmlNodeList = xmldoc.SelectNodes("/NewDataSet/Table8/IsolateMsgTitle")
                Dim xmlnodeIsoMsgBody As XmlNodeList = xmldoc.SelectNodes("/NewDataSet/Table8/IsolateMsgBody")
                Dim xmlnodeIsoRMsgTitle As XmlNodeList = xmldoc.SelectNodes("/NewDataSet/Table8/IsolateRestoreTitle")
                Dim xmlnodeIsoRMsgBody As XmlNodeList = xmldoc.SelectNodes("/NewDataSet/Table8/IsolateRestoreBody")
                Dim xmlnodeTWAdminNotice As XmlNodeList = xmldoc.SelectNodes("/NewDataSet/Table8/TWAdminNotice")
                Dim xmlnodeUseFips As XmlNodeList = xmldoc.SelectNodes("/NewDataSet/Table8/UseFips")
                Dim xmlnodeKeyI As XmlNodeList = xmldoc.SelectNodes("/NewDataSet/Table8/SiteKeyI")
                Dim xmlnodeAltName As XmlNodeList = xmldoc.SelectNodes("/NewDataSet/Table8/AltName")

                Dim RegistryKey As RegistryKey = Registry.LocalMachine.OpenSubKey("Software\LabTech\Plugins\BriteRen\store", True)
                ' RmCustomPath acts as the presence test for the whole table. When it is missing,
                ' all nine stored properties are deleted, and the site key, FIPS flag and admin
                ' name fields keep their earlier values.
                If xmlnodeTWMMCustomPath.Count = 0 Then
                    Logevent("Critical config error getting TW properties")
                    RegistryKey.DeleteValue("TWMMCustomPath", False)
                    RegistryKey.DeleteValue("TWMMCustomFileName", False)
                    RegistryKey.DeleteValue("TWMMStaticPath", False)
                    RegistryKey.DeleteValue("IsolateTimeout", False)
                    RegistryKey.DeleteValue("IsolateMsgTitle", False)
                    RegistryKey.DeleteValue("IsolateMsgBody", False)
                    RegistryKey.DeleteValue("IsolateRestoreTitle", False)
                    RegistryKey.DeleteValue("IsolateRestoreBody", False)
                    RegistryKey.DeleteValue("TWAdminNotice", False)
                    RegistryKey.Close()
                Else
                    Logevent("Processing Sitekey from Config")
                    ' The site key has its own Try, so a missing SiteKeyI element is logged
                    ' without stopping the properties below. The key goes only into _SiteKeyI,
                    ' never into the registry.
                    Try
                        If Not xmlnodeKeyI.Item(0).InnerText = "Nothing" Then
                            If RegistryKey IsNot Nothing AndAlso xmlnodeKeyI.Item(0).InnerText IsNot Nothing Then
                                _SiteKeyI = xmlnodeKeyI.Item(0).InnerText
                            Else
                                Logevent("Sitekey critical error")
                            End If
                        Else
                            Logevent("Could not set sitekey")
                        End If

                    Catch ex As Exception
                        Logevent("Error pulling KeyI from config")
                        Logevent(System.Reflection.MethodBase.GetCurrentMethod().ToString() & " threw exception: " & ex.GetBaseException.ToString & "- " & ex.Message)
                    End Try

                    ' Each property from here on is read with Item(0) without a count check, so
                    ' every named element must exist. The first missing one throws to the outer
                    ' handler after the earlier values are written and before the later ones. For
                    ' each property, the text "Nothing" deletes the registry value instead of
                    ' storing it.
                    If Not xmlnodeTWMMCustomPath.Item(0).InnerText = "Nothing" Then
                        If RegistryKey IsNot Nothing Then
                            RegistryKey.SetValue("TWMMCustomPath", xmlnodeTWMMCustomPath.Item(0).InnerText)
                        End If
                    Else
                        RegistryKey.DeleteValue("TWMMCustomPath", False)
                    End If

                    If Not xmlnodeTWMMCustomName.Item(0).InnerText = "Nothing" Then
                        If RegistryKey IsNot Nothing AndAlso xmlnodeTWMMCustomName.Item(0).InnerText IsNot Nothing Then
                            RegistryKey.SetValue("TWMMCustomFileName", xmlnodeTWMMCustomName.Item(0).InnerText)
                        End If
                    Else
                        RegistryKey.DeleteValue("TWMMCustomFileName", False)
                    End If

                    If Not xmlnodeTWMMStaticPath.Item(0).InnerText = "Nothing" Then
                        If RegistryKey IsNot Nothing AndAlso xmlnodeTWMMStaticPath.Item(0).InnerText IsNot Nothing Then
                            RegistryKey.SetValue("TWMMStaticPath", xmlnodeTWMMStaticPath.Item(0).InnerText)
                        End If
                    Else
                        RegistryKey.DeleteValue("TWMMStaticPath", False)
                    End If

                    If Not xmlnodeIsoTimeout.Item(0).InnerText = "Nothing" Then
                        If RegistryKey IsNot Nothing AndAlso xmlnodeIsoTimeout.Item(0).InnerText IsNot Nothing Then
                            RegistryKey.SetValue("IsolateTimeout", xmlnodeIsoTimeout.Item(0).InnerText)
                        End If
                    Else
                        RegistryKey.DeleteValue("IsolateTimeout", False)
                    End If

                    If Not xmlnodeIsoMsgTitle.Item(0).InnerText = "Nothing" Then
                        If RegistryKey IsNot Nothing AndAlso xmlnodeIsoMsgTitle.Item(0).InnerText IsNot Nothing Then
                            RegistryKey.SetValue("IsolateMsgTitle", xmlnodeIsoMsgTitle.Item(0).InnerText)
                        End If
                    Else
                        RegistryKey.DeleteValue("IsolateMsgTitle", False)
                    End If

                    If Not xmlnodeIsoMsgBody.Item(0).InnerText = "Nothing" Then
                        If RegistryKey IsNot Nothing AndAlso xmlnodeIsoMsgBody.Item(0).InnerText IsNot Nothing Then
                            RegistryKey.SetValue("IsolateMsgBody", xmlnodeIsoMsgBody.Item(0).InnerText)
                        End If
                    Else
                        RegistryKey.DeleteValue("IsolateMsgBody", False)
                    End If

                    If Not xmlnodeIsoRMsgTitle.Item(0).InnerText = "Nothing" Then
                        If RegistryKey IsNot Nothing AndAlso xmlnodeIsoRMsgTitle.Item(0).InnerText IsNot Nothing Then
                            RegistryKey.SetValue("IsolateRestoreTitle", xmlnodeIsoRMsgTitle.Item(0).InnerText)
                        End If
                    Else
                        RegistryKey.DeleteValue("IsolateRestoreTitle", False)
                    End If

                    If Not xmlnodeIsoRMsgBody.Item(0).InnerText = "Nothing" Then
                        If RegistryKey IsNot Nothing AndAlso xmlnodeIsoRMsgBody.Item(0).InnerText IsNot Nothing Then
                            RegistryKey.SetValue("IsolateRestoreBody", xmlnodeIsoRMsgBody.Item(0).InnerText)
                        End If
                    Else
                        RegistryKey.DeleteValue("IsolateRestoreBody", False)
                    End If

                    If Not xmlnodeTWAdminNotice.Item(0).InnerText = "Nothing" Then
                        If RegistryKey IsNot Nothing AndAlso xmlnodeTWAdminNotice.Item(0).InnerText IsNot Nothing Then
                            RegistryKey.SetValue("TWAdminNotice", xmlnodeTWAdminNotice.Item(0).InnerText)
                        End If
                    Else
                        RegistryKey.DeleteValue("TWAdminNotice", False)
                    End If

                    If Not xmlnodeUseFips.Item(0).InnerText = "Nothing" Then
                        ' Any UseFips element other than "Nothing" turns UseFips on.
                        ' The text itself is only tested for Nothing, never parsed.
                        UseFips = True
                        ' This registry key check only chooses which message is logged; UseFips
                        ' was already set above.
                        If RegistryKey IsNot Nothing AndAlso xmlnodeUseFips.Item(0).InnerText IsNot Nothing Then
                            Logevent("Using new helpfile")
                        Else
                            Logevent("Helpfile critical error")
                        End If
                    Else
                        Logevent("Can not use new helpfile")
                        UseFips = False
                    End If

                    ' When AltName is "Nothing", AltAdminName keeps whatever value it held before
                    ' this call.
                    If Not xmlnodeAltName.Item(0).InnerText = "Nothing" Then
                        If RegistryKey IsNot Nothing AndAlso xmlnodeAltName.Item(0).InnerText IsNot Nothing Then
                            AltAdminName = xmlnodeAltName.Item(0).InnerText
                            Logevent("Using admin name override: " & AltAdminName)
                        End If
                    End If

                    RegistryKey.Close()
                    RegistryKey.Dispose()

                End If

            Catch ex As Exception
                Logevent("ProcessConfigData-TW Properties threw exception: " & ex.GetBaseException.ToString & "- " & ex.Message)
            End Try

        Else
            ' Reached for Nothing, empty or exactly compact empty data. Only the main
            ' configuration is replaced with defaults; values stored by earlier runs for the other
            ' tables stay in the registry.
            XMLConfigData = StuffEmptyConfig()
            Dim registryKey As RegistryKey
            registryKey = Registry.LocalMachine.OpenSubKey("Software\LabTech\Plugins\BriteRen\store", True)
            If (registryKey IsNot Nothing) And (XMLConfigData IsNot Nothing) Then
                Logevent("Writing Registry Key For Main Configuration...")
                registryKey.SetValue("XMLDataConfig", XMLConfigData)
                registryKey.Close()
            End If
            Logevent("Failed To Create Config Data - Using Empty Config.")
        End If

        ' Runs on both branches after every section has written its values, so LoadAgentProperties
        ' and the policy check see this call's results.
        LoadAgentProperties(objHost)

        Logevent(vbCrLf & vbCrLf & "BriteRen Configuration Process Complete")
        BriteRenPolicy.PolicyCheck(aspHost, ConfigData)
        ' Returns True to the host whenever execution gets here, whether or not individual
        ' sections logged failures.
        Return True

    End Function

    ''' <summary>
    ''' Removes every character outside U+0000 to U+007F; for example, "Café" becomes "Caf".
    ''' </summary>
    Private Shared Function ConvertToASCIIUsingRegex(ByVal inputValue As String) As String
        Return Regex.Replace(inputValue, "[^\u0000-\u007F]", String.Empty)
    End Function

    ''' <summary>
    ''' Rejects Nothing, empty text, lengths that are not a multiple of four, and any space, tab, CR
    ''' or LF before trying to decode. That makes line-wrapped Base64 fail even though
    ''' Convert.FromBase64String ignores whitespace. For example, "QUJD" passes, "QUJ" fails on
    ''' length and "QU JD" fails on the space. Any exception from the decode attempt counts as
    ''' False.
    ''' </summary>
    Public Shared Function IsBase64(ByVal base64String As String) As Boolean
        If String.IsNullOrEmpty(base64String) OrElse base64String.Length Mod 4 <> 0 OrElse base64String.Contains(" ") OrElse base64String.Contains(vbTab) OrElse base64String.Contains(vbCr) OrElse base64String.Contains(vbLf) Then
            Return False
        Else
            Try
                Convert.FromBase64String(base64String)
                Return True
            Catch ex As Exception
            End Try
        End If
        Return False
    End Function

    ''' <summary>
    ''' Builds the fixed default main configuration: the executing assembly's version, a LocationId
    ''' and every policy setting set to 0. The local XMLDataConfig shadows the member of the same
    ''' name, so calling this does not change that member. If building the string throws, it returns
    ''' Nothing, and callers then skip the registry write.
    ''' </summary>
    Private Function StuffEmptyConfig() As String
        Dim XMLDataConfig As String = Nothing
        Try
            XMLDataConfig = "<NewDataSet>" & vbCrLf &
            "  <Table>" & vbCrLf &
            "    <twtBriterenVersion>" & System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString() & "</twtBriterenVersion>" & vbCrLf &
            "    <LocationId>9</LocationId>" & vbCrLf &
            "    <twtLocalAdministratorAccountName>0</twtLocalAdministratorAccountName>" & vbCrLf &
            "    <twtLocalAdministratorNewName>0</twtLocalAdministratorNewName>" & vbCrLf &
            "    <twcDisableLocalAdministratorAccount>0</twcDisableLocalAdministratorAccount>" & vbCrLf &
            "    <twnEnableMinimumPasswordLength>0</twnEnableMinimumPasswordLength>" & vbCrLf &
            "    <twnEnableMaximumPasswordAge>0</twnEnableMaximumPasswordAge>" & vbCrLf &
            "    <twnEnableScreenSaver>0</twnEnableScreenSaver>" & vbCrLf &
            "    <twnRestrictLocalAdminTools>0</twnRestrictLocalAdminTools>" & vbCrLf &
            "    <twnEnableUAC>0</twnEnableUAC>" & vbCrLf &
            "    <twcDisableSetupAndInstall>0</twcDisableSetupAndInstall>" & vbCrLf &
            "    <twnDisableMSI>0</twnDisableMSI>" & vbCrLf &
            "    <twnDisableKeylogger>0</twnDisableKeylogger>" & vbCrLf &
            "    <twnSetLogonMsg>0</twnSetLogonMsg>" & vbCrLf &
            "    <twtLogonMsg>0</twtLogonMsg>" & vbCrLf &
            "    <twnEnableSmartScreen>0</twnEnableSmartScreen>" & vbCrLf &
            "    <twnDisableUPnP>0</twnDisableUPnP>" & vbCrLf &
            "    <twnDisableAutoPlay>0</twnDisableAutoPlay>" & vbCrLf &
            "    <twnDisableAppDataExe>0</twnDisableAppDataExe>" & vbCrLf &
            "    <twcDisableOpticalWrite>0</twcDisableOpticalWrite>" & vbCrLf &
            "    <twcDisableOpticalReadWrite>0</twcDisableOpticalReadWrite>" & vbCrLf &
            "    <twcDisableUsbWrite>0</twcDisableUsbWrite>" & vbCrLf &
            "    <twcDisableUsbReadWrite>0</twcDisableUsbReadWrite>" & vbCrLf &
            "    <twnDisableCloudStorage>0</twnDisableCloudStorage>" & vbCrLf &
            "    <twnScheduleSecureDelete>0</twnScheduleSecureDelete>" & vbCrLf &
            "    <twtSecureDeleteTime>0</twtSecureDeleteTime>" & vbCrLf &
            "    <twnUninstallBlacklist>0</twnUninstallBlacklist>" & vbCrLf &
            "    <twnEnforceComplexPw>0</twnEnforceComplexPw>" & vbCrLf &
            "    <twnBlockWebmail>0</twnBlockWebmail>" & vbCrLf &
            "    <twnBlockSocial>0</twnBlockSocial>" & vbCrLf &
            "    <twnDisableWinStore>0</twnDisableWinStore>" & vbCrLf &
            "    <twnDisableGPlay>0</twnDisableGPlay>" & vbCrLf &
            "    <twnDisableAppStore>0</twnDisableAppStore>" & vbCrLf &
            "    <twnDisableOfficeMacro>0</twnDisableOfficeMacro>" & vbCrLf &
            "    <twnDisableOleInDocs>0</twnDisableOleInDocs>" & vbCrLf &
            "    <twtEnableWksFirewall>0</twtEnableWksFirewall>" & vbCrLf &
            "    <twtEnableSvrFirewall>0</twtEnableSvrFirewall>" & vbCrLf &
            "    <twnDisableLmHash>0</twnDisableLmHash>" & vbCrLf &
            "    <twnAuditNTLM>0</twnAuditNTLM>" & vbCrLf &
            "    <twnDisableNTLMv1>0</twnDisableNTLMv1>" & vbCrLf &
            "    <twnDisableNetBios>0</twnDisableNetBios>" & vbCrLf &
            "    <twnDisableIPv6>0</twnDisableIPv6>" & vbCrLf &
            "    <twnDisableIGMP>0</twnDisableIGMP>" & vbCrLf &
            "    <twnDisableSMBv1>0</twnDisableSMBv1>" & vbCrLf &
            "    <twnLogLogonEvents>0</twnLogLogonEvents>" & vbCrLf &
            "    <twnEnhanceLogging>0</twnEnhanceLogging>" & vbCrLf &
            "    <twnMonitorEventLogClear>0</twnMonitorEventLogClear>" & vbCrLf &
            "    <twnAlertExcessiveLogon>0</twnAlertExcessiveLogon>" & vbCrLf &
            "    <twnRansomwareMonitor>0</twnRansomwareMonitor>" & vbCrLf &
            "    <twnAlertUnencrypted>0</twnAlertUnencrypted>" & vbCrLf &
            "    <twnEnableLogonReports>0</twnEnableLogonReports>" & vbCrLf &
            "    <twnDisableGuestAcct>0</twnDisableGuestAcct>" & vbCrLf &
            "    <twnBlockMsAccounts>0</twnBlockMsAccounts>" & vbCrLf &
            "    <twnEnableUsbWall>0</twnEnableUsbWall>" & vbCrLf &
            "    <twnDisableRdp>0</twnDisableRdp>" & vbCrLf &
            "  </Table>" & vbCrLf &
            "</NewDataSet>"

        Catch ex As Exception
            Logevent(System.Reflection.MethodBase.GetCurrentMethod().ToString() & " threw exception: " & ex.GetBaseException().ToString() & "- " & ex.Message)
            Return Nothing
        End Try

        Return XMLDataConfig

    End Function

End Class

Public Class PolicyPoll

End Class
