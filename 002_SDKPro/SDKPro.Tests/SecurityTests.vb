''' <summary>
''' EncryptAES is deterministic and works in 16-byte blocks: a 16-character text gives 32 bytes and
''' three letters give 16. A one-letter case change alters the output, and ñ encrypts differently
''' from a question mark.
''' </summary>
Public Class SecurityTests

    <Fact>
    Public Sub EncryptAESGivesTheSameBase64BlocksForTheSameText()
        Dim first = SDKProSecurity.EncryptAES("ventas@tienda.mx")

        Assert.Equal(first, SDKProSecurity.EncryptAES("ventas@tienda.mx"))
        Assert.Equal(32, Convert.FromBase64String(first).Length)
        Assert.Equal(16, Convert.FromBase64String(SDKProSecurity.EncryptAES("abc")).Length)
        Assert.NotEqual(first, SDKProSecurity.EncryptAES("ventas@tienda.mX"))
    End Sub

    <Fact>
    Public Sub EncryptAESKeepsAccentedLettersApartFromAQuestionMark()
        Assert.NotEqual(SDKProSecurity.EncryptAES("contrase?a"), SDKProSecurity.EncryptAES("contraseña"))
    End Sub

End Class
