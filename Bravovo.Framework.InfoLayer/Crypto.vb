Imports System.Security.Cryptography

''' <summary>
''' AES-128 in CBC mode with PKCS7 padding, keyed from the password given to the constructor; since
''' the IV and salt are constants here, Encrypt and Decrypt agree only between instances built from
''' the same password.
''' </summary>
Public Class Crypto
    Private myRijndael As RijndaelManaged
    Private Iterations As Integer
    Private Salt As Byte()

    Sub New(ByVal strPassword As String)
        myRijndael = New RijndaelManaged With {
    .BlockSize = 128,
    .KeySize = 128,
    .IV = HexStringToByteArray("d71741b0aa69380636689824d1156c05"),
    .Padding = PaddingMode.PKCS7,
    .Mode = CipherMode.CBC
}

        ' Password generation settings
        Iterations = 1000

        ' Should be at least 8 characters
        Salt = System.Text.Encoding.UTF8.GetBytes("Your salt value")
        ' Salt must be assigned before this call because GenerateKey reads it; the 16 derived
        ' bytes match KeySize 128.
        myRijndael.Key = GenerateKey(strPassword)
    End Sub

    Public Function Encrypt(ByVal strPlainText As String) As String
        Dim cipherText As Byte() = Nothing
        Try
            Dim plainText As Byte() = New System.Text.UTF8Encoding().GetBytes(strPlainText)
            ' PKCS7 always pads: 5 UTF-8 bytes become one 16-byte block (24 Base64 characters),
            ' and exactly 16 bytes become 32 (44 characters).
            cipherText = myRijndael.CreateEncryptor().TransformFinalBlock(plainText, 0, plainText.Length)
            Return System.Convert.ToBase64String(cipherText)
        Catch ex As System.Exception
            Throw
        End Try
    End Function

    Public Function Decrypt(ByVal CipherText As String) As String
        Dim rawText As Byte()

        Try
            ' Text that is not Base64 throws FormatException; a wrong key or damaged data usually
            ' fails the padding check with CryptographicException. Both are rethrown unchanged.
            rawText = Convert.FromBase64String(CipherText)
            Dim decrypto As ICryptoTransform = myRijndael.CreateDecryptor(myRijndael.Key, myRijndael.IV)
            Dim res As String
            res = System.Text.Encoding.UTF8.GetString(decrypto.TransformFinalBlock(rawText, 0, rawText.Length))
            Return res
        Catch ex As System.Exception
            Throw
        End Try
    End Function

    Public Shared Function ByteArrayToHexString(b As [Byte]()) As String
        Dim sb As New System.Text.StringBuilder()
        Dim [byte] As Integer
        ' Two hex digits per byte, already upper case from X2: {10, 255} gives "0AFF".
        For [byte] = 0 To b.Length - 1
            sb.Append(String.Format("{0:X2}", b([byte])))
        Next [byte]
        Return sb.ToString().ToUpper()
    End Function

    Public Shared Function HexStringToByteArray(s As String) As Byte()
        ' Expects an even number of hex digits: "0AFF" gives {10, 255}; an odd length makes the
        ' last Substring throw.
        Dim buffer As Byte() = New Byte(s.Length \ 2 - 1) {}
        Dim i As Integer
        For i = 0 To s.Length - 1 Step 2
            buffer(i \ 2) = CByte(Convert.ToInt32(s.Substring(i, 2), 16))
        Next

        Return buffer
    End Function

    Private Function GenerateKey(ByVal strPassword As String) As Byte()
        ' PBKDF2 (Rfc2898DeriveBytes, HMAC-SHA1 with this constructor) over the UTF-8 password
        ' with 1000 iterations.
        Dim rfc2898 As New Rfc2898DeriveBytes(System.Text.Encoding.UTF8.GetBytes(strPassword), Salt, 1000)
        Return rfc2898.GetBytes(16)
    End Function
End Class
