Public Class ClsHelperTests

    <Fact>
    Public Sub Encrypt_then_Decrypt_gives_back_the_text()
        Dim cipher As String = Cytenor.cls_helper.Encrypt("Clave#2026 ñ", "k3y-0001")
        Assert.NotEqual("Clave#2026 ñ", cipher)
        Assert.Equal("Clave#2026 ñ", Cytenor.cls_helper.Decrypt(cipher, "k3y-0001"))
    End Sub

End Class
