Imports syroVel
Imports Xunit

Public Class cEncryptionTests
    <Fact>
    Public Sub EncryptGives255MinusEachCodeAndDecryptGivesTheTextBack()
        Dim lo_Encryption As New cEncryption
        Dim ls_Encrypted As String = lo_Encryption.Encrypt("AZé!")

        ' A (65) becomes 190, Z (90) becomes 165, é (233) becomes 22 and ! (33) becomes 222.
        Assert.Equal(New String({Chr(190), Chr(165), Chr(255 - 233), Chr(222)}), ls_Encrypted)
        Assert.Equal("AZé!", lo_Encryption.Decrypt(ls_Encrypted))
    End Sub
End Class
