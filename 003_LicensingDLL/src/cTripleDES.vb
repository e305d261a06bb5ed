Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Triple DES with the key and IV given, the cipher text in Base64. Decrypt returns "Invalid" for a
''' text that does not decrypt.
''' </summary>
Friend Class cTripleDES

    Private ReadOnly m_des As New TripleDESCryptoServiceProvider
    Private ReadOnly m_key() As Byte
    Private ReadOnly m_iv() As Byte

    Public Sub New(ByVal key() As Byte, ByVal iv() As Byte)
        m_key = key
        m_iv = iv
    End Sub

    Public Function Encrypt(ByVal plainText As String) As String
        Dim input() As Byte = Encoding.UTF8.GetBytes(plainText)
        Return Convert.ToBase64String(m_des.CreateEncryptor(m_key, m_iv).TransformFinalBlock(input, 0, input.Length))
    End Function

    Public Function Decrypt(ByVal cipherText As String) As String
        Try
            Dim input() As Byte = Convert.FromBase64String(cipherText)
            Return Encoding.UTF8.GetString(m_des.CreateDecryptor(m_key, m_iv).TransformFinalBlock(input, 0, input.Length))
        Catch ex As FormatException
            Return "Invalid"
        Catch ex As CryptographicException
            Return "Invalid"
        End Try
    End Function

End Class
