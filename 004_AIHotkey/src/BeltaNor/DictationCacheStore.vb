' Keeps an on-disk dictation cache that is scoped per configuration path. Each entry is a
' directory named by a timestamp-plus-GUID identifier and holds recording.wav and entry.xml.
' CreateEntry makes the entry directory and immediately calls Save, which writes a normalized copy
' of the metadata to a temporary file and then publishes it as entry.xml. Load and GetEntries read
' entries back, re-deriving the creation time and audio path from the identifier and directory
' instead of taking them from the XML. When only the audio is readable, they return a recoverable
' placeholder. Every path operation first rejects reparse points along the directory chain.
Imports System.Globalization
Imports System.IO
Imports System.Security
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml
Imports System.Xml.Serialization

Namespace BeltaNor
''' <summary>
''' All state lives in the file system under the scope directory, so separate instances built with
''' the same configuration path and root see the same entries.
''' </summary>
Public NotInheritable Class DictationCacheStore
    ''' <summary>
    ''' The timestamp prefix is exactly 23 characters: 8 date digits, "T", 13 digits (6 time plus 7
    ''' fractional), and "Z". ReadCreatedUtc relies on this length when it takes Substring(0, 23).
    ''' </summary>
    Private Const TimestampFormat As String = "yyyyMMdd'T'HHmmssfffffff'Z'"
    Private Const AudioFileName As String = "recording.wav"
    Private Const MetadataFileName As String = "entry.xml"
    ''' <summary>
    ''' A full identifier is the 23-character timestamp, a hyphen and the 32 hex digits of Guid "N"
    ''' format, 56 characters in total. The pattern contains no separator or dot, so a matching
    ''' identifier can only name a direct child directory.
    ''' </summary>
    Private Shared ReadOnly EntryIdPattern As Regex =
        New Regex("\A[0-9]{8}T[0-9]{13}Z-[0-9a-f]{32}\z", RegexOptions.CultureInvariant)
    ''' <summary>
    ''' The lock is Shared, so saves are serialized across every instance in the process, not just
    ''' per store.
    ''' </summary>
    Private Shared ReadOnly SaveGate As New Object()
    Private ReadOnly _scopeDirectory As String

    ''' <summary>
    ''' Both paths must be absolute drive, UNC or rooted paths; relative input throws
    ''' ArgumentException before anything touches the disk.
    ''' </summary>
    Public Sub New(userConfigurationPath As String, Optional cacheRoot As String = Nothing)
        Dim configurationPath As String = NormalizeAbsolutePath(userConfigurationPath, "Benutzerkonfiguration")
        Dim root As String = NormalizeAbsolutePath(If(cacheRoot, DefaultRootPath()), "Diktatcache-Verzeichnis")
        Dim scopeKey As String
        Using hasher As SHA256 = SHA256.Create()
            ' The path is upper-cased before hashing, so configuration paths that differ only in
            ' letter case map to the same scope. SHA-256 yields 32 bytes, which become a
            ' 64-character lowercase hex folder name.
            Dim hash As Byte() = hasher.ComputeHash(Encoding.UTF8.GetBytes(configurationPath.ToUpperInvariant()))
            scopeKey = String.Concat(hash.Select(Of String)(Function(value As Byte) value.ToString("x2", CultureInfo.InvariantCulture)))
        End Using
        _scopeDirectory = Path.Combine(root, scopeKey)
        ' Only existing ancestors can be checked here; the scope directory itself may not exist
        ' until the first CreateEntry.
        EnsureNoReparseAncestors(_scopeDirectory)
    End Sub

    Public Shared Function DefaultRootPath() As String
        Return Path.Combine(
            Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
            "WELDENOR Software",
            "AI-HOTKEY",
            "DictationCache")
    End Function

    Public ReadOnly Property ScopeDirectory As String
        Get
            Return _scopeDirectory
        End Get
    End Property

    ''' <summary>
    ''' Only the directory and metadata are created here; the audio file is not written, and its
    ''' path is just assigned for the recorder to fill.
    ''' </summary>
    Public Function CreateEntry(
            mode As String,
            transcriptionProfile As String,
            textProfile As String,
            selectedText As String) As DictationCacheEntry
        Dim safeMode As String = NormalizeMode(mode)
        ' The chain is checked before creating the directory and again afterwards, so a directory
        ' that appeared as a reparse point in between is also rejected.
        EnsureNoReparseAncestors(_scopeDirectory)
        Directory.CreateDirectory(_scopeDirectory)
        EnsureNoReparseAncestors(_scopeDirectory)

        Dim createdUtc As DateTime = DateTime.UtcNow
        ' The UTC time with seven fractional digits plus a random GUID makes a collision
        ' practically impossible. The existence check below still refuses to reuse a name.
        Dim identifier As String =
            createdUtc.ToString(TimestampFormat, CultureInfo.InvariantCulture) & "-" & Guid.NewGuid().ToString("N")
        Dim entryDirectory As String = ResolveEntryDirectory(identifier)
        If Directory.Exists(entryDirectory) OrElse File.Exists(entryDirectory) Then
            Throw New IOException("Der neue Diktateintrag konnte nicht eindeutig angelegt werden.")
        End If
        Directory.CreateDirectory(entryDirectory)
        EnsureNoReparseAncestors(entryDirectory)
        Dim entry As New DictationCacheEntry With {
            .Id = identifier,
            .CreatedUtc = createdUtc,
            .AudioFilePath = Path.Combine(entryDirectory, AudioFileName),
            .Mode = safeMode,
            .Status = "Aufnahme",
            .TranscriptionProfile = If(transcriptionProfile, String.Empty),
            .TextProfile = If(textProfile, String.Empty),
            .SelectedText = If(selectedText, String.Empty)
        }
        ' Save requires the entry directory to exist, so it can only run after CreateDirectory. It
        ' also sets CreatedUtc to the value parsed back from the identifier.
        Save(entry)
        Return entry
    End Function

    ''' <summary>
    ''' Persists metadata for an existing entry only, and it never creates the entry directory.
    ''' </summary>
    Public Sub Save(entry As DictationCacheEntry)
        If entry Is Nothing Then Throw New ArgumentNullException(NameOf(entry))
        SyncLock SaveGate
            Dim entryDirectory As String = ResolveEntryDirectory(entry.Id)
            EnsureNoReparseAncestors(entryDirectory)
            If Not Directory.Exists(entryDirectory) Then
                Throw New DirectoryNotFoundException("Der Diktateintrag ist in diesem Benutzerverlauf nicht vorhanden.")
            End If
            Dim audioPath As String = Path.Combine(entryDirectory, AudioFileName)
            ' An empty audio path is accepted and replaced. Any other path must resolve, ignoring
            ' case, to recording.wav inside this entry's directory, or the save is refused.
            If Not String.IsNullOrEmpty(entry.AudioFilePath) AndAlso
               Not NormalizeAbsolutePath(entry.AudioFilePath, "Audiodatei").Equals(audioPath, StringComparison.OrdinalIgnoreCase) Then
                Throw New InvalidDataException("Die Audiodatei gehört nicht zu diesem Diktateintrag.")
            End If
            RejectReparsePoint(audioPath)

            ValidateDuration(entry.DurationSeconds)
            ' The written copy takes CreatedUtc from the identifier instead of the caller, turns
            ' null strings into empty ones and leaves the audio path out; Load rebuilds it from
            ' the directory.
            Dim safe As New DictationCacheEntry With {
                .Id = entry.Id,
                .CreatedUtc = ReadCreatedUtc(entry.Id),
                .DurationSeconds = entry.DurationSeconds,
                .Mode = NormalizeMode(entry.Mode),
                .Status = If(entry.Status, String.Empty),
                .Transcription = If(entry.Transcription, String.Empty),
                .ResultText = If(entry.ResultText, String.Empty),
                .ErrorMessage = If(entry.ErrorMessage, String.Empty),
                .TranscriptionProfile = If(entry.TranscriptionProfile, String.Empty),
                .TextProfile = If(entry.TextProfile, String.Empty),
                .SelectedText = If(entry.SelectedText, String.Empty)
            }
            Dim metadataPath As String = Path.Combine(entryDirectory, MetadataFileName)
            RejectReparsePoint(metadataPath)
            ' The random 16-hex-digit temporary name is opened with CreateNew, so an existing file
            ' is never overwritten.
            Dim temporaryPath As String =
                Path.Combine(entryDirectory, "m-" & Guid.NewGuid().ToString("N").Substring(0, 16) & ".tmp")
            Dim temporaryFilePending As Boolean = False
            Try
                Using stream As New FileStream(temporaryPath, FileMode.CreateNew, FileAccess.Write, FileShare.None)
                    ' The flag is set only after the temporary file has actually been created, so
                    ' the Finally block never deletes a file this call did not make.
                    temporaryFilePending = True
                    ' Entitize writes line breaks inside values as character references, so
                    ' transcripts keep their exact line endings when read back. CloseOutput is
                    ' False because the outer Using owns the stream.
                    Dim settings As New XmlWriterSettings With {
                        .Encoding = New UTF8Encoding(False),
                        .Indent = True,
                        .NewLineChars = vbCrLf,
                        .NewLineHandling = NewLineHandling.Entitize,
                        .CloseOutput = False
                    }
                    Using writer As XmlWriter = XmlWriter.Create(stream, settings)
                        Dim serializer As New XmlSerializer(GetType(DictationCacheEntry))
                        serializer.Serialize(writer, safe)
                    End Using
                    ' Disposing the writer flushes the XML into the stream first. Flush(True) then
                    ' pushes it to disk before the file is published over entry.xml.
                    stream.Flush(True)
                End Using
                ' After a successful publish the temporary file has become entry.xml, so clearing
                ' the flag keeps the Finally block from deleting it.
                PublishMetadata(temporaryPath, metadataPath, entryDirectory)
                temporaryFilePending = False
            Finally
                If temporaryFilePending AndAlso File.Exists(temporaryPath) Then File.Delete(temporaryPath)
            End Try
            ' The caller's object is updated only after a successful write, with the
            ' identifier-derived time and the canonical audio path.
            entry.CreatedUtc = safe.CreatedUtc
            entry.AudioFilePath = audioPath
        End SyncLock
    End Sub

    ''' <summary>
    ''' Returns an empty list when the scope directory does not exist yet.
    ''' </summary>
    Public Function GetEntries() As List(Of DictationCacheEntry)
        EnsureNoReparseAncestors(_scopeDirectory)
        Dim entries As New List(Of DictationCacheEntry)()
        If Not Directory.Exists(_scopeDirectory) Then Return entries
        For Each candidate As String In Directory.GetDirectories(_scopeDirectory)
            Dim identifier As String = Path.GetFileName(candidate)
            ' Directories whose names do not fit the identifier pattern are ignored. Entries that
            ' fail to load with a recognized read error are dropped silently, while other
            ' exceptions still propagate.
            If EntryIdPattern.IsMatch(identifier) Then
                Try
                    entries.Add(Load(identifier))
                Catch failure As Exception When IsEntryReadFailure(failure)
                    ' Skip entries whose audio/metadata pair is irrecoverable.
                End Try
            End If
        Next
        ' Newest first; entries created in the same tick are ordered by identifier, compared
        ' ordinally in descending order, which makes the order deterministic.
        Return entries.OrderByDescending(Function(item As DictationCacheEntry) item.CreatedUtc).
            ThenByDescending(Function(item As DictationCacheEntry) item.Id, StringComparer.Ordinal).
            ToList()
    End Function

    ''' <summary>
    ''' A missing directory or an invalid identifier throws, but metadata problems fall back to a
    ''' recoverable entry when the audio file exists.
    ''' </summary>
    Public Function Load(id As String) As DictationCacheEntry
        Dim entryDirectory As String = ResolveEntryDirectory(id)
        EnsureNoReparseAncestors(entryDirectory)
        If Not Directory.Exists(entryDirectory) Then
            Throw New DirectoryNotFoundException("Der Diktateintrag wurde in diesem Benutzerverlauf nicht gefunden.")
        End If

        Dim audioPath As String = Path.Combine(entryDirectory, AudioFileName)
        ' This check sits outside the Try, so a redirected audio path throws directly instead of
        ' producing a recovery entry.
        RejectReparsePoint(audioPath)
        Dim metadataPath As String = Path.Combine(entryDirectory, MetadataFileName)
        Try
            RejectReparsePoint(metadataPath)
            ' DTDs and external resolution are disabled, and the document is capped at 16,777,216
            ' characters (2^24).
            Dim settings As New XmlReaderSettings With {
                .DtdProcessing = DtdProcessing.Prohibit,
                .XmlResolver = Nothing,
                .MaxCharactersInDocument = 16777216L,
                .CloseInput = False
            }
            ' The share flags let other handles write, replace or delete entry.xml while this read
            ' is in progress.
            Using stream As New FileStream(metadataPath, FileMode.Open, FileAccess.Read, FileShare.Read Or FileShare.Write Or FileShare.Delete)
                Using reader As XmlReader = XmlReader.Create(stream, settings)
                    Dim serializer As New XmlSerializer(GetType(DictationCacheEntry))
                    Dim loaded As DictationCacheEntry = TryCast(serializer.Deserialize(reader), DictationCacheEntry)
                    ' The stored Id must equal the requested identifier exactly. A metadata file
                    ' copied from another entry is treated as unreadable and goes to the fallback
                    ' below.
                    If loaded Is Nothing OrElse Not String.Equals(loaded.Id, id, StringComparison.Ordinal) Then
                        Throw New InvalidDataException("Die Metadaten gehören nicht zu diesem Diktateintrag.")
                    End If
                    ValidateDuration(loaded.DurationSeconds)
                    loaded.Mode = NormalizeMode(loaded.Mode)
                    ' The creation time and audio path in the XML are overwritten, so the
                    ' directory name and layout are the authority for both.
                    loaded.CreatedUtc = ReadCreatedUtc(id)
                    loaded.AudioFilePath = audioPath
                    Return loaded
                End Using
            End Using
        Catch failure As Exception When IsEntryReadFailure(failure)
            ' The fallback assumes mode "Diktat" and marks the entry "Wiederherstellbar", so the
            ' recording can still be listed and processed.
            If File.Exists(audioPath) Then
                Return New DictationCacheEntry With {
                    .Id = id,
                    .CreatedUtc = ReadCreatedUtc(id),
                    .AudioFilePath = audioPath,
                    .Mode = "Diktat",
                    .Status = "Wiederherstellbar",
                    .ErrorMessage = "Die Audiodatei ist vorhanden, aber ihre Metadaten fehlen oder konnten nicht gelesen werden."
                }
            End If
            Throw New InvalidDataException("Der Diktateintrag enthält weder lesbare Metadaten noch eine wiederherstellbare Audiodatei.", failure)
        End Try
    End Function

    Private Function ResolveEntryDirectory(id As String) As String
        ' Called only for validation: an identifier that does not match the pattern or holds an
        ' unparsable date throws before any path is combined.
        ReadCreatedUtc(id)
        Dim directory As String = Path.GetFullPath(Path.Combine(_scopeDirectory, id))
        ' The resolved directory's parent must equal the scope directory. This comparison works
        ' only because NormalizeAbsolutePath removed any trailing separator from the scope root.
        If Not String.Equals(Path.GetDirectoryName(directory), _scopeDirectory, StringComparison.OrdinalIgnoreCase) Then
            Throw New InvalidDataException("Die Diktatkennung verweist nicht auf diesen Benutzerverlauf.")
        End If
        Return directory
    End Function

    Private Shared Function ReadCreatedUtc(id As String) As DateTime
        If String.IsNullOrEmpty(id) OrElse Not EntryIdPattern.IsMatch(id) Then
            Throw New ArgumentException("Ungültige Diktatkennung.", NameOf(id))
        End If
        Dim createdUtc As DateTime
        ' The identifier is parsed as UTC and stays UTC, so the DateTime that comes back has kind
        ' Utc.
        If Not DateTime.TryParseExact(
                id.Substring(0, 23),
                TimestampFormat,
                CultureInfo.InvariantCulture,
                DateTimeStyles.AdjustToUniversal Or DateTimeStyles.AssumeUniversal,
                createdUtc) Then
            Throw New ArgumentException("Ungültiges Datum in der Diktatkennung.", NameOf(id))
        End If
        Return createdUtc
    End Function

    ''' <summary>
    ''' Matching ignores surrounding spaces and letter case and returns the canonical spelling; for
    ''' example " frage " becomes "Frage". Null, empty or unknown modes throw.
    ''' </summary>
    Private Shared Function NormalizeMode(value As String) As String
        Select Case If(value, String.Empty).Trim().ToUpperInvariant()
            Case "DIKTAT" : Return "Diktat"
            Case "ÜBERSETZUNG" : Return "Übersetzung"
            Case "FRAGE" : Return "Frage"
            Case Else
                Throw New InvalidDataException("Ungültiger Diktatmodus.")
        End Select
    End Function

    ''' <summary>
    ''' Zero is accepted; NaN, either infinity and any negative value throw.
    ''' </summary>
    Private Shared Sub ValidateDuration(value As Double)
        If Double.IsNaN(value) OrElse Double.IsInfinity(value) OrElse value < 0 Then
            Throw New InvalidDataException("Ungültige Aufnahmedauer.")
        End If
    End Sub

    ''' <summary>
    ''' Rejects blank input and the \\?\ and \\.\ device prefixes. It accepts "X:\" drive paths and
    ''' "\\server\share" UNC paths, plus rooted "/" paths only where "/" is the separator.
    ''' </summary>
    Private Shared Function NormalizeAbsolutePath(value As String, label As String) As String
        If String.IsNullOrWhiteSpace(value) Then
            Throw New ArgumentException(label & " fehlt.")
        End If
        Dim candidate As String = value.Replace("/"c, Path.DirectorySeparatorChar)
        ' Forward slashes were already converted, so "C:/cache" passes here as "C:\cache".
        If candidate.StartsWith("\\?\", StringComparison.Ordinal) OrElse
           candidate.StartsWith("\\.\", StringComparison.Ordinal) OrElse
           Not (Regex.IsMatch(candidate, "\A(?:[A-Za-z]:\\|\\\\[^\\]+\\[^\\]+(?:\\|$))", RegexOptions.CultureInvariant) OrElse Path.DirectorySeparatorChar = "/"c AndAlso candidate.StartsWith("/", StringComparison.Ordinal)) Then
            Throw New ArgumentException(label & " muss ein absoluter Laufwerks- oder UNC-Pfad sein.")
        End If
        Dim fullPath As String = Path.GetFullPath(candidate)
        ' The trailing separator is removed except at a root: "C:\cache\" becomes "C:\cache",
        ' while "C:\" stays unchanged.
        If fullPath.Length > Path.GetPathRoot(fullPath).Length Then
            fullPath = fullPath.TrimEnd(Path.DirectorySeparatorChar)
        End If
        Return fullPath
    End Function

    ''' <summary>
    ''' Walks from the given path up to its root and checks each level. Levels that do not exist yet
    ''' pass, because RejectReparsePoint ignores missing paths.
    ''' </summary>
    Private Shared Sub EnsureNoReparseAncestors(pathValue As String)
        Dim current As String = pathValue
        While Not String.IsNullOrEmpty(current)
            RejectReparsePoint(current)
            Dim parent As DirectoryInfo = Directory.GetParent(current)
            current = If(parent Is Nothing, Nothing, parent.FullName)
        End While
    End Sub

    ''' <summary>
    ''' A missing file or directory is not an error; only an existing item carrying the ReparsePoint
    ''' attribute throws.
    ''' </summary>
    Private Shared Sub RejectReparsePoint(pathValue As String)
        Try
            Dim attributes As FileAttributes = File.GetAttributes(pathValue)
            If (attributes And FileAttributes.ReparsePoint) <> 0 Then
                Throw New InvalidDataException("Umgeleitete Datei- oder Verzeichnispfade sind im Diktatcache nicht zulässig.")
            End If
        Catch ignore As FileNotFoundException
        Catch ignore As DirectoryNotFoundException
        End Try
    End Sub

    ''' <summary>
    ''' This is the set of errors treated as an unreadable entry. It includes
    ''' InvalidOperationException, which XmlSerializer raises for malformed content, and
    ''' ArgumentException from identifier checks.
    ''' </summary>
    Private Shared Function IsEntryReadFailure(failure As Exception) As Boolean
        Return TypeOf failure Is IOException OrElse
            TypeOf failure Is InvalidDataException OrElse
            TypeOf failure Is UnauthorizedAccessException OrElse
            TypeOf failure Is XmlException OrElse
            TypeOf failure Is InvalidOperationException OrElse
            TypeOf failure Is ArgumentException OrElse
            TypeOf failure Is SecurityException
    End Function

    ''' <summary>
    ''' Makes up to three attempts with no delay between them. Each attempt rechecks the directory
    ''' chain and the target file before touching it.
    ''' </summary>
    Private Shared Sub PublishMetadata(temporaryPath As String, metadataPath As String, directoryPath As String)
        For attempt As Integer = 0 To 2
            EnsureNoReparseAncestors(directoryPath)
            RejectReparsePoint(metadataPath)
            Try
                If File.Exists(metadataPath) Then
                    ' Replace is used when entry.xml exists and Move when it does not; no backup
                    ' file is kept.
                    File.Replace(temporaryPath, metadataPath, Nothing)
                Else
                    File.Move(temporaryPath, metadataPath)
                End If
                Exit For
            Catch failure As IOException
                ' Only IOException is retried, and the third failure is rethrown. Any other
                ' exception ends publishing at once.
                If attempt = 2 Then
                    Throw
                End If
            End Try
        Next
    End Sub
End Class
End Namespace
