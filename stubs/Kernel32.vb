' Stand-in for the kernel32 profile (INI) functions, which Mono does not have. Linked into each
' part that calls them; the part's own Declare line is removed, so the call binds here.
' It does the real work on the file, as Windows does: sections and keys match in any case, values
' are trimmed (and lose one pair of surrounding quotes), a missing file, section or key gives the
' default, writing creates the file and the section, and the text is in code page 1252.
Imports System.Collections.Generic
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text

Friend Module Kernel32

    ''' <summary>
    ''' Fixed at code page 1252 on every system, whereas the ANSI Windows functions use the system's
    ''' active ANSI code page.
    ''' </summary>
    Private ReadOnly IniEncoding As Encoding = Encoding.GetEncoding(1252)

    Friend Function GetPrivateProfileString(ByVal lpAppName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As StringBuilder, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
        Dim lines As List(Of String) = ReadLines(lpFileName)
        Dim text As String
        If lpAppName Is Nothing Then
            text = JoinList(SectionNames(lines))
        ElseIf lpKeyName Is Nothing Then
            Dim keys As New List(Of String)()
            For Each line As String In SectionLines(lines, lpAppName)
                If line.Contains("=") Then keys.Add(line.Substring(0, line.IndexOf("="c)).Trim())
            Next
            text = JoinList(keys)
        Else
            text = If(lpDefault, "").TrimEnd()
            Dim index As Integer = FindKey(lines, lpAppName, lpKeyName)
            If index >= 0 Then text = Unquote(lines(index).Substring(lines(index).IndexOf("="c) + 1).Trim())
        End If
        If nSize <= 0 Then Return 0
        ' Section and key lists get no extra closing null here, unlike Windows, which ends them
        ' with two. When a list is cut short, this stub returns the cut length, where Windows
        ' returns nSize minus two.
        If text.Length > nSize - 1 Then text = text.Substring(0, nSize - 1)
        lpReturnedString.Length = 0
        lpReturnedString.Append(text)
        Return text.Length
    End Function

    Friend Function WritePrivateProfileString(ByVal lpAppName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer
        Dim lines As List(Of String) = ReadLines(lpFileName)
        If lpKeyName Is Nothing Then
            RemoveSection(lines, lpAppName)
        Else
            Dim index As Integer = FindKey(lines, lpAppName, lpKeyName)
            If lpString Is Nothing Then
                If index >= 0 Then lines.RemoveAt(index)
            ElseIf index >= 0 Then
                lines(index) = lpKeyName & "=" & lpString
            Else
                lines.Insert(SectionEnd(lines, lpAppName), lpKeyName & "=" & lpString)
            End If
        End If
        Return WriteLines(lpFileName, lines)
    End Function

    ''' <summary>WritePrivateProfileString with null key and value: removes the whole section.</summary>
    Friend Function DeletePrivateProfileSection(ByVal Section As String, ByVal NoKey As Integer, ByVal NoSetting As Integer, ByVal FileName As String) As Integer
        Return WritePrivateProfileString(Section, Nothing, Nothing, FileName)
    End Function

    ''' <summary>Copies the section's lines, each ended by a null character, into the caller's buffer.</summary>
    Friend Function GetPrivateProfileSection(ByVal lpAppName As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
        Dim text As String = JoinList(SectionLines(ReadLines(lpFileName), lpAppName))
        ' A section cut short returns its cut length and lacks the second closing null, where
        ' Windows returns nSize minus two.
        If text.Length > nSize - 1 Then text = text.Substring(0, Math.Max(0, nSize - 1))
        text = text.Substring(0, Math.Min(text.Length, lpReturnedString.Length))
        Dim handle As GCHandle = GCHandle.Alloc(lpReturnedString, GCHandleType.Pinned)
        Try
            Marshal.Copy(text.ToCharArray(), 0, handle.AddrOfPinnedObject(), text.Length)
        Finally
            handle.Free()
        End Try
        Return text.Length
    End Function

    ''' <summary>Replaces the section's lines with the null-separated "key=value" list.</summary>
    Friend Function WritePrivateProfileSection(ByVal lpAppName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer
        Dim lines As List(Of String) = ReadLines(lpFileName)
        Dim start As Integer = FindSection(lines, lpAppName)
        If start >= 0 Then
            lines.RemoveRange(start + 1, SectionEnd(lines, lpAppName) - start - 1)
        Else
            lines.Add("[" & lpAppName & "]")
            start = lines.Count - 1
        End If
        Dim entries As New List(Of String)()
        For Each entry As String In If(lpString, "").Split(ChrW(0))
            If entry.Length > 0 Then entries.Add(entry)
        Next
        lines.InsertRange(start + 1, entries)
        Return WriteLines(lpFileName, lines)
    End Function

    Private Function JoinList(ByVal items As List(Of String)) As String
        Dim builder As New StringBuilder()
        For Each item As String In items
            builder.Append(item).Append(ChrW(0))
        Next
        Return builder.ToString()
    End Function

    Private Function Unquote(ByVal value As String) As String
        If value.Length >= 2 AndAlso (value(0) = """"c OrElse value(0) = "'"c) AndAlso value(value.Length - 1) = value(0) Then
            Return value.Substring(1, value.Length - 2)
        End If
        Return value
    End Function

    ''' <summary>
    ''' A file name without a directory is looked up in the current directory here, whereas Windows
    ''' looks for it in the Windows directory.
    ''' </summary>
    Private Function ReadLines(ByVal fileName As String) As List(Of String)
        If String.IsNullOrEmpty(fileName) OrElse Not File.Exists(fileName) Then Return New List(Of String)()
        Return New List(Of String)(File.ReadAllLines(fileName, IniEncoding))
    End Function

    Private Function WriteLines(ByVal fileName As String, ByVal lines As List(Of String)) As Integer
        Try
            File.WriteAllLines(fileName, lines, IniEncoding)
            Return 1
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException OrElse TypeOf ex Is ArgumentException OrElse TypeOf ex Is NotSupportedException
            Return 0
        End Try
    End Function

    Private Function SectionName(ByVal line As String) As String
        Dim trimmed As String = line.Trim()
        If trimmed.StartsWith("[") AndAlso trimmed.Contains("]") Then Return trimmed.Substring(1, trimmed.IndexOf("]"c) - 1).Trim()
        Return Nothing
    End Function

    Private Function SectionNames(ByVal lines As List(Of String)) As List(Of String)
        Dim names As New List(Of String)()
        For Each line As String In lines
            If SectionName(line) IsNot Nothing Then names.Add(SectionName(line))
        Next
        Return names
    End Function

    Private Function FindSection(ByVal lines As List(Of String), ByVal section As String) As Integer
        For index As Integer = 0 To lines.Count - 1
            If String.Equals(SectionName(lines(index)), If(section, "").Trim(), StringComparison.OrdinalIgnoreCase) Then Return index
        Next
        Return -1
    End Function

    ''' <summary>Index after the section's last line; appends the section header when it is missing.</summary>
    Private Function SectionEnd(ByVal lines As List(Of String), ByVal section As String) As Integer
        Dim start As Integer = FindSection(lines, section)
        If start < 0 Then
            lines.Add("[" & section & "]")
            Return lines.Count
        End If
        Dim index As Integer = start + 1
        Do While index < lines.Count AndAlso SectionName(lines(index)) Is Nothing
            index += 1
        Loop
        Do While index > start + 1 AndAlso lines(index - 1).Trim().Length = 0
            index -= 1
        Loop
        Return index
    End Function

    Private Function SectionLines(ByVal lines As List(Of String), ByVal section As String) As List(Of String)
        Dim result As New List(Of String)()
        Dim start As Integer = FindSection(lines, section)
        If start < 0 Then Return result
        For index As Integer = start + 1 To lines.Count - 1
            If SectionName(lines(index)) IsNot Nothing Then Exit For
            Dim line As String = lines(index).Trim()
            If line.Length > 0 AndAlso Not line.StartsWith(";") Then result.Add(line)
        Next
        Return result
    End Function

    Private Function FindKey(ByVal lines As List(Of String), ByVal section As String, ByVal key As String) As Integer
        Dim start As Integer = FindSection(lines, section)
        If start < 0 Then Return -1
        For index As Integer = start + 1 To lines.Count - 1
            If SectionName(lines(index)) IsNot Nothing Then Exit For
            Dim line As String = lines(index)
            If line.Contains("=") AndAlso String.Equals(line.Substring(0, line.IndexOf("="c)).Trim(), key.Trim(), StringComparison.OrdinalIgnoreCase) Then Return index
        Next
        Return -1
    End Function

    Private Sub RemoveSection(ByVal lines As List(Of String), ByVal section As String)
        Dim start As Integer = FindSection(lines, section)
        If start >= 0 Then lines.RemoveRange(start, SectionEnd(lines, section) - start)
    End Sub

End Module
