' Turns PDF bytes into one JPEG per page by running the external pdftoppm tool in a throwaway
' temporary folder, and returns the images as RenderedPdfPage items numbered from 1. RenderAsync
' moves the work onto the thread pool. Render first checks a process-wide cache keyed by the
' SHA-256 of the PDF; on a miss it locates the tool, runs it, reads the images in page order and
' enforces page and size limits before caching. The cache and its byte total are static state
' guarded by CacheLock. Tool failures become exceptions carrying a trimmed diagnostic text.
Imports System.Globalization
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions

Namespace Services

    ''' <summary>
    ''' Immutable result item; a null image becomes an empty array, and since only the constructor
    ''' sets Data it is never Nothing.
    ''' </summary>
    Public NotInheritable Class RenderedPdfPage

        Public Sub New(pageNumber As Integer, data As Byte())
            Me.PageNumber = pageNumber
            Me.Data = If(data, Array.Empty(Of Byte)())
        End Sub

        Public ReadOnly Property PageNumber As Integer
        Public ReadOnly Property Data As Byte()

    End Class

    Public NotInheritable Class PdfPageImageRenderer

        Private Const RenderDpi As Integer = 144
        ''' <summary>
        ''' pdftoppm is asked for one page more than this, so the presence of a 51st image shows the
        ''' document is too long without rendering the rest.
        ''' </summary>
        Private Const MaximumPages As Integer = 50
        ''' <summary>
        ''' Limit on the combined size of all page images of one document, checked while the files
        ''' are read.
        ''' </summary>
        Private Const MaximumRenderedBytes As Long = 40 * 1024 * 1024
        Private Const MaximumCacheBytes As Long = 128 * 1024 * 1024

        Private Shared ReadOnly CacheLock As New Object()
        Private Shared ReadOnly PageCache As New Dictionary(Of String, List(Of Byte()))(StringComparer.Ordinal)
        ''' <summary>
        ''' Sum of the image bytes currently held in PageCache; it is read and written only under
        ''' CacheLock.
        ''' </summary>
        Private Shared CacheBytes As Long

        Private Sub New()
        End Sub

        ''' <summary>
        ''' The input is checked before Task.Run, so an empty PDF fails at the call itself rather
        ''' than inside the returned task; a token that is already cancelled ends the task as
        ''' cancelled without rendering.
        ''' </summary>
        Public Shared Function RenderAsync(pdfData As Byte(), cancellationToken As Threading.CancellationToken) As Task(Of IReadOnlyList(Of RenderedPdfPage))
            If pdfData Is Nothing OrElse pdfData.Length = 0 Then
                Throw New IO.InvalidDataException("Die PDF-Datei enthält keine Daten.")
            End If

            Return Task.Run(Of IReadOnlyList(Of RenderedPdfPage))(
                Function() Render(pdfData, cancellationToken),
                cancellationToken)
        End Function

        Private Shared Function Render(pdfData As Byte(), cancellationToken As Threading.CancellationToken) As IReadOnlyList(Of RenderedPdfPage)
            cancellationToken.ThrowIfCancellationRequested()

            ' Identical bytes give the same key, so a PDF sent again reuses its pages without
            ' starting the tool.
            Dim hash = CalculateHash(pdfData)

            Dim cached = GetCachedPages(hash)
            If cached IsNot Nothing Then
                Return ToResult(cached)
            End If

            Dim pdftoppmPath = ResolvePdfToPpmPath()

            ' A GUID-named folder per call keeps concurrent renderings from sharing files; the
            ' Finally removes it after success, failure or cancellation.
            Dim workingDirectory = Path.Combine(
                Path.GetTempPath(),
                "LM_SUITE_PDF_" & Guid.NewGuid().ToString("N"))
            Directory.CreateDirectory(workingDirectory)

            Try
                Dim pdfPath = Path.Combine(workingDirectory, "document.pdf")
                Dim outputPrefix = Path.Combine(workingDirectory, "page")

                IO.File.WriteAllBytes(pdfPath, pdfData)

                ' Requests JPEG output at 144 dpi for pages 1 to 51, written into the working
                ' folder under the page prefix with a page number appended.
                Dim processArguments =
                    "-jpeg -r " & RenderDpi.ToString(Globalization.CultureInfo.InvariantCulture) &
                    " -f 1 -l " & (MaximumPages + 1).ToString(Globalization.CultureInfo.InvariantCulture) &
                    " " & QuoteArgument(pdfPath) &
                    " " & QuoteArgument(outputPrefix)

                Dim result = RunProcess(pdftoppmPath, processArguments, workingDirectory, cancellationToken)
                If result.ExitCode <> 0 Then
                    Throw New InvalidOperationException("Die PDF-Datei konnte nicht in Seitenbilder umgewandelt werden. " & ProcessFailureText(result))
                End If

                ' Sorting by the parsed number keeps page-10 after page-9, which a plain name sort
                ' would not; names without a number go last, ordered by name.
                Dim imagePaths = Directory.GetFiles(workingDirectory, "page-*.jpg", SearchOption.TopDirectoryOnly) _
                    .OrderBy(Function(path) PageNumber(path)) _
                    .ThenBy(Function(path) path, StringComparer.OrdinalIgnoreCase) _
                    .ToList()

                If imagePaths.Count = 0 Then
                    Throw New IO.InvalidDataException("Die PDF-Datei enthält keine lesbare Seite oder ist kennwortgeschützt.")
                End If

                ' Example: a 60-page PDF yields pages 1 to 51, so 51 files trip this check, while
                ' a 50-page PDF passes.
                If imagePaths.Count > MaximumPages Then
                    Throw New IO.InvalidDataException(String.Format("Die PDF-Datei hat mehr als {0} Seiten. Bitte das Dokument teilen und die Teile einzeln senden.", MaximumPages))
                End If

                Dim pages = New List(Of Byte())(imagePaths.Count)
                Dim totalBytes As Long

                ' The running total stops reading as soon as 40 MB is passed, so an oversized
                ' document fails before all of its pages are held in memory.
                For Each imagePath In imagePaths
                    cancellationToken.ThrowIfCancellationRequested()

                    Dim pageBytes = IO.File.ReadAllBytes(imagePath)
                    totalBytes += pageBytes.Length

                    If totalBytes > MaximumRenderedBytes Then
                        Throw New IO.InvalidDataException("Die umgewandelten PDF-Seiten überschreiten 40 MB. Bitte das Dokument verkleinern oder teilen.")
                    End If

                    pages.Add(pageBytes)
                Next

                ' Only a fully successful rendering is cached; the cached byte arrays are the same
                ' ones wrapped in the returned pages.
                AddToCache(hash, pages)
                Return ToResult(pages)
            Finally
                ' DeleteTemporaryFolder swallows its own IO and access errors, so cleanup cannot
                ' replace the real result or exception.
                DeleteTemporaryFolder(workingDirectory)
            End Try
        End Function

        ''' <summary>
        ''' Probes the bundled folders beside the executable (two spellings, two layouts), the
        ''' executable folder itself, two build-output folders four levels up, and then every PATH
        ''' entry. The first existing file wins; if none exists, FileNotFoundException is thrown.
        ''' </summary>
        Private Shared Function ResolvePdfToPpmPath() As String
            Dim installDirectory = AppDomain.CurrentDomain.BaseDirectory
            Dim candidates As New List(Of String) From {
                Path.Combine(installDirectory, "TOOLS", "poppler", "Library", "bin", "pdftoppm.exe"),
                Path.Combine(installDirectory, "Tools", "Poppler", "Library", "bin", "pdftoppm.exe"),
                Path.Combine(installDirectory, "Tools", "Poppler", "bin", "pdftoppm.exe"),
                Path.Combine(installDirectory, "pdftoppm.exe")
            }

            ' Während der Entwicklung in Visual Studio liefert BaseDirectory den
            ' debug-Ordner des Projekts LMChatter. Das Poppler-Werkzeug liegt im
            ' vollständigen Agenten-Release daneben. Diese Repository-Pfade machen
            ' lokale Tests möglich, ohne einen separaten Produktionscode zu pflegen.
            Try
                ' A failure to resolve this path only drops the two extra candidates instead of
                ' aborting the search.
                Dim repositoryDirectory = Path.GetFullPath(Path.Combine(installDirectory, "..", "..", "..", ".."))
                candidates.Add(Path.Combine(repositoryDirectory, "LMAgent", "LM_AGENT", "bin", "Release", "TOOLS", "poppler", "Library", "bin", "pdftoppm.exe"))
                candidates.Add(Path.Combine(repositoryDirectory, "LMAgent", "LM_AGENT", "bin", "Debug", "TOOLS", "poppler", "Library", "bin", "pdftoppm.exe"))
            Catch ex As ArgumentException
            Catch ex As NotSupportedException
            End Try

            ' Case-insensitive de-duplication avoids probing the same file twice when two
            ' spellings differ only in case.
            For Each candidate In candidates.Distinct(StringComparer.OrdinalIgnoreCase)
                If IO.File.Exists(candidate) Then
                    Return Path.GetFullPath(candidate)
                End If
            Next

            Dim pathVariable = Environment.GetEnvironmentVariable("PATH")
            If Not String.IsNullOrWhiteSpace(pathVariable) Then
                For Each pathEntry In pathVariable.Split(Path.PathSeparator)
                    ' Quotes around a PATH entry are stripped so that a quoted folder is probed
                    ' like a plain one.
                    Dim normalizedPathEntry = pathEntry.Trim().Trim(Convert.ToChar(34))
                    If normalizedPathEntry.Length = 0 Then Continue For

                    Dim candidate = Path.Combine(normalizedPathEntry, "pdftoppm.exe")
                    If IO.File.Exists(candidate) Then
                        Return Path.GetFullPath(candidate)
                    End If
                Next
            End If

            Throw New IO.FileNotFoundException("Für lokale PDF-Bildeingaben wurde 'pdftoppm.exe' nicht gefunden. Installieren Sie die LM-SUITE mit dem Ordner TOOLS\poppler oder kopieren Sie diesen Ordner neben die Programmdateien.", "pdftoppm.exe")
        End Function

        ''' <summary>
        ''' Runs the tool hidden, captures both output streams as UTF-8 and polls every 100 ms so
        ''' that a cancellation can kill the process; returns the exit code and both full output
        ''' texts.
        ''' </summary>
        Private Shared Function RunProcess(executablePath As String, arguments As String, workingDirectory As String, cancellationToken As Threading.CancellationToken) As ProcessResult
            Dim startInfo As New ProcessStartInfo(executablePath) With {
                .Arguments = arguments,
                .WorkingDirectory = workingDirectory,
                .UseShellExecute = False,
                .CreateNoWindow = True,
                .RedirectStandardOutput = True,
                .RedirectStandardError = True,
                .StandardOutputEncoding = Encoding.UTF8,
                .StandardErrorEncoding = Encoding.UTF8
            }

            Dim executableDirectory = Path.GetDirectoryName(executablePath)
            Dim pathVariable = startInfo.EnvironmentVariables("PATH")
            ' Prepending the tool's folder to the child's PATH adds that folder to the places
            ' searched for the tool's libraries and helpers.
            startInfo.EnvironmentVariables("PATH") = executableDirectory & Path.PathSeparator & If(pathVariable, String.Empty)

            Using process As New Global.System.Diagnostics.Process()
                process.StartInfo = startInfo

                If Not process.Start() Then
                    Throw New InvalidOperationException("pdftoppm.exe konnte nicht gestartet werden.")
                End If

                ' Both streams are drained asynchronously while the code waits; reading them only
                ' after exit could block once a pipe buffer fills.
                Dim output = process.StandardOutput.ReadToEndAsync()
                Dim errors = process.StandardError.ReadToEndAsync()

                While Not process.WaitForExit(100)
                    If cancellationToken.IsCancellationRequested Then
                        Try
                            ' Kill can fail if the process has just ended; that is ignored,
                            ' because the cancellation is thrown right after in either case.
                            process.Kill()
                        Catch ex As InvalidOperationException
                        End Try
                        cancellationToken.ThrowIfCancellationRequested()
                    End If
                End While

                process.WaitForExit()
                Return New ProcessResult(process.ExitCode, output.GetAwaiter().GetResult(), errors.GetAwaiter().GetResult())
            End Using
        End Function

        ''' <summary>
        ''' The Base64 form of the SHA-256 of the whole PDF serves as the cache key.
        ''' </summary>
        Private Shared Function CalculateHash(data As Byte()) As String
            Using hash = SHA256.Create()
                Return Convert.ToBase64String(hash.ComputeHash(data))
            End Using
        End Function

        Private Shared Function GetCachedPages(key As String) As List(Of Byte())
            SyncLock CacheLock
                Dim pages As List(Of Byte()) = Nothing
                If PageCache.TryGetValue(key, pages) Then
                    Return pages
                End If
            End SyncLock

            Return Nothing
        End Function

        ''' <summary>
        ''' A rendering above the cap is never cached. A key already present is left alone, so two
        ''' concurrent renderings of one PDF are counted once. If the new entry would push the total
        ''' past 128 MB, the whole cache is dropped: 100 MB cached plus 30 MB new gives 130 MB, so
        ''' the cache is cleared and then holds only the new 30 MB.
        ''' </summary>
        Private Shared Sub AddToCache(key As String, pages As List(Of Byte()))
            Dim totalBytes = pages.Sum(Function(page) CLng(page.Length))
            If totalBytes > MaximumCacheBytes Then Return

            SyncLock CacheLock
                If PageCache.ContainsKey(key) Then
                    Return
                End If

                If CacheBytes + totalBytes > MaximumCacheBytes Then
                    PageCache.Clear()
                    CacheBytes = 0
                End If

                PageCache(key) = pages
                CacheBytes += totalBytes
            End SyncLock
        End Sub

        ''' <summary>
        ''' Page numbers come from the list position, starting at 1, not from the file names.
        ''' </summary>
        Private Shared Function ToResult(pages As IEnumerable(Of Byte())) As IReadOnlyList(Of RenderedPdfPage)
            Return pages _
                .Select(Function(data, index) New RenderedPdfPage(index + 1, data)) _
                .ToList()
        End Function

        ''' <summary>
        ''' Wraps the value in double quotes so that paths containing spaces stay a single argument.
        ''' </summary>
        Private Shared Function QuoteArgument(value As String) As String
            Dim quoteCharacter = Convert.ToChar(34).ToString()
            Return quoteCharacter & If(value, String.Empty) & quoteCharacter
        End Function

        ''' <summary>
        ''' Reads the digits after the final hyphen of the name without extension, so page-07.jpg
        ''' gives 7. A name without that pattern, or a number too large to parse, gives
        ''' Integer.MaxValue and sorts last.
        ''' </summary>
        Private Shared Function PageNumber(fileName As String) As Integer
            Dim match = Regex.Match(Path.GetFileNameWithoutExtension(fileName), "-(\d+)$")
            Dim number As Integer
            If match.Success AndAlso Integer.TryParse(match.Groups(1).Value, NumberStyles.Integer, CultureInfo.InvariantCulture, number) Then
                Return number
            End If

            Return Integer.MaxValue
        End Function

        ''' <summary>
        ''' Uses the first text unless it is blank, trims it, cuts it to 1000 characters plus an
        ''' ellipsis, and falls back to a fixed message when nothing remains.
        ''' </summary>
        Private Shared Function DiagnosticText(primary As String, secondary As String) As String
            Dim text = If(String.IsNullOrWhiteSpace(primary), secondary, primary)
            text = If(text, String.Empty).Trim()
            If text.Length > 1000 Then
                text = text.Substring(0, 1000) & "…"
            End If

            Return If(text.Length = 0, "Das Werkzeug lieferte keine Fehlerbeschreibung.", text)
        End Function

        ''' <summary>
        ''' The exit code is reinterpreted as unsigned so it can be shown as eight hex digits; for
        ''' example, -1 becomes 0xFFFFFFFF. The two status values checked here replace the tool's
        ''' text with a fixed explanation about missing or mismatched Poppler libraries.
        ''' </summary>
        Private Shared Function ProcessFailureText(result As ProcessResult) As String
            Dim exitCode = CUInt(result.ExitCode And &HFFFFFFFFL)
            Dim diagnostic = DiagnosticText(result.StandardError, result.StandardOutput)

            If exitCode = &HC0000135UI Then
                diagnostic = "Eine benötigte Poppler-DLL wurde nicht gefunden. Der vollständige Ordner TOOLS\poppler muss zusammen mit der Anwendung ausgeliefert werden."
            ElseIf exitCode = &HC000007BUI Then
                diagnostic = "Poppler oder eine seiner DLLs hat nicht die zur Anwendung passende Architektur. Bitte den vollständigen mitgelieferten x64-Poppler-Ordner verwenden."
            End If

            Return $"Exitcode {result.ExitCode} (0x{exitCode:X8}): {diagnostic}"
        End Function

        ''' <summary>
        ''' Only IO and access errors are ignored; in those cases the folder may remain in the temp
        ''' directory.
        ''' </summary>
        Private Shared Sub DeleteTemporaryFolder(folder As String)
            Try
                If Directory.Exists(folder) Then
                    Directory.Delete(folder, True)
                End If
            Catch ex As IO.IOException
            Catch ex As UnauthorizedAccessException
            End Try
        End Sub

        ''' <summary>
        ''' Holds the exit code and the captured stream texts; null texts become empty strings.
        ''' </summary>
        Private NotInheritable Class ProcessResult
            Public Sub New(exitCode As Integer, standardOutput As String, standardError As String)
                Me.ExitCode = exitCode
                Me.StandardOutput = If(standardOutput, String.Empty)
                Me.StandardError = If(standardError, String.Empty)
            End Sub

            Public ReadOnly Property ExitCode As Integer
            Public ReadOnly Property StandardOutput As String
            Public ReadOnly Property StandardError As String
        End Class

    End Class
End Namespace
