Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web.Script.Serialization
Imports LMChatter.Models

Namespace Services
''' <summary>
''' Speichert und laedt Chats jeweils als eigene JSON-Datei im LMSuite-Datenverzeichnis.
''' </summary>
Public NotInheritable Class ChatHistoryService
    ''' <summary>
    ''' Passed to the serializer as MaxJsonLength, so it caps JSON length in characters for both
    ''' reading and writing.
    ''' </summary>
    Private Const MaximumJsonLength As Integer = 167772160
    Private ReadOnly _directoryPath As String
    ''' <summary>
    ''' Shared rather than per instance, so two services pointing at the same directory still cannot
    ''' interleave writes.
    ''' </summary>
    Private Shared ReadOnly SyncRoot As New Object()
    Private Shared ReadOnly Serializer As New JavaScriptSerializer() With {
        .MaxJsonLength = MaximumJsonLength,
        .RecursionLimit = 256
    }

    ''' <summary>
    ''' A blank argument falls back to the suite-wide history folder; otherwise the path is made
    ''' absolute once and reused for every file name.
    ''' </summary>
    Public Sub New(Optional directoryPath As String = Nothing)
        _directoryPath = If(String.IsNullOrWhiteSpace(directoryPath),
            GetHistoryDirectoryPath(),
            Path.GetFullPath(directoryPath))
    End Sub

    Public Function ListSummaries() As List(Of ChatHistorySummary)
        Dim summaries As New List(Of ChatHistorySummary)()
        Dim directoryPath = _directoryPath

        If Not Directory.Exists(directoryPath) Then
            Return summaries
        End If

        ' Reading happens under the lock so a summary file is never read while Save is halfway
        ' through replacing it.
        SyncLock SyncRoot
            For Each summaryPath In Directory.EnumerateFiles(directoryPath, "*.meta.json", SearchOption.TopDirectoryOnly)
                Try
                    Dim summary = Serializer.Deserialize(Of ChatHistorySummary)(File.ReadAllText(summaryPath, Encoding.UTF8))
                    ' Summaries whose id is not 32 hex digits are skipped, so the list never
                    ' offers an id that Load or Delete would reject.
                    If summary IsNot Nothing AndAlso IsValidId(summary.Id) Then
                        PrepareSummary(summary)
                        summaries.Add(summary)
                    End If
                Catch ex As Exception When TypeOf ex Is IOException OrElse
                                       TypeOf ex Is UnauthorizedAccessException OrElse
                                       TypeOf ex Is InvalidOperationException OrElse
                                       TypeOf ex Is ArgumentException
                    ' Einzelne defekte Metadaten sollen die Chatliste nicht verhindern.
                End Try
            Next
        End SyncLock

        ' UpdatedUtc is written in round-trip format, so comparing the strings ordinally puts the
        ' most recently saved chats first without parsing them.
        Return summaries _
            .OrderByDescending(Function(item) item.UpdatedUtc, StringComparer.OrdinalIgnoreCase) _
            .ToList()
    End Function

    Public Function Load(chatId As String) As ChatHistoryDocument
        If Not IsValidId(chatId) Then
            Throw New InvalidDataException("Die Chat-ID ist ungültig.")
        End If

        Dim chatPath = DocumentPath(chatId)
        ' A missing file gets its own exception type, separate from an invalid id or a corrupt
        ' file.
        If Not File.Exists(chatPath) Then
            Throw New FileNotFoundException("Der ausgewählte Chat wurde nicht gefunden.", chatPath)
        End If

        SyncLock SyncRoot
            ' Serializer and IO exceptions are not caught here and pass to the caller, unlike in
            ' ListSummaries.
            Dim document = Serializer.Deserialize(Of ChatHistoryDocument)(File.ReadAllText(chatPath, Encoding.UTF8))
            If document Is Nothing Then
                Throw New InvalidDataException("Die Chatdatei ist leer oder beschädigt.")
            End If

            ' Normalizing on load also applies the 250-message limit, so an oversized file fails
            ' here with InvalidDataException.
            NormalizeDocument(document)
            Return document
        End SyncLock
    End Function

    Public Function Save(document As ChatHistoryDocument) As ChatHistorySummary
        If document Is Nothing Then
            Throw New ArgumentNullException(NameOf(document))
        End If

        ' Normalization runs before the id check because it trims and lowercases the id, and
        ' BuildSummary relies on the non-null roles and lists it leaves behind.
        NormalizeDocument(document)
        If Not IsValidId(document.Id) Then
            ' An invalid or empty id becomes a new GUID in N format (32 hex digits), which
            ' IsValidId accepts, so the document is saved as a new chat.
            document.Id = Guid.NewGuid().ToString("N")
        End If
        If String.IsNullOrWhiteSpace(document.CreatedUtc) Then
            document.CreatedUtc = DateTime.UtcNow.ToString("o", CultureInfo.InvariantCulture)
        End If
        document.UpdatedUtc = DateTime.UtcNow.ToString("o", CultureInfo.InvariantCulture)
        If String.IsNullOrWhiteSpace(document.Title) Then
            document.Title = "Neue Unterhaltung"
        End If

        Directory.CreateDirectory(_directoryPath)

        ' The summary is built outside the lock from the already normalized document; the document
        ' file is then written before its metadata.
        Dim summary = BuildSummary(document)
        SyncLock SyncRoot
            WriteJsonAtomic(DocumentPath(document.Id), document)
            WriteJsonAtomic(MetadataPath(document.Id), summary)
        End SyncLock
        Return summary
    End Function

    Public Sub Delete(chatId As String)
        If Not IsValidId(chatId) Then
            Throw New InvalidDataException("Die Chat-ID ist ungültig.")
        End If

        SyncLock SyncRoot
            DeleteIfPresent(DocumentPath(chatId))
            DeleteIfPresent(MetadataPath(chatId))
        End SyncLock
    End Sub

    Public Shared Function GetHistoryDirectoryPath() As String
        Return Path.Combine(SuiteStorageService.GetDirectoryPath(), "ChatHistory")
    End Function

    Private Shared Function BuildSummary(document As ChatHistoryDocument) As ChatHistorySummary
        Dim firstUserMessage = document.Messages _
            .FirstOrDefault(Function(item) item.Role.Equals("user", StringComparison.OrdinalIgnoreCase))
        ' The preview is the first user message with its whitespace collapsed; if that text is
        ' empty, the first attachment's name is used instead.
        Dim preview = If(firstUserMessage Is Nothing, String.Empty, CollapseWhitespace(firstUserMessage.Content))
        If preview.Length = 0 AndAlso firstUserMessage IsNot Nothing AndAlso firstUserMessage.Attachments.Count > 0 Then
            preview = "Anhang: " & firstUserMessage.Attachments(0).FileName
        End If
        ' Example: a 200-character preview keeps 117 characters, loses any trailing spaces and
        ' gets "..." appended, so it is at most 120 characters long.
        If preview.Length > 120 Then
            preview = preview.Substring(0, 117).TrimEnd() & "..."
        End If

        Dim summary As New ChatHistorySummary() With {
            .Id = document.Id,
            .Title = document.Title,
            .Source = document.Source,
            .ModelDisplayName = document.ModelDisplayName,
            .UpdatedUtc = document.UpdatedUtc,
            .Preview = preview,
            .MessageCount = document.Messages.Count
        }
        PrepareSummary(summary)
        Return summary
    End Function

    Private Shared Sub PrepareSummary(summary As ChatHistorySummary)
        Dim updatedUtc As DateTime
        ' RoundtripKind keeps the UTC kind from the "o" string, so ToLocalTime shifts it
        ' correctly; text that cannot be parsed is shown unchanged.
        If DateTime.TryParse(summary.UpdatedUtc, CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind, updatedUtc) Then
            summary.UpdatedDisplay = updatedUtc.ToLocalTime().ToString("dd.MM.yyyy HH:mm", CultureInfo.CurrentCulture)
        Else
            summary.UpdatedDisplay = summary.UpdatedUtc
        End If
    End Sub

    ''' <summary>
    ''' Replaces every null with a default and truncates text fields, so saved files never hold
    ''' nulls and later code can skip null checks.
    ''' </summary>
    Private Shared Sub NormalizeDocument(document As ChatHistoryDocument)
        document.Id = If(document.Id, String.Empty).Trim().ToLowerInvariant()
        document.Title = LimitText(CollapseWhitespace(document.Title), 100)
        document.Source = LimitText(If(document.Source, String.Empty).Trim(), 40)
        document.ModelProfile = LimitText(If(document.ModelProfile, String.Empty).Trim(), 160)
        document.ModelDisplayName = LimitText(If(document.ModelDisplayName, String.Empty).Trim(), 160)
        document.Reasoning = LimitText(If(document.Reasoning, String.Empty).Trim(), 80)

        If document.Messages Is Nothing Then
            document.Messages = New List(Of ChatHistoryMessageData)()
        End If
        ' Throws instead of truncating, so Save and Load both reject a chat with more than 250
        ' messages.
        If document.Messages.Count > 250 Then
            Throw New InvalidDataException("Ein gespeicherter Chat darf höchstens 250 Nachrichten enthalten.")
        End If

        For Each message In document.Messages
            message.Role = If(message.Role, String.Empty).Trim().ToLowerInvariant()
            ' Any role outside the four known values, including an empty one, is stored as
            ' "system".
            If Not {"user", "assistant", "system", "error"}.Contains(message.Role) Then
                message.Role = "system"
            End If

            message.Content = If(message.Content, String.Empty)
            ' Content is defaulted first, so a missing ContextContent becomes a copy of the
            ' content and not an empty string.
            message.ContextContent = If(message.ContextContent, message.Content)
            message.Reasoning = If(message.Reasoning, String.Empty)
            If String.IsNullOrWhiteSpace(message.TimestampUtc) Then
                message.TimestampUtc = DateTime.UtcNow.ToString("o", CultureInfo.InvariantCulture)
            End If

            If message.Attachments Is Nothing Then
                message.Attachments = New List(Of ChatHistoryFileData)()
            End If
            If message.Files Is Nothing Then
                message.Files = New List(Of ChatHistoryFileData)()
            End If
            NormalizeFiles(message.Attachments)
            NormalizeFiles(message.Files)
        Next
    End Sub

    Private Shared Sub NormalizeFiles(files As IEnumerable(Of ChatHistoryFileData))
        For Each file In files
            ' The name is truncated first and then reduced to its last path segment, so a stored
            ' name cannot carry directory parts.
            file.FileName = Path.GetFileName(LimitText(If(file.FileName, String.Empty), 180))
            file.MimeType = LimitText(If(file.MimeType, "application/octet-stream"), 120)
            file.Base64Data = If(file.Base64Data, String.Empty)
            file.SourceUrl = LimitText(If(file.SourceUrl, String.Empty), 2048)
        Next
    End Sub

    ''' <summary>
    ''' The JSON is written to a uniquely named file in the same folder first, so the target is
    ''' swapped in only after the write has finished.
    ''' </summary>
    Private Shared Sub WriteJsonAtomic(path As String, value As Object)
        Dim temporaryPath = path & "." & Guid.NewGuid().ToString("N") & ".tmp"
        Dim json = Serializer.Serialize(value)
        File.WriteAllText(temporaryPath, json, New UTF8Encoding(False))

        Try
            If File.Exists(path) Then
                Try
                    ' If File.Replace is unsupported or fails with an IOException, the code
                    ' deletes the target and moves the new file in, which briefly leaves no file
                    ' at the path.
                    File.Replace(temporaryPath, path, Nothing)
                Catch ex As PlatformNotSupportedException
                    File.Delete(path)
                    File.Move(temporaryPath, path)
                Catch ex As IOException
                    File.Delete(path)
                    File.Move(temporaryPath, path)
                End Try
            Else
                File.Move(temporaryPath, path)
            End If
        Finally
            ' Removes the temporary file if it was left behind because the replace or move failed.
            If File.Exists(temporaryPath) Then
                File.Delete(temporaryPath)
            End If
        End Try
    End Sub

    Private Shared Sub DeleteIfPresent(path As String)
        If File.Exists(path) Then
            File.Delete(path)
        End If
    End Sub

    ''' <summary>
    ''' The id is lowercased, so ids that differ only in case refer to the same pair of files.
    ''' </summary>
    Private Function DocumentPath(chatId As String) As String
        Return Path.Combine(_directoryPath, chatId.ToLowerInvariant() & ".chat.json")
    End Function

    Private Function MetadataPath(chatId As String) As String
        Return Path.Combine(_directoryPath, chatId.ToLowerInvariant() & ".meta.json")
    End Function

    ''' <summary>
    ''' Only exactly 32 hex digits are accepted, which also keeps separators and dots out of the
    ''' file names built from an id.
    ''' </summary>
    Private Shared Function IsValidId(value As String) As Boolean
        Return Not String.IsNullOrWhiteSpace(value) AndAlso
               Regex.IsMatch(value.Trim(), "^[0-9a-fA-F]{32}$")
    End Function

    ''' <summary>
    ''' Example: "  Hello\n\t world " becomes "Hello world"; null becomes an empty string.
    ''' </summary>
    Private Shared Function CollapseWhitespace(value As String) As String
        Return Regex.Replace(If(value, String.Empty), "\s+", " ").Trim()
    End Function

    ''' <summary>
    ''' Null becomes an empty string; longer text is cut to exactly maximumLength characters with no
    ''' marker added.
    ''' </summary>
    Private Shared Function LimitText(value As String, maximumLength As Integer) As String
        Dim text = If(value, String.Empty)
        If text.Length > maximumLength Then
            Return text.Substring(0, maximumLength)
        End If
        Return text
    End Function
End Class
End Namespace
