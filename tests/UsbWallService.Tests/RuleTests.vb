Imports System.IO
Imports Xunit

Public Module Stamps
    Function NewKey() As String
        Using aes = Security.Cryptography.Aes.Create()
            Return Convert.ToBase64String(aes.Key)
        End Using
    End Function

    Function Encrypt(serial As String, key As String) As String
        Using converter As New TWMath.TextConvert
            Return converter.CreateString(serial, key)
        End Using
    End Function
End Module

Public Class RuleTests
    Inherits UsbWallTest

    <Fact>
    Public Sub LockDriveAddsSubtractsResetsAndClears()
        ' With no policy key yet, the key is made and only E: is hidden; a repeated insert of F:
        ' hides F: once.
        Microsoft.Win32.Registry.LocalMachine.DeleteSubKeyTree(ExplorerPath)
        LockDrive("E:", False)
        Assert.Equal(16, Mask())
        LockDrive("F:", False)
        LockDrive("F:", False)
        Assert.Equal(48, Mask())
        LockDrive("F:", True)
        Assert.Equal(16, Mask())
        LockDrive("C:", False)
        Assert.Equal(16, Mask())

        ' Unlocking G:, which is not locked, rebuilds the mask from the pens present: only E:.
        LockDrive("F:", False)
        Pen("E")
        LockDrive("G:", True)
        Assert.Equal(16, Mask())
        ' A repeated removal of D: is an unlock of a drive that is not locked: rebuilt too.
        LockDrive("D:", False)
        LockDrive("D:", True)
        LockDrive("D:", True)
        Assert.Equal(16, Mask())
        LockDrive()
        Assert.Equal(0, Mask())
    End Sub

    <Fact>
    Public Sub DrivMapsOnlyLetterAndColon()
        Assert.Equal(16, Driv("E:"))
        Assert.Equal(33554432, Driv("z:"))
        Assert.Equal(1, Driv("A:"))
        Assert.Equal(0, Driv("E:\"))
    End Sub

    <Fact>
    Public Sub SerialMustBeValidAndInTheApproveList()
        Assert.False(AuthCheck.SerialIsApproved("PEN-1"))
        Approve("PEN-1", "PEN-2")
        Assert.Contains("<serial>PEN-2</serial>", GetApproveList())
        Assert.True(AuthCheck.SerialIsApproved("PEN-2"))
        Assert.False(AuthCheck.SerialIsApproved("PEN-3"))

        Assert.True(AuthCheck.StampIsValid("PEN-1", "E:"))
        Assert.False(AuthCheck.StampIsValid("PEN 1", "E:"))
        Assert.False(AuthCheck.StampIsValid("PÉN", "E:"))
        Assert.False(AuthCheck.StampIsValid("", "E:"))
    End Sub

    <Fact>
    Public Sub StampIsReadWithOrWithoutKey()
        Dim key As String = NewKey()
        Assert.Equal("", AuthCheck.GetDataFromPenStamp("E:"))
        Pen("E")
        Assert.Equal("", AuthCheck.GetDataFromPenStamp("E:\"))
        Pen("E", "PEN-1" & vbCrLf & "second line")
        Assert.Equal("PEN-1", AuthCheck.GetDataFromPenStamp("E:"))
        Pen("F", Encrypt("PEN-2", key))
        Assert.Equal("PEN-2", AuthCheck.GetDataFromPenStamp("F:\", key))
        Assert.Equal("", AuthCheck.GetDataFromPenStamp("F:", NewKey()))
        Directory.CreateDirectory(Path.Combine(Pen("G"), AuthCheck.StampFileName))
        Assert.Equal("bitlocked", AuthCheck.GetDataFromPenStamp("G:"))
        Using BitlockedPen("H", "PEN-1")
            Assert.Equal("bitlocked", AuthCheck.GetDataFromPenStamp("H:"))
        End Using
    End Sub
End Class
