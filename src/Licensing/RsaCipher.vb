Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Namespace Licensing
    ''' <summary>
    ''' The evaluation state (days used, the day of the last check, runs) that TrialUpdater and
    ''' TrialMonitor share and save, and the RSA check of a licence signature.
    ''' </summary>
    Friend Class RsaCipher
        Friend DaysUsed As Integer
        Friend LastCheckDate As DateTime
        Friend RunCount As Integer

        ''' <summary>
        ''' The state as Base64 text, encrypted with the key and IV; DecryptString opens it.
        ''' </summary>
        Friend Function Encrypt(ByVal key As Byte(), ByVal iv As Byte()) As String
            Dim memory As New MemoryStream()
            Dim crypto As New CryptoStream(memory, Rijndael.Create().CreateEncryptor(key, iv), CryptoStreamMode.Write)
            Dim data As Byte() = Encoding.Unicode.GetBytes(String.Join(";", DaysUsed, LastCheckDate.Ticks, RunCount))
            crypto.Write(data, 0, data.Length)
            crypto.FlushFinalBlock()
            Return Convert.ToBase64String(memory.ToArray())
        End Function

        ''' <summary>
        ''' Whether the signature is the RSA signature (SHA1 over the Unicode bytes) of the text by
        ''' the key with this modulus. A key or signature that cannot be read does not verify.
        ''' </summary>
        Friend Function lh(ByVal text As String, ByVal signature As Byte(), ByVal modulus As Byte()) As Boolean
            Try
                Dim deformatter As New RSAPKCS1SignatureDeformatter(CType(lm(modulus, New Byte() {1, 0, 1}), AsymmetricAlgorithm))
                DecryptingLicenseProvider.SetSignatureHashAlgorithm(deformatter, "SHA1")
                Dim hash As Object = DecryptingLicenseProvider.ComputeHashBytes(DecryptingLicenseProvider.CreateHashAlgorithm("SHA1"), DecryptingLicenseProvider.GetEncodedBytes(Encoding.Unicode, text))
                Return DecryptingLicenseProvider.VerifySignatureBytes(deformatter, hash, signature)
            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' The RSA public key with this modulus and exponent.
        ''' </summary>
        Friend Function lm(ByVal modulus As Byte(), ByVal exponent As Byte()) As Object
            Dim key As New RSACryptoServiceProvider()
            Dim parameters As New RSAParameters()
            parameters.Modulus = modulus
            parameters.Exponent = exponent
            DecryptingLicenseProvider.ImportRsaParameters(key, parameters)
            Return key
        End Function
    End Class
End Namespace
