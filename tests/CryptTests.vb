Imports BTCrypt
Imports Xunit

Public Class CryptTests
    <Fact>
    Public Sub CryptDataGivesHexThatDecryptDataTurnsBack()
        Dim appo_Crypt As New Crypt
        Dim appo_Crypted As String = appo_Crypt.CryptData("firmware upgrade over Modbus RTU", "Key-2026")
        Assert.Matches("^([0-9A-F]{2})+$", appo_Crypted)
        Assert.DoesNotContain("firmware", appo_Crypted)
        Assert.Equal("firmware upgrade over Modbus RTU", appo_Crypt.DecryptData(appo_Crypted, "Key-2026"))
        Assert.Equal("", appo_Crypt.CryptData("", "Key-2026"))
        Assert.Equal("", appo_Crypt.DecryptData("", "Key-2026"))
    End Sub
End Class
