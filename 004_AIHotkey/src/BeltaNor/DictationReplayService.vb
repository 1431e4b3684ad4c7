' Re-runs a cached dictation recording through transcription, rule-based text correction and, for
' translation or question mode, a text model, saving the entry to the cache store as each stage
' completes. ReplayAsync checks its arguments, reloads the entry by id, validates the WAV file and
' then calls the transcription delegate. It applies rules loaded from the rules file and, outside
' plain dictation, calls the completion delegate and applies the rules again. On failure the entry
' is saved with a German summary from FailureSummary that names the stage that was running. Both
' delegates default to LMModelClient wrappers and can be replaced through the Friend constructor.
Imports System.IO
Imports System.Net.Http
Imports System.Text.RegularExpressions

Namespace BeltaNor
Public NotInheritable Class DictationReplayService
    Private ReadOnly _store As DictationCacheStore
    ''' <summary>
    ''' Both delegates take a model, a path or prompt, a language or system prompt and a token, and
    ''' return the produced text.
    ''' </summary>
    Private ReadOnly _transcribe As Func(Of LMModelDefinition, String, String, Threading.CancellationToken, Threading.Tasks.Task(Of String))
    Private ReadOnly _complete As Func(Of LMModelDefinition, String, String, Threading.CancellationToken, Threading.Tasks.Task(Of String))

    Public Sub New(store As DictationCacheStore)
        Me.New(store, AddressOf TranscribeRecordingAsync, AddressOf CompleteTextAsync)
    End Sub

    ''' <summary>
    ''' Rejects Nothing for every dependency, so ReplayAsync never has to check the fields.
    ''' </summary>
    Friend Sub New(store As DictationCacheStore,
                   transcribe As Func(Of LMModelDefinition, String, String, Threading.CancellationToken, Threading.Tasks.Task(Of String)),
                   complete As Func(Of LMModelDefinition, String, String, Threading.CancellationToken, Threading.Tasks.Task(Of String)))
        If store Is Nothing Then Throw New ArgumentNullException(NameOf(store))
        If transcribe Is Nothing Then Throw New ArgumentNullException(NameOf(transcribe))
        If complete Is Nothing Then Throw New ArgumentNullException(NameOf(complete))
        _store = store
        _transcribe = transcribe
        _complete = complete
    End Sub

    ''' <summary>
    ''' Swallows any exception from Save, so a failing store cannot replace the original error that
    ''' the catch blocks rethrow.
    ''' </summary>
    Private Sub SaveFailure(entry As DictationCacheEntry)
        Try
            _store.Save(entry)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Picks a detail text by exception type. For example, stage "Transkription" with an
    ''' HttpRequestException whose message contains "HTTP 401" gives "Transkription: HTTP 401. Bitte
    ''' … prüfen. Die Audiodatei bleibt im Diktatverlauf erhalten."
    ''' </summary>
    Public Shared Function FailureSummary(stage As String, failure As Exception) As String
        Dim detail As String
        If TypeOf failure Is OperationCanceledException Then
            detail = "Zeitlimit erreicht oder Verarbeitung abgebrochen."
        ElseIf TypeOf failure Is HttpRequestException Then
            ' If() guards a Nothing message. \b requires "HTTP" as a whole word followed by
            ' exactly three digits.
            Dim httpStatus = Regex.Match(If(failure.Message, String.Empty), "\bHTTP\s+\d{3}\b")
            detail = If(httpStatus.Success, httpStatus.Value & ". ", String.Empty) &
                     "Bitte Erreichbarkeit, Anmeldung, Dateigröße und Modellgrenzen prüfen."
        ElseIf TypeOf failure Is UnauthorizedAccessException Then
            detail = "Keine Zugriffsberechtigung auf die Datei."
        ElseIf TypeOf failure Is InvalidDataException Then
            detail = "Die Aufnahme oder die Modellantwort ist leer, unvollständig oder ungültig."
        ElseIf TypeOf failure Is IOException Then
            detail = "Die Datei konnte nicht gelesen oder gespeichert werden; möglicherweise läuft die Aufnahme noch."
        Else
            detail = "Die Verarbeitung konnte nicht abgeschlossen werden. Bitte Konfiguration und Modell prüfen."
        End If
        Return stage & ": " & detail & " Die Audiodatei bleibt im Diktatverlauf erhalten."
    End Function

    ''' <summary>
    ''' Needs a seekable stream because it uses Length and Position. The reader is created with
    ''' leaveOpen True, so the caller's stream survives its disposal.
    ''' </summary>
    Private Shared Sub ValidateWave(stream As Stream)
        ' 44 bytes is a minimal PCM header (12 RIFF, 24 fmt, 8 data header), so a file of that
        ' size or smaller holds no samples.
        If stream.Length <= 44 Then Throw New InvalidDataException("Die Aufnahme enthält keine Audiodaten.")
        Using reader As New BinaryReader(stream, System.Text.Encoding.ASCII, True)
            If System.Text.Encoding.ASCII.GetString(reader.ReadBytes(4)) <> "RIFF" Then Throw New InvalidDataException("Keine WAV-Datei.")
            ' The RIFF size counts the bytes after the first 8, so a size field of 36 gives
            ' fileEnd 44. Widening to Long keeps the +8 from overflowing near UInt32.MaxValue.
            Dim fileEnd = CLng(reader.ReadUInt32()) + 8L
            If fileEnd > stream.Length OrElse fileEnd < 44 Then Throw New InvalidDataException("Unvollständiger WAV-Header.")
            If System.Text.Encoding.ASCII.GetString(reader.ReadBytes(4)) <> "WAVE" Then Throw New InvalidDataException("Keine WAV-Datei.")
            Dim hasFormat, hasData As Boolean
            ' Walks chunks while a full 8-byte header fits before fileEnd. Fewer trailing bytes
            ' are ignored.
            Do While stream.Position + 8 <= fileEnd
                Dim chunkId = System.Text.Encoding.ASCII.GetString(reader.ReadBytes(4)), chunkSize = CLng(reader.ReadUInt32()), nextChunk = stream.Position + chunkSize
                If nextChunk > fileEnd Then Throw New InvalidDataException("Unvollständige Audiodaten.")
                If chunkId = "fmt " Then
                    ' Format tag 1 means PCM. OrElse skips ReadUInt16 when the chunk is too short.
                    If chunkSize < 16 OrElse reader.ReadUInt16() <> 1 Then Throw New InvalidDataException("PCM-WAV erwartet.")
                    hasFormat = True
                ElseIf chunkId = "data" AndAlso chunkSize > 0 Then
                    hasData = True
                End If
                ' RIFF chunks are padded to even length, so a 3-byte chunk advances 4 bytes. If
                ' padding passes fileEnd, the loop condition simply ends the walk.
                stream.Position = nextChunk + (chunkSize Mod 2)
            Loop
            If Not hasFormat OrElse Not hasData Then Throw New InvalidDataException("Keine verwendbaren Audiodaten.")
        End Using
    End Sub

    ''' <summary>
    ''' Returns the entry reloaded from the store, not the instance passed in, which only supplies
    ''' the Id.
    ''' </summary>
    Public Async Function ReplayAsync(entry As DictationCacheEntry,
                                      audioModel As LMModelDefinition,
                                      textModel As LMModelDefinition,
                                      mode As String,
                                      rulesFile As String,
                                      mcPath As String,
                                      sourceLanguage As String,
                                      targetLanguage As String,
                                      cancellationToken As Threading.CancellationToken) As Threading.Tasks.Task(Of DictationCacheEntry)
        cancellationToken.ThrowIfCancellationRequested()
        If entry Is Nothing Then Throw New ArgumentNullException(NameOf(entry))
        If audioModel Is Nothing OrElse Not audioModel.IsAvailable OrElse Not audioModel.IsTranscription Then
            Throw New InvalidOperationException("Bitte ein freigegebenes Transkriptionsmodell auswählen.")
        End If
        If mode <> "Diktat" AndAlso mode <> "Übersetzung" AndAlso mode <> "Frage" Then Throw New ArgumentException("Unbekannter Verarbeitungsmodus.", NameOf(mode))
        ' A text model is required only when the mode is not "Diktat", and it must not be a
        ' transcription model.
        If mode <> "Diktat" AndAlso (textModel Is Nothing OrElse Not textModel.IsAvailable OrElse textModel.IsTranscription) Then
            Throw New InvalidOperationException("Bitte ein freigegebenes Textmodell auswählen.")
        End If
        If mode = "Übersetzung" AndAlso
           (String.IsNullOrWhiteSpace(sourceLanguage) OrElse String.IsNullOrWhiteSpace(targetLanguage)) Then
            Throw New InvalidOperationException("Bitte beide Übersetzungssprachen in den Einstellungen auswählen.")
        End If

        ' Load runs outside the Try, so its errors propagate unwrapped and unsaved. stage is
        ' updated before each step so the catch can name where it failed.
        Dim current As DictationCacheEntry = _store.Load(entry.Id), stage As String = "Lesen der Aufnahme"
        Try
            ' FileShare.Read lets other readers in but fails while a writer holds the file. The
            ' resulting IOException is summarised as a recording that may still be running.
            Using audioStream As New FileStream(current.AudioFilePath, FileMode.Open, FileAccess.Read, FileShare.Read)
                ValidateWave(audioStream)
                ' Saving before the remote calls makes the history show the replay as in progress
                ' and clears the previous error.
                current.Status = "Erneute Verarbeitung"
                current.ErrorMessage = String.Empty
                _store.Save(current)

                stage = "Transkription"
                Dim transcription = Await _transcribe(audioModel, current.AudioFilePath, audioModel.Language, cancellationToken).ConfigureAwait(False)
                cancellationToken.ThrowIfCancellationRequested()
                ' Whitespace-only output counts as no text.
                If String.IsNullOrWhiteSpace(transcription) Then Throw New InvalidDataException("Das Modell hat keinen Text geliefert.")
                current.Transcription = transcription
                current.TranscriptionProfile = audioModel.SectionName
                ' The transcription is persisted before correction, so it survives a later
                ' failure.
                _store.Save(current)

                stage = "Textkorrektur"
                ' If the rules turn the transcription into blank text, the model step is skipped
                ' and that blank text becomes the result.
                Dim rules = TranscriptRuleEngine.Load(rulesFile, mcPath), text = rules.ApplyText(transcription)
                If Not String.IsNullOrWhiteSpace(text) AndAlso mode <> "Diktat" Then
                    Dim completionPrompt As String
                    Dim systemPrompt As String
                    If mode = "Übersetzung" Then
                        stage = "Übersetzung"
                        completionPrompt = "Übersetze den folgenden Text von " & sourceLanguage & " nach " & targetLanguage & ":" & Environment.NewLine & text
                        systemPrompt = "Gib ausschließlich die Übersetzung aus, ohne einleitende oder nachfolgende Kommentare."
                    Else
                        stage = "Frage"
                        completionPrompt = text
                        ' The selected text is appended only in question mode, after a blank line
                        ' and a label.
                        If Not String.IsNullOrEmpty(current.SelectedText) Then
                            completionPrompt &= Environment.NewLine & Environment.NewLine & "Markierter Text:" &
                                                 Environment.NewLine & current.SelectedText
                        End If
                        systemPrompt = "Du bist ein hilfreicher Assistent. Erfülle die Anforderung und gib nur das Ergebnis ohne einleitende " &
                                       "oder nachfolgende Kommentare aus. Keine Markdown-Formatierung."
                    End If
                    text = Await _complete(textModel, completionPrompt, systemPrompt, cancellationToken).ConfigureAwait(False)
                    cancellationToken.ThrowIfCancellationRequested()
                    ' Only an empty result is rejected here; whitespace-only model output passes
                    ' through.
                    If String.IsNullOrEmpty(text) Then Throw New InvalidDataException("Das Textmodell hat kein Ergebnis geliefert.")
                    ' The same rules run a second time on the model output.
                    text = rules.ApplyText(text)
                    current.TextProfile = textModel.SectionName
                End If

                cancellationToken.ThrowIfCancellationRequested()
                ' CRLF and lone CR are first turned into LF, then every LF becomes CRLF, so
                ' "a\r\nb\rc" ends with CRLF throughout and no doubled breaks.
                current.ResultText = text.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Replace(vbLf, vbCrLf)
                current.Mode = mode
                current.Status = "Erfolgreich"
                current.ErrorMessage = String.Empty
                _store.Save(current)
                Return current
            End Using
        Catch ex As OperationCanceledException When cancellationToken.IsCancellationRequested
            current.Status = "Abgebrochen"
            current.ErrorMessage = "Die erneute Verarbeitung wurde abgebrochen. Aufnahme und bisheriges Ergebnis bleiben erhalten."
            SaveFailure(current)
            Throw
        Catch ex As Exception
            current.Status = "Fehler"
            current.ErrorMessage = FailureSummary(stage, ex)
            SaveFailure(current)
            Throw New InvalidOperationException(current.ErrorMessage, ex)
        End Try
    End Function

    ''' <summary>
    ''' Creates a new LMModelClient for each call and returns only the Text of its result.
    ''' </summary>
    Private Shared Async Function TranscribeRecordingAsync(model As LMModelDefinition,
                                                           filePath As String,
                                                           language As String,
                                                           cancellationToken As Threading.CancellationToken) _
                                                           As Threading.Tasks.Task(Of String)
        Return (Await New LMModelClient().TranscribeCancelableAsync(model, filePath, language, cancellationToken) _
            .ConfigureAwait(False)).Text
    End Function

    Private Shared Async Function CompleteTextAsync(model As LMModelDefinition,
                                                    prompt As String,
                                                    systemPrompt As String,
                                                    cancellationToken As Threading.CancellationToken) As Threading.Tasks.Task(Of String)
        ' Passes a fixed 0.7 as the fifth argument and returns only the Text of the response.
        Return (Await New LMModelClient().SendTextCancelableAsync(model, prompt, systemPrompt, cancellationToken, 0.7) _
            .ConfigureAwait(False)).Text
    End Function
End Class
End Namespace
