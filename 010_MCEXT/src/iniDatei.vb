' Wraps one INI file, whose location is kept in Path, with reads and writes that take two routes.
' One route goes through the Windows private-profile functions, which work on the file by name.
' The other reads the raw lines as UTF-8 and parses sections and keys by hand. The constructor
' makes sure the file exists, so the File.Exists guards in the other methods pass until Delete
' removes it. Save can redirect Path to the copy, so every later call then works on that copy.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text

Public Class iniDatei

    Public Sub New(ByVal FilePath As String)
        If String.IsNullOrWhiteSpace(FilePath) Then Throw New ArgumentException("The File Path may not be empty!")
        ' An empty file is created at once, so methods that return False or Nothing when the file
        ' is missing work straight after construction.
        If Not File.Exists(FilePath) Then File.CreateText(FilePath).Close()
        Path = FilePath
    End Sub

    Public Property Path As String

    ''' <summary>
    ''' Reads an Option from the INI-File
    ''' </summary>
    Public Function ReadValue(ByVal Section As String, ByVal Key As String, Optional ByVal DefaultValue As String = "", Optional ByVal BufferSize As Integer = 1024 * 6) As String
        ' A missing file gives Nothing, not DefaultValue, so callers can tell "no file" apart from
        ' "key absent".
        If String.IsNullOrWhiteSpace(Path) OrElse Not File.Exists(Path) Then Return Nothing
        Dim sb As StringBuilder = New StringBuilder(BufferSize)
        Dim ret As Integer = GetPrivateProfileString(Section, Key, DefaultValue, sb, BufferSize, Path)
        ' ret is the number of characters the API copied, so cutting to ret drops the unused rest
        ' of the preallocated buffer.
        Return sb.ToString().Substring(0, ret)
    End Function

    ''' <summary>
    ''' Writes or replaces an Option in the INI-File
    ''' </summary>
    ''' <returns>True if the Value has been set</returns>
    Public Function WriteValue(ByVal Section As String, ByVal Key As String, ByVal Value As String) As Boolean
        If String.IsNullOrWhiteSpace(Path) OrElse Not File.Exists(Path) Then Return False
        Return CBool(WritePrivateProfileString(Section, Key, Value, Path))
    End Function

    ''' <summary>
    ''' Removes the Key and its Value from INI-File
    ''' </summary>
    ''' <returns>True if the Key has been removed</returns>
    Public Function RemoveKey(ByVal Section As String, ByVal Key As String) As Boolean
        If String.IsNullOrWhiteSpace(Path) OrElse Not File.Exists(Path) Then Return False
        ' Passing Nothing as the value makes WritePrivateProfileString delete the key instead of
        ' writing one.
        Return CBool(WritePrivateProfileString(Section, Key, Nothing, Path))
    End Function

    ''' <summary>
    ''' Removes the Section and all Keys from INI-File
    ''' </summary>
    ''' <returns>True if the Section has been removed</returns>
    Public Function RemoveSection(ByVal Section As String) As Boolean
        If String.IsNullOrWhiteSpace(Path) OrElse Not File.Exists(Path) Then Return False
        Return CBool(DeletePrivateProfileSection(Section, 0, 0, Path))
    End Function

    ''' <summary>
    ''' Saves the Configuration
    ''' </summary>
    ''' <param name="JustCopy">This does not let the Target Backup replace the Path Property</param>
    Public Function Save(ByVal TargetPath As String, Optional JustCopy As Boolean = False) As Boolean
        If String.IsNullOrWhiteSpace(Path) OrElse Not Directory.Exists(System.IO.Path.GetDirectoryName(Path)) Then Return False
        ' The third argument lets an existing file at TargetPath be overwritten.
        File.Copy(Path, TargetPath, True)
        If File.Exists(TargetPath) Then
            ' Unless JustCopy is set, Path switches to the copy, so every later read and write
            ' uses the copy and leaves the old file alone.
            If Not JustCopy Then Path = TargetPath
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Deletes the INI-File from the System
    ''' </summary>
    ''' <returns>
    ''' True if sucsessful or allready deleted
    ''' False if writing access is denied or null
    ''' </returns>
    Public Function Delete() As Boolean
        If String.IsNullOrWhiteSpace(Path) Then Return False
        If File.Exists(Path) Then File.Delete(Path)
        ' The result reflects the file's final state, so a file that was already gone still gives
        ' True.
        Return Not File.Exists(Path)
    End Function

    Public Function GetKeys(section As String) As List(Of String)
        Dim sDefault As String
        Dim size As Integer
        Dim ret As Integer
        Dim result As List(Of String)

        size = 32767
        ' The string is filled with 32767 spaces, which matches the size passed to the API.
        sDefault = Space(size)

        ret = CInt(GetPrivateProfileSection(section, sDefault, size, Path))

        result = New List(Of String)
        If ret > 0 Then
            ' The section comes back as entries separated by null characters. Splitting on Char(0)
            ' turns "Port=80\0Host=x" into "Port=80" and "Host=x".
            Dim sections As String() = sDefault.Substring(0, ret).Split(New Char(0) {})

            For Each s As String In sections
                If s.Contains("=") Then
                    ' Only the text before the first '=' is kept and trimmed, so "Port = 80" gives
                    ' "Port", and lines without '=' are skipped.
                    Dim key As String = s.Substring(0, s.IndexOf("=")).Trim()
                    If (Not String.IsNullOrWhiteSpace(key)) Then
                        result.Add(key)
                    End If
                End If
            Next
        End If

        Return result
    End Function

    ''' <summary>
    ''' Reads the file passed in pfad rather than Path. Lines are decoded as UTF-8 and parsed
    ''' directly.
    ''' </summary>
    Public Function GetKeysUTF8(section As String, pfad As String) As List(Of String)
        Dim res As New List(Of String)
        Dim lines = File.ReadAllLines(pfad, Encoding.UTF8)
        Dim sectionFound = False

        For Each line In lines
            Dim trimmedLine = line.Trim()

            If trimmedLine.StartsWith("[") AndAlso trimmedLine.EndsWith("]") Then
                ' Each header line resets the flag, so keys are gathered only until the next
                ' section starts. The header must equal "[section]" apart from case, so "[ Main ]"
                ' does not match "Main".
                sectionFound = String.Equals(trimmedLine, $"[{section}]", StringComparison.OrdinalIgnoreCase)
            ElseIf sectionFound AndAlso trimmedLine.Contains("=") Then
                Dim key = trimmedLine.Substring(0, trimmedLine.IndexOf("=")).Trim()
                If (Not String.IsNullOrWhiteSpace(key)) Then
                    res.Add(key)
                End If
            End If
        Next

        Return res
    End Function

    Public Function SectionExists(sectionName As String) As Boolean
        If Not File.Exists(Path) Then Return False

        Dim lines = File.ReadAllLines(Path, Encoding.UTF8)

        For Each line In lines
            Dim trimmedLine = line.Trim()

            If trimmedLine.StartsWith("[") AndAlso trimmedLine.EndsWith("]") Then
                ' The header's inner text is trimmed before comparing, so unlike GetKeysUTF8, "[
                ' Main ]" matches "main".
                Dim contentInBrackets = trimmedLine.Substring(1, trimmedLine.Length - 2)

                If contentInBrackets.Trim().Equals(sectionName.Trim(), StringComparison.OrdinalIgnoreCase) Then
                    Return True ' Abschnitt gefunden
                End If
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Liest alle Sektionen einer INI-Datei aus
    ''' </summary>
    ''' <returns>Die Sektionen in einer Liste</returns>
    Public Function GetSections() As List(Of String)
        Dim size As Integer = 32767
        Dim sectionsBuffer As New StringBuilder(size)
        ' Passing Nothing for both section and key makes the API return all section names,
        ' separated by null characters.
        Dim ret As Integer = GetPrivateProfileString(Nothing, Nothing, "", sectionsBuffer, size, Path)
        Dim result As New List(Of String)
        If ret > 0 Then
            Dim s As String = sectionsBuffer.ToString()
            ' Math.Min keeps the Substring within the string if ret were larger than the buffer
            ' text.
            result.AddRange(s.Substring(0, Math.Min(ret, s.Length)).Split(New Char(0) {}))
        End If
        Return result
    End Function

    ''' <summary>
    ''' Liesst alle Optionen einer Section
    ''' </summary>
    ''' <returns>Ein Dictionary Array mit Schlüssel-Wert-Paaren oder ein leeres Array</returns>
    Public Function ReadSection(ByVal section As String) As Dictionary(Of String, String)
        Dim size As Integer = 32767
        Dim content As String = Space(size)
        Dim len As Integer = CInt(GetPrivateProfileSection(section, content, size, Path))
        Dim result As Dictionary(Of String, String) =
            New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        If len <= 0 Then Return result
        Dim lines As String() = content.Substring(0, len).Split(New Char(0) {})
        For Each line As String In lines
            If String.IsNullOrWhiteSpace(line) Then Continue For
            If Not line.Contains("=") Then Continue For
            ' Splitting with a limit of 2 keeps any further '=' in the value, so "url=a=b" gives
            ' the key "url" and the value "a=b".
            Dim idx As String() = line.Split(New Char() {"="c}, 2)
            Dim key As String = idx(0).Trim()
            Dim value As String = idx(1).Trim()
            ' Quotes are removed only when they surround the whole value. "\"Bob\"" becomes Bob,
            ' but "\"Bob\" x" stays as written.
            If value.StartsWith("""") AndAlso value.EndsWith("""") Then
                value = value.Substring(1, value.Length - 2)
            End If
            If Not key = "" Then result(key) = value
        Next
        Return result
    End Function

    Public Function ReadSectionUtf8(ByVal iniFile As String, ByVal section As String) As Dictionary(Of String, String)
        Dim result As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        If Not File.Exists(iniFile) Then Return result
        Dim lines As String() = File.ReadAllLines(iniFile, System.Text.Encoding.UTF8)
        Dim isInSection As Boolean = False
        ' Like GetKeysUTF8, this reads the file given as an argument, not Path.
        Dim targetSection As String = "[" & section & "]"
        For Each line As String In lines
            Dim trimmedLine As String = line.Trim()
            If trimmedLine = "" Then Continue For
            ' Lines starting with ';' or '#' count as comments and are never read as keys.
            If trimmedLine.StartsWith(";") Then Continue For
            If trimmedLine.StartsWith("#") Then Continue For
            If trimmedLine.StartsWith("[") AndAlso trimmedLine.EndsWith("]") Then
                ' The flag turns on again if the same section header appears later, so entries
                ' from repeated sections are merged into one result.
                isInSection = String.Equals(trimmedLine, targetSection, StringComparison.OrdinalIgnoreCase)
                Continue For
            End If
            If Not isInSection Then Continue For
            If Not trimmedLine.Contains("=") Then Continue For
            Dim parts As String() = trimmedLine.Split(New Char() {"="c}, 2)
            Dim key As String = parts(0).Trim()
            Dim value As String = parts(1).Trim()
            ' The length check stops a lone quote, which both starts and ends with a quote, from
            ' being cut to a negative length.
            If value.StartsWith("""") AndAlso value.EndsWith("""") AndAlso value.Length >= 2 Then
                value = value.Substring(1, value.Length - 2)
            End If
            If Not key = "" Then result(key) = value
        Next
        Return result
    End Function

    Public Function WriteSection(section As String, content As String) As Boolean
        If String.IsNullOrWhiteSpace(Path) Then Return False
        If Not File.Exists(Path) Then
            File.WriteAllText(Path, "", System.Text.Encoding.Default)
        End If
        ' CrLf must be replaced before Lf. Otherwise a stray CR would stay at the end of each
        ' entry. "a=1\r\nb=2" becomes "a=1\0b=2\0\0", the double-null-terminated list the API
        ' expects.
        Dim stringContent As String = content.Replace(vbCrLf, vbNullChar).Replace(vbLf, vbNullChar) & vbNullChar & vbNullChar
        Return CBool(WritePrivateProfileSection(section, stringContent, Path))
    End Function

    ''' <summary>
    ''' Liest einen einzelnen Wert aus einer Sektion einer UTF-8-INI-Datei aus.
    ''' </summary>
    ''' <param name="section">Der Name der Sektion (ohne eckige Klammern).</param>
    ''' <param name="key">Der Schlüssel/die Eigenschaft, deren Wert gelesen werden soll.</param>
    ''' <returns>Den Wert des Schlüssels in der Sektion oder einen leeren String, falls nicht gefunden.</returns>
    Public Function ReadUTF8Value(section As String, key As String) As String
        If Not File.Exists(Path) Then Return ""

        Dim lines = File.ReadAllLines(Path, Encoding.UTF8)
        Dim inSection = False

        For Each line In lines
            Dim trimmed = line.Trim()

            ' Kommentare und leere Zeilen ignorieren
            If String.IsNullOrWhiteSpace(trimmed) OrElse trimmed.StartsWith("//") Then
                Continue For
            ElseIf trimmed.StartsWith("[") AndAlso trimmed.EndsWith("]") Then
                ' Section names are compared after trimming and upper-casing, so "[ main ]"
                ' matches "Main".
                inSection = trimmed.Substring(1, trimmed.Length - 2).Trim().ToUpper() = section.Trim().ToUpper()
            ElseIf inSection AndAlso trimmed.Contains("=") Then
                Dim parts = trimmed.Split(New Char() {"="c}, 2)
                If parts(0).Trim().ToUpper() = key.Trim().ToUpper() Then
                    ' The first matching key is returned with no quote stripping, and any later
                    ' duplicates are ignored.
                    Return parts(1).Trim()
                End If
            End If
        Next

        ' An empty string is returned both for a missing key and for a key whose value is empty.
        Return ""
    End Function

End Class
