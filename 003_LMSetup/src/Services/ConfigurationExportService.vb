' Produces a shareable copy of an INI-style configuration: the source is read, rewritten line by
' line, and written to a different file only after the whole text was transformed without error. A
' first pass collects, for each "Model:" section, the header names declared with AuthHeader. The
' second pass uses these names to blank credential values when removeKeys is set. Connection
' values in model sections are either parsed and rewritten as JSON or treated as text whose URLs
' are rewritten. Private or loopback hosts become "localhost" with the port kept, and with
' removeKeys user info and credential query parameters are stripped.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web.Script.Serialization

Namespace Services
    ''' <summary>
    ''' Bereitet eine sichere Weitergabefassung einer lokalen Konfigurationsdatei auf.
    ''' </summary>
    Public NotInheritable Class ConfigurationExportService
        ''' <summary>
        ''' Only shared members exist, so no instance is ever created.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' The 16 MiB limit is checked against the file's byte length and the text's character
        ''' length, and it is also used as the JSON length limit.
        ''' </summary>
        Private Const MaxContentLength As Integer = 16 * 1024 * 1024
        ''' <summary>
        ''' Matches http, https or scheme-relative "//" URLs up to whitespace, angle brackets,
        ''' quotes or a backslash; a bare "//" inside plain text matches as well.
        ''' </summary>
        Private Shared ReadOnly UrlPattern As New Regex("(?:https?:)?//[^\s<>""'\\]+", RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant)
        ''' <summary>
        ''' Values consisting only of a name in single or double braces, such as {API_KEY}, are
        ''' treated as placeholders and never altered.
        ''' </summary>
        Private Shared ReadOnly PlaceholderPattern As New Regex("^\{\{?[A-Za-z_][A-Za-z0-9_.-]*\}\}?$", RegexOptions.CultureInvariant)

        ''' <summary>
        ''' Liest die Konfiguration, entfernt optional Secrets und schreibt das Ergebnis erst nach erfolgreicher Prüfung.
        ''' </summary>
        Public Shared Sub ExportFile(sourcePath As String, destinationPath As String, removeKeys As Boolean)
            ' Both paths are normalised so that relative and absolute spellings of the same file
            ' compare equal; the check ignores case.
            Dim sourceFullPath As String = Path.GetFullPath(sourcePath)
            Dim destinationFullPath As String = Path.GetFullPath(destinationPath)

            If String.Equals(sourceFullPath, destinationFullPath, StringComparison.OrdinalIgnoreCase) Then
                Throw New IOException("Originalkonfiguration und Export müssen unterschiedliche Dateien sein.")
            End If

            Using sourceStream As New FileStream(sourceFullPath, FileMode.Open, FileAccess.Read, FileShare.Read)
                If sourceStream.Length > MaxContentLength Then
                    Throw New InvalidDataException("Die Konfiguration ist für den Export zu groß.")
                End If

                ' With detection enabled, a byte order mark overrides the UTF-8 default; leaveOpen
                ' keeps disposal with the outer Using.
                Using reader As New StreamReader(sourceStream, Encoding.UTF8, True, 4096, True)
                    ' The whole export text is built before the destination is opened, so an
                    ' exception from the transformation leaves an existing destination file
                    ' untouched.
                    Dim exportContent As String = CreateExportContent(reader.ReadToEnd(), removeKeys)

                    ' OpenOrCreate does not truncate, so the explicit SetLength(0) stops a longer
                    ' old file from leaving trailing bytes; the output is UTF-8 without a BOM.
                    Using destinationStream As New FileStream(destinationFullPath, FileMode.OpenOrCreate, FileAccess.Write, FileShare.None)
                        Dim encodedContent As Byte() = New UTF8Encoding(False).GetBytes(exportContent)
                        destinationStream.SetLength(0)
                        destinationStream.Write(encodedContent, 0, encodedContent.Length)
                        destinationStream.Flush()
                    End Using
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Erzeugt den Exportinhalt ohne Datei- oder Clipboardzugriff.
        ''' </summary>
        Public Shared Function CreateExportContent(sourceContent As String, removeKeys As Boolean) As String
            If sourceContent Is Nothing Then Throw New ArgumentNullException(NameOf(sourceContent))
            If sourceContent.Length > MaxContentLength Then Throw New InvalidDataException("Die Konfiguration ist für den Export zu groß.")

            ' CRLF is listed first so it counts as one break, not two.
            Dim lines As String() = Regex.Split(sourceContent, "\r\n|\n|\r")
            Dim modelOptions As Dictionary(Of String, ModelExportOptions) = ReadModelOptions(lines)
            Dim currentSection As String = String.Empty
            ' CRLF is used if present anywhere, else LF; text with only CR or no break at all is
            ' joined with Environment.NewLine, so "a\rb" does not keep its CR.
            Dim lineSeparator As String = If(sourceContent.Contains(vbCrLf), vbCrLf, If(sourceContent.Contains(vbLf), vbLf, Environment.NewLine))
            Dim exportLines As New List(Of String)()

            For Each line As String In lines
                Dim trimmedLine As String = line.Trim()

                ' Section headers are copied verbatim and set the section used to look up model
                ' options for the following keys.
                If IsSection(trimmedLine) Then
                    currentSection = trimmedLine.Substring(1, trimmedLine.Length - 2).Trim()
                    exportLines.Add(line)
                    Continue For
                End If

                ' Comment lines are dropped entirely when removeKeys is set and kept otherwise.
                If trimmedLine.StartsWith(";", StringComparison.Ordinal) OrElse trimmedLine.StartsWith("#", StringComparison.Ordinal) Then
                    If Not removeKeys Then exportLines.Add(line)
                    Continue For
                End If

                Dim separatorIndex As Integer = line.IndexOf("="c)
                ' Lines without "=", or starting with it, carry no key; with removeKeys non-blank
                ' ones are dropped, while blank lines are always kept.
                If separatorIndex <= 0 Then
                    If removeKeys AndAlso trimmedLine.Length > 0 Then Continue For
                    exportLines.Add(line)
                    Continue For
                End If

                Dim key As String = line.Substring(0, separatorIndex).Trim()
                ' The value is not trimmed, so spacing after "=" survives when nothing is changed.
                Dim value As String = line.Substring(separatorIndex + 1)
                Dim options As ModelExportOptions = Nothing
                ' options stays Nothing outside "Model:" sections, including lines before the
                ' first header, so no connection rewriting happens there.
                modelOptions.TryGetValue(currentSection, options)

                ' Credential blanking applies in every section and takes precedence over
                ' rewriting. Example: with "AuthHeader=X-Token" in [Model:A], "Header.X-Token=abc"
                ' becomes "Header.X-Token=".
                If removeKeys AndAlso IsCredentialSetting(key, options) Then
                    value = String.Empty
                ElseIf options IsNot Nothing AndAlso IsConnectionSetting(key) Then
                    value = TransformConnectionValue(value, options, removeKeys)
                End If

                ' The original text up to and including "=" is reused, so indentation and spacing
                ' around the key stay unchanged.
                exportLines.Add(line.Substring(0, separatorIndex + 1) & value)
            Next

            Return String.Join(lineSeparator, exportLines)
        End Function

        Private Shared Function IsSection(line As String) As Boolean
            ' "[]" qualifies and yields an empty section name.
            Return line.Length >= 2 AndAlso line.StartsWith("[", StringComparison.Ordinal) AndAlso line.EndsWith("]", StringComparison.Ordinal)
        End Function

        Private Shared Function ReadModelOptions(lines As IEnumerable(Of String)) As Dictionary(Of String, ModelExportOptions)
            Dim result As New Dictionary(Of String, ModelExportOptions)(StringComparer.OrdinalIgnoreCase)
            Dim currentOptions As ModelExportOptions = Nothing

            For Each currentLine As String In lines
                Dim trimmedLine As String = currentLine.Trim()

                If IsSection(trimmedLine) Then
                    Dim sectionName As String = trimmedLine.Substring(1, trimmedLine.Length - 2).Trim()
                    currentOptions = Nothing

                    ' Repeated model sections with the same name, compared case-insensitively,
                    ' reuse the existing options object through TryGetValue, so their AuthHeader
                    ' entries merge. Non-model sections leave currentOptions Nothing, and their
                    ' keys are skipped.
                    If sectionName.StartsWith("Model:", StringComparison.OrdinalIgnoreCase) AndAlso Not result.TryGetValue(sectionName, currentOptions) Then
                        currentOptions = New ModelExportOptions()
                        result.Add(sectionName, currentOptions)
                    End If
                    Continue For
                End If

                If currentOptions Is Nothing OrElse trimmedLine.StartsWith(";", StringComparison.Ordinal) OrElse trimmedLine.StartsWith("#", StringComparison.Ordinal) Then Continue For

                Dim separatorIndex As Integer = trimmedLine.IndexOf("="c)
                If separatorIndex <= 0 Then Continue For

                Dim key As String = trimmedLine.Substring(0, separatorIndex).Trim()
                ' The value is trimmed here, and empty AuthHeader values are ignored.
                Dim value As String = trimmedLine.Substring(separatorIndex + 1).Trim()

                Select Case key.ToLowerInvariant()
                    Case "authheader"
                        If value.Length > 0 Then currentOptions.AuthHeaders.Add(value)
                End Select
            Next

            Return result
        End Function

        ''' <summary>
        ''' Only these keys in model sections get URL or JSON rewriting.
        ''' </summary>
        Private Shared Function IsConnectionSetting(key As String) As Boolean
            Return key.Equals("Endpoint", StringComparison.OrdinalIgnoreCase) OrElse
                key.Equals("VoicesEndpoint", StringComparison.OrdinalIgnoreCase) OrElse
                key.Equals("WebSearchEndpoint", StringComparison.OrdinalIgnoreCase) OrElse
                key.Equals("WebSearchTool", StringComparison.OrdinalIgnoreCase) OrElse
                key.StartsWith("Header.", StringComparison.OrdinalIgnoreCase) OrElse
                key.StartsWith("Body.", StringComparison.OrdinalIgnoreCase)
        End Function

        Private Shared Function IsCredentialSetting(key As String, options As ModelExportOptions) As Boolean
            ' Substring(7) removes the "Header." prefix, so the bare header name is checked
            ' against the section's AuthHeader set.
            If options IsNot Nothing AndAlso key.StartsWith("Header.", StringComparison.OrdinalIgnoreCase) AndAlso options.AuthHeaders.Contains(key.Substring(7)) Then Return True
            ' Keys with a schema-related path segment are never treated as credentials, so
            ' "Body.schema.token" keeps its value even though "token" is a credential name.
            If key.StartsWith("Body.", StringComparison.OrdinalIgnoreCase) AndAlso Regex.IsMatch(key, "\.(schema|json_schema|\$defs|properties)\.", RegexOptions.IgnoreCase) Then Return False

            ' Each dot-separated segment is checked, so "Body.auth.token" is caught by its last
            ' segment.
            For Each part As String In key.Split("."c)
                If IsCredentialName(part) Then Return True
            Next

            Return False
        End Function

        Private Shared Function IsCredentialName(key As String) As Boolean
            ' Only the part after the last dot is used, with non-alphanumerics removed and
            ' lowercased: "X-Api-Key" becomes "xapikey" and "api_key" becomes "apikey".
            Dim normalizedKey As String = Regex.Replace(key.Substring(key.LastIndexOf("."c) + 1), "[^a-z0-9]", String.Empty, RegexOptions.IgnoreCase).ToLowerInvariant()

            ' Exact matches only, so "key" alone matches but "monkey" or "keyboard" do not.
            Select Case normalizedKey
                Case "apikey", "apikeyenvironment", "weldenorkikey", "weldenorkikeyprotectedvalue", "password", "passwd", "pwd",
                     "authorization", "proxyauthorization", "xapikey", "xgoogapikey", "ocpapimsubscriptionkey", "subscriptionkey",
                     "token", "accesstoken", "refreshtoken", "idtoken", "bearertoken", "apitoken", "authtoken", "xauthtoken",
                     "secret", "clientsecret", "apisecret", "accesskey", "accesskeyid", "secretaccesskey", "privatekey",
                     "credential", "credentials", "cookie", "setcookie", "signature", "sig", "key"
                    Return True
                Case Else
                    Return False
            End Select
        End Function

        Private Shared Function TransformConnectionValue(value As String, options As ModelExportOptions, removeKeys As Boolean) As String
            Dim trimmedValue As String = value.Trim()

            ' Placeholder values are returned with their original surrounding whitespace.
            If PlaceholderPattern.IsMatch(trimmedValue) Then Return value

            ' Only values bracketed like a JSON object or array are parsed; everything else goes
            ' through URL rewriting.
            If (trimmedValue.StartsWith("{", StringComparison.Ordinal) AndAlso trimmedValue.EndsWith("}", StringComparison.Ordinal)) OrElse
               (trimmedValue.StartsWith("[", StringComparison.Ordinal) AndAlso trimmedValue.EndsWith("]", StringComparison.Ordinal)) Then
                Dim serializer As New JavaScriptSerializer() With {
                    .MaxJsonLength = MaxContentLength,
                    .RecursionLimit = 64
                }
                Dim jsonValue As Object

                Try
                    jsonValue = serializer.DeserializeObject(trimmedValue)
                Catch firstException As ArgumentException
                    ' On a parse failure, a second attempt replaces the two-character sequences \n
                    ' and \t with a real line break and tab. If that also fails, the export is
                    ' aborted with InvalidDataException.
                    Try
                        jsonValue = serializer.DeserializeObject(trimmedValue.Replace("\n", Environment.NewLine).Replace("\t", vbTab))
                    Catch convertedException As ArgumentException
                        Throw New InvalidDataException("Ein Verbindungswert enthält ungültiges JSON und kann nicht sicher exportiert werden.")
                    End Try
                End Try

                ' The result is reserialized compactly, so the original JSON formatting and
                ' spacing are not preserved even when nothing changed.
                Return serializer.Serialize(TransformJson(jsonValue, options, removeKeys, isSchema:=False))
            End If

            Return TransformUrls(value, options, removeKeys)
        End Function

        ''' <summary>
        ''' Walks the parsed JSON recursively, blanking credential members and rewriting URLs inside
        ''' string values.
        ''' </summary>
        Private Shared Function TransformJson(value As Object, options As ModelExportOptions, removeKeys As Boolean, isSchema As Boolean) As Object
            Dim objectValue As IDictionary(Of String, Object) = TryCast(value, IDictionary(Of String, Object))
            If objectValue IsNot Nothing Then
                ' The schema flag is inherited by all descendants. It is set by a "$schema" key or
                ' by "type" together with "properties" or "items", so
                ' {"type":"object","properties":{"token":{}}} keeps its "token" member.
                isSchema = isSchema OrElse objectValue.ContainsKey("$schema") OrElse (objectValue.ContainsKey("type") AndAlso (objectValue.ContainsKey("properties") OrElse objectValue.ContainsKey("items")))

                Dim result As New Dictionary(Of String, Object)()
                For Each item As KeyValuePair(Of String, Object) In objectValue
                    ' options is never Nothing here, because TransformConnectionValue is only
                    ' called for model sections. A credential member is replaced by an empty
                    ' string even when its value is an object or array.
                    If removeKeys AndAlso Not isSchema AndAlso (IsCredentialName(item.Key) OrElse options.AuthHeaders.Contains(item.Key)) Then
                        result(item.Key) = String.Empty
                    Else
                        result(item.Key) = TransformJson(item.Value, options, removeKeys, isSchema)
                    End If
                Next
                Return result
            End If

            Dim stringValue As String = TryCast(value, String)
            ' Strings are handled before the IEnumerable branch because a String is itself
            ' enumerable as characters.
            If stringValue IsNot Nothing Then Return TransformUrls(stringValue, options, removeKeys)

            If TypeOf value Is System.Collections.IEnumerable Then
                Dim result As New List(Of Object)()
                For Each item As Object In DirectCast(value, System.Collections.IEnumerable)
                    result.Add(TransformJson(item, options, removeKeys, isSchema))
                Next
                Return result
            End If

            ' Numbers, booleans and null pass through unchanged.
            Return value
        End Function

        Private Shared Function TransformUrls(value As String, options As ModelExportOptions, removeKeys As Boolean) As String
            Dim transformedValue As String = UrlPattern.Replace(value, Function(match As Match) TransformUrl(match.Value, options, removeKeys))

            ' Relative values such as "/v1/chat?api_key=abc" contain no matchable URL, so their
            ' query is cleaned directly, giving "/v1/chat?api_key=".
            If removeKeys AndAlso value.TrimStart().StartsWith("/", StringComparison.Ordinal) Then
                transformedValue = RemoveUrlCredentials(transformedValue)
            End If

            Return transformedValue
        End Function

        Private Shared Function TransformUrl(value As String, options As ModelExportOptions, removeKeys As Boolean) As String
            Dim schemeSeparator As Integer = value.IndexOf("://", StringComparison.Ordinal)
            ' Every match contains "//", so the authority starts either right after a leading "//"
            ' or after "://".
            Dim authorityStart As Integer = If(value.StartsWith("//", StringComparison.Ordinal), 2, schemeSeparator + 3)
            ' The authority ends at the first "/", "?" or "#", or at the end of the match.
            Dim authorityEnd As Integer = value.IndexOfAny(New Char() {"/"c, "?"c, "#"c}, authorityStart)
            If authorityEnd < 0 Then authorityEnd = value.Length

            Dim authority As String = value.Substring(authorityStart, authorityEnd - authorityStart)
            Dim userInfo As String = String.Empty
            ' The last "@" is used, so everything before it counts as user info; with removeKeys
            ' it is dropped entirely.
            Dim userInfoSeparator As Integer = authority.LastIndexOf("@"c)

            If userInfoSeparator >= 0 Then
                If Not removeKeys Then userInfo = authority.Substring(0, userInfoSeparator + 1)
                authority = authority.Substring(userInfoSeparator + 1)
            End If

            Dim host As String = authority
            Dim port As String = String.Empty
            ' A bracketed IPv6 literal takes the text inside the brackets as the host; the
            ' remainder, such as ":8080", is the port including its colon.
            If authority.StartsWith("[", StringComparison.Ordinal) Then
                Dim hostEnd As Integer = authority.IndexOf("]"c)
                If hostEnd < 0 Then Throw New InvalidDataException("Eine Modell-URL enthält eine ungültige Serveradresse.")

                host = authority.Substring(1, hostEnd - 1)
                port = authority.Substring(hostEnd + 1)
            Else
                ' Otherwise the last colon splits off the port, which keeps its colon.
                Dim portSeparator As Integer = authority.LastIndexOf(":"c)
                If portSeparator >= 0 Then
                    host = authority.Substring(0, portSeparator)
                    port = authority.Substring(portSeparator)
                End If
            End If

            Dim replacementHost As String = If(IsLocalHost(host), "localhost" & port, authority)
            Dim tail As String = value.Substring(authorityEnd)
            If removeKeys Then tail = RemoveUrlCredentials(tail)

            Return value.Substring(0, authorityStart) & userInfo & replacementHost & tail
        End Function

        Private Shared Function RemoveUrlCredentials(tail As String) As String
            ' Each query or fragment parameter is split into delimiter, name and value. The name
            ' is URL-decoded, with "+" as a space, before the credential check. A matching value
            ' is emptied unless it is a placeholder such as {TOKEN}.
            Return Regex.Replace(tail, "([?&#])([^=&#]+)=([^&#]*)", Function(match As Match)
                                                                        If IsCredentialName(Uri.UnescapeDataString(match.Groups(2).Value.Replace("+", " "))) AndAlso
                                                                           Not PlaceholderPattern.IsMatch(Uri.UnescapeDataString(match.Groups(3).Value)) Then
                                                                            Return match.Groups(1).Value & match.Groups(2).Value & "="
                                                                        End If

                                                                        Return match.Value
                                                                    End Function)
        End Function

        Private Shared Function IsLocalHost(host As String) As Boolean
            ' A trailing dot, as in "localhost.", is removed before parsing.
            Dim normalizedHost As String = host.TrimEnd("."c)
            Dim address As IPAddress = Nothing

            If IPAddress.TryParse(normalizedHost, address) Then
                ' IPv4-mapped IPv6 addresses are converted so the IPv4 ranges below apply to them.
                If address.IsIPv4MappedToIPv6 Then address = address.MapToIPv4()
                If IPAddress.IsLoopback(address) Then Return True

                Dim bytes As Byte() = address.GetAddressBytes()
                If address.AddressFamily = AddressFamily.InterNetwork Then
                    ' Treated as local: 10/8, 127/8, 0/8, 172.16–172.31, 192.168/16 and link-local
                    ' 169.254/16.
                    Return bytes(0) = 10 OrElse
                        bytes(0) = 127 OrElse
                        bytes(0) = 0 OrElse
                        (bytes(0) = 172 AndAlso bytes(1) >= 16 AndAlso bytes(1) <= 31) OrElse
                        (bytes(0) = 192 AndAlso bytes(1) = 168) OrElse
                        (bytes(0) = 169 AndAlso bytes(1) = 254)
                End If

                ' Treated as local for IPv6: the unspecified address, link-local addresses, and
                ' fc00::/7, where the mask accepts first bytes FC and FD.
                Return address.Equals(IPAddress.IPv6Any) OrElse
                    address.IsIPv6LinkLocal OrElse
                    (bytes(0) And &HFE) = &HFC
            End If

            ' Host names count as local when they have no dot, such as "localhost" or "myserver",
            ' or end in one of the listed internal suffixes; an empty host is not local.
            Return normalizedHost.Length > 0 AndAlso
                (Not normalizedHost.Contains(".") OrElse
                 normalizedHost.EndsWith(".localhost", StringComparison.OrdinalIgnoreCase) OrElse
                 normalizedHost.EndsWith(".local", StringComparison.OrdinalIgnoreCase) OrElse
                 normalizedHost.EndsWith(".lan", StringComparison.OrdinalIgnoreCase) OrElse
                 normalizedHost.EndsWith(".internal", StringComparison.OrdinalIgnoreCase) OrElse
                 normalizedHost.EndsWith(".home.arpa", StringComparison.OrdinalIgnoreCase))
        End Function

        Private NotInheritable Class ModelExportOptions
            ''' <summary>
            ''' Header names from AuthHeader lines, compared case-insensitively, so "x-token"
            ''' matches "Header.X-Token".
            ''' </summary>
            Public ReadOnly AuthHeaders As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        End Class
    End Class
End Namespace
