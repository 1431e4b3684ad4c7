' Builds configuration file paths, decrypts stored key strings, parses and formats global hotkey
' definitions, and declares XML-serializable transcript rule types. The path helpers join either
' the common application data folder or a caller-supplied base folder with fixed subfolders and
' file names. The secret service hashes a fixed seed once, when its type is initialized, into 64
' bytes: the first 32 are the AES key and the last 32 the HMAC key. Hotkey parsing and formatting
' use the same modifier bits and the same special key names, so Format emits tokens that TryParse
' accepts. The rule document serializes as TranscriptRules/Rules/Rule.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Windows.Forms
Imports System.Xml.Serialization

Namespace BeltaNor
''' <summary>
''' Shared path builders only; the private constructor blocks instances. The Legacy variants differ
''' from their current counterparts only in file name, and callers choose which one to probe.
''' </summary>
Public NotInheritable Class LMConfigurationPaths
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Machine-wide location under the common application data folder, so every Windows user on the
    ''' machine resolves the same file.
    ''' </summary>
    Public Shared Function LocalUserConfigurationPath() As String
        Return System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "WELDENOR Software", "AI-HOTKEY", "AI-HOTKEY.INI")
    End Function

    Public Shared Function LocalModelConfigurationPath() As String
        Return System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "WELDENOR Software", "LM-SUITE", "LMASPI.INI")
    End Function

    Public Shared Function LocalTranscriptRulesPath() As String
        Return System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "WELDENOR Software", "AI-HOTKEY", "DIKTATE_REPLACE.XML")
    End Function

    Public Shared Function LegacyLocalTranscriptRulesPath() As String
        Return System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "WELDENOR Software", "AI-HOTKEY", "REPLACE.DAT")
    End Function

    ''' <summary>
    ''' The file name embeds the user name with an underscore ("AI_" &amp; name);
    ''' LegacyMcUserConfigurationPath uses a hyphen instead.
    ''' </summary>
    Public Shared Function McUserConfigurationPath(ByVal mcPath As String, ByVal userName As String) As String
        Return System.IO.Path.Combine(mcPath, "CONFIG", "USER", "AI_" & userName & ".INI")
    End Function

    Public Shared Function LegacyMcUserConfigurationPath(ByVal mcPath As String, ByVal userName As String) As String
        Return System.IO.Path.Combine(mcPath, "CONFIG", "USER", "AI-" & userName & ".INI")
    End Function

    Public Shared Function McModelConfigurationPath(ByVal mcPath As String) As String
        Return System.IO.Path.Combine(mcPath, "CONFIG", "LMASPI.INI")
    End Function

    Public Shared Function McTranscriptRulesPath(ByVal mcPath As String) As String
        Return System.IO.Path.Combine(mcPath, "CONFIG", "DIKTATE_REPLACE.XML")
    End Function

    ''' <summary>
    ''' The per-user legacy rules file is named with the user name as a prefix, unlike
    ''' McTranscriptRulesPath, which has one shared XML file per base folder.
    ''' </summary>
    Public Shared Function LegacyMcTranscriptRulesPath(ByVal mcPath As String, ByVal userName As String) As String
        Return System.IO.Path.Combine(mcPath, "CONFIG", "USER", userName & "_REPLACE.DAT")
    End Function
End Class

Friend NotInheritable Class LMSecretService
    Private Const PortablePrefix As String = "weldenor-suite-v1:"
    Private Const LegacyDpapiPrefix As String = "dpapi-user:"
    Private Const Seed As String = "WELDENOR Software|LM-SUITE|portable-secrets|v1|SMBQASPI"
    ''' <summary>
    ''' Computed once from Seed: SHA-512 yields 64 bytes, split by CopyBytes into an AES key (bytes
    ''' 0-31) and an HMAC-SHA256 key (bytes 32-63).
    ''' </summary>
    Private Shared ReadOnly KeyMaterial As Byte() = CreateKeyMaterial()

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Chooses the decoding by prefix, compared case-insensitively. A portable value must pass
    ''' TryUnprotectPortable; a DPAPI value is decrypted with the current Windows user's profile;
    ''' anything else is returned unchanged. Blank input gives an empty string. Both failure paths
    ''' throw InvalidDataException, and only the DPAPI path keeps the inner exception.
    ''' </summary>
    Public Shared Function UnprotectStoredWeldenorKiKey(ByVal value As String) As String
        If String.IsNullOrWhiteSpace(value) Then Return String.Empty

        If value.StartsWith(PortablePrefix, StringComparison.OrdinalIgnoreCase) Then
            Dim unprotectedValue As String = Nothing
            If TryUnprotectPortable(value, unprotectedValue) Then
                Return unprotectedValue
            End If

            Throw New InvalidDataException("Der WELDENOR KI Key konnte nicht entschlüsselt werden.")
        End If

        If value.StartsWith(LegacyDpapiPrefix, StringComparison.OrdinalIgnoreCase) Then
            Try
                Dim cipher As Byte() = Convert.FromBase64String(value.Substring(LegacyDpapiPrefix.Length))
                ' CurrentUser scope means only the Windows account that protected the value can
                ' unprotect it; for any other account Unprotect throws, and the catch below
                ' rewraps that exception.
                Return Encoding.UTF8.GetString(ProtectedData.Unprotect(cipher, Nothing, DataProtectionScope.CurrentUser))
            Catch ex As Exception
                Throw New InvalidDataException("Der benutzergebundene WELDENOR KI Key konnte nicht entschlüsselt werden.", ex)
            End Try
        End If

        Return value
    End Function

    ''' <summary>
    ''' Reads the text as hex byte pairs and XORs each byte with the character codes of an
    ''' 8-character key string, cycling through them. For 20 hex digits that gives 10 bytes, using
    ''' key positions 1-8 and then 1-2. An odd trailing digit is ignored by the integer division.
    ''' Only the part before the first "|:|" is kept, and it is trimmed.
    ''' </summary>
    Public Shared Function DecodeWeldenorKiKey(ByVal value As String) As String
        If String.IsNullOrWhiteSpace(value) Then Return String.Empty

        Dim builder As New StringBuilder()
        Dim i As Integer = 0

        For nr As Integer = 1 To value.Trim.Length \ 2
            i += 1
            ' Wraps i back to 1 after the eighth character so the key string repeats across inputs
            ' of any length.
            If i > "SMBQASPI".Length Then
                i = 1
            End If

            ' Convert.ToByte with base 16 throws FormatException on a non-hex pair; nothing here
            ' catches it.
            Dim ex As Byte = Convert.ToByte(value.Substring((nr - 1) * 2, 2), 16)
            builder.Append(ChrW(ex Xor (AscW("SMBQASPI"(i - 1)) And 255)))
        Next

        Dim result As String = builder.ToString
        Dim separator As Integer = result.IndexOf("|:|", StringComparison.Ordinal)
        If separator >= 0 Then
            result = result.Substring(0, separator)
        End If

        ' Throws if nothing usable precedes the separator, for example an input that decodes to
        ' "|:|..." or to whitespace.
        If String.IsNullOrWhiteSpace(result) Then
            Throw New InvalidDataException("Der WELDENOR KI Key enthält keinen API-Key.")
        End If

        Return result.Trim()
    End Function

    ''' <summary>
    ''' Expects the blob to be IV(16) || AES-CBC ciphertext || HMAC-SHA256(32), with the MAC
    ''' computed over IV plus ciphertext. Every failure returns False with an empty value instead of
    ''' throwing, and the caller turns that into an exception.
    ''' </summary>
    Private Shared Function TryUnprotectPortable(ByVal storedValue As String, ByRef value As String) As Boolean
        value = String.Empty

        Try
            Dim blob As Byte() = Convert.FromBase64String(storedValue.Substring(PortablePrefix.Length))
            ' 48 is the 16-byte IV plus the 32-byte MAC, so at least one ciphertext byte must
            ' remain. A length that is not a multiple of 16 still fails in TransformFinalBlock and
            ' lands in the catch.
            If blob.Length <= 48 Then Return False

            ' Example: an 80-byte blob gives cipherLength 48, split further down into a 16-byte IV
            ' and 32 encrypted bytes (two AES blocks).
            Dim cipherLength As Integer = blob.Length - 32
            Dim cipher As Byte() = New Byte(cipherLength - 1) {}
            Dim mac As Byte() = New Byte(31) {}
            Buffer.BlockCopy(blob, 0, cipher, 0, cipherLength)
            Buffer.BlockCopy(blob, cipherLength, mac, 0, 32)

            Dim expectedMac As Byte()
            Using hmac As New HMACSHA256(CopyBytes(KeyMaterial, 32, 32))
                expectedMac = hmac.ComputeHash(cipher)
            End Using

            ' The MAC is checked before any decryption, so modified data never reaches the AES
            ' decryptor.
            If Not FixedTimeEquals(mac, expectedMac) Then Return False

            Dim iv As Byte() = New Byte(15) {}
            ' VB array bounds are inclusive, so this holds cipherLength - 16 bytes, everything
            ' after the IV.
            Dim encrypted As Byte() = New Byte(cipherLength - 17) {}
            Buffer.BlockCopy(cipher, 0, iv, 0, 16)
            Buffer.BlockCopy(cipher, 16, encrypted, 0, encrypted.Length)

            Using aes As Aes = Aes.Create()
                aes.Key = CopyBytes(KeyMaterial, 0, 32)
                aes.IV = iv
                aes.Mode = CipherMode.CBC
                aes.Padding = PaddingMode.PKCS7

                Using decryptor As ICryptoTransform = aes.CreateDecryptor()
                    value = Encoding.UTF8.GetString(decryptor.TransformFinalBlock(encrypted, 0, encrypted.Length))
                    Return True
                End Using
            End Using
        Catch ex As Exception
            value = String.Empty
            Return False
        End Try
    End Function

    Private Shared Function CreateKeyMaterial() As Byte()
        Using sha As SHA512 = SHA512.Create()
            Return sha.ComputeHash(Encoding.UTF8.GetBytes(Seed))
        End Using
    End Function

    Private Shared Function CopyBytes(ByVal source As Byte(), ByVal offset As Integer, ByVal length As Integer) As Byte()
        Dim result As Byte() = New Byte(length - 1) {}
        Buffer.BlockCopy(source, offset, result, 0, length)
        Return result
    End Function

    ''' <summary>
    ''' ORs the XOR of every byte pair into diff and checks the result only at the end, so the loop
    ''' visits every byte whatever the position of the first mismatch. Only a length difference
    ''' returns early.
    ''' </summary>
    Private Shared Function FixedTimeEquals(ByVal left As Byte(), ByVal right As Byte()) As Boolean
        Dim diff As Integer
        If left.Length <> right.Length Then Return False

        For i As Integer = 0 To left.Length - 1
            diff = diff Or (left(i) Xor right(i))
        Next

        Return diff = 0
    End Function
End Class

''' <summary>
''' Immutable result of TranscriptionHotkey.TryParse or TryCreate. RegisterModifiers holds
''' TranscriptionHotkey's bit constants, not WinForms Keys modifier flags.
''' </summary>
Public NotInheritable Class TranscriptionHotkeyDefinition
    Private ReadOnly _virtualKeyCode As UInteger
    Private ReadOnly _registerModifiers As UInteger
    Private ReadOnly _displayText As String

    Public Sub New(ByVal virtualKeyCode As UInteger, ByVal registerModifiers As UInteger, ByVal displayText As String)
        _virtualKeyCode = virtualKeyCode
        _registerModifiers = registerModifiers
        _displayText = displayText
    End Sub

    Public ReadOnly Property VirtualKeyCode As UInteger
        Get
            Return _virtualKeyCode
        End Get
    End Property

    Public ReadOnly Property RegisterModifiers As UInteger
        Get
            Return _registerModifiers
        End Get
    End Property

    Public ReadOnly Property DisplayText As String
        Get
            Return _displayText
        End Get
    End Property
End Class

Public NotInheritable Class TranscriptionHotkey
    ''' <summary>
    ''' Modifier bit flags combined with Or; TryCreate translates WinForms Keys.Control/Alt/Shift
    ''' into these.
    ''' </summary>
    Public Const AltModifier As UInteger = &H1
    Public Const ControlModifier As UInteger = &H2
    Public Const ShiftModifier As UInteger = &H4
    Public Const WindowsModifier As UInteger = &H8

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Splits on "+", drops empty pieces and upper-cases each token, accepting German aliases. Any
    ''' number of modifiers is allowed but exactly one key. Example: "ctrl + shift + F9" gives
    ''' modifiers 2 Or 4 = 6, key F9 and display text "CTRL+SHIFT+F9".
    ''' </summary>
    Public Shared Function TryParse(ByVal value As String, ByRef definition As TranscriptionHotkeyDefinition) As Boolean
        definition = Nothing
        If String.IsNullOrWhiteSpace(value) Then Return False

        Dim modifiers As UInteger = 0
        Dim keyCode As Keys = Keys.None
        Dim hasKey As Boolean = False

        For Each rawToken As String In value.Trim.Split(New Char() {"+"c}, StringSplitOptions.RemoveEmptyEntries)
            Dim token As String = rawToken.Trim.ToUpperInvariant()
            Select Case token
                Case "CTRL", "CONTROL", "STRG"
                    modifiers = modifiers Or ControlModifier

                Case "ALT"
                    modifiers = modifiers Or AltModifier

                Case "SHIFT", "UMSCHALT"
                    modifiers = modifiers Or ShiftModifier

                Case "WIN", "WINDOWS"
                    modifiers = modifiers Or WindowsModifier

                Case Else
                    ' A second key token or any unknown token fails the whole parse, and
                    ' definition stays Nothing.
                    If hasKey OrElse Not TryParseKey(token, keyCode) Then Return False
                    hasKey = True
            End Select
        Next

        ' Rejects modifier-only input such as "CTRL+ALT".
        If Not hasKey OrElse Not IsUsableKey(keyCode) Then Return False

        definition = New TranscriptionHotkeyDefinition(CType(keyCode And Keys.KeyCode, UInteger), modifiers, Format(CType(keyCode And Keys.KeyCode, UInteger), modifiers))
        Return True
    End Function

    ''' <summary>
    ''' Takes WinForms key event values. Only Control, Alt and Shift are read from keyModifiers, so
    ''' a definition built here never has WindowsModifier set.
    ''' </summary>
    Public Shared Function TryCreate(ByVal keyCode As Keys, ByVal keyModifiers As Keys, ByRef definition As TranscriptionHotkeyDefinition) As Boolean
        definition = Nothing

        ' Strips any modifier flags carried in keyCode itself, keeping only the low key-code bits.
        keyCode = keyCode And Keys.KeyCode
        If Not IsUsableKey(keyCode) Then Return False

        Dim modifiers As UInteger = 0
        If (keyModifiers And Keys.Control) = Keys.Control Then modifiers = modifiers Or ControlModifier
        If (keyModifiers And Keys.Alt) = Keys.Alt Then modifiers = modifiers Or AltModifier
        If (keyModifiers And Keys.Shift) = Keys.Shift Then modifiers = modifiers Or ShiftModifier

        definition = New TranscriptionHotkeyDefinition(CType(keyCode, UInteger), modifiers, Format(CType(keyCode, UInteger), modifiers))
        Return True
    End Function

    ''' <summary>
    ''' Nothing counts as not using Shift.
    ''' </summary>
    Public Shared Function UsesShift(ByVal definition As TranscriptionHotkeyDefinition) As Boolean
        Return definition IsNot Nothing AndAlso (definition.RegisterModifiers And ShiftModifier) = ShiftModifier
    End Function

    ''' <summary>
    ''' Always writes modifiers in the fixed order CTRL, ALT, SHIFT, WIN and puts the key last,
    ''' whatever order the input had. Example: modifiers 5 (Alt Or Shift) with Keys.D7 gives
    ''' "ALT+SHIFT+7".
    ''' </summary>
    Public Shared Function Format(ByVal virtualKeyCode As UInteger, ByVal modifiers As UInteger) As String
        Dim parts As New List(Of String)
        If (modifiers And ControlModifier) = ControlModifier Then parts.Add("CTRL")
        If (modifiers And AltModifier) = AltModifier Then parts.Add("ALT")
        If (modifiers And ShiftModifier) = ShiftModifier Then parts.Add("SHIFT")
        If (modifiers And WindowsModifier) = WindowsModifier Then parts.Add("WIN")

        parts.Add(FormatKey(CType(virtualKeyCode, Keys)))
        Return String.Join("+", parts)
    End Function

    ''' <summary>
    ''' Tries fixed aliases first, then a single letter or digit, then any Keys enum name. "PLUS"
    ''' exists because "+" is already the token separator in TryParse.
    ''' </summary>
    Private Shared Function TryParseKey(ByVal token As String, ByRef keyCode As Keys) As Boolean
        Select Case token
            Case "PLAY", "MEDIAPLAYPAUSE"
                keyCode = Keys.MediaPlayPause
                Return True

            Case "INSERT", "EINFG"
                keyCode = Keys.Insert
                Return True

            Case "ESC"
                keyCode = Keys.Escape
                Return True

            Case "SPACE", "LEERTASTE"
                keyCode = Keys.Space
                Return True

            Case "BACKSPACE", "RUECKTASTE", "RÜCKTASTE"
                keyCode = Keys.Back
                Return True

            Case "DELETE", "ENTF"
                keyCode = Keys.Delete
                Return True

            Case "PLUS"
                keyCode = Keys.Oemplus
                Return True

            Case "MINUS"
                keyCode = Keys.OemMinus
                Return True

            Case "KOMMA"
                keyCode = Keys.Oemcomma
                Return True

            Case "PUNKT"
                keyCode = Keys.OemPeriod
                Return True

            Case "NUMPLUS"
                keyCode = Keys.Add
                Return True

            Case "NUMMINUS"
                keyCode = Keys.Subtract
                Return True

            Case "NUMMULTIPLY"
                keyCode = Keys.Multiply
                Return True

            Case "NUMDIVIDE"
                keyCode = Keys.Divide
                Return True
        End Select

        If token.Length = 1 Then
            Dim ch As Char = token(0)
            If ch >= "A"c AndAlso ch <= "Z"c Then
                ' Keys.A through Keys.Z are contiguous, so "C" maps to Keys.A + 2, which is
                ' Keys.C. Single digits likewise map to the top-row D0-D9 keys, not the numeric
                ' keypad.
                keyCode = CType(Keys.A + (AscW(ch) - AscW("A"c)), Keys)
                Return True
            End If
            If ch >= "0"c AndAlso ch <= "9"c Then
                keyCode = CType(Keys.D0 + (AscW(ch) - AscW("0"c)), Keys)
                Return True
            End If
        End If

        Dim parsedKey As Keys
        ' Case-insensitive enum parsing, so "f12" gives Keys.F12. A name that is only a modifier
        ' flag, such as "Control" (&H20000), masks to Keys.None below and is rejected.
        If [Enum].TryParse(Of Keys)(token, True, parsedKey) Then
            keyCode = parsedKey And Keys.KeyCode
            Return IsUsableKey(keyCode)
        End If

        Return False
    End Function

    ''' <summary>
    ''' Rejects None, the generic Ctrl, Alt (Menu) and Shift keys, both Windows keys, and any value
    ''' outside 1..&amp;HFFFF, so a modifier key cannot be the hotkey's main key.
    ''' </summary>
    Private Shared Function IsUsableKey(ByVal keyCode As Keys) As Boolean
        Select Case keyCode
            Case Keys.None, Keys.ControlKey, Keys.Menu, Keys.ShiftKey, Keys.LWin, Keys.RWin
                Return False
        End Select

        Return keyCode > Keys.None AndAlso keyCode <= Keys.KeyCode
    End Function

    ''' <summary>
    ''' Digits become bare numbers and the special keys get the first alias TryParseKey accepts.
    ''' Everything else uses the enum name in upper case, for example Keys.F9 gives "F9" and Keys.A
    ''' gives "A".
    ''' </summary>
    Private Shared Function FormatKey(ByVal keyCode As Keys) As String
        If keyCode >= Keys.D0 AndAlso keyCode <= Keys.D9 Then
            Return CInt(keyCode - Keys.D0).ToString()
        End If

        Select Case keyCode
            Case Keys.MediaPlayPause
                Return "PLAY"

            Case Keys.Insert
                Return "INSERT"

            Case Keys.Escape
                Return "ESC"

            Case Keys.Space
                Return "SPACE"

            Case Keys.Back
                Return "BACKSPACE"

            Case Keys.Delete
                Return "DELETE"

            Case Keys.Oemplus
                Return "PLUS"

            Case Keys.OemMinus
                Return "MINUS"

            Case Keys.Oemcomma
                Return "KOMMA"

            Case Keys.OemPeriod
                Return "PUNKT"

            Case Keys.Add
                Return "NUMPLUS"

            Case Keys.Subtract
                Return "NUMMINUS"

            Case Keys.Multiply
                Return "NUMMULTIPLY"

            Case Keys.Divide
                Return "NUMDIVIDE"
        End Select

        Return keyCode.ToString.ToUpperInvariant()
    End Function
End Class

''' <summary>
''' Serialized by XmlSerializer, with the flags as attributes and the text fields as elements. The
''' initializers are the defaults when an attribute or element is missing: enabled, text
''' replacement, MatchInsideWords True, Tolerance 0.
''' </summary>
Public Class TranscriptRule
    <XmlAttribute()> _
    Public Property Enabled As Boolean = True
    <XmlAttribute()> _
    Public Property Action As TranscriptRuleAction = TranscriptRuleAction.TextReplacement
    <XmlElement()> _
    Public Property Patterns As String = String.Empty
    <XmlElement()> _
    Public Property Replacement As String = String.Empty
    <XmlElement()> _
    Public Property Arguments As String = String.Empty
    <XmlElement()> _
    Public Property Description As String = String.Empty
    <XmlAttribute()> _
    Public Property Tolerance As Integer
    <XmlAttribute()> _
    Public Property MatchInsideWords As Boolean = True
End Class

''' <summary>
''' The string arguments are turned from Nothing into empty strings; rule is stored as given,
''' without a check.
''' </summary>
Public NotInheritable Class TranscriptCommandMatch
    Public ReadOnly Property Rule As TranscriptRule
    Public ReadOnly Property LastWhisper As String
    Public ReadOnly Property BausteinName As String

    Public Sub New(ByVal rule As TranscriptRule, ByVal lastWhisper As String, ByVal bausteinName As String)
        Me.Rule = rule
        Me.LastWhisper = If(lastWhisper, String.Empty)
        Me.BausteinName = If(bausteinName, String.Empty)
    End Sub
End Class

<XmlRootAttribute("TranscriptRules")> _
Public Class TranscriptRuleDocument
    ''' <summary>
    ''' Defaults to 3 when the attribute is absent or for a newly created document.
    ''' </summary>
    <XmlAttribute()> _
    Public Property Version As Integer = 3
    <XmlArray("Rules"), XmlArrayItem("Rule")> _
    Public Property Rules As List(Of TranscriptRule) = New List(Of TranscriptRule)
End Class

End Namespace
