''' <summary>
''' Fetches one of three site keys from a LabTech service host. GetKey sends the host a request
''' naming the key, reads the key from the XML before the first "|||" separator, and retries by
''' calling itself with a higher RetryCount. The host passed in is kept in svcHost until Dispose
''' clears it.
''' </summary>
Public Class ServerData
    Implements IDisposable
    Private svcHost As LabTech.Interfaces.IServiceHost4
    Private disposedValue As Boolean

    Public Function GetKey(aspHost As LabTech.Interfaces.IServiceHost4, KeyType As String, Optional RetryCount As Integer = 0) As String
        Dim FoundKey As String = String.Empty
        Dim Returns As String = String.Empty

        Try
            If ShowEnhancedLogs Then Logevent("GetKey: " + KeyType)

            If aspHost Is Nothing Then
                Logevent("Host is nothing - GetKey aborting")
                Return FoundKey
            End If

            svcHost = aspHost
            Dim TDataToSend As New Collections.Specialized.NameValueCollection
            ' Any other KeyType sends an empty collection and leaves FoundKey empty, which leads
            ' to the empty-key retries.
            If KeyType = "I" Then
                TDataToSend.Add("KeyI", String.Empty)
            End If

            If KeyType = "II" Then
                TDataToSend.Add("KeyII", String.Empty)
            End If

            If KeyType = "III" Then
                TDataToSend.Add("KeyIII", String.Empty)
            End If

            Returns = svcHost.IGatherProcessSendData(TDataToSend, 1099)

            ' RetryCount is shared with the empty-key retries. Starting from 0, calls with counts
            ' 0, 1 and 2 are made before the abort at 2.
            If Not Returns.Contains("|||") Then
                Logevent("Key request returned bad format.  Try: " + RetryCount.ToString)
                If ShowEnhancedLogs Then Logevent("Received: " + Returns)
                Logevent("Type: " + KeyType)
                If RetryCount > 1 Then
                    Logevent("Aborting after 3 tries")
                    Return String.Empty
                Else
                    RetryCount += 1
                    Return GetKey(aspHost, KeyType, RetryCount)
                End If
            End If

            ' Element 0 is the first non-empty segment, so a reply that starts with "|||" gives
            ' the text after it.
            Dim SplitReturns() As String = Returns.Split(New String() {"|||"}, StringSplitOptions.RemoveEmptyEntries)
            Dim XMLDoc As New Xml.XmlDocument

            If Not String.IsNullOrEmpty(SplitReturns(0)) Then
                XMLDoc.LoadXml(SplitReturns(0))

                ' SelectSingleNode returns Nothing for a missing node, so InnerText throws and the
                ' Catch returns an empty key without retrying.
                If KeyType = "I" Then FoundKey = XMLDoc.SelectSingleNode("//NewDataSet/Table/SiteKeyI").InnerText
                If KeyType = "II" Then FoundKey = XMLDoc.SelectSingleNode("//NewDataSet/Table/SiteKeyII").InnerText
                If KeyType = "III" Then FoundKey = XMLDoc.SelectSingleNode("//NewDataSet/Table/XferKey").InnerText
            End If

            'need to check for empty again and do retries if necessary
            If String.IsNullOrEmpty(FoundKey) Then
                Logevent("Key request returned empty string.  Try: " + RetryCount.ToString)
                ' The abort comes once a call whose count is already 5 gets an empty key.
                If RetryCount > 4 Then
                    Logevent("Aborting after 5 tries")
                    Return String.Empty
                Else
                    RetryCount += 1
                    Return GetKey(aspHost, KeyType, RetryCount)
                End If
            End If

        Catch ex As Exception
            ' Any exception, including malformed XML, ends this call, and FoundKey is returned as
            ' it stands.
            Logevent(System.Reflection.MethodBase.GetCurrentMethod.ToString + " threw exception: " + ex.GetBaseException.ToString() + "- " + ex.Message)
        End Try

        Return FoundKey
    End Function

    ''' <summary>
    ''' disposedValue is set even when disposing is False, so later calls do nothing.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                svcHost = Nothing
            End If
        End If
        Me.disposedValue = True
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
    End Sub
End Class
