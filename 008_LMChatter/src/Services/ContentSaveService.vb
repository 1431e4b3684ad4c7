' Classifies a chat response as one file type and packages it with a save-dialog filter and a
' timestamped file name. DetectResponse is the entry point. A response that is exactly one fenced
' code block goes to DetectCode with the fence's label. Any other response is tested in order as
' HTML, XML, JSON, Markdown and then source code by keyword heuristics, and falls back to plain
' text. Every outcome is built by CreateResult, so the extension, filter and suggested name always
' agree.
Imports System.Text.RegularExpressions
Imports System.Xml
Imports System.Web.Script.Serialization

Namespace Services

    ''' <summary>
    ''' These defaults apply only when the class is constructed directly; CreateResult sets all four
    ''' properties.
    ''' </summary>
    Public NotInheritable Class DetectedSaveContent

        Public Property Content As String = String.Empty
        Public Property Extension As String = ".txt"
        Public Property Filter As String = "Textdatei (*.txt)|*.txt|Alle Dateien (*.*)|*.*"
        Public Property SuggestedFileName As String = "LMChatter.txt"

    End Class

    Public NotInheritable Class ContentSaveService

        ''' <summary>
        ''' Without RegexOptions.Multiline, ^ and $ anchor to the whole string, so the response must
        ''' be nothing but one fence. For example, "```vb\nDim x = 1\n```" gives language "vb" and
        ''' code "Dim x = 1". The lazy code group cannot cross a line starting with ```, so text
        ''' holding two fenced blocks does not match.
        ''' </summary>
        Private Shared ReadOnly SingleCodeFencePattern As Regex =
            New Regex("^\s*```(?<language>[^`\r\n]*)[ \t]*\r?\n(?<code>(?:(?!\n```)[\s\S])*?)\r?\n```[ \t]*\s*$",
                      RegexOptions.Compiled)

        Private Sub New()
        End Sub

        Public Shared Function DetectResponse(content As String) As DetectedSaveContent
            ' The tests below run on the trimmed copy, but every result stores the untrimmed
            ' source as its content.
            Dim source = If(content, String.Empty)
            Dim trimmedSource = source.Trim()

            Dim singleFenceMatch = SingleCodeFencePattern.Match(source)
            If singleFenceMatch.Success Then
                Return DetectCode(
                    singleFenceMatch.Groups("code").Value,
                    singleFenceMatch.Groups("language").Value)
            End If

            ' HTML is tested before XML, so well-formed XHTML that starts with a listed tag such
            ' as <html> is saved as .html rather than .xml.
            If LooksLikeHtml(trimmedSource) Then
                Return CreateResult(source, ".html", "HTML-Datei")
            End If

            If LooksLikeXml(trimmedSource) Then
                Return CreateResult(source, ".xml", "XML-Datei")
            End If

            If LooksLikeJson(trimmedSource) Then
                Return CreateResult(source, ".json", "JSON-Datei")
            End If

            Dim unfencedCode = DetectUnfencedCode(source)
            ' Lines starting with # count as Markdown headings but are also comments in Python or
            ' shell code. When a code heuristic also matched, the text stays Markdown only if it
            ' still looks like Markdown after those lines are removed. For example, a script with
            ' "# setup" and "import os" loses its only Markdown hit and is saved as .py.
            If LooksLikeMarkdown(source) AndAlso
               (unfencedCode Is Nothing OrElse
                LooksLikeMarkdown(Regex.Replace(source, "(?m)^#.*$", String.Empty))) Then
                Return CreateResult(source, ".md", "Markdown-Datei")
            End If

            If unfencedCode IsNot Nothing Then
                Return unfencedCode
            End If

            Return CreateResult(source, ".txt", "Textdatei")
        End Function

        ''' <summary>
        ''' Accepts a fence label in any case and with extra words. The label is trimmed,
        ''' lower-cased and cut at the first whitespace, comma or semicolon, so "JS title=app.js"
        ''' becomes "js".
        ''' </summary>
        Public Shared Function DetectCode(code As String, language As String) As DetectedSaveContent
            Dim source = If(code, String.Empty)
            Dim normalizedLanguage = Regex.Match(
                (If(language, String.Empty)).Trim().ToLowerInvariant(),
                "^[^\s,;]+").Value

            Select Case normalizedLanguage
                Case "html", "htm", "xhtml"
                    Return CreateResult(source, ".html", "HTML-Datei")
                Case "xml"
                    Return CreateResult(source, ".xml", "XML-Datei")
                Case "xaml"
                    Return CreateResult(source, ".xaml", "XAML-Datei")
                Case "svg"
                    Return CreateResult(source, ".svg", "SVG-Datei")
                Case "vb", "vbnet", "visualbasic", "visual-basic"
                    Return CreateResult(source, ".vb", "VB.NET-Datei")
                Case "cs", "c#", "csharp"
                    Return CreateResult(source, ".cs", "C#-Datei")
                Case "js", "javascript", "jsx", "node"
                    Return CreateResult(source, ".js", "JavaScript-Datei")
                Case "ts", "typescript", "tsx"
                    Return CreateResult(source, ".ts", "TypeScript-Datei")
                Case "ps", "ps1", "powershell", "pwsh"
                    Return CreateResult(source, ".ps1", "PowerShell-Skript")
                Case "py", "python"
                    Return CreateResult(source, ".py", "Python-Datei")
                Case "json", "jsonc"
                    Return CreateResult(source, ".json", "JSON-Datei")
                ' Plain CSS keeps ".css", while the preprocessor dialects keep their own label as
                ' the extension, for example "scss" gives ".scss".
                Case "css", "scss", "sass", "less"
                    Return CreateResult(source,
                                        If(normalizedLanguage = "css", ".css", "." + normalizedLanguage),
                                        "Stylesheet")
                Case "sql", "tsql", "mysql", "pgsql"
                    Return CreateResult(source, ".sql", "SQL-Datei")
                Case "bat", "cmd", "batch"
                    Return CreateResult(source, ".cmd", "Windows-Batchdatei")
                Case "sh", "bash", "shell"
                    Return CreateResult(source, ".sh", "Shell-Skript")
                Case "yaml", "yml"
                    Return CreateResult(source, ".yml", "YAML-Datei")
                Case "ini", "cfg", "config"
                    Return CreateResult(source, ".ini", "INI-Datei")
                Case "c"
                    Return CreateResult(source, ".c", "C-Datei")
                Case "cpp", "c++", "cc"
                    Return CreateResult(source, ".cpp", "C++-Datei")
                Case "java"
                    Return CreateResult(source, ".java", "Java-Datei")
                ' An empty label or one not listed above, for example "rust", falls back to the
                ' keyword heuristics on the code itself and then to plain text.
                Case Else
                    Dim detected = DetectUnfencedCode(source)
                    If detected IsNot Nothing Then
                        Return detected
                    End If

                    Return CreateResult(source, ".txt", "Textdatei")
            End Select
        End Function

        ''' <summary>
        ''' The heuristics run in a fixed order and the first match wins, so text matching several
        ''' patterns gets the earliest type. Returns Nothing when no pattern matches, which callers
        ''' treat as "not code".
        ''' </summary>
        Private Shared Function DetectUnfencedCode(source As String) As DetectedSaveContent
            ' This pattern has no IgnoreCase option, so it needs the capitalised VB keywords;
            ' lower-case C# such as "public class" does not match here and reaches the next test.
            If Regex.IsMatch(source, "(?m)^\s*(?:Imports\s+[A-Za-z]|(?:Public|Private|Friend)?\s*(?:Sub|Function|Class)\b)|\bEnd\s+(?:Sub|Function|Class)\b") Then
                Return CreateResult(source, ".vb", "VB.NET-Datei")
            End If

            If Regex.IsMatch(source, "(?im)^\s*(?:using\s+[A-Za-z][\w.]*\s*;|namespace\s+[A-Za-z]|(?:public|private|internal)\s+(?:static\s+)?class\s+)") Then
                Return CreateResult(source, ".cs", "C#-Datei")
            End If

            If Regex.IsMatch(source, "(?im)^\s*(?:param\s*\(|function\s+[\w-]+|(?:Get|Set|New|Remove|Start|Stop)-[A-Za-z]+)\b|\$[A-Za-z_]\w*\s*=") Then
                Return CreateResult(source, ".ps1", "PowerShell-Skript")
            End If

            If Regex.IsMatch(source, "(?im)^\s*(?:def\s+\w+\s*\(|class\s+\w+.*:|from\s+\S+\s+import\s+|import\s+\w+)") Then
                Return CreateResult(source, ".py", "Python-Datei")
            End If

            ' Singleline mode lets .* span lines, and without Multiline the statement keyword must
            ' open the whole text; for example "SELECT id\nFROM t" matches.
            If Regex.IsMatch(source, "(?is)^\s*(?:SELECT|INSERT|UPDATE|DELETE|CREATE|ALTER|WITH)\b.*\b(?:FROM|INTO|TABLE|SET|AS)\b") Then
                Return CreateResult(source, ".sql", "SQL-Datei")
            End If

            If Regex.IsMatch(source, "(?im)^\s*(?:const|let|var|export|import|async\s+function|function)\s+[A-Za-z_$]") Then
                Return CreateResult(source, ".js", "JavaScript-Datei")
            End If

            Return Nothing
        End Function

        Private Shared Function LooksLikeHtml(value As String) As Boolean
            Return Regex.IsMatch(
                value,
                "^\s*<(?:!doctype\s+html\b|html\b|body\b|main\b|article\b|section\b|div\b|p\b|h[1-6]\b|table\b|form\b)",
                RegexOptions.IgnoreCase)
        End Function

        Private Shared Function LooksLikeXml(value As String) As Boolean
            ' The caller passes trimmed text, so leading whitespace does not hide the "<". Only
            ' text that parses completely with XDocument.Parse counts as XML; a parse failure is
            ' reported as False rather than thrown.
            If Not value.StartsWith("<", StringComparison.Ordinal) Then
                Return False
            End If

            Try
                XDocument.Parse(value)
                Return True
            Catch ex As XmlException
                Return False
            End Try
        End Function

        Private Shared Function LooksLikeJson(value As String) As Boolean
            ' Parsing is attempted only when the first and last characters form a {} or [] pair,
            ' so "[1, 2" is rejected without running the serializer.
            If value.Length < 2 OrElse
               (Not (value.StartsWith("{", StringComparison.Ordinal) AndAlso
                     value.EndsWith("}", StringComparison.Ordinal)) AndAlso
                Not (value.StartsWith("[", StringComparison.Ordinal) AndAlso
                     value.EndsWith("]", StringComparison.Ordinal))) Then
                Return False
            End If

            Try
                ' The result is discarded; only whether DeserializeObject throws decides the
                ' answer, and the two caught exception types map to False.
                Call New JavaScriptSerializer().DeserializeObject(value)
                Return True
            Catch ex As ArgumentException
                Return False
            Catch ex As InvalidOperationException
                Return False
            End Try
        End Function

        Private Shared Function LooksLikeMarkdown(value As String) As Boolean
            ' The (?m) flag covers every alternative, so each ^ matches at any line start: fences,
            ' headings, list bullets, numbered items, links and bold text.
            Return Regex.IsMatch(
                value,
                "(?m)^\s*```|^#{1,6}\s+|^\s*[-*+]\s+|^\s*\d+[.)]\s+|\[[^\]]+\]\([^)]+\)|\*\*[^*]+\*\*")
        End Function

        Private Shared Function CreateResult(content As String, extension As String, description As String) As DetectedSaveContent
            ' A Nothing extension becomes ".txt", and a missing dot is added, so "py" and ".py"
            ' give the same result.
            Dim normalizedExtension = If(extension, ".txt").Trim()
            If Not normalizedExtension.StartsWith(".", StringComparison.Ordinal) Then
                normalizedExtension = "." + normalizedExtension
            End If

            Return New DetectedSaveContent With
                   {
                       .Content = If(content, String.Empty),
                       .Extension = normalizedExtension,
                       .Filter = description + " (*" + normalizedExtension + ")|*" + normalizedExtension + "|Alle Dateien (*.*)|*.*",
                       .SuggestedFileName = "LMChatter_" + DateTime.Now.ToString("yyyyMMdd_HHmmss") + normalizedExtension
                   }
        End Function

    End Class

End Namespace
