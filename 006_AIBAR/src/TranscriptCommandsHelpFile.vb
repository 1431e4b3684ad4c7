' Builds the voice-command help page and returns what is needed to open it. The method reads the
' HTML template from the program folder. When a rules file is given, it reads that file's rule
' document as XML. It passes both to TranscriptCommandsHelpRenderer and writes the result to a
' cache file named after a hash of the rules path. The file is first written under a temporary
' name and then moved over the cache file. The caller starts the returned ProcessStartInfo to show
' the page in the default HTML handler.
Option Strict On
Option Explicit On

Imports System.Diagnostics
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml
Imports System.Xml.Serialization
Imports BeltaNor

''' <summary>
''' Kapselt das Dateisystem- und Prozessverhalten der Sprachbefehlshilfe.
''' Reine Textdarstellung bleibt in <see cref="TranscriptCommandsHelpRenderer"/>.
''' </summary>
Friend NotInheritable Class TranscriptCommandsHelpFile

    Public Const TemplateFileName As String = "TranscriptCommandsHelp.html"

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Rendert die Regeldatei in eine kontextspezifische Cachedatei und liefert die Startinformationen zum Öffnen.
    ''' </summary>
    Public Shared Function CreateStartInfo(startupDirectory As String, cacheDirectory As String, rulesFilePath As String) As ProcessStartInfo
        ' All paths must be absolute drive or UNC paths; an empty rules path is allowed and
        ' produces the general page without a command list.
        Dim appDirectory As String = RequireAbsolutePath(startupDirectory, "Programmverzeichnis")
        Dim targetDirectory As String = RequireAbsolutePath(cacheDirectory, "Hilfe-Cacheverzeichnis")
        Dim selectedRules As String = If(String.IsNullOrWhiteSpace(rulesFilePath), String.Empty, RequireAbsolutePath(rulesFilePath, "Regeldatei"))

        Dim template As String = File.ReadAllText(Path.Combine(appDirectory, TemplateFileName), Encoding.UTF8)

        ' An empty document is the default, so the renderer gets its rules even when no rules file
        ' is used.
        Dim document As New TranscriptRuleDocument()
        If selectedRules.Length > 0 Then
            ' Forbidding DTDs and clearing the resolver keeps the parser from expanding or
            ' fetching external entities.
            Dim settings As New XmlReaderSettings() With {
                .DtdProcessing = DtdProcessing.Prohibit,
                .XmlResolver = Nothing
            }
            ' The share flags let other processes keep the rules file open for writing or deleting
            ' while it is read.
            Using stream As New FileStream(selectedRules, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete)
                Using reader As XmlReader = XmlReader.Create(stream, settings)
                    document = TryCast(New XmlSerializer(GetType(TranscriptRuleDocument)).Deserialize(reader), TranscriptRuleDocument)
                End Using
            End Using
            ' TryCast gives Nothing when the result is not a rule document; that is turned into a
            ' clear error, not a null reference later.
            If document Is Nothing Then Throw New InvalidDataException("Die Sprachbefehle konnten nicht aus der Regeldatei gelesen werden.")
        End If

        Dim helpContent As String = TranscriptCommandsHelpRenderer.Render(template, document.Rules, selectedRules)

        ' Zwei Regeldateien können denselben Dateinamen in unterschiedlichen Ordnern haben.
        Dim markerRuleSource As String = If(selectedRules.Length = 0, "general", selectedRules.ToUpperInvariant())
        ' The lower-case hex SHA-256 of the upper-cased full path (64 characters) gives each rules
        ' file its own cache name, while paths differing only in letter case share one file.
        Dim ruleSourceKey As String
        Using sha256 As SHA256 = SHA256.Create()
            ruleSourceKey = BitConverter.ToString(sha256.ComputeHash(Encoding.UTF8.GetBytes(markerRuleSource))) _
                .Replace("-", String.Empty).ToLowerInvariant()
        End Using

        Directory.CreateDirectory(targetDirectory)
        Dim cacheFile As String = Path.Combine(targetDirectory, "TranscriptCommands-" & ruleSourceKey & ".html")
        ' A unique temporary name in the same folder keeps the final replace on one volume and
        ' stops parallel calls from overwriting each other's half-written files.
        Dim temporaryFile As String = cacheFile & "." & Guid.NewGuid().ToString("N") & ".tmp"
        Try
            ' UTF-8 is written without a byte order mark.
            File.WriteAllText(temporaryFile, helpContent, New UTF8Encoding(False))
            Try
                If File.Exists(cacheFile) Then
                    ' Readers only ever see the old complete page or the new one, never a partly
                    ' written file.
                    File.Replace(temporaryFile, cacheFile, Nothing)
                Else
                    File.Move(temporaryFile, cacheFile)
                End If
            Catch ex As IOException
                ' If replacing or moving fails with an IO error, or the platform lacks
                ' File.Replace, an overwriting copy is used instead.
                File.Copy(temporaryFile, cacheFile, True)
            Catch ex As PlatformNotSupportedException
                File.Copy(temporaryFile, cacheFile, True)
            End Try
        Finally
            ' Removes the temporary file after a copy fallback or a failed write; after a
            ' successful move or replace it no longer exists.
            If File.Exists(temporaryFile) Then File.Delete(temporaryFile)
        End Try

        ' Shell execution opens the HTML file with the program registered for it, not as an
        ' executable.
        Return New ProcessStartInfo() With {
            .FileName = cacheFile,
            .Arguments = String.Empty,
            .UseShellExecute = True
        }
    End Function

    ''' <summary>
    ''' Returns the full normalized path, so "C:/a/../b.xml" becomes "C:\b.xml"; a relative path
    ''' such as "rules\a.xml" throws.
    ''' </summary>
    Private Shared Function RequireAbsolutePath(value As String, label As String) As String
        ' Surrounding whitespace and quotes are stripped, and forward slashes become the platform's
        ' separator (backslashes on Windows), before the checks run.
        Dim cleaned As String = (If(value, String.Empty)).Trim().Trim(""""c).Replace("/"c, Path.DirectorySeparatorChar)
        ' This rejects \\?\ and \\.\ prefixes, anything that is not drive-rooted or
        ' \\server\share (or rooted at / where that is the separator), and any colon after the
        ' drive letter, e.g. "C:\a.txt:s".
        If cleaned.StartsWith("\\?\", StringComparison.Ordinal) OrElse
           cleaned.StartsWith("\\.\", StringComparison.Ordinal) OrElse
           Not (Regex.IsMatch(cleaned, "\A(?:[A-Za-z]:\\|\\\\[^\\]+\\[^\\]+(?:\\|$))",
                             RegexOptions.CultureInvariant) OrElse Path.DirectorySeparatorChar = "/"c AndAlso cleaned.StartsWith("/", StringComparison.Ordinal)) OrElse
           cleaned.IndexOf(":"c, If(cleaned.Length > 1 AndAlso cleaned(1) = ":"c, 2, 0)) >= 0 Then
            Throw New ArgumentException(label & " muss ein absoluter Laufwerks- oder UNC-Pfad sein.")
        End If
        Return Path.GetFullPath(cleaned)
    End Function

End Class
