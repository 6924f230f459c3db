Imports System.IO

''' <summary>
''' The standard CRC-32 (polynomial EDB88320, as in zip).
''' </summary>
Public Class CRC32
    Private Shared ReadOnly Table As UInteger() = MakeTable()

    Private Shared Function MakeTable() As UInteger()
        Dim result(255) As UInteger
        For n As UInteger = 0 To 255
            Dim c As UInteger = n
            For k As Integer = 1 To 8
                c = If((c And 1UI) = 1UI, &HEDB88320UI Xor (c >> 1), c >> 1)
            Next
            result(n) = c
        Next
        Return result
    End Function

    ''' <summary>The CRC-32 of the rest of the stream as 8 upper-case hex digits.</summary>
    Public Function GetCrc32String(stream As Stream) As String
        Dim crc As UInteger = &HFFFFFFFFUI
        Dim buffer(8191) As Byte
        Dim count As Integer = stream.Read(buffer, 0, buffer.Length)
        While count > 0
            For i As Integer = 0 To count - 1
                crc = Table(CInt((crc Xor buffer(i)) And &HFFUI)) Xor (crc >> 8)
            Next
            count = stream.Read(buffer, 0, buffer.Length)
        End While
        Return (crc Xor &HFFFFFFFFUI).ToString("X8")
    End Function
End Class
