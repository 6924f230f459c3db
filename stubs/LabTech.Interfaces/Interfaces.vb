' Stand-in for the RMM agent's interface assembly (LabTech.Interfaces), which is not to be had.
' It holds only the members that BriteRen implements or calls; the agent stand-in in
' stubs/LabTechAgent implements the host side.
Imports System.Collections.Specialized
Imports System.Windows.Forms

Public Interface IControlCenter
End Interface

Public Interface IPlugin
    ReadOnly Property Name As String
    ReadOnly Property About As String
    ReadOnly Property Author As String
    ReadOnly Property Version As Integer
    Function IsCompatible(objHostCC As IControlCenter) As Boolean
    Function IsLicensed() As Boolean
    Function IsLicensed(objHostCC As IControlCenter) As Boolean
    Function Install(objHostCC As IControlCenter) As Boolean
    Function Remove(objHostCC As IControlCenter) As Boolean
    Property Filename As String
    Property hMD5 As String
End Interface

Public Interface IServiceHost2
End Interface

Public Interface IServiceHost3
End Interface

Public Interface IServiceHost4
    Function IGatherProcessSendData(Data As NameValueCollection, CommandNumber As Integer) As String
End Interface

Public Interface IConfig
    ReadOnly Property ConfigurationNumber As Integer
    ReadOnly Property Name As String
    Sub Initialize(Host As IServiceHost2)
    Sub Decommision()
    Function ProcessConfigData(Data As String) As Boolean
End Interface

Public Interface ITrayHost
    Function CallServicePlugin(ComputerId As Integer, PluginNumber As Integer, Parameters As Object) As Object
End Interface

Public Interface ITray
    ReadOnly Property CommandNumber As Integer
    ReadOnly Property Name As String
    Sub Initialize(host As ITrayHost)
    Sub Decommision()
    Function CreateTrayMenu() As MenuItem()
    Function MessageFromService(parameters As Object) As Object
End Interface
