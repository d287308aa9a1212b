Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Public NotInheritable Class StringCipher

    Private Const initVector As String = "tu89geji340t89u2"
    ' This constant is used to determine the keysize of the encryption algorithm in bits.
    ' We divide this by 8 within the code below to get the equivalent number of bytes.
    Private Const keysize As Integer = 256

    Private Sub New()

    End Sub

    Public Shared Function Encrypt(plainText As String, passPhrase As String) As String
        Dim ivStringBytes = Encoding.UTF8.GetBytes(initVector)

        Dim plainTextBytes = Encoding.UTF8.GetBytes(plainText)
        Dim password = New PasswordDeriveBytes(passPhrase, Nothing)
        Dim keyBytes = password.GetBytes(keysize \ 8)
        Dim symmetricKey = New RijndaelManaged()
        symmetricKey.Mode = CipherMode.CBC
        Dim encryptor = symmetricKey.CreateEncryptor(keyBytes, ivStringBytes)

        Dim memoryStream As New MemoryStream()

        Dim cryptoStream As New CryptoStream(memoryStream, encryptor, CryptoStreamMode.Write)
        cryptoStream.Write(plainTextBytes, 0, plainTextBytes.Length)
        cryptoStream.FlushFinalBlock()
        Dim cipherTextBytes = memoryStream.ToArray()
        memoryStream.Close()
        cryptoStream.Close()
        Return Convert.ToBase64String(cipherTextBytes)
    End Function

    Public Shared Function Decrypt(cipherText As String, passPhrase As String) As String
        Dim ivStringBytes = Encoding.ASCII.GetBytes(initVector)
        ' Convert our ciphertext into a byte array.
        Dim cipherTextBytes = Convert.FromBase64String(cipherText)
        ' Get our password.
        Dim password = New PasswordDeriveBytes(passPhrase, Nothing)
        ' Convert our password into a key.
        Dim keyBytes = password.GetBytes(keysize \ 8)
        ' Create our symmetric algorithm.
        Dim symmetricKey = New RijndaelManaged()
        ' Set it to CBC.
        symmetricKey.Mode = CipherMode.CBC
        ' Generate the decryptor using the key and the IV.
        Dim decryptor = symmetricKey.CreateDecryptor(keyBytes, ivStringBytes)

        Dim memoryStream As New MemoryStream(cipherTextBytes)

        Dim cryptoStream As New CryptoStream(memoryStream, decryptor, CryptoStreamMode.Read)
        Dim plainTextBytes = New Byte(cipherTextBytes.Length - 1) {}
        Dim decryptedByteCount = 0, readCount As Integer
        Do
            readCount = cryptoStream.Read(plainTextBytes, decryptedByteCount, plainTextBytes.Length - decryptedByteCount)
            decryptedByteCount += readCount
        Loop While readCount > 0
        memoryStream.Close()
        cryptoStream.Close()
        Return Encoding.UTF8.GetString(plainTextBytes, 0, decryptedByteCount)
    End Function

End Class
