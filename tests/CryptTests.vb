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
        'byte 255 in UTF-16 (ÿ, forme a larghezza piena): torna com'era, e un testo cifrato prima si decifra come prima
        Assert.Equal("prezzo 5ÿ ｆｕｌｌ", appo_Crypt.DecryptData(appo_Crypt.CryptData("prezzo 5ÿ ｆｕｌｌ", "Key-2026"), "Key-2026"))
        Assert.Equal("firmware 1.2", appo_Crypt.DecryptData("AD5F3ADAF75868E7D10267B19C3D0D4076DDB890BDD9E92E18", "Key-2026"))
    End Sub
End Class
