' Navigates and converts loosely typed JSON-like trees built from string-keyed dictionaries and
' lists. SetPath writes through dotted paths and creates nested dictionaries as needed. GetPath
' reads dotted paths with [n] list indices and returns Nothing on any miss. ValueToText and
' ValueToNullableInteger flatten a found value into text or an optional integer. Key lookups fall
' back to a case-insensitive scan, so trees with ordinal keys still match.
Imports System.Globalization
Imports System.Text.RegularExpressions

Namespace Services
    Public NotInheritable Class JsonUtilities
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Every segment but the last must name a dictionary. A missing key, or a non-dictionary
        ''' value at that key, is replaced by a new case-insensitive dictionary, which overwrites
        ''' the existing data there. Example: "options.temperature" sets
        ''' root("options")("temperature").
        ''' </summary>
        Public Shared Sub SetPath(root As IDictionary(Of String, Object), path As String, value As Object)
            If root Is Nothing Then Throw New ArgumentNullException(NameOf(root))
            If String.IsNullOrWhiteSpace(path) Then Throw New ArgumentException("Ein Body-Pfad darf nicht leer sein.", NameOf(path))

            Dim segments = path.Split("."c)
            Dim current = root
            For index = 0 To segments.Length - 2
                Dim key = segments(index).Trim()
                If key.Length = 0 Then Throw New ArgumentException($"Ungültiger Body-Pfad: {path}", NameOf(path))

                Dim child As Object = Nothing
                If Not current.TryGetValue(key, child) OrElse
                   Not TypeOf child Is IDictionary(Of String, Object) Then
                    child = New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                    current(key) = child
                End If
                current = DirectCast(child, IDictionary(Of String, Object))
            Next

            current(segments(segments.Length - 1).Trim()) = value
        End Sub

        Public Shared Function GetPath(root As Object, path As String) As Object
            If root Is Nothing OrElse String.IsNullOrWhiteSpace(path) Then Return Nothing

            Dim current = root
            ' The pattern yields either a name between dots and brackets (group 1) or a bracketed
            ' index (group 2). So "choices[0].message.content" walks a key, an index, a key and a
            ' key.
            For Each match As Match In Regex.Matches(path, "([^.\[\]]+)|\[(\d+)\]")
                If current Is Nothing Then Return Nothing

                If match.Groups(2).Success Then
                    Dim index = Integer.Parse(match.Groups(2).Value, CultureInfo.InvariantCulture)
                    Dim list = TryCast(current, IList)
                    If list Is Nothing OrElse index < 0 OrElse index >= list.Count Then Return Nothing
                    current = list(index)
                Else
                    Dim key = match.Groups(1).Value
                    Dim dictionary = TryCast(current, IDictionary(Of String, Object))
                    If dictionary Is Nothing Then Return Nothing

                    Dim child As Object = Nothing
                    If Not TryGetValueIgnoreCase(dictionary, key, child) Then Return Nothing
                    current = child
                End If
            Next

            Return current
        End Function

        ''' <summary>
        ''' Tries the dictionary's own comparer first, then scans for an ordinal case-insensitive
        ''' match. If several keys match, the first one enumerated wins.
        ''' </summary>
        Private Shared Function TryGetValueIgnoreCase(dictionary As IDictionary(Of String, Object), key As String, ByRef value As Object) As Boolean
            If dictionary.TryGetValue(key, value) Then Return True

            For Each pair In dictionary
                If pair.Key.Equals(key, StringComparison.OrdinalIgnoreCase) Then
                    value = pair.Value
                    Return True
                End If
            Next

            Return False
        End Function

        ''' <summary>
        ''' A dictionary yields the first non-empty result among the keys text, content and value,
        ''' in that order. A list joins the non-empty texts of its items with line breaks, so two
        ''' {text} parts become two lines. Other values are formatted with the invariant culture.
        ''' </summary>
        Public Shared Function ValueToText(value As Object) As String
            If value Is Nothing Then Return String.Empty
            If TypeOf value Is String Then Return DirectCast(value, String)

            Dim dictionary = TryCast(value, IDictionary(Of String, Object))
            If dictionary IsNot Nothing Then
                Dim nested As Object = Nothing
                For Each key In {"text", "content", "value"}
                    If TryGetValueIgnoreCase(dictionary, key, nested) Then
                        Dim text = ValueToText(nested)
                        If text.Length > 0 Then Return text
                    End If
                Next
            End If

            Dim list = TryCast(value, IList)
            If list IsNot Nothing Then
                Dim parts As New List(Of String)
                For Each item In list
                    Dim text = ValueToText(item)
                    If text.Length > 0 Then parts.Add(text)
                Next
                Return String.Join(Environment.NewLine, parts)
            End If

            Return Convert.ToString(value, CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' Returns Nothing for null and for any value Convert.ToInt32 rejects as malformed,
        ''' unconvertible or out of range; other exceptions still propagate. Doubles are rounded to
        ''' even, so 2.5 becomes 2.
        ''' </summary>
        Public Shared Function ValueToNullableInteger(value As Object) As Integer?
            If value Is Nothing Then Return Nothing

            Try
                Return Convert.ToInt32(value, CultureInfo.InvariantCulture)
            Catch ex As FormatException
                Return Nothing
            Catch ex As InvalidCastException
                Return Nothing
            Catch ex As OverflowException
                Return Nothing
            End Try
        End Function
    End Class
End Namespace
