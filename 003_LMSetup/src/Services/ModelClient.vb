Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text
Imports System.Threading
Imports System.Web.Script.Serialization
Imports LMSetup.Models

Namespace Services
''' <summary>
''' Kommuniziert per OpenAI- oder Gemini-kompatibler REST-API mit lokalen oder fernen Sprachmodellen.
''' </summary>
Public NotInheritable Class ModelClient

    ''' <summary>
    ''' Obergrenze für Antworttexte und JSON-Antworten.
    ''' </summary>
    Private Const MaximumResponseCharacters As Integer = 67108864

    ''' <summary>
    ''' Runs the full chat round trip in a fixed order: fetch the raw JSON, parse it with a
    ''' serializer whose MaxJsonLength matches the size ceiling, then download any URL-only files,
    ''' which fills Data and MimeType on the pending entries of response.Files. The null checks for
    ''' configuration and turns happen inside SendRequestAsync before anything is sent.
    ''' </summary>
    Public Async Function SendAsync(configuration As ModelConfiguration,
                                    turns As IReadOnlyCollection(Of ChatTurn),
                                    cancellationToken As CancellationToken) As Task(Of ModelResponse)

        Dim responseJson = Await SendRequestAsync(configuration, turns, cancellationToken).ConfigureAwait(False)
        Dim serializer As New JavaScriptSerializer With {.MaxJsonLength = MaximumResponseCharacters}
        Dim response = ParseResponse(configuration, responseJson, serializer)
        Await DownloadRemoteFilesAsync(configuration, response, cancellationToken).ConfigureAwait(False)
        Return response

    End Function

    ''' <summary>
    ''' Chooses the probe by profile kind: transcription profiles get the silent-WAV upload,
    ''' text-to-speech profiles the speech request, and everything else a one-turn chat asking the
    ''' model to answer only with OK. Transcription is checked first, so a profile flagged as both
    ''' is tested as transcription. Unlike SendAsync, this never downloads URL-only files, so a
    ''' reply that only references files can still pass.
    ''' </summary>
    Public Async Function TestConnectionAsync(configuration As ModelConfiguration,
                                              cancellationToken As CancellationToken) As Task

        If configuration Is Nothing Then

            Throw New ArgumentNullException(NameOf(configuration))

        End If

        If configuration.IsTranscription Then

            Await TestTranscriptionConnectionAsync(configuration, cancellationToken).ConfigureAwait(False)
            Return

        End If

        If configuration.IsTextToSpeech Then

            Await TestSpeechConnectionAsync(configuration, cancellationToken).ConfigureAwait(False)
            Return

        End If

        ' The turn uses the User role because BuildOpenAiBody and BuildGeminiBody keep only user
        ' and assistant turns.
        Dim testTurns = New List(Of ChatTurn) From {
                                New ChatTurn(ChatRole.User, "Antworte ausschließlich mit OK.", Nothing)
                            }
        ' Goes through the same SendRequestAsync path as real chats, so endpoint resolution,
        ' authentication, extra body values and the token policy are all exercised by the test.
        Dim responseJson = Await SendRequestAsync(configuration, testTurns, cancellationToken).ConfigureAwait(False)

        ' An empty body with a success status gets its own message here rather than going through
        ' the JSON checks below.
        If String.IsNullOrWhiteSpace(responseJson) Then

            Throw New ModelCommunicationException("Der Endpunkt hat erfolgreich geantwortet, aber keinen Inhalt geliefert.")

        End If

        Try

            Dim serializer As New JavaScriptSerializer With {
                                            .MaxJsonLength = MaximumResponseCharacters
                                        }

            ' Deserializes once just to look for a top-level error key, so a success status that
            ' still carries an error object is reported with the server's own message.
            ' ParseResponse below parses the text again.
            If JsonUtilities.GetPath(serializer.DeserializeObject(responseJson), "error") IsNot Nothing Then

                Throw New ModelCommunicationException("Der Server hat einen Fehler gemeldet: " & ExtractError(responseJson))

            End If

            Dim response = ParseResponse(configuration, responseJson, serializer)

            If String.IsNullOrWhiteSpace(response.Text) AndAlso
               response.Files.Count = 0 Then

                Throw New ModelCommunicationException(
                    "Das Modell wurde erreicht, hat aber keinen auswertbaren Antworttext geliefert.")

            End If

        Catch ex As ModelCommunicationException

            ' This clause is listed first so that messages raised above reach the caller exactly
            ' as they are.
            Throw

        Catch ex As ArgumentException

            ' JavaScriptSerializer signals malformed JSON with ArgumentException. That case is
            ' reported as an invalid-JSON reply from an endpoint that was reachable.
            Throw New ModelCommunicationException(
                "Der Endpunkt wurde erreicht, hat aber kein gültiges JSON zurückgegeben.",
                ex)

        End Try

    End Function


    ''' <summary>
    ''' Posts a short German sentence to the OpenAI-style speech endpoint and accepts the call only
    ''' if real audio comes back. The profile is validated first (provider, voices endpoint on the
    ''' same server), then the model id, then the pairing of auth header and key, all before any
    ''' network traffic.
    ''' </summary>
    Private Async Function TestSpeechConnectionAsync(configuration As ModelConfiguration,
                                                     cancellationToken As CancellationToken) As Task

        ValidateSpeechConfiguration(configuration)

        If String.IsNullOrWhiteSpace(configuration.Model) Then

            Throw New ModelCommunicationException("Im TTS-Profil fehlt der Modell-Identifier.")

        End If

        If Not String.IsNullOrWhiteSpace(configuration.AuthHeader) AndAlso
           String.IsNullOrWhiteSpace(configuration.EffectiveApiKey) Then

            Throw New ModelCommunicationException(
            "Im TTS-Profil ist ein Authentifizierungsheader gesetzt, aber kein API-Key verfügbar.")

        End If

        Dim body As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        ' Extra body values are applied before model and input. The profile can therefore add
        ' voice or response_format, but it cannot replace the model id or the fixed test sentence.
        ApplyExtraBody(configuration, body)
        body("model") = configuration.Model
        body("input") = "Dies ist ein Verbindungstest."

        ' Defaults to raw PCM when the profile names no format. The odd-length check further down
        ' applies only to this format.
        If Not body.ContainsKey("response_format") Then

            body("response_format") = "pcm"

        End If

        Dim voiceValue As Object = Nothing
        ' The voice must come from the extra body settings and must be a non-blank string. A
        ' number or a nested object there fails this check just like a missing entry.
        If Not body.TryGetValue("voice", voiceValue) OrElse
           Not TypeOf voiceValue Is String OrElse
           String.IsNullOrWhiteSpace(CStr(voiceValue)) Then

            Throw New ModelCommunicationException(
            "Unter Zusätzliche Parameter fehlt Body.voice, zum Beispiel Body.voice=ryan.")

        End If

        Dim serializer As New JavaScriptSerializer()

        Using handler As New HttpClientHandler With {
        .AutomaticDecompression = DecompressionMethods.GZip Or DecompressionMethods.Deflate
    }
            ' The 8 × 1024 × 1024 = 8,388,608-byte buffer cap bounds how much audio the probe
            ' holds in memory. HttpClient fails a larger buffered body with HttpRequestException,
            ' which lands in the handler below.
            Using client As New HttpClient(handler) With {
            .Timeout = TimeSpan.FromSeconds(configuration.TimeoutSeconds),
            .MaxResponseContentBufferSize = 8 * 1024 * 1024
        }
                Using request As New HttpRequestMessage(HttpMethod.Post, BuildSpeechEndpoint(configuration))

                    request.Content = New StringContent(serializer.Serialize(body), Encoding.UTF8, "application/json")
                    ' Authentication and extra headers go on after Content is set, because both
                    ' helpers fall back to content headers only when Content exists.
                    AddAuthentication(configuration, request)
                    AddExtraHeaders(configuration, request)

                    Try

                        Using response = Await client.SendAsync(request,
                                    HttpCompletionOption.ResponseContentRead,
                                    cancellationToken) _
                            .ConfigureAwait(False)

                            If Not response.IsSuccessStatusCode Then

                                ' On failure the body is read as text and passed through
                                ' ExtractError, so the message shows the server's own error text.
                                Dim errorText = Await response.Content.ReadAsStringAsync().ConfigureAwait(False)

                                Throw New ModelCommunicationException(
                                $"HTTP {CInt(response.StatusCode)} ({response.ReasonPhrase}): {ExtractError(errorText)}")

                            End If

                            ' A missing Content-Type becomes an empty string, which then fails the
                            ' media-type test below.
                            Dim mediaType = If(response.Content.Headers.ContentType?.MediaType,
                         String.Empty)
                            Dim audioData = Await response.Content.ReadAsByteArrayAsync() _
                    .ConfigureAwait(False)

                            If audioData.Length = 0 OrElse
               (Not mediaType.StartsWith("audio/", StringComparison.OrdinalIgnoreCase) AndAlso
                Not mediaType.Equals("application/octet-stream", StringComparison.OrdinalIgnoreCase)) Then

                                Throw New ModelCommunicationException(
                                "Der TTS-Endpunkt hat keine Audiodaten geliefert.")

                            End If

                            ' PCM here means 16-bit samples, two bytes each, so an odd length such
                            ' as 4801 bytes means a cut-off sample. Convert.ToString is used
                            ' because the extra body may have put a non-string value under
                            ' response_format.
                            If String.Equals(Convert.ToString(body("response_format")),
                     "pcm",
                     StringComparison.OrdinalIgnoreCase) AndAlso
               (audioData.Length Mod 2) <> 0 Then

                                Throw New ModelCommunicationException(
                                "Die PCM-Antwort enthält unvollständige 16-Bit-Audiodaten.")

                            End If
                        End Using

                    Catch ex As TaskCanceledException When Not cancellationToken.IsCancellationRequested

                        ' HttpClient reports its own Timeout as TaskCanceledException while the
                        ' caller's token is still unset. The When filter turns only that case into
                        ' a timeout message, so a real cancellation by the caller propagates
                        ' unchanged.
                        Throw New ModelCommunicationException(
                        $"Zeitüberschreitung nach {configuration.TimeoutSeconds} Sekunden.", ex)

                    Catch ex As HttpRequestException

                        ' Network failures, and a body over the buffer cap, are wrapped with the
                        ' TTS-specific prefix and keep the original exception as inner exception.
                        Throw New ModelCommunicationException(
                        "Der TTS-Endpunkt konnte nicht erfolgreich geprüft werden: " & ex.Message, ex)

                    End Try
                End Using
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Uploads a generated 0.1-second silent WAV as multipart form data, then checks only that the
    ''' JSON reply has a transcript field at one of the configured paths. A profile with an auth
    ''' header but no key is rejected before the endpoint is even built.
    ''' </summary>
    Private Async Function TestTranscriptionConnectionAsync(configuration As ModelConfiguration,
                                                            cancellationToken As CancellationToken) As Task

        If Not String.IsNullOrWhiteSpace(configuration.AuthHeader) AndAlso
           String.IsNullOrWhiteSpace(configuration.EffectiveApiKey) Then

            Throw New ModelCommunicationException(
                $"Im Profil '{configuration.DisplayName}' ist der Authentifizierungsheader '{configuration.AuthHeader}' " &
                "gesetzt, aber kein API-Key verfügbar. Prüfe WELDENOR KI Key, ApiKeyEnvironment oder ApiKey.")

        End If

        Dim endpoint = BuildTranscriptionEndpoint(configuration)

        Using handler As New HttpClientHandler With {
            .AutomaticDecompression = DecompressionMethods.GZip Or DecompressionMethods.Deflate
        }
            Using client As New HttpClient(handler) With {
                .Timeout = TimeSpan.FromSeconds(configuration.TimeoutSeconds)
            }
                Using request As New HttpRequestMessage(HttpMethod.Post, endpoint)
                    Using multipart As New MultipartFormDataContent

                        ' The form fields file, model and language follow the OpenAI transcription
                        ' form. The file name is only a label sent to the server.
                        Dim fileContent As New ByteArrayContent(CreateSilentWave())

                        fileContent.Headers.ContentType = New MediaTypeHeaderValue("audio/wav")
                        multipart.Add(fileContent, "file", "lmsetup-test.wav")
                        multipart.Add(New StringContent(configuration.Model), "model")

                        ' Language is optional and trimmed. When it is blank, the field is left
                        ' out entirely rather than sent empty.
                        If Not String.IsNullOrWhiteSpace(configuration.Language) Then

                            multipart.Add(New StringContent(configuration.Language.Trim()), "language")

                        End If

                        request.Content = multipart
                        request.Headers.Accept.Add(
                            New MediaTypeWithQualityHeaderValue("application/json"))
                        AddAuthentication(configuration, request)
                        AddExtraHeaders(configuration, request)

                        ' Declared outside the Try so the catch clauses cover only the send. The
                        ' Using below then disposes the response on every later path, including
                        ' the error throws.
                        Dim response As HttpResponseMessage

                        Try

                            response = Await client.SendAsync(
                                request,
                                HttpCompletionOption.ResponseContentRead,
                                cancellationToken).ConfigureAwait(False)

                        Catch ex As TaskCanceledException When _
                            Not cancellationToken.IsCancellationRequested

                            Throw New ModelCommunicationException(
                                $"Zeitüberschreitung nach {configuration.TimeoutSeconds} Sekunden.",
                                ex)

                        Catch ex As OperationCanceledException

                            ' Rethrows the caller's cancellation unchanged. This clause comes
                            ' after the filtered TaskCanceledException clause, so timeouts never
                            ' reach it.
                            Throw

                        Catch ex As HttpRequestException

                            Throw New ModelCommunicationException(
                                $"Der Transkriptionsendpunkt konnte nicht erreicht werden: {ex.Message}",
                                ex)

                        End Try

                        Using response
                            ' The body is read before the status check so ExtractError can show
                            ' the server's error text when the status is a failure.
                            Dim responseJson = Await response.Content.ReadAsStringAsync().ConfigureAwait(False)

                            If Not response.IsSuccessStatusCode Then

                                Throw New ModelCommunicationException(
                                    $"HTTP {CInt(response.StatusCode)} ({response.ReasonPhrase}): {ExtractError(responseJson)}")

                            End If

                            Dim serializer As New JavaScriptSerializer() With {
                                .MaxJsonLength = MaximumResponseCharacters
                            }

                            ' The JSON is only checked, not turned into a ModelResponse; the test
                            ' asks only whether a transcript field exists.
                            ValidateTranscriptionResponse(configuration, responseJson, serializer)

                        End Using
                    End Using
                End Using
            End Using
        End Using

    End Function

    ''' <summary>
    ''' Builds and sends one JSON POST and returns the raw response text, only for a success status;
    ''' parsing is left to the caller. Endpoint and body come from the web-search builders when
    ''' enableWebSearch is set. Otherwise they come from BuildEndpoint plus the Gemini or OpenAI
    ''' body builder, chosen by configuration.IsGemini.
    ''' </summary>
    Private Async Function SendRequestAsync(configuration As ModelConfiguration,
                                            turns As IReadOnlyCollection(Of ChatTurn),
                                            cancellationToken As CancellationToken,
                                            Optional enableWebSearch As Boolean = False) As Task(Of String)

        If configuration Is Nothing Then Throw New ArgumentNullException(NameOf(configuration))
        If turns Is Nothing Then Throw New ArgumentNullException(NameOf(turns))

        ' A profile that names an auth header but resolves no key fails here, with a message
        ' naming the profile and the header, instead of sending a request without credentials.
        If Not String.IsNullOrWhiteSpace(configuration.AuthHeader) AndAlso
           String.IsNullOrWhiteSpace(configuration.EffectiveApiKey) Then

            Throw New ModelCommunicationException(
                $"Im Profil '{configuration.DisplayName}' ist der Authentifizierungsheader '{configuration.AuthHeader}' gesetzt, aber kein API-Key verfügbar. Prüfe WELDENOR KI Key, ApiKeyEnvironment oder ApiKey.")

        End If

        Dim endpoint = If(enableWebSearch, BuildWebSearchEndpoint(configuration), BuildEndpoint(configuration))
        Dim body As Dictionary(Of String, Object) = If(enableWebSearch,
                                                       BuildWebSearchBody(configuration, turns),
                                                       If(configuration.IsGemini, BuildGeminiBody(configuration, turns), BuildOpenAiBody(configuration, turns)))
        ' Extra body values are merged after the builder's defaults, so a profile can override or
        ' add any field, including nested ones, through SetPath paths.
        ' OutputTokenPolicy.FinalizeBody then runs last and sees the merged body together with the
        ' token limit, endpoint, model and parameter name.
        ApplyExtraBody(configuration, body)
        OutputTokenPolicy.FinalizeBody(body, configuration.MaxOutputTokens, configuration.Endpoint, configuration.Model, configuration.MaxTokensParameter)
        ' Serialized with the raised MaxJsonLength because base64 attachments can make the body
        ' far larger than the serializer's default limit.
        Dim serializer As New JavaScriptSerializer With {.MaxJsonLength = MaximumResponseCharacters}
        Dim bodyJson = serializer.Serialize(body)

        ' Handler, client and request are disposed together at the end of each call. Gzip and
        ' deflate replies are decompressed transparently.
        Using handler As New HttpClientHandler With {.AutomaticDecompression = DecompressionMethods.GZip Or DecompressionMethods.Deflate},
              client As New HttpClient(handler) With {.Timeout = TimeSpan.FromSeconds(configuration.TimeoutSeconds)},
              request As New HttpRequestMessage(HttpMethod.Post, endpoint)

            request.Headers.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json"))
            request.Content = New StringContent(bodyJson, Encoding.UTF8, "application/json")
            AddAuthentication(configuration, request)
            AddExtraHeaders(configuration, request)

            Dim response As HttpResponseMessage
            Try

                response = Await client.SendAsync(request, HttpCompletionOption.ResponseContentRead, cancellationToken).ConfigureAwait(False)

            Catch ex As TaskCanceledException When Not cancellationToken.IsCancellationRequested

                Throw New ModelCommunicationException($"Zeitüberschreitung nach {configuration.TimeoutSeconds} Sekunden.", ex)

            Catch ex As OperationCanceledException

                Throw

            Catch ex As HttpRequestException

                Throw New ModelCommunicationException($"Der Endpunkt konnte nicht erreicht werden: {ex.Message}", ex)

            End Try

            Using response
                ' The whole body is buffered as a string first. The length check runs before the
                ' status check, so an oversized error body is reported as a size error; the limit
                ' is 67,108,864 characters.
                Dim responseText = Await response.Content.ReadAsStringAsync().ConfigureAwait(False)
                If responseText.Length > MaximumResponseCharacters Then Throw New ModelCommunicationException("Die Modellantwort überschreitet das Sicherheitslimit von 64 MB.")
                ' Non-success statuses are reported as "HTTP code (reason): server message", for
                ' example HTTP 401 (Unauthorized) followed by the text ExtractError finds in the
                ' body.
                If Not response.IsSuccessStatusCode Then
                    Dim errorText = ExtractError(responseText)
                    Throw New ModelCommunicationException($"HTTP {CInt(response.StatusCode)} ({response.ReasonPhrase}): {errorText}")
                End If
                Return responseText
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Fetches the files that ParseResponse found only as URLs, that is entries with empty Data and
    ''' a non-blank SourceUrl, one after another. The first bad URL, failed status or oversized file
    ''' aborts the call with a ModelCommunicationException, and files handled earlier in the loop
    ''' stay filled.
    ''' </summary>
    Private Async Function DownloadRemoteFilesAsync(configuration As ModelConfiguration,
                                                    response As ModelResponse,
                                                    cancellationToken As CancellationToken) As Task

        Dim pendingFiles = response.Files.Where(
            Function(generatedFile) generatedFile.Data.Length = 0 AndAlso
                                    Not String.IsNullOrWhiteSpace(generatedFile.SourceUrl)).ToList()

        If pendingFiles.Count = 0 Then

            Return

        End If

        ' modelEndpoint is the chat URL from BuildEndpoint and is used only to compare origins
        ' below. If TryCreate failed, it would stay Nothing and no file request would get
        ' credentials.
        Dim modelEndpoint As Uri = Nothing
        Uri.TryCreate(BuildEndpoint(configuration), UriKind.Absolute, modelEndpoint)

        Using client As New HttpClient With {
            .Timeout = TimeSpan.FromSeconds(configuration.TimeoutSeconds)
        }
            For Each generatedFile In pendingFiles

                Dim sourceUri As Uri = Nothing

                ' Only absolute http and https URLs are fetched. Relative values or other schemes
                ' such as file: or ftp: stop the download, and the message names the offending
                ' URL.
                If Not Uri.TryCreate(generatedFile.SourceUrl, UriKind.Absolute, sourceUri) OrElse
                   (sourceUri.Scheme <> Uri.UriSchemeHttp AndAlso
                    sourceUri.Scheme <> Uri.UriSchemeHttps) Then

                    Throw New ModelCommunicationException(
                        "Ungültige URL einer Rückgabedatei: " & generatedFile.SourceUrl)

                End If

                Using request As New HttpRequestMessage(HttpMethod.Get, sourceUri)

                    If modelEndpoint IsNot Nothing AndAlso
                       sourceUri.Scheme.Equals(modelEndpoint.Scheme, StringComparison.OrdinalIgnoreCase) AndAlso
                       sourceUri.Authority.Equals(modelEndpoint.Authority, StringComparison.OrdinalIgnoreCase) Then

                        AddAuthentication(configuration, request)
                        AddExtraHeaders(configuration, request)

                    End If

                    Using fileResponse = Await client.SendAsync(request,
                                                                HttpCompletionOption.ResponseContentRead,
                                                                cancellationToken).ConfigureAwait(False)

                        If Not fileResponse.IsSuccessStatusCode Then

                            Throw New ModelCommunicationException(
                                $"Rückgabedatei konnte nicht geladen werden: HTTP {CInt(fileResponse.StatusCode)} ({fileResponse.ReasonPhrase}).")

                        End If

                        ' The whole file is buffered before the MaxFileBytes test, so the limit
                        ' decides whether the file is accepted, not how much is read.
                        Dim data = Await fileResponse.Content.ReadAsByteArrayAsync().ConfigureAwait(False)

                        If data.Length > configuration.MaxFileBytes Then

                            Throw New ModelCommunicationException(
                                $"Rückgabedatei '{generatedFile.FileName}' ist größer als MaxFileBytes={configuration.MaxFileBytes:N0}.")

                        End If

                        generatedFile.Data = data

                        ' The server's Content-Type replaces the MIME type taken from the JSON.
                        ' Without that header the earlier value stays, which ExtractGeneratedFiles
                        ' set to at least application/octet-stream.
                        If fileResponse.Content.Headers.ContentType IsNot Nothing Then

                            generatedFile.MimeType = fileResponse.Content.Headers.ContentType.MediaType

                        End If

                    End Using
                End Using
            Next
        End Using

    End Function

    Friend Shared Sub ValidateSpeechConfiguration(configuration As ModelConfiguration)

        If Not configuration.ProviderNormalized.Equals(
            "openaicompatible", StringComparison.Ordinal) OrElse
       configuration.IsTranscription Then

            Throw New ModelCommunicationException(
                "Für Sprachausgabe wird ein OpenAICompatible-TTS-Profil benötigt.")

        End If

        Dim ttsEndpoint = BuildSpeechEndpoint(configuration)

        If Not String.IsNullOrWhiteSpace(configuration.VoicesEndpoint) Then

            Dim voicesEndpoint As Uri = Nothing

            If Not Uri.TryCreate(
        ttsEndpoint,
        configuration.VoicesEndpoint,
        voicesEndpoint) OrElse
       Not voicesEndpoint.Scheme.Equals(
            ttsEndpoint.Scheme,
            StringComparison.OrdinalIgnoreCase) OrElse
       Not voicesEndpoint.Host.Equals(
            ttsEndpoint.Host,
            StringComparison.OrdinalIgnoreCase) OrElse
       voicesEndpoint.Port <> ttsEndpoint.Port OrElse
       voicesEndpoint.UserInfo.Length > 0 Then

                Throw New ModelCommunicationException(
                    "Der Stimmen-Endpunkt muss auf denselben Server wie der TTS-Endpunkt zeigen.")

            End If
        End If
    End Sub

    Private Shared Function BuildSpeechEndpoint(configuration As ModelConfiguration) As Uri
        Dim endpoint = configuration.Endpoint.Trim().Replace("{model}", System.Uri.EscapeDataString(configuration.Model))

        ' A key placeholder puts the API key into the URL itself. Without a key the call stops
        ' here rather than sending the placeholder text.
        If endpoint.IndexOf("{key}", StringComparison.OrdinalIgnoreCase) >= 0 Then
            Dim key = configuration.EffectiveApiKey
            If String.IsNullOrWhiteSpace(key) Then
                Throw New ModelCommunicationException("Der Endpoint erwartet {key}, aber es wurde kein API-Key konfiguriert.")
            End If
            endpoint = endpoint.Replace("{key}", System.Uri.EscapeDataString(key))
        End If

        Dim uri As Uri = Nothing
        If Not Uri.TryCreate(endpoint, UriKind.Absolute, uri) _
           OrElse (uri.Scheme <> Uri.UriSchemeHttp AndAlso uri.Scheme <> Uri.UriSchemeHttps) _
           OrElse uri.UserInfo.Length > 0 Then
            Throw New ModelCommunicationException("Der TTS-Endpunkt muss eine absolute HTTP- oder HTTPS-URL sein.")
        End If

        Dim builder As New UriBuilder(uri)
        Dim path = builder.Path.TrimEnd("/"c)
        If path.Length = 0 OrElse path.EndsWith("/v1", StringComparison.OrdinalIgnoreCase) Then
            builder.Path = If(path.Length = 0, "/v1", path) & "/audio/speech"
        End If
        Return builder.Uri
    End Function
    ''' <summary>
    ''' Checks the transcription reply in four steps: non-blank body, valid JSON, no top-level error
    ''' key, and a value at ResponseTextPath or at the first fallback path that yields one. Only
    ''' presence is tested, through IsNot Nothing; the value itself is never read as text or used.
    ''' </summary>
    Private Shared Sub ValidateTranscriptionResponse(configuration As ModelConfiguration,
                                                    responseJson As String,
                                                    serializer As JavaScriptSerializer)

        If String.IsNullOrWhiteSpace(responseJson) Then

            Throw New ModelCommunicationException(
                "Der Transkriptionsendpunkt hat erfolgreich geantwortet, aber keinen Inhalt geliefert.")

        End If

        Dim root As Object

        Try

            root = serializer.DeserializeObject(responseJson)

        Catch ex As ArgumentException

            Throw New ModelCommunicationException(
                "Der Transkriptionsendpunkt hat kein gültiges JSON zurückgegeben.",
                ex)

        End Try

        If JsonUtilities.GetPath(root, "error") IsNot Nothing Then

            Throw New ModelCommunicationException(
                "Der Server hat einen Fehler gemeldet: " & ExtractError(responseJson))

        End If

        Dim transcript As Object =
            JsonUtilities.GetPath(root, configuration.ResponseTextPath)

        If transcript Is Nothing Then

            ' Fallback paths are tried in their configured order. A path equal to the primary one,
            ' ignoring case, is skipped because it was already read.
            For Each fallbackPath In configuration.ResponseTextFallbackPaths

                If fallbackPath.Equals(
                configuration.ResponseTextPath,
                StringComparison.OrdinalIgnoreCase) Then

                    Continue For

                End If

                transcript = JsonUtilities.GetPath(root, fallbackPath)

                If transcript IsNot Nothing Then

                    Exit For

                End If

            Next
        End If

        If transcript Is Nothing Then

            ' The message shows the primary path and at most 2000 characters of the reply, enough
            ' to find the right path without an unbounded message.
            Throw New ModelCommunicationException(
                "In den konfigurierten Antwortpfaden wurde kein Transkriptionsfeld gefunden." &
                $"{Environment.NewLine}" &
                $"Primärpfad: {configuration.ResponseTextPath}{Environment.NewLine}" &
                "Serverantwort (gekürzt):" & Environment.NewLine &
                "```json" & Environment.NewLine &
                LimitText(responseJson, 2000) & Environment.NewLine &
                "```")

        End If

    End Sub

    ''' <summary>
    ''' Uses the same placeholder handling as BuildEndpoint, but completes only a path of exactly
    ''' /v1 (trailing slash ignored), to /v1/audio/transcriptions. Unlike BuildSpeechEndpoint, a
    ''' root URL without /v1 is left as it is. The result is returned as a string for
    ''' HttpRequestMessage.
    ''' </summary>
    Private Shared Function BuildTranscriptionEndpoint(configuration As ModelConfiguration) As String
        Dim endpoint = configuration.Endpoint.
                       Trim().
                       Replace("{model}", System.Uri.EscapeDataString(configuration.Model))

        If endpoint.IndexOf("{key}", StringComparison.OrdinalIgnoreCase) >= 0 Then

            Dim key = configuration.EffectiveApiKey

            If String.IsNullOrWhiteSpace(key) Then

                Throw New ModelCommunicationException(
                    "Der Endpoint erwartet {key}, aber es wurde kein API-Key konfiguriert.")

            End If

            endpoint = endpoint.Replace("{key}", System.Uri.EscapeDataString(key))

        End If

        Dim uri As Uri = Nothing

        If Not Uri.TryCreate(endpoint, UriKind.Absolute, uri) OrElse
           (uri.Scheme <> Uri.UriSchemeHttp AndAlso
            uri.Scheme <> Uri.UriSchemeHttps) Then

            Throw New ModelCommunicationException(
                $"Ungültiger Transkriptionsendpunkt im Profil {configuration.DisplayName}: {endpoint}")

        End If

        If uri.AbsolutePath.TrimEnd("/"c).
           Equals("/v1", StringComparison.OrdinalIgnoreCase) Then

            Dim builder As New UriBuilder(uri)
            builder.Path =
        uri.AbsolutePath.TrimEnd("/"c) &
        "/audio/transcriptions"

            endpoint = builder.Uri.AbsoluteUri

        End If

        Return endpoint

    End Function

    ''' <summary>
    ''' Builds a complete in-memory WAV holding 0.1 s of silence at 8000 Hz, mono, 16-bit PCM. The
    ''' numbers are 8000 \ 10 = 800 samples × 2 bytes = 1600 data bytes, a RIFF size of 36 + 1600 =
    ''' 1636, and a whole file of 1644 bytes (44-byte header plus data). BinaryWriter writes
    ''' integers little-endian, which is the byte order the RIFF format requires.
    ''' </summary>
    Private Shared Function CreateSilentWave() As Byte()

        Const sampleRate As Integer = 8000I
        Const sampleCount As Integer = sampleRate \ 10I
        Const bytesPerSample As Integer = 2I
        Const subchunk2Size As Integer = sampleCount * bytesPerSample
        Const chunkSize As Integer = 36I + subchunk2Size

        Using stream As New MemoryStream
            Using writer As New BinaryWriter(
            stream,
            Encoding.ASCII,
            leaveOpen:=True)

                writer.Write(Encoding.ASCII.GetBytes("RIFF"))
                writer.Write(chunkSize)
                writer.Write(Encoding.ASCII.GetBytes("WAVE"))
                writer.Write(Encoding.ASCII.GetBytes("fmt "))
                ' The fmt chunk has size 16 and format tag 1 for PCM, followed by a channel count
                ' of 1.
                writer.Write(16I)
                writer.Write(CShort(1I))
                writer.Write(CShort(1I))
                ' Sample rate, then byte rate 8000 × 2 = 16000, block align 2 and 16 bits per
                ' sample. Rate and align are derived from the constants, so they stay consistent
                ' if those change.
                writer.Write(sampleRate)
                writer.Write(sampleRate * bytesPerSample)
                writer.Write(CShort(bytesPerSample))
                writer.Write(CShort(16I))
                writer.Write(Encoding.ASCII.GetBytes("data"))
                writer.Write(subchunk2Size)
                ' A new byte array is all zeros, which in 16-bit PCM is silence.
                writer.Write(New Byte(subchunk2Size - 1I) {})

            End Using

            ' The writer was disposed with leaveOpen, so its data is flushed into the still-open
            ' stream before ToArray copies it.
            Return stream.ToArray()

        End Using

    End Function

    ''' <summary>
    ''' Resolves the chat URL. {model} and {key} are filled with URL-escaped values, the key only
    ''' when the template asks for it and a key exists, and the result must be an absolute http or
    ''' https URL.
    ''' </summary>
    Private Shared Function BuildEndpoint(configuration As ModelConfiguration) As String
        Dim endpoint = configuration.Endpoint.Trim().Replace("{model}", System.Uri.EscapeDataString(configuration.Model))
        If endpoint.IndexOf("{key}", StringComparison.OrdinalIgnoreCase) >= 0 Then
            Dim key = configuration.EffectiveApiKey
            If String.IsNullOrWhiteSpace(key) Then Throw New ModelCommunicationException("Der Endpoint erwartet {key}, aber es wurde kein API-Key konfiguriert.")
            endpoint = endpoint.Replace("{key}", System.Uri.EscapeDataString(key))
        End If

        Dim uri As Uri = Nothing
        If Not Uri.TryCreate(endpoint, UriKind.Absolute, uri) OrElse
           (uri.Scheme <> Uri.UriSchemeHttp AndAlso uri.Scheme <> Uri.UriSchemeHttps) Then
            Throw New ModelCommunicationException($"Ungültiger HTTP-Endpunkt im Profil {configuration.DisplayName}: {endpoint}")
        End If

        ' Ein Basispfad wie "http://localhost:1234/v1" wird hier
        ' bequemlichkeitshalber einheitlich auf den Chat-Completions-Pfad ergänzt.
        If Not configuration.IsGemini AndAlso
       uri.AbsolutePath.TrimEnd("/"c).Equals(
            "/v1",
            StringComparison.OrdinalIgnoreCase) Then

            ' Gemini profiles are excluded from this completion and must configure the full
            ' request URL.
            Dim builder As New UriBuilder(uri)
            builder.Path =
                    uri.AbsolutePath.TrimEnd("/"c) &
                            "/chat/completions"
            endpoint = builder.Uri.AbsoluteUri

        End If

        Return endpoint
    End Function

    ''' <summary>
    ''' Uses WebSearchEndpoint when it is set, otherwise the normal Endpoint, and fills the same
    ''' placeholders. The result must share scheme and authority with the normal endpoint. Path
    ''' completion happens only when no separate web endpoint is configured, and it depends on
    ''' WebSearchMode.
    ''' </summary>
    Private Shared Function BuildWebSearchEndpoint(configuration As ModelConfiguration) As String

        Dim endpoint = (If(String.IsNullOrWhiteSpace(configuration.WebSearchEndpoint),
            configuration.Endpoint,
            configuration.WebSearchEndpoint)).
        Trim().
        Replace("{model}", System.Uri.EscapeDataString(configuration.Model))

        If endpoint.IndexOf("{key}", StringComparison.OrdinalIgnoreCase) >= 0 Then

            Dim key = configuration.EffectiveApiKey

            If String.IsNullOrWhiteSpace(key) Then

                Throw New ModelCommunicationException(
                "Der Web-Endpunkt erwartet {key}, aber es wurde kein API-Key konfiguriert.")

            End If

            endpoint = endpoint.Replace("{key}", System.Uri.EscapeDataString(key))

        End If

        Dim uri As Uri = Nothing

        If Not Uri.TryCreate(endpoint, UriKind.Absolute, uri) OrElse
       (uri.Scheme <> Uri.UriSchemeHttp AndAlso
        uri.Scheme <> Uri.UriSchemeHttps) Then

            Throw New ModelCommunicationException(
                $"Ungültiger Web-Endpunkt im Profil {configuration.DisplayName}: {endpoint}")

        End If

        ' Checked against the normal endpoint template, so an explicit WebSearchEndpoint on
        ' another host or port is rejected here.
        EnsureSameServerAddress(configuration.Endpoint, uri)

        If String.IsNullOrWhiteSpace(configuration.WebSearchEndpoint) Then
            Dim path = uri.AbsolutePath.TrimEnd("/"c)
            Dim builder As New UriBuilder(uri)
            If String.Equals(configuration.WebSearchMode, "LMStudioIntegrations", StringComparison.OrdinalIgnoreCase) Then
                If path.Equals("/v1", StringComparison.OrdinalIgnoreCase) _
                   OrElse path.EndsWith("/v1/chat/completions", StringComparison.OrdinalIgnoreCase) Then
                    builder.Path = "/api/v1/chat"
                    endpoint = builder.Uri.AbsoluteUri
                End If
            ElseIf String.Equals(configuration.WebSearchMode, "OpenAIResponses", StringComparison.OrdinalIgnoreCase) Then
                If path.Equals("/v1", StringComparison.OrdinalIgnoreCase) Then
                    ' Responses mode appends to a bare /v1 path, giving /v1/responses.
                    builder.Path = path & "/responses"
                    endpoint = builder.Uri.AbsoluteUri
                ElseIf path.EndsWith("/v1/chat/completions", StringComparison.OrdinalIgnoreCase) Then
                    ' Cuts the 17-character /chat/completions suffix but keeps any prefix, so
                    ' /proxy/v1/chat/completions becomes /proxy/v1/responses.
                    builder.Path = path.Substring(0, path.Length - "/chat/completions".Length) & "/responses"
                    endpoint = builder.Uri.AbsoluteUri
                End If
            End If
        End If

        ' Other paths and other modes are returned as resolved. SendRequestAsync builds the body
        ' right after this, and BuildWebSearchBody rejects unknown modes before any request goes
        ' out.
        Return endpoint

    End Function

    ''' <summary>
    ''' Builds the body for one of two web-search request shapes, selected by WebSearchMode
    ''' (trimmed, case-insensitive). Both shapes send only the content of the last user turn, so
    ''' earlier turns and attachments are not part of a web-search request. Gemini profiles and
    ''' unknown modes fail.
    ''' </summary>
    Private Shared Function BuildWebSearchBody(configuration As ModelConfiguration,
                                           turns As IEnumerable(Of ChatTurn)) As Dictionary(Of String, Object)

        If configuration.IsGemini Then

            Throw New ModelCommunicationException(
            "Websuche ist derzeit nur über LM-Studio-integrations oder OpenAI-Responses konfigurierbar.")

        End If

        Dim providerMode = If(configuration.WebSearchMode,
                          String.Empty).Trim()

        If providerMode.Equals(
        "LMStudioIntegrations",
        StringComparison.OrdinalIgnoreCase) Then

            Dim lastUser = turns.LastOrDefault(
            Function(turn)
                Return turn.Role = ChatRole.User
            End Function)

            If lastUser Is Nothing Then

                Throw New ModelCommunicationException(
                "Für die Websuche fehlt ein Benutzerprompt.")

            End If

            ' Integrations-mode shape: input is plain text, tools go under integrations, and
            ' context_length is always sent. The system prompt and sampling values are added only
            ' when set.
            Dim body As New Dictionary(Of String, Object)(
            StringComparer.OrdinalIgnoreCase) From {
            {"model", configuration.Model},
            {"input", lastUser.Content},
            {"integrations", ParseToolList(
                configuration.WebSearchTool,
                openAiResponses:=False)},
            {"context_length", configuration.WebSearchContextLength}
        }

            If Not String.IsNullOrWhiteSpace(
            configuration.SystemPrompt) Then

                body("system_prompt") =
                configuration.SystemPrompt

            End If

            AddIfValue(
            body,
            "temperature",
            configuration.Temperature)

            AddIfValue(
            body,
            "top_p",
            configuration.TopP)

            Return body

        End If

        If providerMode.Equals(
        "OpenAIResponses",
        StringComparison.OrdinalIgnoreCase) Then

            Dim lastUser = turns.LastOrDefault(
            Function(turn)
                Return turn.Role = ChatRole.User
            End Function)

            If lastUser Is Nothing Then

                Throw New ModelCommunicationException(
                "Für die Websuche fehlt ein Benutzerprompt.")

            End If

            ' Responses-mode shape: input is a list holding one user message item, tools use the
            ' Responses format, tool_choice auto leaves the choice of calling a tool to the model,
            ' and the token limit is added under max_output_tokens.
            Dim inputItems As New List(Of Object) From {
            New Dictionary(Of String, Object) From {
                {"role", "user"},
                {"content", lastUser.Content}
            }
        }

            Dim responsesBody As New Dictionary(Of String, Object)(
            StringComparer.OrdinalIgnoreCase) From {
            {"model", configuration.Model},
            {"input", inputItems},
            {"tools", ParseToolList(
                configuration.WebSearchTool,
                openAiResponses:=True)},
            {"tool_choice", "auto"}
        }

            OutputTokenPolicy.AddLimit(
                    responsesBody,
                    "max_output_tokens",
                    configuration.MaxOutputTokens)

            If Not String.IsNullOrWhiteSpace(
            configuration.SystemPrompt) Then

                ' In this shape the system prompt travels as instructions rather than as a
                ' message.
                responsesBody("instructions") =
                configuration.SystemPrompt

            End If

            AddIfValue(
            responsesBody,
            "temperature",
            configuration.Temperature)

            AddIfValue(
            responsesBody,
            "top_p",
            configuration.TopP)

            Return responsesBody

        End If

        Throw New ModelCommunicationException(
        $"Unbekanntes WebSearchMode '{configuration.WebSearchMode}'.")

    End Function

    ''' <summary>
    ''' Compares only scheme and authority of the web endpoint with those of the normal endpoint.
    ''' The template's placeholders are swapped for the literal words model and key just so
    ''' Uri.TryCreate can parse it. A template that still fails to parse, or is Nothing, counts as a
    ''' mismatch and throws.
    ''' </summary>
    Private Shared Sub EnsureSameServerAddress(normalEndpointValue As String, webEndpoint As Uri)

        Dim normalEndpoint As Uri = Nothing
        If Not Uri.TryCreate(
           (If(normalEndpointValue,
               String.Empty)).Trim().
           Replace("{model}", "model").
           Replace("{key}", "key"),
           UriKind.Absolute,
           normalEndpoint) OrElse
           Not webEndpoint.Scheme.Equals(
               normalEndpoint.Scheme,
               StringComparison.OrdinalIgnoreCase) OrElse
           Not webEndpoint.Authority.Equals(
               normalEndpoint.Authority,
               StringComparison.OrdinalIgnoreCase) Then

            Throw New ModelCommunicationException(
                "Der Web-Endpunkt muss aus Sicherheitsgründen dieselbe Serveradresse " &
                "wie der normale Modell-Endpunkt verwenden.")

        End If

    End Sub

    ''' <summary>
    ''' Turns the WebSearchTool setting into the list the request expects. Text starting with [ or {
    ''' is parsed as JSON: an array is sent as it is, and a single object is wrapped in a
    ''' one-element array. A plain name becomes [{"type": name}] in Responses mode, so search_tool
    ''' gives [{"type":"search_tool"}], and becomes [name] for integrations. Blank input throws.
    ''' </summary>
    Private Shared Function ParseToolList(rawValue As String,
                                          openAiResponses As Boolean) As Object

        Dim value = (If(rawValue,
                    String.Empty)).Trim()

        If value.Length = 0 Then

            Throw New ModelCommunicationException(
            "Es wurde keine Web-Integration bzw. kein Tool konfiguriert.")

        End If

        If value.StartsWith("[", StringComparison.Ordinal) OrElse
       value.StartsWith("{", StringComparison.Ordinal) Then

            Try

                Dim serializer As New JavaScriptSerializer With {
                    .MaxJsonLength = MaximumResponseCharacters
                }
                Dim parsed = serializer.DeserializeObject(value)

                If TypeOf parsed Is IList Then

                    Return parsed

                End If

                Return New Object() {parsed}

            Catch ex As ArgumentException

                Throw New ModelCommunicationException(
                    "Die JSON-Definition des Web-Tools ist ungültig.",
                    ex)

            End Try
        End If

        If openAiResponses Then

            Return New Object() {
            New Dictionary(Of String, Object) From {
                {"type", value}
            }
        }

        End If

        Return New Object() {value}

    End Function

    ''' <summary>
    ''' Reports whether a Responses-style reply carries answer text. That holds for a non-blank
    ''' output_text, or for any output item of type message whose content JsonUtilities.ValueToText
    ''' renders as non-blank text. A missing output, or one that is not a list, gives False.
    ''' </summary>
    Private Shared Function HasWebSearchMessage(root As Object) As Boolean

        If Not String.IsNullOrWhiteSpace(JsonUtilities.ValueToText(JsonUtilities.GetPath(root, "output_text"))) Then

            Return True

        End If

        Dim output = TryCast(JsonUtilities.GetPath(root, "output"), IList)

        If output Is Nothing Then

            Return False

        End If

        For Each item In output

            If JsonUtilities.ValueToText(JsonUtilities.GetPath(item, "type")) _
                .Equals("message", StringComparison.OrdinalIgnoreCase) AndAlso
               Not String.IsNullOrWhiteSpace(
                JsonUtilities.ValueToText(
                    JsonUtilities.GetPath(item, "content"))) Then

                Return True

            End If
        Next

        Return False

    End Function

    ''' <summary>
    ''' Builds a chat/completions body: an optional system message first, then user and assistant
    ''' turns in their original order, with any other role dropped. stream is always False because
    ''' the caller reads one complete JSON reply. The token limit goes under the parameter name that
    ''' OutputTokenPolicy.ResolveChatParameter picks, and the sampling fields and the stop list
    ''' appear only when set.
    ''' </summary>
    Private Shared Function BuildOpenAiBody(configuration As ModelConfiguration, turns As IEnumerable(Of ChatTurn)) As Dictionary(Of String, Object)
        Dim messages As New List(Of Object)
        If Not String.IsNullOrWhiteSpace(configuration.SystemPrompt) Then
            messages.Add(New Dictionary(Of String, Object) From {{"role", "system"}, {"content", configuration.SystemPrompt}})
        End If
        For Each turn In turns.Where(Function(item) item.Role = ChatRole.User OrElse item.Role = ChatRole.Assistant)
            messages.Add(New Dictionary(Of String, Object) From {
                {"role", If(turn.Role = ChatRole.User, "user", "assistant")},
                {"content", BuildOpenAiContent(configuration, turn)}
            })
        Next

        Dim body As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase) From {
            {"model", configuration.Model},
            {"messages", messages},
            {"stream", False}
        }
        OutputTokenPolicy.AddLimit(body,
                           OutputTokenPolicy.ResolveChatParameter(
                                   configuration.Endpoint,
                                   configuration.Model,
                                   configuration.MaxTokensParameter),
                                           configuration.MaxOutputTokens)
        AddIfValue(body, "temperature", configuration.Temperature)
        AddIfValue(body, "top_p", configuration.TopP)
        AddIfValue(body, "top_k", configuration.TopK)
        AddIfValue(body, "frequency_penalty", configuration.FrequencyPenalty)
        AddIfValue(body, "presence_penalty", configuration.PresencePenalty)
        If configuration.StopSequences.Count > 0 Then body("stop") = configuration.StopSequences
        Return body
    End Function

    ''' <summary>
    ''' Builds a Gemini-style body: assistant turns use the role model, sampling settings sit inside
    ''' generationConfig with camelCase names, and the system prompt goes into systemInstruction
    ''' instead of the turn list. generationConfig is always present, possibly empty. Frequency and
    ''' presence penalties are not sent in this shape.
    ''' </summary>
    Private Shared Function BuildGeminiBody(configuration As ModelConfiguration, turns As IEnumerable(Of ChatTurn)) As Dictionary(Of String, Object)
        Dim contents As New List(Of Object)
        For Each turn In turns.Where(Function(item) item.Role = ChatRole.User OrElse item.Role = ChatRole.Assistant)
            contents.Add(New Dictionary(Of String, Object) From {
                {"role", If(turn.Role = ChatRole.User, "user", "model")},
                {"parts", BuildGeminiParts(configuration, turn)}
            })
        Next

        Dim generationConfig As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        OutputTokenPolicy.AddLimit(generationConfig, "maxOutputTokens", configuration.MaxOutputTokens)
        AddIfValue(generationConfig, "temperature", configuration.Temperature)
        AddIfValue(generationConfig, "topP", configuration.TopP)
        AddIfValue(generationConfig, "topK", configuration.TopK)
        If configuration.StopSequences.Count > 0 Then generationConfig("stopSequences") = configuration.StopSequences

        Dim body As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase) From {
            {"contents", contents},
            {"generationConfig", generationConfig}
        }
        If Not String.IsNullOrWhiteSpace(configuration.SystemPrompt) Then
            body("systemInstruction") = New Dictionary(Of String, Object) From {
                {"parts", New Object() {New Dictionary(Of String, Object) From {{"text", configuration.SystemPrompt}}}}
            }
        End If
        Return body
    End Function

    Private Shared Function BuildOpenAiContent(configuration As ModelConfiguration,
                                               turn As ChatTurn) As Object

        If turn.Attachments.Count = 0 Then

            Return turn.Content

        End If

        If turn.Role <> ChatRole.User Then

            Return turn.Content

        End If

        Dim attachmentMode = EffectiveAttachmentMode(configuration)

        ' Disabled mode rejects a turn only when it actually has attachments; plain prompts still
        ' go through.
        If attachmentMode = "disabled" Then

            Throw New ModelCommunicationException(
            $"Das Profil '{configuration.DisplayName}' erlaubt keine Dateianhänge.")

        End If

        If attachmentMode = "textinline" Then

            Return BuildTextInlineContent(configuration, turn)

        End If

        If attachmentMode <> "openaicontentparts" AndAlso
       attachmentMode <> "pdfpagesasimages" Then

            Throw New ModelCommunicationException(
            $"AttachmentMode '{configuration.AttachmentMode}' passt nicht zum OpenAI-kompatiblen Provider.")

        End If

        Dim parts As New List(Of Object) From {
        New Dictionary(Of String, Object) From {
            {"type", "text"},
            {"text", turn.Content}
        }
    }

        For Each attachment In turn.Attachments

            ' Size is checked per attachment before base64 encoding, which makes the payload about
            ' a third larger: a 3,000,000-byte file becomes 4,000,000 characters.
            ValidateAttachmentSize(
            configuration,
            attachment)

            Dim encoded = Convert.ToBase64String(
            attachment.Data)

            If attachment.MimeType.StartsWith(
            "image/",
            StringComparison.OrdinalIgnoreCase) Then

                parts.Add(New Dictionary(Of String, Object) From {
                {"type", "image_url"},
                {"image_url", New Dictionary(Of String, Object) From {
                    {"url", $"data:{attachment.MimeType};base64,{encoded}"},
                    {"detail", "auto"}
                }}
            })

            Else

                parts.Add(New Dictionary(Of String, Object) From {
                {"type", "file"},
                {"file", New Dictionary(Of String, Object) From {
                    {"filename", attachment.FileName},
                    {"file_data", $"data:{attachment.MimeType};base64,{encoded}"}
                }}
            })

            End If
        Next

        Return parts

    End Function

    ''' <summary>
    ''' Builds a minimal one-page PDF by hand: four objects (catalog, page tree, one 200 × 200 page,
    ''' empty content stream), a cross-reference table and a trailer. Every offset is the ASCII byte
    ''' count of everything written so far. That count equals the byte position only because the
    ''' text is pure ASCII with single LF line ends.
    ''' </summary>
    Private Shared Function CreatePdfCapabilityTestAttachment() As ChatAttachment

        Dim objects = New String() {
        "<< /Type /Catalog /Pages 2 0 R >>",
        "<< /Type /Pages /Kids [3 0 R] /Count 1 >>",
        "<< /Type /Page /Parent 2 0 R /MediaBox [0 0 200 200] /Contents 4 0 R >>",
        "<< /Length 0 >>" & ControlChars.Lf &
        "stream" & ControlChars.Lf &
        "endstream"
    }

        Dim pdf As New StringBuilder("%PDF-1.4" & ControlChars.Lf)
        Dim offsets As New List(Of Integer)

        For index = 0 To objects.Length - 1

            ' The offset of object index + 1 is recorded before the object is appended. Object 1
            ' therefore starts at 9, right after the 9-byte header line %PDF-1.4 plus LF.
            offsets.Add(Encoding.ASCII.GetByteCount(pdf.ToString()))

            pdf.Append(index + 1).
            Append(" 0 obj").
            Append(ControlChars.Lf).
            Append(objects(index)).
            Append(ControlChars.Lf).
            Append("endobj").
            Append(ControlChars.Lf)

        Next

        Dim xrefOffset = Encoding.ASCII.GetByteCount(pdf.ToString())

        ' The xref section lists 5 entries: the required free entry 0 with generation 65535, then
        ' one per object. Each line is exactly 20 bytes (10-digit offset, space, 5-digit
        ' generation, space, type letter, space, LF), as the PDF format requires for xref entries.
        pdf.Append("xref").
        Append(ControlChars.Lf).
        Append("0 ").
        Append(objects.Length + 1).
        Append(ControlChars.Lf).
        Append("0000000000 65535 f ").
        Append(ControlChars.Lf)

        For Each offset In offsets

            pdf.Append(offset.ToString(
            "0000000000",
            CultureInfo.InvariantCulture)).
            Append(" 00000 n ").
            Append(ControlChars.Lf)

        Next

        ' In the trailer, Size equals the xref entry count of 5, Root points at the catalog object
        ' 1, and startxref gives the byte offset of the xref keyword measured above.
        pdf.Append("trailer").
        Append(ControlChars.Lf).
        Append("<< /Size ").
        Append(objects.Length + 1).
        Append(" /Root 1 0 R >>").
        Append(ControlChars.Lf).
        Append("startxref").
        Append(ControlChars.Lf).
        Append(xrefOffset.ToString(CultureInfo.InvariantCulture)).
        Append(ControlChars.Lf).
        Append("%%EOF").
        Append(ControlChars.Lf)

        Return New ChatAttachment(
        "LMSetup-PDF-Test.pdf",
        "application/pdf",
        Encoding.ASCII.GetBytes(pdf.ToString()))

    End Function

    ''' <summary>
    ''' Gemini counterpart of BuildOpenAiContent; it returns a parts array or throws. Plain turns
    ''' and textinline mode give a single text part. Geminiinlinedata gives a text part followed by
    ''' one inline_data part per attachment, with the MIME type and raw base64 without a data:
    ''' prefix. Any other mode, including the OpenAI ones, is rejected.
    ''' </summary>
    Private Shared Function BuildGeminiParts(configuration As ModelConfiguration, turn As ChatTurn) As Object()

        If turn.Attachments.Count = 0 OrElse
       turn.Role <> ChatRole.User Then

            Return New Object() {New Dictionary(Of String, Object) From {
            {"text", turn.Content}
        }}

        End If

        Dim attachmentMode = EffectiveAttachmentMode(configuration)

        If attachmentMode = "disabled" Then

            Throw New ModelCommunicationException(
            $"Das Profil '{configuration.DisplayName}' erlaubt keine Dateianhänge.")

        End If

        If attachmentMode = "textinline" Then

            Return New Object() {New Dictionary(Of String, Object) From {
            {"text", BuildTextInlineContent(configuration, turn)}
        }}

        End If

        If attachmentMode <> "geminiinlinedata" Then

            Throw New ModelCommunicationException(
            $"AttachmentMode '{configuration.AttachmentMode}' passt nicht zum Gemini-Provider.")

        End If

        Dim parts As New List(Of Object) From {
        New Dictionary(Of String, Object) From {
            {"text", turn.Content}
        }
    }

        For Each attachment In turn.Attachments

            ValidateAttachmentSize(
            configuration,
            attachment)

            parts.Add(New Dictionary(Of String, Object) From {
            {"inline_data", New Dictionary(Of String, Object) From {
                {"mime_type", attachment.MimeType},
                {"data", Convert.ToBase64String(
                    attachment.Data)}
            }}
        })

        Next

        Return parts.ToArray()

    End Function

    ''' <summary>
    ''' Normalizes AttachmentMode to trimmed lowercase so callers can compare against fixed
    ''' lowercase names. Nothing, blank or auto resolve to the provider's native mode, so " Auto "
    ''' gives geminiinlinedata for Gemini and openaicontentparts otherwise. Any other value is
    ''' returned lowercased, and each caller rejects the modes it does not support.
    ''' </summary>
    Private Shared Function EffectiveAttachmentMode(configuration As ModelConfiguration) As String

        Dim requestedMode = (If(configuration.AttachmentMode,
                            "Auto")).
        Trim().
        ToLowerInvariant()

        If requestedMode = String.Empty OrElse
       requestedMode = "auto" Then

            Return If(configuration.IsGemini,
                      "geminiinlinedata",
                      "openaicontentparts")

        End If

        Return requestedMode

    End Function

    ''' <summary>
    ''' Appends every attachment to the prompt as text: two line breaks, a header line "--- Datei:
    ''' name ---", then the file content. For the prompt Summarize and notes.txt, the result is
    ''' Summarize, a blank line, the header, then the text. Every attachment is size-checked and
    ''' must have a text-like MIME type, or the whole turn fails.
    ''' </summary>
    Private Shared Function BuildTextInlineContent(configuration As ModelConfiguration,
                                                   turn As ChatTurn) As String

        Dim result As New StringBuilder(turn.Content)

        For Each attachment In turn.Attachments

            ValidateAttachmentSize(
            configuration,
            attachment)

            If Not IsTextMimeType(attachment.MimeType) Then

                Throw New ModelCommunicationException(
                $"Datei '{attachment.FileName}' kann im Modus TextInline " &
                $"nicht als Text gelesen werden ({attachment.MimeType}).")

            End If

            result.AppendLine().
            AppendLine().
            Append("--- Datei: ").
            Append(attachment.FileName).
            AppendLine(" ---")

            ' Bytes are decoded as UTF-8 whatever charset the MIME type names. Invalid sequences
            ' become replacement characters rather than errors.
            result.Append(
            Encoding.UTF8.GetString(
                attachment.Data))

        Next

        Return result.ToString()

    End Function

    Private Shared Function IsTextMimeType(mimeType As String) As Boolean

        Dim lowerCase = (If(mimeType,
                         String.Empty)).
        ToLowerInvariant()

        Return lowerCase.StartsWith(
            "text/",
            StringComparison.Ordinal) OrElse
           lowerCase.Contains("json") OrElse
           lowerCase.Contains("xml") OrElse
           lowerCase.Contains("javascript") OrElse
           lowerCase.Contains("yaml") OrElse
           lowerCase.Contains("csv")

    End Function

    ''' <summary>
    ''' The limit is inclusive: a file of exactly MaxFileBytes passes, one byte more fails. Both
    ''' sizes are shown with thousands separators in the message.
    ''' </summary>
    Private Shared Sub ValidateAttachmentSize(configuration As ModelConfiguration, attachment As ChatAttachment)
        If attachment.Data.Length > configuration.MaxFileBytes Then
            Throw New ModelCommunicationException($"Datei '{attachment.FileName}' ist mit {attachment.Data.Length:N0} Bytes größer als MaxFileBytes={configuration.MaxFileBytes:N0}.")
        End If
    End Sub

    ''' <summary>
    ''' Each ExtraBody entry is written through JsonUtilities.SetPath, with its key as the path, in
    ''' the dictionary's enumeration order. When two entries target the same spot, the one applied
    ''' later wins.
    ''' </summary>
    Private Shared Sub ApplyExtraBody(configuration As ModelConfiguration, body As IDictionary(Of String, Object))
        For Each pair In configuration.ExtraBody
            JsonUtilities.SetPath(body, pair.Key, pair.Value)
        Next
    End Sub

    ''' <summary>
    ''' Adds nothing unless both a key and a header name are set. The value is the key alone, or
    ''' AuthScheme, a space and the key: scheme Bearer with key abc123 gives "Bearer abc123".
    ''' </summary>
    Private Shared Sub AddAuthentication(configuration As ModelConfiguration, request As HttpRequestMessage)
        Dim key = configuration.EffectiveApiKey
        If String.IsNullOrWhiteSpace(key) OrElse String.IsNullOrWhiteSpace(configuration.AuthHeader) Then Return

        Dim headerValue = If(String.IsNullOrWhiteSpace(configuration.AuthScheme), key, configuration.AuthScheme.Trim() & " " & key)
        ' A header name that request headers refuse, such as a content header, is retried on
        ' Content, so callers must set Content first. On a GET without a body, such a header is
        ' dropped without an error.
        If Not request.Headers.TryAddWithoutValidation(configuration.AuthHeader.Trim(), headerValue) AndAlso request.Content IsNot Nothing Then
            request.Content.Headers.TryAddWithoutValidation(configuration.AuthHeader.Trim(), headerValue)
        End If
    End Sub

    ''' <summary>
    ''' Applies the same request-then-content fallback to every configured extra header. A header
    ''' that both collections refuse is skipped without an error.
    ''' </summary>
    Private Shared Sub AddExtraHeaders(configuration As ModelConfiguration, request As HttpRequestMessage)
        For Each pair In configuration.ExtraHeaders
            If Not request.Headers.TryAddWithoutValidation(pair.Key, pair.Value) AndAlso request.Content IsNot Nothing Then
                request.Content.Headers.TryAddWithoutValidation(pair.Key, pair.Value)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Skipping Nothing keeps unset options out of the JSON entirely instead of sending an explicit
    ''' null.
    ''' </summary>
    Private Shared Sub AddIfValue(body As IDictionary(Of String, Object), name As String, value As Object)
        If value IsNot Nothing Then body(name) = value
    End Sub

    ''' <summary>
    ''' Turns the raw reply into a ModelResponse. Text comes from ResponseTextPath, and only if that
    ''' is blank and no files were found are the fallback paths tried, with the first non-blank one
    ''' winning. A reply with files but no text gets a placeholder such as "[2 Datei(en) vom Modell
    ''' empfangen]", so Text is never blank on return.
    ''' </summary>
    Private Shared Function ParseResponse(configuration As ModelConfiguration, responseJson As String, serializer As JavaScriptSerializer) As ModelResponse
        Dim root As Object
        Try
            root = serializer.DeserializeObject(responseJson)
        Catch ex As ArgumentException
            Throw New ModelCommunicationException("Der Server hat kein gültiges JSON zurückgegeben.", ex)
        End Try

        ' A top-level error key wins over any text, even with a success status.
        If JsonUtilities.GetPath(root, "error") IsNot Nothing Then
            Throw New ModelCommunicationException("Der Server hat einen Fehler gemeldet: " & ExtractError(responseJson))
        End If

        Dim actualPath = configuration.ResponseTextPath
        Dim responseText = JsonUtilities.ValueToText(JsonUtilities.GetPath(root, actualPath))
        ' Files are extracted before the fallback loop because their presence decides whether
        ' fallbacks are tried at all. Extraction also enforces MaxFileBytes and may throw.
        Dim generatedFiles = ExtractGeneratedFiles(configuration, root)

        If String.IsNullOrWhiteSpace(responseText) AndAlso generatedFiles.Count = 0 Then
            For Each fallbackPath In configuration.ResponseTextFallbackPaths
                If Not fallbackPath.Equals(configuration.ResponseTextPath, StringComparison.OrdinalIgnoreCase) Then
                    responseText = JsonUtilities.ValueToText(JsonUtilities.GetPath(root, fallbackPath))
                    If Not String.IsNullOrWhiteSpace(responseText) Then
                        actualPath = fallbackPath
                        Exit For
                    End If
                End If
            Next
        End If

        If String.IsNullOrWhiteSpace(responseText) AndAlso generatedFiles.Count = 0 Then
            ' finish_reason is read from the OpenAI-style position choices[0]. When that path
            ' yields blank text, the detail is left out of the message.
            Dim finishReason = JsonUtilities.ValueToText(JsonUtilities.GetPath(root, "choices[0].finish_reason"))
            Dim finishDetail = If(String.IsNullOrWhiteSpace(finishReason),
                                  String.Empty,
                                  $" Finish-Reason: {finishReason}.")

            Throw New ModelCommunicationException($"In den konfigurierten Antwortpfaden wurde kein Text gefunden.{finishDetail}" &
                                                  $"{Environment.NewLine}Primärpfad: {configuration.ResponseTextPath}" &
                                                  $"{Environment.NewLine}Serverantwort (gekürzt):{Environment.NewLine}```json{Environment.NewLine}" &
                                                  $"{LimitText(responseJson, 2000)}" &
                                                  $"{Environment.NewLine}```")
        End If

        ' The placeholder keeps Text non-blank when only files arrived; real text is trimmed of
        ' surrounding whitespace.
        If String.IsNullOrWhiteSpace(responseText) Then responseText = $"[{generatedFiles.Count:N0} Datei(en) vom Modell empfangen]" Else responseText = responseText.Trim()

        ' When the text came from a path containing the word reasoning, a note is put in front
        ' saying that no separate final content text was delivered. The hint about MaxOutputTokens
        ' is added only when finish_reason is length.
        If actualPath.IndexOf("reasoning", StringComparison.OrdinalIgnoreCase) >= 0 Then

            Dim finishReason = JsonUtilities.ValueToText(
        JsonUtilities.GetPath(
            root,
            "choices[0].finish_reason"))

            Dim hint = If(
        finishReason.Equals(
            "length",
            StringComparison.OrdinalIgnoreCase),
        " Das Ausgabelimit wurde erreicht; erhöhe `MaxOutputTokens` oder " &
        "reduziere den Reasoning-Aufwand.",
        String.Empty)

            responseText = "_LM Studio hat keinen separaten finalen `content`-Text " &
                   "geliefert. Deshalb wird der vorhandene Reasoning-Text " &
                   "angezeigt._" &
                   hint &
                   Environment.NewLine &
                   Environment.NewLine &
                   responseText

        End If

        ' Token counts come from the configured usage paths, and RawJson keeps the unmodified
        ' reply text next to the extracted fields.
        Dim response As New ModelResponse With {
        .Text = responseText,
        .PromptTokens = JsonUtilities.ValueToNullableInteger(JsonUtilities.GetPath(root, configuration.UsagePromptTokensPath)),
        .CompletionTokens = JsonUtilities.ValueToNullableInteger(JsonUtilities.GetPath(root, configuration.UsageCompletionTokensPath)),
        .RawJson = responseJson
    }
        response.Files.AddRange(generatedFiles)
        Return response
    End Function

    ''' <summary>
    ''' Reads generated files from ResponseFilesPath, which may hold a list or a single object that
    ''' is wrapped as a one-item list. Data and URL are read relative to each item, and items with
    ''' neither are skipped but still advance the 1-based index used in names and messages. Base64
    ''' data is decoded and size-checked here, while URL-only entries keep empty Data for
    ''' DownloadRemoteFilesAsync.
    ''' </summary>
    Private Shared Function ExtractGeneratedFiles(configuration As ModelConfiguration, root As Object) As List(Of ModelGeneratedFile)
        Dim result As New List(Of ModelGeneratedFile)
        If String.IsNullOrWhiteSpace(configuration.ResponseFilesPath) Then Return result

        Dim container = JsonUtilities.GetPath(root, configuration.ResponseFilesPath)
        If container Is Nothing Then Return result

        Dim items = TryCast(container, IList)
        If items Is Nothing Then items = New ArrayList From {container}

        Dim index = 0
        For Each item In items
            index += 1
            Dim dataValue = ReadRelativeText(item, configuration.ResponseFileDataPath)
            Dim urlValue = ReadRelativeText(item, configuration.ResponseFileUrlPath)
            If String.IsNullOrWhiteSpace(dataValue) AndAlso String.IsNullOrWhiteSpace(urlValue) Then Continue For

            Dim mimeType = ReadRelativeText(item, configuration.ResponseFileMimeTypePath)
            Dim fileName = ReadRelativeText(item, configuration.ResponseFileNamePath)
            Dim data = Array.Empty(Of Byte)()

            If Not String.IsNullOrWhiteSpace(dataValue) Then
                data = DecodeFileData(dataValue, mimeType)
                ' A data URI can supply the MIME type when the JSON has none:
                ' data:image/jpeg;base64,... gives image/jpeg.
                If String.IsNullOrWhiteSpace(mimeType) AndAlso dataValue.StartsWith("data:", StringComparison.OrdinalIgnoreCase) Then mimeType = DataUriMimeType(dataValue)
                If data.Length > configuration.MaxFileBytes Then
                    Throw New ModelCommunicationException($"Rückgabedatei {index} ist größer als MaxFileBytes={configuration.MaxFileBytes:N0}.")
                End If
            End If

            If String.IsNullOrWhiteSpace(mimeType) Then mimeType = "application/octet-stream"
            ' Default names use the item position and the MIME type: the third item with image/png
            ' and no name becomes model-file-003.png, and an unknown type gets .bin.
            If String.IsNullOrWhiteSpace(fileName) Then fileName = "model-file-" & index.ToString("000", CultureInfo.InvariantCulture) & ExtensionForMimeType(mimeType)
            result.Add(New ModelGeneratedFile With {.FileName = fileName, .MimeType = mimeType, .Data = data, .SourceUrl = urlValue})
        Next

        Return result
    End Function

    ''' <summary>
    ''' A blank relative path means the item itself is the value, for example a list of plain base64
    ''' strings. Otherwise the path is resolved inside the item.
    ''' </summary>
    Private Shared Function ReadRelativeText(item As Object, path As String) As String
        If String.IsNullOrWhiteSpace(path) Then Return JsonUtilities.ValueToText(item)
        Return JsonUtilities.ValueToText(JsonUtilities.GetPath(item, path))
    End Function

    ''' <summary>
    ''' Accepts raw base64 or a data URI. For a data URI, everything up to the first comma is
    ''' dropped, so data:image/png;base64,&lt;payload&gt; leaves just &lt;payload&gt;. A data URI
    ''' without a comma, or text that is not valid base64, ends in ModelCommunicationException.
    ''' </summary>
    Private Shared Function DecodeFileData(value As String, mimeType As String) As Byte()
        Dim base64 = value.Trim()
        If base64.StartsWith("data:", StringComparison.OrdinalIgnoreCase) Then
            Dim comma = base64.IndexOf(","c)
            If comma < 0 Then Throw New ModelCommunicationException("Eine Rückgabedatei enthält eine ungültige Data-URL.")
            base64 = base64.Substring(comma + 1)
        End If
        Try
            Return Convert.FromBase64String(base64)
        Catch ex As FormatException
            Throw New ModelCommunicationException("Eine Rückgabedatei enthält keine gültigen Base64-Daten.", ex)
        End Try
    End Function

    ''' <summary>
    ''' Takes the text between the 5-character data: prefix and the first semicolon. In
    ''' data:image/png;base64,... the semicolon is at index 14, giving Substring(5, 9) = image/png.
    ''' A semicolon at index 5 (data:;base64,...) or no semicolon at all (-1) yields an empty
    ''' string.
    ''' </summary>
    Private Shared Function DataUriMimeType(value As String) As String
        Dim separator = value.IndexOf(";"c)
        If separator <= 5 Then Return String.Empty
        Return value.Substring(5, separator - 5)
    End Function

    ''' <summary>
    ''' Maps the MIME types listed here to extensions, ignoring case; everything else, including
    ''' Nothing, gets .bin.
    ''' </summary>
    Private Shared Function ExtensionForMimeType(mimeType As String) As String
        Select Case (If(mimeType, String.Empty)).ToLowerInvariant()
            Case "image/png" : Return ".png"
            Case "image/jpeg" : Return ".jpg"
            Case "image/gif" : Return ".gif"
            Case "image/webp" : Return ".webp"
            Case "application/pdf" : Return ".pdf"
            Case "application/json" : Return ".json"
            Case "text/plain" : Return ".txt"
            Case "text/csv" : Return ".csv"
            Case Else : Return ".bin"
        End Select
    End Function

    ''' <summary>
    ''' Tries error.message, message, detail and error in that order and returns the first that
    ''' yields non-blank text. A body that is not JSON, such as an HTML error page, comes back as
    ''' the raw text, and so does JSON where none of these paths yields text.
    ''' </summary>
    Private Shared Function ExtractError(responseJson As String) As String
        If String.IsNullOrWhiteSpace(responseJson) Then Return "Leere Fehlerantwort des Servers."
        Try
            Dim serializer As New JavaScriptSerializer()
            Dim root = serializer.DeserializeObject(responseJson)
            For Each path In {"error.message", "message", "detail", "error"}
                Dim value = JsonUtilities.ValueToText(JsonUtilities.GetPath(root, path))
                If Not String.IsNullOrWhiteSpace(value) Then Return value
            Next
        Catch ex As ArgumentException
            ' Rohtext wird unverändert zurückgegeben.
        End Try
        Return responseJson
    End Function

    ''' <summary>
    ''' Cuts to maximumLength characters and marks the cut with a space and an ellipsis, so a
    ''' 5000-character reply shows its first 2000 characters plus " …". value must not be Nothing.
    ''' </summary>
    Private Shared Function LimitText(value As String, maximumLength As Integer) As String
        If value.Length <= maximumLength Then Return value
        Return value.Substring(0, maximumLength) & " …"
    End Function
End Class
End Namespace
