Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Xml

''' <summary>
''' Reads a pen's stamp and checks it against the approve list that BriteRen writes.
''' </summary>
Public Class AuthCheck
    ' True in enhanced (fips) mode: the stamp is encrypted with the key that BriteRen serves.
    Public Shared Enhanced As Boolean = False
    ' The key from BriteRen, cached once fetched.
    Public Shared SiteKey As String = String.Empty
    ' The stamp file at the root of a pen.
    Public Const StampFileName As String = "usbwall.stamp"

    ''' <summary>
    ''' Returns the serial in the pen's stamp, "" when there is no stamp (or it cannot be
    ''' decrypted with the key), and "bitlocked" when the stamp is there but cannot be read.
    ''' </summary>
    Public Shared Function GetDataFromPenStamp(drive As String, Optional key As String = "") As String
        Dim stampPath As String = Path.Combine(PenRoot(drive), StampFileName)
        Try
            Dim text As String = File.ReadAllText(stampPath)
            If String.IsNullOrEmpty(key) Then
                Return text.Split({vbCr, vbLf}, StringSplitOptions.None)(0).Trim
            End If
            Using converter As New TWMath.TextConvert
                Return converter.ReadString(text.Trim, key).Trim
            End Using
        Catch ex As FileNotFoundException
            Return String.Empty
        Catch ex As DirectoryNotFoundException
            Return String.Empty
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
            Return "bitlocked"
        End Try
    End Function

    ''' <summary>
    ''' The root of a drive given as "E:" (events) or "E:\" (CheckUsbPorts): "E:\".
    ''' </summary>
    Public Shared Function PenRoot(drive As String) As String
        Return drive.Substring(0, 2) & "\"
    End Function

    ''' <summary>
    ''' A valid stamp holds a serial that could stand in the approve list: printable ASCII with
    ''' no spaces.
    ''' </summary>
    Public Shared Function StampIsValid(serial As String, drive As String) As Boolean
        Return Not String.IsNullOrEmpty(serial) AndAlso Regex.IsMatch(serial, "^[\x21-\x7E]+$")
    End Function

    ''' <summary>
    ''' True when the serial is one of the serial elements of the approve list.
    ''' </summary>
    Public Shared Function SerialIsApproved(serial As String) As Boolean
        Dim approveList As String = GetApproveList()
        If String.IsNullOrEmpty(approveList) Then Return False
        Try
            Dim doc As New XmlDocument
            doc.LoadXml(approveList)
            For Each node As XmlNode In doc.SelectNodes("//serial")
                If node.InnerText.Trim = serial Then Return True
            Next
        Catch ex As Exception
            Log(Reflection.MethodBase.GetCurrentMethod.ToString & " threw exception: " & ex.Message)
        End Try
        Return False
    End Function
End Class
