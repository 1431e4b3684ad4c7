' Provides the shared suite storage folder, the paths of the model and agent INI files, and a
' reversible encoding for secrets stored in them. ProtectSecret encrypts with AES-256-CBC,
' authenticates the IV and ciphertext with HMAC-SHA256, and emits the prefix plus Base64 text.
' TryUnprotectSecret reverses this, checking the prefix and the signature before decrypting. Both
' take their keys from the same KeyMaterial, which is computed from a constant seed and is
' therefore identical on every machine.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Namespace Services
    Public NotInheritable Class SuiteStorageService
        Public Const PortableSecretPrefix As String = "weldenor-suite-v1:"

        Private Const PortableSecretSeed As String =
            "WELDENOR Software|LM-SUITE|portable-secrets|v1|SMBQASPI"

        ''' <summary>
        ''' Holds the 64 bytes of a SHA-512 hash: bytes 0–31 serve as the AES key and bytes 32–63 as
        ''' the HMAC key.
        ''' </summary>
        Private Shared ReadOnly KeyMaterial As Byte() = CreateKeyMaterial()

        Private Sub New()
        End Sub

        Public Shared Function GetDirectoryPath() As String
            Return Path.Combine(
                Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData),
                "WELDENOR Software",
                "LM-SUITE")
        End Function

        Public Shared Sub EnsureDirectory()
            Directory.CreateDirectory(GetDirectoryPath())
        End Sub

        Public Shared Function GetModelConfigurationPath() As String
            Return ModelConfigurationPathResolver.GetConfigurationPath()
        End Function

        ''' <summary>
        ''' Always lies inside the storage folder, unlike the model INI, which follows the
        ''' resolver's precedence.
        ''' </summary>
        Public Shared Function GetAgentConfigurationPath() As String
            Return Path.Combine(GetDirectoryPath(), "LMAgent.ini")
        End Function

        ''' <summary>
        ''' A fresh random IV per call means that protecting the same value twice gives different
        ''' text. The layout is IV (16 bytes) + ciphertext + HMAC (32 bytes). Example: 5 UTF-8 bytes
        ''' pad to 16, giving 64 bytes and 88 Base64 characters. Null or empty input returns an
        ''' empty string without the prefix.
        ''' </summary>
        Public Shared Function ProtectSecret(value As String) As String
            If String.IsNullOrEmpty(value) Then Return String.Empty

            Using algorithm = Aes.Create()
                algorithm.KeySize = 256
                algorithm.BlockSize = 128
                algorithm.Mode = CipherMode.CBC
                algorithm.Padding = PaddingMode.PKCS7
                algorithm.Key = CopyBytes(KeyMaterial, 0, 32)
                algorithm.GenerateIV()

                Dim cipherText As Byte()
                Using encryptor = algorithm.CreateEncryptor()
                    Dim plainText = Encoding.UTF8.GetBytes(value)
                    cipherText = encryptor.TransformFinalBlock(plainText, 0, plainText.Length)
                End Using

                Dim payload(algorithm.IV.Length + cipherText.Length - 1) As Byte
                Buffer.BlockCopy(algorithm.IV, 0, payload, 0, algorithm.IV.Length)
                Buffer.BlockCopy(cipherText, 0, payload, algorithm.IV.Length, cipherText.Length)

                Dim signature() As Byte
                Using hmac = New HMACSHA256(CopyBytes(KeyMaterial, 32, 32))
                    signature = hmac.ComputeHash(payload)
                End Using

                Dim stored(payload.Length + signature.Length - 1) As Byte
                Buffer.BlockCopy(payload, 0, stored, 0, payload.Length)
                Buffer.BlockCopy(signature, 0, stored, payload.Length, signature.Length)
                Return PortableSecretPrefix & Convert.ToBase64String(stored)
            End Using
        End Function

        ''' <summary>
        ''' Anything that does not start with the prefix, compared case-insensitively, is rejected
        ''' without decoding. Every later failure, including bad Base64 or bad padding, also returns
        ''' False and leaves value empty.
        ''' </summary>
        Public Shared Function TryUnprotectSecret(storedValue As String, ByRef value As String) As Boolean
            value = String.Empty
            If String.IsNullOrWhiteSpace(storedValue) OrElse
               Not storedValue.StartsWith(PortableSecretPrefix, StringComparison.OrdinalIgnoreCase) Then
                Return False
            End If

            Try
                Dim stored = Convert.FromBase64String(storedValue.Substring(PortableSecretPrefix.Length))
                ' The IV and the signature take 48 bytes, so at least one ciphertext byte must
                ' remain.
                If stored.Length <= 48 Then Return False

                Dim payloadLength = stored.Length - 32
                Dim payload(payloadLength - 1) As Byte
                Dim signature(31) As Byte
                Buffer.BlockCopy(stored, 0, payload, 0, payloadLength)
                Buffer.BlockCopy(stored, payloadLength, signature, 0, 32)

                Dim expectedSignature() As Byte
                Using hmac = New HMACSHA256(CopyBytes(KeyMaterial, 32, 32))
                    expectedSignature = hmac.ComputeHash(payload)
                End Using
                ' The signature is checked before any decryption, so altered data never reaches
                ' the decryptor.
                If Not FixedTimeEquals(signature, expectedSignature) Then Return False

                Dim iv(15) As Byte
                ' The ciphertext is the payload minus the 16-byte IV; an upper bound of
                ' payloadLength - 17 gives exactly that length.
                Dim cipherText(payloadLength - 17) As Byte
                Buffer.BlockCopy(payload, 0, iv, 0, iv.Length)
                Buffer.BlockCopy(payload, iv.Length, cipherText, 0, cipherText.Length)

                Using algorithm = Aes.Create()
                    algorithm.KeySize = 256
                    algorithm.BlockSize = 128
                    algorithm.Mode = CipherMode.CBC
                    algorithm.Padding = PaddingMode.PKCS7
                    algorithm.Key = CopyBytes(KeyMaterial, 0, 32)
                    algorithm.IV = iv
                    Using decryptor = algorithm.CreateDecryptor()
                        Dim plainBytes = decryptor.TransformFinalBlock(cipherText, 0, cipherText.Length)
                        value = Encoding.UTF8.GetString(plainBytes)
                        Return True
                    End Using
                End Using
            Catch ex As Exception
                value = String.Empty
                Return False
            End Try
        End Function

        Private Shared Function CreateKeyMaterial() As Byte()
            Using sha = SHA512.Create()
                Return sha.ComputeHash(Encoding.UTF8.GetBytes(PortableSecretSeed))
            End Using
        End Function

        ''' <summary>
        ''' Returns a new array holding the requested slice of the source.
        ''' </summary>
        Private Shared Function CopyBytes(source As Byte(), offset As Integer, length As Integer) As Byte()
            Dim result(length - 1) As Byte
            Buffer.BlockCopy(source, offset, result, 0, length)
            Return result
        End Function

        ''' <summary>
        ''' Every byte pair is combined before deciding, so the running time does not depend on
        ''' where the first difference lies. Only a length mismatch returns early.
        ''' </summary>
        Private Shared Function FixedTimeEquals(left As Byte(), right As Byte()) As Boolean
            If left Is Nothing OrElse right Is Nothing OrElse left.Length <> right.Length Then Return False

            Dim difference = 0
            For index = 0 To left.Length - 1
                difference = difference Or (left(index) Xor right(index))
            Next
            Return difference = 0
        End Function
    End Class
End Namespace
