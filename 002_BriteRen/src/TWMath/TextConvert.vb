' Encrypts and decrypts strings with AES and carries the results as Base64 text. CreateString
' writes the text through an encrypting CryptoStream into memory. When a key is supplied, it
' returns "IV,body". ReadString splits that form on the comma, restores the key and IV, and reads
' the plaintext back through a decrypting stream. Both methods log failures and return an empty
' string rather than throwing. The Aes instance made in the constructor is released by Dispose,
' and neither method uses it; each builds its own provider.
Imports System.IO
Imports System.Security.Cryptography

Namespace TWMath
    Public Class TextConvert
        Implements IDisposable

        Protected Property IsSingleInstance As Boolean
        Protected Property AESalg() As Aes

        Public Sub New()
            '获取AES算法实例
            AESalg = Aes.Create()
            IsSingleInstance = True
        End Sub

        ''' <summary>
        ''' 使用AES算法解密字符串
        ''' </summary>
        ''' <param name="TargetString"></param>
        ''' <param name="KeyString"></param>
        ''' <returns></returns>
        Protected Friend Function ReadString(TargetString As String, KeyString As String) As String
            Dim result As String = String.Empty
            ' Null or empty input is logged and yields an empty string without any decryption
            ' attempt.
            If String.IsNullOrEmpty(TargetString) Then
                Logevent("ReadString can't read empty string")
                Return String.Empty
            Else
                Try
                    ' Expects the "IV,body" layout from CreateString with a key. Input with no
                    ' comma fails on index 1, which is caught, so an empty string comes back.
                    Dim getString = TargetString.Split(","c)
                    Dim IV = Base64StringToByte(getString(0))
                    Dim Body = Base64StringToByte(getString(1))
                    Using textRead As System.Security.Cryptography.AesCryptoServiceProvider = New System.Security.Cryptography.AesCryptoServiceProvider()
                        ' The key text must decode to 16, 24 or 32 bytes; any other length makes
                        ' the setter throw, which lands in the Catch below.
                        textRead.Key = Base64StringToByte(KeyString)
                        textRead.IV = IV
                        Dim decryptor As System.Security.Cryptography.ICryptoTransform = textRead.CreateDecryptor(textRead.Key, textRead.IV)

                        ' Create the streams used for decryption.  
                        Using msTextClear As MemoryStream = New MemoryStream(Body)

                            Using cs As CryptoStream = New CryptoStream(msTextClear, decryptor, CryptoStreamMode.Read)

                                ' Read the decrypted bytes from the decrypting stream  
                                ' and place them in a string.  
                                Using sr As StreamReader = New StreamReader(cs)
                                    ' StreamReader's default UTF-8 decoding matches the
                                    ' StreamWriter default used when encrypting.
                                    result = sr.ReadToEnd()
                                End Using
                            End Using
                        End Using
                    End Using
                Catch ex As Exception
                    ' Only a fixed message is logged here, and result is still empty when
                    ' returned.
                    Logevent("String can not be read")
                End Try
                Return result
            End If
        End Function

        ''' <summary>
        ''' 使用AES算法加密字符串
        ''' </summary>
        ''' <param name="SourceString"></param>
        ''' <returns></returns>
        Protected Friend Function CreateString(SourceString As String, KeyString As String) As String
            Dim result = String.Empty
            Dim Body As Byte() = Nothing
            If String.IsNullOrEmpty(SourceString) Then
                Return String.Empty
            Else
                Try
                    Using textCreate As New System.Security.Cryptography.AesCryptoServiceProvider()
                        ' Without a key, a random key is generated and is not returned, so only
                        ' the caller's own key can be used later to decrypt.
                        If Not String.IsNullOrEmpty(KeyString) Then
                            textCreate.Key = Base64StringToByte(KeyString)
                        Else
                            textCreate.GenerateKey()
                        End If
                        ' A new IV per call means the same text and key give different output each
                        ' time, so the IV travels with the ciphertext.
                        textCreate.GenerateIV()
                        Dim encryptor = textCreate.CreateEncryptor(textCreate.Key, textCreate.IV)

                        ' Create the streams used for encryption.  
                        Dim msEncrypt As New IO.MemoryStream()

                        ' Closing the CryptoStream writes the final padded block, so ToArray must
                        ' run after these Using blocks. For example, 5 ASCII characters become one
                        ' 16-byte block, which is 24 Base64 characters.
                        Using csEncrypt = New CryptoStream(msEncrypt, encryptor, CryptoStreamMode.Write)

                            Using swEncrypt As StreamWriter = New StreamWriter(csEncrypt)
                                'Write all data to the stream.

                                swEncrypt.Write(SourceString)
                            End Using

                        End Using
                        Body = msEncrypt.ToArray()
                        ' In the generated-key case only the body is returned, with no IV prefix.
                        If String.IsNullOrEmpty(KeyString) Then
                            result = ByteToBase64String(Body)
                        Else
                            result = ByteToBase64String(textCreate.IV) & "," & ByteToBase64String(Body)
                        End If
                    End Using
                Catch ex As System.Exception
                    ' The base exception and message are logged, and the empty result is returned.
                    Logevent(System.Reflection.MethodBase.GetCurrentMethod().ToString() & " threw exception: " & ex.GetBaseException().ToString() & "- " & ex.Message)
                End Try
                Return result
            End If

        End Function

        Public Function ByteToBase64String(ByVal input As Byte()) As String
            ' A Nothing array throws here when input.Length is read.
            Return Convert.ToBase64String(input, 0, input.Length)
        End Function

        Public Function Base64StringToByte(ByVal input As String) As Byte()
            Return Convert.FromBase64String(input)
        End Function

#Region "IDisposable Support"
        Private disposedValue As Boolean ' 检测冗余的调用

        ' IDisposable
        Protected Overridable Sub Dispose(disposing As Boolean)
            ' The flag keeps repeated Dispose calls from disposing AESalg twice.
            If Not disposedValue Then
                If disposing Then
                    ' 释放其他状态(托管对象)。
                    If (AESalg IsNot Nothing) Then
                        AESalg.Dispose()
                    End If

                End If
            End If
            disposedValue = True
        End Sub

        ' Visual Basic 添加此代码是为了正确实现可处置模式。
        Public Sub Dispose() Implements IDisposable.Dispose
            ' 请勿更改此代码。请将清理代码放入以上 Dispose(disposing As Boolean)中。
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region

    End Class
End Namespace
