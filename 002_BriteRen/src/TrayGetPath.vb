' Tray plug-in that answers the host service with the current user's personal documents path.
' Initialize stores the host and Decommision clears it. MessageFromService ignores both the host
' and its parameters and calls MyDocuments directly, which returns Nothing on failure.
Imports LabTech.Interfaces
Imports System.Text
Imports System.Runtime.InteropServices
Public Class TrayGetPath
    Implements ITray

    Private trayHost As ITrayHost

    Public ReadOnly Property CommandNumber As Integer Implements ITray.CommandNumber
        Get
            'This is just a signature, not an ID anymore
            Return 9093
        End Get
    End Property

    ''' <summary>
    ''' Returning Nothing gives the host no menu items for this plug-in.
    ''' </summary>
    Public Function CreateTrayMenu() As MenuItem() Implements ITray.CreateTrayMenu
        Return Nothing
    End Function

    Public Sub Decommision() Implements ITray.Decommision
        trayHost = Nothing
    End Sub

    Public Sub Initialize(host As ITrayHost) Implements ITray.Initialize
        trayHost = host
    End Sub

    Public Function MessageFromService(parameters As Object) As Object Implements ITray.MessageFromService
        Return MyDocuments()
    End Function

    ' API to return the My Documents path
    Private Const CSIDL_PERSONAL As Long = 5
    Private Declare Function SHGetFolderPath Lib "shell32.dll" Alias "SHGetFolderPath" (ByVal hwndOwner As IntPtr, ByVal nFolder As Int32, ByVal hToken As IntPtr, ByVal dwFlags As Int32, ByVal pszPath As StringBuilder) As Integer
    ' Function to handle API call and send back some sort of String
    Public Function MyDocuments() As String
        Dim strMyDocuments As String
        Try
            ' A capacity of 260 characters matches MAX_PATH, the buffer size SHGetFolderPath
            ' writes into.
            Dim sPath As New StringBuilder(260)
            ' SHGetFolderPath returns 0 (S_OK) on success. Any other result, or an empty path,
            ' falls through to Nothing without logging; only exceptions are logged.
            If 0 = SHGetFolderPath(IntPtr.Zero, CSIDL_PERSONAL, IntPtr.Zero, 0, sPath) Then
                strMyDocuments = sPath.ToString
                If strMyDocuments <> "" Then Return strMyDocuments
            End If
        Catch ex As Exception
            Logevent(String.Format("Error in TrayPath: " + ex.Message))
        End Try
        Return Nothing
    End Function

    ReadOnly Property Name As String Implements ITray.Name
        Get
            Return "Briteren GetTrayPath Plugin"
        End Get
    End Property

End Class
