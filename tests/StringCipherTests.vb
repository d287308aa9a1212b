Imports Xunit

Public Class StringCipherTests

    <Fact>
    Public Sub DecryptGivesBackWhatWasEncrypted()
        ' The inputs are one character, exactly 32 characters, 17 characters, and a long non-ASCII
        ' line spanning several blocks.
        For Each plainText In {"x", "0123456789abcdef0123456789abcdef", "0123456789abcdefg", "Grüße, Welt — 1 2 3 a longer line that spans several cipher blocks of sixteen bytes each ✓ ok"}
            Assert.Equal(plainText, StringCipher.Decrypt(StringCipher.Encrypt(plainText, "horse battery"), "horse battery"))
        Next
    End Sub
End Class
