Imports LabTech.Interfaces

Public Class PluginMain
    Implements IPlugin

    Private mMD5 As String
    Private mFilename As String

    Public ReadOnly Property Name() As String Implements IPlugin.Name
        Get
            Return "BriteRen"
        End Get
    End Property

    Public ReadOnly Property About() As String Implements IPlugin.About
        Get
            ' About includes the Author text.
            Return "Automate BriteRen Plugin" & ControlChars.NewLine & "       v2.5" & ControlChars.NewLine & "Copyright 2020 " & Author
        End Get
    End Property

    Public ReadOnly Property Author() As String Implements IPlugin.Author
        Get
            Return "EvroRia™ 2023"
        End Get
    End Property

    Public ReadOnly Property Version As Integer Implements IPlugin.Version
        Get
            Return 2
        End Get
    End Property

    ''' <summary>
    ''' Every host is accepted, and objHostCC is not inspected.
    ''' </summary>
    Public Function IsCompatible(objHostCC As IControlCenter) As Boolean Implements IPlugin.IsCompatible
        Return True
    End Function

    ''' <summary>
    ''' Both IsLicensed overloads return True, so no license is ever required.
    ''' </summary>
    Public Function IsLicensed() As Boolean Implements IPlugin.IsLicensed
        Return True
    End Function

    Public Function IsLicensed(objHostCC As IControlCenter) As Boolean Implements IPlugin.IsLicensed
        Return True
    End Function

    Public Function Remove(objHostCC As IControlCenter) As Boolean Implements IPlugin.Remove
        Return True
    End Function

    ''' <summary>
    ''' Nothing is set up or torn down, and Install and Remove always report success.
    ''' </summary>
    Public Function Install(objHostCC As IControlCenter) As Boolean Implements IPlugin.Install
        Return True
    End Function
    ''' <summary>
    ''' Filename and hMD5 keep whatever is assigned, unchanged and unchecked.
    ''' </summary>
    Public Property Filename As String Implements IPlugin.Filename
        Get
            Return mFilename
        End Get
        Set(value As String)
            mFilename = value
        End Set
    End Property
    Public Property hMD5 As String Implements IPlugin.hMD5
        Get
            Return mMD5
        End Get
        Set(value As String)
            mMD5 = value
        End Set
    End Property
End Class
