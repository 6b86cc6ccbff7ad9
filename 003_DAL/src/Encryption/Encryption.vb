Imports System.Security.Cryptography
Imports System.Text

Namespace Global.Encryption
    ''' <summary>
    ''' Triple DES encoding of the values the suite keeps in its settings row, as Base64 text.
    ''' </summary>
    Public Class Encryption

        Private Shared Function CreateAlgorithm() As TripleDES
            Dim tdes = TripleDES.Create()
            Using md5Hash = MD5.Create()
                ' MD5 gives 16 bytes, which TripleDES takes as a two-part key. The key is derived
                ' the same way on every call, so any call can decode what another encoded.
                tdes.Key = md5Hash.ComputeHash(Encoding.UTF8.GetBytes("Ixmenex.Settings"))
            End Using
            tdes.Mode = CipherMode.ECB
            ' With PKCS7 padding the output is always a whole number of 8-byte blocks, so even an
            ' empty string encodes to one padded block of 12 Base64 characters.
            tdes.Padding = PaddingMode.PKCS7
            Return tdes
        End Function

        Public Shared Function TripleDesEncode(plainText As String) As String
            Dim data = Encoding.UTF8.GetBytes(If(plainText, ""))
            Using tdes = CreateAlgorithm(), enc = tdes.CreateEncryptor()
                Return Convert.ToBase64String(enc.TransformFinalBlock(data, 0, data.Length))
            End Using
        End Function

        Public Shared Function TripleDesDecode(encodedText As String) As String
            ' Empty or Nothing input returns an empty string without decrypting. Text that is not
            ' Base64 throws a FormatException.
            If String.IsNullOrEmpty(encodedText) Then Return ""
            Dim data = Convert.FromBase64String(If(encodedText, ""))
            Using tdes = CreateAlgorithm(), dec = tdes.CreateDecryptor()
                Return Encoding.UTF8.GetString(dec.TransformFinalBlock(data, 0, data.Length))
            End Using
        End Function

    End Class
End Namespace
