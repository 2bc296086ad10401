Imports System.Security.Cryptography
Imports System.Text

Namespace Global.Embedded
    ''' <summary>
    ''' Triple DES cipher of the reports and the licence key file: text in, Base64 out. Key and IV
    ''' come from the SHA-256 hash of the key string, and the IV leads the plain text, so text made
    ''' with another key throws a CryptographicException.
    ''' </summary>
    Public Class TripleDesCipher
        Private ReadOnly m_Des As TripleDES = TripleDES.Create()

        Public Sub New(ByVal key As String)
            Dim hash As Byte() = SHA256.Create().ComputeHash(Encoding.UTF8.GetBytes(key))
            m_Des.Key = hash.Take(24).ToArray()
            m_Des.IV = hash.Skip(24).ToArray()
        End Sub

        Public Function Encrypt(ByVal text As String) As String
            Dim plain As Byte() = m_Des.IV.Concat(Encoding.UTF8.GetBytes(text)).ToArray()
            Return Convert.ToBase64String(m_Des.CreateEncryptor().TransformFinalBlock(plain, 0, plain.Length))
        End Function

        ''' <summary>
        ''' Decrypts text made by Encrypt; the line break that WriteLine adds after it is ignored.
        ''' </summary>
        Public Function Decrypt(ByVal text As String) As String
            Dim data As Byte() = Convert.FromBase64String(text.Trim())
            Dim plain As Byte() = m_Des.CreateDecryptor().TransformFinalBlock(data, 0, data.Length)
            If Not plain.Take(m_Des.IV.Length).SequenceEqual(m_Des.IV) Then
                Throw New CryptographicException("The text was not encrypted with this key.")
            End If
            Return Encoding.UTF8.GetString(plain, m_Des.IV.Length, plain.Length - m_Des.IV.Length)
        End Function
    End Class
End Namespace
