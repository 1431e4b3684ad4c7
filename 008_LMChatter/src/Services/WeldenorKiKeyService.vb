' Turns a hex-encoded key string back into an API key plus an optional expiry date, token limit
' and license name, and converts stored key values to and from their persisted form. Decode trims
' the value, runs CryptStr in decode mode with StandardPassword, applies defaults and rejects
' failures as InvalidDataException. CryptStr is a repeating-key XOR that writes two hex digits per
' character when encoding and reads them back when decoding, splitting the result on "|:|".
' SerializeForStorage and DeserializeFromStorage work as a pair, passing unavailable and
' protectedValue between them.
Imports System.Globalization
Imports System.IO
Imports System.Text

Namespace Services

    Public NotInheritable Class WeldenorKiKeyInformation

        Public Property ApiKey As String = String.Empty
        Public Property ExpirationDate As String = String.Empty
        Public Property MaxTokens As String = "0"
        Public Property LicenseName As String = "NONAME"
        Public Property HasMetadata As Boolean

    End Class

    Public NotInheritable Class WeldenorKiKeyService

        Public Const StandardPassword As String = "KEY-PASSWORD-PLACEHOLDER"

        Private Const LegacyStoragePrefix As String = "dpapi-user:"

        Private Sub New()
        End Sub

        Public Shared Function Decode(value As String) As WeldenorKiKeyInformation
            If String.IsNullOrWhiteSpace(value) Then
                Throw New InvalidDataException("Der WELDENOR KI Key ist leer.")
            End If

            Dim decodedExpiration = String.Empty
            Dim decodedMaxTokens = String.Empty
            Dim decodedLicenseName = String.Empty
            Dim decodedApiKey As String

            Try
                decodedApiKey = CryptStr(
                    value.Trim(),
                    StandardPassword,
                    False,
                    decodedExpiration,
                    decodedMaxTokens,
                    decodedLicenseName)
            Catch ex As Exception
                Throw New InvalidDataException("Der WELDENOR KI Key besitzt kein gültiges WELDENOR-Schlüsselformat.", ex)
            End Try

            If String.IsNullOrWhiteSpace(decodedApiKey) Then
                Throw New InvalidDataException("Der WELDENOR KI Key enthält keinen API-Key.")
            End If

            Return New WeldenorKiKeyInformation With
                   {
                       .ApiKey = decodedApiKey,
                       .ExpirationDate = decodedExpiration,
                       .MaxTokens = If(String.IsNullOrWhiteSpace(decodedMaxTokens), "0", decodedMaxTokens),
                       .LicenseName = If(String.IsNullOrWhiteSpace(decodedLicenseName), "NONAME", decodedLicenseName),
                       .HasMetadata = decodedApiKey.Length * 2 < value.Trim().Length
                   }
        End Function

        Public Shared Function CryptStr(
            input As String,
            key As String,
            mode As Boolean,
            Optional ByRef extDate As String = "",
            Optional ByRef extMaxToken As String = "",
            Optional ByRef licenseName As String = "") As String

            If input Is Nothing Then
                input = String.Empty
            End If

            If String.IsNullOrEmpty(key) Then
                Throw New ArgumentException(
                    "Das Verschlüsselungskennwort darf nicht leer sein.",
                    NameOf(key))
            End If

            ' When encoding, only a valid future expiry date is appended; the token limit and
            ' license name are never written in this mode.
            If mode AndAlso Not String.IsNullOrWhiteSpace(extDate) AndAlso IsValidAndFutureDate(extDate) Then
                input = input & "|:|" & extDate
            End If

            Dim sb As New StringBuilder()
            Dim keyPos = 0

            ' The loop runs once per input character. When decoding it stops after Length \ 2
            ' steps, because each step consumes two hex digits, and a trailing odd digit is
            ' ignored.
            For i = 1 To input.Length
                keyPos += 1

                ' The key repeats: keyPos runs 1 to key.Length and wraps to 1. It advances once
                ' per output character, so encoding and decoding use the same key character at
                ' each position.
                If keyPos > key.Length Then
                    keyPos = 1
                End If

                Dim keyWord = CInt(AscW(key(keyPos - 1))) And &HFF

                If mode Then
                    ' Each character's low byte is XORed with the key byte and written as two
                    ' upper-case hex digits. For example, 'A' (0x41) with a key byte of 0x4B gives
                    ' 0x0A, written as "0A".
                    Dim encryptedByte = (CInt(AscW(input(i - 1))) And &HFF) Xor keyWord
                    sb.Append(encryptedByte.ToString("X2", CultureInfo.InvariantCulture))
                Else
                    If i > input.Length \ 2 Then
                        Exit For
                    End If

                    Dim byteValue = Convert.ToByte(input.Substring((i - 1) * 2, 2), 16)
                    sb.Append(ChrW(byteValue Xor keyWord))
                End If
            Next

            Dim result = sb.ToString()
            If Not mode Then
                ' The decoded fields are key|:|date|:|tokens|:|name. When only some are present,
                ' the missing ByRef outputs keep the caller's values, which Decode then replaces
                ' with "0" and "NONAME".
                If result.IndexOf("|:|", StringComparison.Ordinal) >= 0 Then
                    Dim parts = result.Split(New String() {"|:|"}, StringSplitOptions.None)
                    If parts.Length > 1 Then
                        extDate = parts(1)
                    End If
                    If parts.Length > 2 Then
                        extMaxToken = parts(2)
                    End If
                    If parts.Length > 3 Then
                        licenseName = parts(3)
                    End If
                    result = parts(0)
                Else
                    ' Decoded text without a separator is given an expiry of tomorrow, no token
                    ' limit and the default license name.
                    extDate = DateTime.Today.AddDays(1).ToString("dd.MM.yyyy", CultureInfo.InvariantCulture)
                    extMaxToken = "0"
                    licenseName = "NONAME"
                End If
            End If

            Return result
        End Function

        Public Shared Function IsValidAndFutureDate(input As String) As Boolean
            Dim parsedDate As DateTime
            ' The parsed date is at midnight and is compared with the current time, so today's
            ' date counts as past and tomorrow is the first accepted value.
            Return DateTime.TryParseExact(
                        input,
                        "dd.MM.yyyy",
                        CultureInfo.InvariantCulture,
                        DateTimeStyles.None,
                        parsedDate) AndAlso
                   parsedDate > DateTime.Now
        End Function

        Public Shared Function SerializeForStorage(value As String, unavailable As Boolean, protectedValue As String) As String
            ' When the last load could not unprotect the stored value and nothing new was entered,
            ' the original protected string is returned unchanged, so saving again does not erase
            ' it.
            If unavailable AndAlso String.IsNullOrEmpty(value) AndAlso
               Not String.IsNullOrWhiteSpace(protectedValue) Then
                Return protectedValue
            End If

            If String.IsNullOrEmpty(value) Then
                Return String.Empty
            End If

            Return SuiteStorageService.ProtectSecret(value)
        End Function

        ''' <summary>
        ''' Accepts three forms: suite-protected values, legacy "dpapi-user:" Base64 DPAPI data, and
        ''' any other non-empty text, which is returned as it is. If unprotecting fails, the method
        ''' returns an empty string and reports the original value through unavailable and
        ''' protectedValue for SerializeForStorage.
        ''' </summary>
        Public Shared Function DeserializeFromStorage(
            storedValue As String,
            ByRef unavailable As Boolean,
            ByRef protectedValue As String) As String

            unavailable = False
            protectedValue = String.Empty

            If String.IsNullOrEmpty(storedValue) Then
                Return String.Empty
            End If

            If storedValue.StartsWith("weldenor-suite-v1:", StringComparison.OrdinalIgnoreCase) Then
                Dim unProtected As String = Nothing
                If SuiteStorageService.TryUnprotectSecret(storedValue, unProtected) Then
                    Return unProtected
                End If

                unavailable = True
                protectedValue = storedValue
                Return String.Empty
            End If

            If Not storedValue.StartsWith(LegacyStoragePrefix, StringComparison.OrdinalIgnoreCase) Then
                Return storedValue
            End If

            Try
                Dim payload = Convert.FromBase64String(
                    storedValue.Substring(LegacyStoragePrefix.Length))
                ' Decrypts with the CurrentUser scope, so this succeeds only for the Windows
                ' account that protected the data; any failure, including invalid Base64, takes
                ' the Catch path.
                Dim unProtected = System.Security.Cryptography.ProtectedData.Unprotect(
                    payload,
                    Nothing,
                    System.Security.Cryptography.DataProtectionScope.CurrentUser)
                Return Encoding.UTF8.GetString(unProtected)
            Catch ex As Exception
                unavailable = True
                protectedValue = storedValue
                Return String.Empty
            End Try
        End Function

    End Class

End Namespace
