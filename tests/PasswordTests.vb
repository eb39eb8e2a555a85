Imports Chronos.EStockCard.ClsLibraryEStockCardService
Imports Xunit

Public Class PasswordTests
    <Fact>
    Public Sub EncryptedPasswordsDecryptToThemselves()
        Dim scanner As New clsAlertScanner()
        ' The second password has non-ASCII letters and a space, so the round trip covers more
        ' than plain ASCII.
        For Each password As String In {"s3cret!", "pässwörd 2"}
            Dim cipher As String = scanner.EncryptRSA(password)
            Assert.NotEqual(password, cipher)
            ' The ciphertext must be valid, non-empty Base64.
            Assert.NotEmpty(System.Convert.FromBase64String(cipher))
            Assert.Equal(password, scanner.DecryptRSA(cipher))
        Next
        ' Input that is not Base64 must give an empty string rather than an exception.
        Assert.Equal(String.Empty, scanner.DecryptRSA("not base64 at all!"))
    End Sub
End Class
