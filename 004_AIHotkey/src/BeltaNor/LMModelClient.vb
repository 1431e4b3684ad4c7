' Builds and sends chat, Gemini-style and transcription requests to a configured model server, and
' runs a connection test that reports its outcome as a result object instead of throwing. Each
' request passes through BuildEndpoint for the URL and AddHeaders for authentication. Text
' requests get a JSON body from CreateTextBody. Answers are read back through the profile's JSON
' response paths via SafeSelect and TokenText. The connection test uses its own client with
' redirects disabled and a linked timeout of at most 30 seconds, and AwaitConnectionTaskAsync lets
' the timeout win even when a network task ignores its token. Caller cancellation is rethrown,
' while timeouts and server faults become German user messages.
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text
Imports System.Threading
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace BeltaNor
''' <summary>
''' The class holds no fields, so every call builds its own HttpClient and request, and concurrent
''' calls share no state.
''' </summary>
Public NotInheritable Class LMModelClient
    ''' <summary>
    ''' Builds the smallest request that exercises the real endpoint, authentication and body format
    ''' of the profile. If building fails part way, for example when AddHeaders throws for a missing
    ''' key, the request is disposed and the exception is rethrown, so the caller never receives a
    ''' half-built message.
    ''' </summary>
    Private Shared Function CreateConnectionTestRequest(
                                                       model As LMModelDefinition,
                                                       temperatureOverride As Double?
                                                   ) As HttpRequestMessage
        Dim request = New HttpRequestMessage(HttpMethod.Post, BuildEndpoint(model, model.IsTranscription))

        Try
            ' Transcription profiles get a multipart upload of a generated silent WAV file plus
            ' the model id, and the language comes from the profile. Text profiles get a normal
            ' chat body asking for a fixed one-word reply.
            If model.IsTranscription Then
                Dim content = New MultipartFormDataContent()
                request.Content = content
                Dim filePart = New ByteArrayContent(CreateConnectionTestWave())
                filePart.Headers.ContentType = New MediaTypeHeaderValue("audio/wav")
                content.Add(filePart, "file", "ai-hotkey-test.wav")
                content.Add(New StringContent(model.ModelId), "model")

                If Not String.IsNullOrWhiteSpace(model.Language) Then
                    content.Add(New StringContent(model.Language.Trim()), "language")
                End If
            Else
                ' No operation system prompt, no top_p or max-token overrides, and exactly one
                ' response are requested, so the test body differs from a real request only in
                ' prompt and temperature.
                Dim body = CreateTextBody(
                    model,
                    "Antworte ausschließlich mit OK.",
                    String.Empty,
                    temperatureOverride,
                    Nothing,
                    Nothing,
                    1
                )

                request.Content = New StringContent(body.ToString(Formatting.None), Encoding.UTF8, "application/json")
            End If

            AddHeaders(model, request)
            Return request
        Catch
            request.Dispose()
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Writes a standard RIFF/WAVE header followed by 1600 zero bytes. The format chunk declares
    ''' PCM (1), mono (1), 8000 Hz, a byte rate of 16000, a block align of 2 and 16 bits per sample.
    ''' 1600 bytes therefore hold 800 samples, which is 0.1 seconds of silence.
    ''' </summary>
    Private Shared Function CreateConnectionTestWave() As Byte()
        Using stream As New MemoryStream()
            ' leaveOpen is True so disposing the writer flushes it without closing the
            ' MemoryStream that ToArray still reads after the inner Using ends.
            Using writer As New BinaryWriter(stream, Encoding.ASCII, True)
                writer.Write(Encoding.ASCII.GetBytes("RIFF"))
                ' The RIFF size counts everything after these 8 bytes: 4 for "WAVE", 24 for the
                ' fmt chunk and 8 for the data header (36 in total), plus the 1600 data bytes.
                writer.Write(36 + 1600)
                writer.Write(Encoding.ASCII.GetBytes("WAVEfmt "))
                writer.Write(16)
                writer.Write(1S)
                writer.Write(1S)
                writer.Write(8000)
                writer.Write(16000)
                writer.Write(2S)
                writer.Write(16S)
                writer.Write(Encoding.ASCII.GetBytes("data"))
                writer.Write(1600)
                writer.Write(New Byte(1599) {})
            End Using

            Return stream.ToArray()
        End Using
    End Function

    ''' <summary>
    ''' Returns an empty string when the test response contains a usable answer, otherwise a user
    ''' message. Invalid JSON, a non-object root such as a bare array, or an "error" property
    ''' matched case-insensitively each give their own text.
    ''' </summary>
    Private Shared Function ConnectionResponseError(model As LMModelDefinition, json As String) As String
        Dim root As JObject

        Try
            root = TryCast(JToken.Parse(json), JObject)
        Catch ex As JsonException
            Return "Der Server ist erreichbar, hat aber keine gültige JSON-Antwort geliefert. Bitte den konfigurierten Endpunkt prüfen."
        End Try

        If root Is Nothing Then
            Return "Der Server ist erreichbar, aber die Antwort entspricht nicht dem erwarteten Modellformat."
        End If

        If root.Property("error", StringComparison.OrdinalIgnoreCase) IsNot Nothing Then
            Return "Der Server ist erreichbar, hat die Testanfrage jedoch mit einem Modellfehler beantwortet. Bitte Modell und Anfrageparameter in LM-Setup prüfen."
        End If

        ' The primary path is tried first, then the fallbacks in order, and the first usable token
        ' counts as success. A blank or missing primary path is harmless because SafeSelect
        ' returns Nothing for it.
        Dim paths As New List(Of String) From {model.ResponseTextPath}

        If model.ResponseTextFallbackPaths IsNot Nothing Then
            paths.AddRange(model.ResponseTextFallbackPaths)
        End If

        For Each path In paths
            Dim token = SafeSelect(root, path)

            ' For transcription any string counts, even an empty one, because the silent test
            ' audio may legitimately transcribe to nothing. Text models must produce visible text.
            If model.IsTranscription Then
                If token IsNot Nothing AndAlso token.Type = JTokenType.String Then
                    Return String.Empty
                End If
            ElseIf IsConnectionTextToken(token) Then
                Return String.Empty
            End If
        Next

        Return "Der Server ist erreichbar, aber unter den konfigurierten Antwortpfaden fehlt eine gültige Modellantwort. Bitte Antwortformat und Antwortpfade in LM-Setup prüfen."
    End Function

    ''' <summary>
    ''' Accepts a non-blank string, or an array in which every element is a string or an object with
    ''' a string "text" and at least one of them is non-blank. For example ["", {"text":"OK"}]
    ''' passes, while [{"type":"image"}] and an empty array fail.
    ''' </summary>
    Private Shared Function IsConnectionTextToken(token As JToken) As Boolean
        If token Is Nothing Then
            Return False
        End If

        If token.Type = JTokenType.String Then
            Return Not String.IsNullOrWhiteSpace(token.Value(Of String)())
        End If

        If token.Type <> JTokenType.Array Then
            Return False
        End If

        Dim hasText = False

        For Each child In DirectCast(token, JArray)
            Dim textToken As JToken = child
            If child.Type = JTokenType.Object Then textToken = child("text")

            ' A single element without usable text rejects the whole array, even if other elements
            ' contain text.
            If textToken Is Nothing OrElse textToken.Type <> JTokenType.String Then Return False

            hasText = hasText OrElse Not String.IsNullOrWhiteSpace(textToken.Value(Of String)())
        Next

        Return hasText
    End Function

    ''' <summary>
    ''' The exact codes are tested before the ranges, so 401, 403, 404 and 429 get specific hints.
    ''' Any other 3xx means a redirect that the test client refuses to follow. For example, a 502
    ''' yields "HTTP 502: " followed by the server-error hint.
    ''' </summary>
    Private Shared Function ConnectionHttpError(status As HttpStatusCode) As String
        Dim detail As String

        Select Case CInt(status)
            Case 401
                detail = "Authentifizierung fehlgeschlagen. Bitte API-Key und Authentifizierung in LM-Setup prüfen."
            Case 403
                detail = "Der Server verweigert den Zugriff. Bitte Berechtigungen und Modellfreigabe prüfen."
            Case 404
                detail = "Der konfigurierte Endpunkt oder das Modell wurde nicht gefunden."
            Case 429
                detail = "Der Server meldet ein Anfrage- oder Kontingentlimit. Bitte später erneut prüfen."
            Case 300 To 399
                detail = "Der Server fordert eine Weiterleitung an. Diese wird zum Schutz der Zugangsdaten nicht verfolgt; bitte den endgültigen Endpunkt konfigurieren."
            Case 500 To 599
                detail = "Der Modellserver meldet einen Serverfehler. Bitte Serverstatus und Modell prüfen."
            Case Else
                detail = "Der Server hat die Testanfrage abgelehnt. Bitte Endpunkt, Modell und Anfrageparameter prüfen."
        End Select

        Return "HTTP " & CInt(status).ToString(CultureInfo.InvariantCulture) & ": " & detail
    End Function

    ''' <summary>
    ''' The elapsed time is read when the result is created, so it includes request building, the
    ''' network wait and response parsing.
    ''' </summary>
    Private Shared Function ConnectionResult(
                                            succeeded As Boolean,
                                            message As String,
                                            elapsed As Stopwatch
                                        ) As LMModelConnectionTestResult
        Return New LMModelConnectionTestResult() With {
            .Succeeded = succeeded,
            .Message = message,
            .ElapsedMilliseconds = elapsed.ElapsedMilliseconds
        }
    End Function

    ''' <summary>
    ''' The HttpClient timeout comes from the profile. Callers dispose the client, which also
    ''' disposes the handler.
    ''' </summary>
    Private Shared Function CreateClient(model As LMModelDefinition) As HttpClient
        Dim handler = New HttpClientHandler() With {
            .AutomaticDecompression = DecompressionMethods.GZip Or DecompressionMethods.Deflate
        }

        Return New HttpClient(handler) With {
            .Timeout = TimeSpan.FromSeconds(model.TimeoutSeconds)
        }
    End Function

    ''' <summary>
    ''' Chooses the sampling value to send. An override only replaces a value the profile already
    ''' configures, so an unset profile value yields Nothing even when an override is passed. For
    ''' non-Gemini models that LMOutputTokenPolicy.IsOfficialReasoningChat matches, the configured
    ''' value is kept and the override ignored. Example: configured 0.7, requested 0.2 gives 0.2 for
    ''' Gemini and 0.7 for such a reasoning chat model.
    ''' </summary>
    Friend Shared Function ResolveSamplingValue(
                                               model As LMModelDefinition,
                                               configured As Double?,
                                               requested As Double?
                                           ) As Double?
        If model Is Nothing Then
            Throw New ArgumentNullException(NameOf(model))
        End If

        If Not configured.HasValue Then
            Return Nothing
        End If

        If Not model.IsGemini _
           AndAlso LMOutputTokenPolicy.IsOfficialReasoningChat(model.Endpoint, model.ModelId) Then
            Return configured
        End If

        Return If(requested.HasValue, requested, configured)
    End Function

    ''' <summary>
    ''' Builds the provider-specific body first, then overlays the profile's ExtraBody so configured
    ''' keys can replace generated ones. FinalizeBody runs last and therefore sees the merged body
    ''' with the effective token limit, which is the override if given and otherwise the profile
    ''' value.
    ''' </summary>
    Private Shared Function CreateTextBody(
                                          model As LMModelDefinition,
                                          prompt As String,
                                          operationSystemPrompt As String,
                                          temperatureOverride As Double?,
                                          topPOverride As Double?,
                                          maxTokensOverride As Integer?,
                                          numberOfResponses As Integer
                                      ) As JObject
        Dim body As JObject

        If model.IsGemini Then
            body = BuildGeminiBody(model, prompt, operationSystemPrompt, temperatureOverride, topPOverride, maxTokensOverride)
        Else
            body = BuildOpenAiBody(model, prompt, operationSystemPrompt, temperatureOverride, topPOverride, maxTokensOverride, numberOfResponses)
        End If

        ApplyExtraBody(body, model.ExtraBody)
        LMOutputTokenPolicy.FinalizeBody(
            body,
            If(maxTokensOverride, model.MaxOutputTokens),
            model.Endpoint,
            model.ModelId,
            model.MaxTokensParameter)

        Return body
    End Function

    ''' <summary>
    ''' Produces an OpenAI-style chat body: an optional system message followed by the user message,
    ''' with streaming off. Optional parameters appear only when AddOptional receives a value.
    ''' </summary>
    Private Shared Function BuildOpenAiBody(
                                           model As LMModelDefinition,
                                           prompt As String,
                                           operationSystemPrompt As String,
                                           temperatureOverride As Double?,
                                           topPOverride As Double?,
                                           maxTokensOverride As Integer?,
                                           numberOfResponses As Integer
                                       ) As JObject
        Dim messages As New JArray()
        Dim systemPrompt = CombineSystemPrompts(model.SystemPrompt, operationSystemPrompt)

        If Not String.IsNullOrWhiteSpace(systemPrompt) Then
            messages.Add(New JObject(New JProperty("role", "system"), New JProperty("content", systemPrompt)))
        End If

        messages.Add(New JObject(New JProperty("role", "user"), New JProperty("content", prompt)))

        Dim body = New JObject(
            New JProperty("model", model.ModelId),
            New JProperty("messages", messages),
            New JProperty("stream", False)
        )

        ' The name of the token-limit property is resolved per endpoint and model rather than
        ' being fixed, so one profile format can serve servers that expect different parameter
        ' names.
        LMOutputTokenPolicy.AddLimit(
            body,
            LMOutputTokenPolicy.ResolveChatParameter(model.Endpoint, model.ModelId, model.MaxTokensParameter),
            If(maxTokensOverride, model.MaxOutputTokens))
        AddOptional(body, "temperature", ResolveSamplingValue(model, model.Temperature, temperatureOverride))
        AddOptional(body, "top_p", ResolveSamplingValue(model, model.TopP, topPOverride))
        AddOptional(body, "top_k", model.TopK)
        AddOptional(body, "frequency_penalty", model.FrequencyPenalty)
        AddOptional(body, "presence_penalty", model.PresencePenalty)

        ' "n" is omitted for a single response, so servers that reject the parameter still accept
        ' ordinary requests.
        If numberOfResponses > 1 Then
            body("n") = numberOfResponses
        End If

        Return body
    End Function

    ''' <summary>
    ''' Produces a Gemini-style body with the prompt as a single user part and the limits and
    ''' sampling values under generationConfig in camelCase. numberOfResponses is not accepted here,
    ''' so Gemini requests always ask for one answer.
    ''' </summary>
    Private Shared Function BuildGeminiBody(
                                           model As LMModelDefinition,
                                           prompt As String,
                                           operationSystemPrompt As String,
                                           temperatureOverride As Double?,
                                           topPOverride As Double?,
                                           maxTokensOverride As Integer?
                                       ) As JObject
        Dim generationConfig = New JObject()
        LMOutputTokenPolicy.AddLimit(generationConfig, "maxOutputTokens", If(maxTokensOverride, model.MaxOutputTokens))
        AddOptional(generationConfig, "temperature", ResolveSamplingValue(model, model.Temperature, temperatureOverride))
        AddOptional(generationConfig, "topP", ResolveSamplingValue(model, model.TopP, topPOverride))
        AddOptional(generationConfig, "topK", model.TopK)

        Dim body = New JObject(
            New JProperty("contents", New JArray(
                New JObject(
                    New JProperty("role", "user"),
                    New JProperty("parts", New JArray(New JObject(
                        New JProperty("text", prompt)
                    )))
                )
            )),
            New JProperty("generationConfig", generationConfig)
        )

        ' The combined system prompt goes into a separate systemInstruction object rather than
        ' into the contents list, and it is added only when non-blank.
        Dim systemPrompt = CombineSystemPrompts(model.SystemPrompt, operationSystemPrompt)

        If Not String.IsNullOrWhiteSpace(systemPrompt) Then
            body("systemInstruction") = New JObject(
                New JProperty("parts", New JArray(New JObject(
                    New JProperty("text", systemPrompt)
                )))
            )
        End If

        Return body
    End Function

    ''' <summary>
    ''' Trims both prompts and joins them with a blank line. For example, "Be brief " and " Use
    ''' German" become "Be brief", two line breaks, then "Use German". If one side is blank the
    ''' other is returned alone, and if both are blank the result is an empty string.
    ''' </summary>
    Private Shared Function CombineSystemPrompts(basePrompt As String, operationPrompt As String) As String
        If String.IsNullOrWhiteSpace(basePrompt) Then Return If(operationPrompt, String.Empty).Trim()
        If String.IsNullOrWhiteSpace(operationPrompt) Then Return basePrompt.Trim()
        Return basePrompt.Trim() & Environment.NewLine & Environment.NewLine & operationPrompt.Trim()
    End Function

    ''' <summary>
    ''' A nullable without a value arrives here boxed as Nothing, so unset profile parameters leave
    ''' the key absent instead of sending null.
    ''' </summary>
    Private Shared Sub AddOptional(body As JObject, name As String, value As Object)
        If value Is Nothing Then Return
        body(name) = JToken.FromObject(value)
    End Sub

    ''' <summary>
    ''' Each value is deep-cloned so the profile's JTokens are never attached to, or changed
    ''' through, a request body.
    ''' </summary>
    Private Shared Sub ApplyExtraBody(body As JObject, extraBody As Dictionary(Of String, JToken))
        For Each item In extraBody
            SetJsonPath(body, item.Key, item.Value.DeepClone())
        Next
    End Sub

    ''' <summary>
    ''' Treats the key as a dot-separated path and creates missing intermediate objects. For
    ''' example, "generationConfig.thinkingConfig.thinkingBudget" adds thinkingConfig under the
    ''' existing generationConfig. An intermediate value that is not an object is replaced by a new
    ''' empty object, and a key without dots sets a top-level property.
    ''' </summary>
    Private Shared Sub SetJsonPath(root As JObject, path As String, value As JToken)
        Dim segments = path.Split("."c)
        Dim current = root

        For index = 0 To segments.Length - 2
            Dim child = TryCast(current(segments(index)), JObject)

            If child Is Nothing Then
                child = New JObject()
                current(segments(index)) = child
            End If

            current = child
        Next

        current(segments(segments.Length - 1)) = value
    End Sub

    ''' <summary>
    ''' Expands the {model} and {key} placeholders with URL-escaped values and requires an absolute
    ''' http or https URL. A missing key for {key}, or an invalid result, throws
    ''' InvalidDataException, which the connection test turns into a configuration message.
    ''' </summary>
    Private Shared Function BuildEndpoint(model As LMModelDefinition, transcription As Boolean) As String
        Dim endpoint = model.Endpoint.Trim().Replace("{model}", Uri.EscapeDataString(model.ModelId))

        If endpoint.IndexOf("{key}", StringComparison.OrdinalIgnoreCase) >= 0 Then
            Dim key = model.EffectiveApiKey

            If String.IsNullOrWhiteSpace(key) Then
                Throw New InvalidDataException("Der Endpoint erwartet {key}, aber das Profil enthält keinen API-Key.")
            End If

            endpoint = endpoint.Replace("{key}", Uri.EscapeDataString(key))
        End If

        Dim parsedUri As Uri = Nothing

        If Not Uri.TryCreate(endpoint, UriKind.Absolute, parsedUri) OrElse
           (parsedUri.Scheme <> Uri.UriSchemeHttp AndAlso parsedUri.Scheme <> Uri.UriSchemeHttps) Then
            Throw New InvalidDataException("Ungültiger Endpunkt im Profil '" & model.DisplayName & "': " & endpoint)
        End If

        If parsedUri.AbsolutePath.TrimEnd("/"c).Equals("/v1", StringComparison.OrdinalIgnoreCase) Then
            Dim builder = New UriBuilder(parsedUri) With {
                .Path = parsedUri.AbsolutePath.TrimEnd("/"c) &
                    If(transcription, "/audio/transcriptions", "/chat/completions")
            }

            endpoint = builder.Uri.AbsoluteUri
        End If

        Return endpoint
    End Function

    ''' <summary>
    ''' The header name and optional scheme come from the profile. A scheme of "Bearer" gives
    ''' "Bearer &lt;key&gt;", and no scheme sends the bare key. Configuring a header without a key
    ''' throws instead of sending an empty credential.
    ''' </summary>
    Private Shared Sub AddHeaders(model As LMModelDefinition, request As HttpRequestMessage)
        Dim key = model.EffectiveApiKey
        Dim header As String

        If Not String.IsNullOrWhiteSpace(model.AuthHeader) Then
            If String.IsNullOrWhiteSpace(key) Then
                Throw New InvalidDataException("Im Profil '" & model.DisplayName & "' ist ein Authentifizierungsheader, aber kein API-Key konfiguriert.")
            End If

            header = If(String.IsNullOrWhiteSpace(model.AuthScheme), key, model.AuthScheme.Trim() & " " & key)
            ' TryAddWithoutValidation lets custom header names and values through without
            ' HttpClient's format checks.
            request.Headers.TryAddWithoutValidation(model.AuthHeader.Trim(), header)
        End If

        For Each item In model.ExtraHeaders
            request.Headers.TryAddWithoutValidation(item.Key, item.Value)
        Next

        request.Headers.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json"))
    End Sub

    ''' <summary>
    ''' Any top-level "error" token makes the call throw with its compact JSON. Otherwise the
    ''' primary text path is tried, then the fallbacks until one yields non-blank text. The answer
    ''' is trimmed, and token counts that are missing or unparsable become 0.
    ''' </summary>
    Private Shared Function ParseResponse(model As LMModelDefinition, json As String) As LMModelResponse
        Dim root = JToken.Parse(json)
        Dim errorToken = root.SelectToken("error")

        If errorToken IsNot Nothing Then
            Throw New InvalidDataException("Der Modellserver meldet: " & errorToken.ToString(Formatting.None))
        End If

        Dim text = TokenText(SafeSelect(root, model.ResponseTextPath))

        If String.IsNullOrWhiteSpace(text) Then
            For Each path In model.ResponseTextFallbackPaths
                text = TokenText(SafeSelect(root, path))
                If Not String.IsNullOrWhiteSpace(text) Then Exit For
            Next
        End If

        If String.IsNullOrWhiteSpace(text) Then
            Throw New InvalidDataException("In der Modellantwort wurde unter den konfigurierten Antwortpfaden kein Text gefunden.")
        End If

        Return New LMModelResponse() With {
            .Text = text.Trim(),
            .PromptTokens = TokenInteger(SafeSelect(root, model.UsagePromptTokensPath)),
            .CompletionTokens = TokenInteger(SafeSelect(root, model.UsageCompletionTokensPath))
        }
    End Function

    ''' <summary>
    ''' With errorWhenNoMatch set to False a missing path gives Nothing. An exception from a
    ''' malformed path is also turned into Nothing, so one bad configured path cannot abort parsing.
    ''' </summary>
    Private Shared Function SafeSelect(root As JToken, path As String) As JToken
        If String.IsNullOrWhiteSpace(path) Then Return Nothing

        Try
            Return root.SelectToken(path, False)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' A JSON null and a missing token both give an empty string, which the callers treat as no
    ''' answer. Array elements are joined with line breaks, and an object element contributes its
    ''' "text" value when it has one, otherwise its JSON text.
    ''' </summary>
    Private Shared Function TokenText(token As JToken) As String
        If token Is Nothing OrElse token.Type = JTokenType.Null Then Return String.Empty
        If token.Type = JTokenType.Array Then Return String.Join(Environment.NewLine, DirectCast(token, JArray).Select(Function(item) If(item.Type = JTokenType.Object AndAlso item("text") IsNot Nothing, item("text").ToString(), item.ToString())))
        Return token.ToString()
    End Function

    Private Shared Function TokenInteger(token As JToken) As Integer
        If token Is Nothing Then Return 0
        Dim result As Integer
        ' TryParse leaves result at 0 on failure, so a value such as "12.5" or a non-numeric token
        ' counts as 0.
        Integer.TryParse(token.ToString(), NumberStyles.Integer, CultureInfo.InvariantCulture, result)
        Return result
    End Function

    ''' <summary>
    ''' Prefers error.message from a JSON error body. If the body is not JSON or has no such field,
    ''' the raw body is used, so the message always includes the status code and reason phrase.
    ''' </summary>
    Private Shared Function CreateHttpException(response As HttpResponseMessage, json As String) As Exception
        Dim detail = json

        Try
            Dim token = JToken.Parse(json).SelectToken("error.message")
            If token IsNot Nothing Then detail = token.ToString()
        Catch ex As Exception
        End Try

        Return New HttpRequestException("HTTP " & CInt(response.StatusCode).ToString(CultureInfo.InvariantCulture) & " (" & response.ReasonPhrase & "): " & detail)
    End Function

    ''' <summary>
    ''' Uses a private client with redirects disabled, so credentials are never resent to another
    ''' host. The client timeout is infinite because TestConnectionWithClientAsync enforces its own
    ''' linked timeout. Disposing both at the end also drops any connection that is still pending.
    ''' </summary>
    Public Async Function TestConnectionAsync(
                                             model As LMModelDefinition,
                                             Optional cancellationToken As CancellationToken = Nothing,
                                             Optional temperatureOverride As Double? = Nothing
                                         ) As Task(Of LMModelConnectionTestResult)
        Using handler = New HttpClientHandler() With {
            .AutomaticDecompression = DecompressionMethods.GZip Or DecompressionMethods.Deflate,
            .AllowAutoRedirect = False
        }
            Using client = New HttpClient(handler) With {
                .Timeout = Timeout.InfiniteTimeSpan
            }
                Return Await TestConnectionWithClientAsync(model, client, cancellationToken, temperatureOverride) _
                    .ConfigureAwait(False)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Runs the test with a client the caller supplies. Only cancellation by the caller propagates
    ''' as an exception; configuration errors, HTTP failures, timeouts and other faults all come
    ''' back as a failed result with a message.
    ''' </summary>
    Friend Async Function TestConnectionWithClientAsync(
                                                      model As LMModelDefinition,
                                                      client As HttpClient,
                                                      cancellationToken As CancellationToken,
                                                      Optional temperatureOverride As Double? = Nothing
                                                  ) As Task(Of LMModelConnectionTestResult)
        Dim elapsed = Stopwatch.StartNew()

        cancellationToken.ThrowIfCancellationRequested()

        If model Is Nothing OrElse
           client Is Nothing OrElse
           String.IsNullOrWhiteSpace(model.ModelId) OrElse
           model.TimeoutSeconds <= 0 Then
            Return ConnectionResult(False,
                                    "Die Modellkonfiguration ist unvollständig oder ungültig.",
                                    elapsed)
        End If

        ' The test never waits longer than 30 seconds. For example, TimeoutSeconds 120 gives 30,
        ' while 10 stays 10.
        Dim timeoutSeconds = Math.Min(model.TimeoutSeconds, 30)

        Using timeoutSource = CancellationTokenSource.CreateLinkedTokenSource(cancellationToken)
            timeoutSource.CancelAfter(TimeSpan.FromSeconds(timeoutSeconds))

            Dim request As HttpRequestMessage

            Try
                request = CreateConnectionTestRequest(model, temperatureOverride)
            Catch ex As Exception
                ' Request building does not observe the token, so a cancellation that arrived
                ' meanwhile is still honoured before a configuration failure is reported.
                cancellationToken.ThrowIfCancellationRequested()
                Return ConnectionResult(False,
                                        "Die Modellkonfiguration ist ungültig. Bitte Endpunkt, Modell, Authentifizierung und Anfrageparameter in LM-Setup prüfen.",
                                        elapsed)
            End Try

            Using request
                Try
                    ' ResponseHeadersRead returns once the headers are in, which lets the status
                    ' be checked before the body is read with its own size limit. Both awaits go
                    ' through AwaitConnectionTaskAsync so the timeout applies even if the
                    ' underlying task keeps running.
                    Using response = Await AwaitConnectionTaskAsync(
                                           client.SendAsync(request, HttpCompletionOption.ResponseHeadersRead, timeoutSource.Token),
                                           timeoutSource.Token
                                       ).ConfigureAwait(False)
                        If Not response.IsSuccessStatusCode Then
                            Return ConnectionResult(False,
                                                    ConnectionHttpError(response.StatusCode),
                                                    elapsed)
                        End If

                        Dim responseJson = Await AwaitConnectionTaskAsync(
                                               ReadConnectionContentAsync(response.Content),
                                               timeoutSource.Token
                                           ).ConfigureAwait(False)
                        ' These checks let a timeout that expired during reading or parsing take
                        ' precedence over a result computed too late.
                        timeoutSource.Token.ThrowIfCancellationRequested()

                        Dim responseError = ConnectionResponseError(model, responseJson)
                        timeoutSource.Token.ThrowIfCancellationRequested()

                        ' ConnectionResponseError signals success with an empty string, so any
                        ' text means the test failed.
                        If responseError.Length > 0 Then
                            Return ConnectionResult(False, responseError, elapsed)
                        End If

                        Return ConnectionResult(True,
                                                "Das Modell ist erreichbar und hat die Testanfrage erfolgreich verarbeitet.",
                                                elapsed)
                    End Using
                Catch ex As OperationCanceledException
                    ' The cancellation may belong to the caller or to the internal timeout.
                    ' Rethrowing when the caller's token is set leaves only the timeout case to
                    ' report.
                    cancellationToken.ThrowIfCancellationRequested()
                    Return ConnectionResult(False,
                                            "Zeitüberschreitung: Das Modell hat die Prüfung nicht innerhalb von " &
                                            timeoutSeconds.ToString(CultureInfo.InvariantCulture) &
                                            " Sekunden abgeschlossen.",
                                            elapsed)
                Catch ex As Exception
                    cancellationToken.ThrowIfCancellationRequested()

                    ' Some transports report an aborted request as a different exception type, so
                    ' the timeout source is checked before the exception type is classified.
                    If timeoutSource.IsCancellationRequested Then
                        Return ConnectionResult(False,
                                                "Zeitüberschreitung: Das Modell hat die Prüfung nicht innerhalb von " &
                                                timeoutSeconds.ToString(CultureInfo.InvariantCulture) &
                                                " Sekunden abgeschlossen.",
                                                elapsed)
                    End If

                    If TypeOf ex Is HttpRequestException OrElse
                       TypeOf ex Is IOException OrElse
                       TypeOf ex Is WebException Then
                        Return ConnectionResult(False,
                                                "Die Verbindung zum Modellserver ist fehlgeschlagen. Bitte Netzwerk, DNS, Server und TLS/Zertifikat prüfen.",
                                                elapsed)
                    End If

                    Return ConnectionResult(False,
                                            "Die Modellprüfung konnte nicht abgeschlossen werden. Bitte Modellkonfiguration und Server prüfen.",
                                            elapsed)
                End Try
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Buffering with a 1 MB limit rejects oversized test answers instead of reading them whole. A
    ''' missing content object counts as an empty body, which ConnectionResponseError then rejects
    ''' as invalid JSON.
    ''' </summary>
    Private Shared Async Function ReadConnectionContentAsync(content As HttpContent) As Task(Of String)
        If content Is Nothing Then Return String.Empty

        Await content.LoadIntoBufferAsync(CLng(1024 * 1024)).ConfigureAwait(False)
        Return Await content.ReadAsStringAsync().ConfigureAwait(False)
    End Function

    ''' <summary>
    ''' Races the pending task against the token so the caller stops waiting as soon as the token
    ''' fires, even if the task ignores cancellation. RunContinuationsAsynchronously keeps the
    ''' awaiting code from running inline inside the Cancel call that fires the registration.
    ''' </summary>
    Private Shared Async Function AwaitConnectionTaskAsync(Of TResult)(
                                                                      pending As Task(Of TResult),
                                                                      cancellationToken As CancellationToken
                                                                  ) As Task(Of TResult)
        Dim cancellationTaskSource = New TaskCompletionSource(Of Boolean)(TaskCreationOptions.RunContinuationsAsynchronously)

        Using registration = cancellationToken.Register(Sub() cancellationTaskSource.TrySetResult(True))
            Await Task.WhenAny(pending, cancellationTaskSource.Task).ConfigureAwait(False)

            ' This check follows WhenAny, so a task that finished just as the token fired is still
            ' treated as cancelled. Its result is then disposed by the continuation instead of
            ' being returned.
            If cancellationToken.IsCancellationRequested Then
                ' When the abandoned task finishes later, a successful result such as an
                ' HttpResponseMessage is disposed, and for a faulted task the Exception property
                ' is read so that the fault counts as observed.
                pending.ContinueWith(Sub(observedTask)
                                         If observedTask.IsFaulted Then
                                             Dim observedException = observedTask.Exception
                                             Return
                                         End If

                                         If observedTask.Status = TaskStatus.RanToCompletion Then
                                             Dim disposable = TryCast(DirectCast(observedTask.Result, Object), IDisposable)
                                             If disposable IsNot Nothing Then disposable.Dispose()
                                         End If
                                     End Sub,
                                     CancellationToken.None,
                                     TaskContinuationOptions.ExecuteSynchronously,
                                     TaskScheduler.[Default])
                cancellationToken.ThrowIfCancellationRequested()
            End If

            Return Await pending.ConfigureAwait(False)
        End Using
    End Function

    ''' <summary>
    ''' Sends one text request with all sampling overrides. Transcription profiles are rejected
    ''' before any body is built, because their endpoint expects multipart audio.
    ''' </summary>
    Public Async Function SendTextAsync(
                                  model As LMModelDefinition,
                                  prompt As String,
                                  operationSystemPrompt As String,
                                  Optional temperatureOverride As Double? = Nothing,
                                  Optional topPOverride As Double? = Nothing,
                                  Optional maxTokensOverride As Integer? = Nothing,
                                  Optional numberOfResponses As Integer = 1
                              ) As Task(Of LMModelResponse)
        If model Is Nothing Then Throw New ArgumentNullException(NameOf(model))
        If model.IsTranscription Then Throw New InvalidOperationException("Ein Transkriptionsprofil kann keine Textanfrage verarbeiten.")
        Dim body = CreateTextBody(model, prompt, operationSystemPrompt, temperatureOverride, topPOverride, maxTokensOverride, numberOfResponses)
        Return Await SendJsonAsync(model, body).ConfigureAwait(False)
    End Function

    Public Async Function TranscribeAsync(
                                   model As LMModelDefinition,
                                   filePath As String,
                                   language As String
                               ) As Task(Of LMModelResponse)
        Return Await TranscribeCancelableAsync(model, filePath, language, CancellationToken.None).ConfigureAwait(False)
    End Function

    ''' <summary>
    ''' Uploads a WAV file as multipart form data, together with the model id and the language
    ''' passed in rather than the profile's. The file stream is owned by the StreamContent and
    ''' closes when the content is disposed.
    ''' </summary>
    Public Async Function TranscribeCancelableAsync(
                                             model As LMModelDefinition,
                                             filePath As String,
                                             language As String,
                                             cancellationToken As CancellationToken
                                         ) As Task(Of LMModelResponse)
        cancellationToken.ThrowIfCancellationRequested()

        If model Is Nothing Then Throw New ArgumentNullException(NameOf(model))
        If Not File.Exists(filePath) Then Throw New FileNotFoundException("Die Audiodatei wurde nicht gefunden.", filePath)

        Using client = CreateClient(model)
            Using request = New HttpRequestMessage(HttpMethod.Post, BuildEndpoint(model, True))
                Using content = New MultipartFormDataContent()
                    Dim filePart = New StreamContent(File.OpenRead(filePath))
                    filePart.Headers.ContentType = New MediaTypeHeaderValue("audio/wav")
                    content.Add(filePart, "file", Path.GetFileName(filePath))
                    content.Add(New StringContent(model.ModelId), "model")
                    If Not String.IsNullOrWhiteSpace(language) Then content.Add(New StringContent(language.Trim()), "language")
                    request.Content = content
                    AddHeaders(model, request)

                    ' The body is read in full before the status is checked, so
                    ' CreateHttpException can include the server's error text. The token is
                    ' checked again because the read does not take it.
                    Using response = Await client.SendAsync(request, cancellationToken).ConfigureAwait(False)
                        Dim json = Await response.Content.ReadAsStringAsync().ConfigureAwait(False)
                        cancellationToken.ThrowIfCancellationRequested()
                        If Not response.IsSuccessStatusCode Then Throw CreateHttpException(response, json)
                        Return ParseResponse(model, json)
                    End Using
                End Using
            End Using
        End Using
    End Function

    ''' <summary>
    ''' The cancelable text path supports only a temperature override. top_p and the token limit
    ''' always come from the profile, and one response is requested.
    ''' </summary>
    Public Async Function SendTextCancelableAsync(
                                           model As LMModelDefinition,
                                           prompt As String,
                                           operationSystemPrompt As String,
                                           cancellationToken As CancellationToken,
                                           Optional temperatureOverride As Double? = Nothing
                                       ) As Task(Of LMModelResponse)
        cancellationToken.ThrowIfCancellationRequested()

        If model Is Nothing Then Throw New ArgumentNullException(NameOf(model))
        If model.IsTranscription Then Throw New InvalidOperationException("Ein Transkriptionsprofil kann keine Textanfrage verarbeiten.")

        Dim body = CreateTextBody(model, prompt, operationSystemPrompt, temperatureOverride, Nothing, Nothing, 1)
        Return Await SendJsonAsync(model, body, cancellationToken).ConfigureAwait(False)
    End Function

    ''' <summary>
    ''' Shared by both text entry points. The client's timeout comes from the profile and runs
    ''' alongside the optional token, and a non-success status throws with the details built by
    ''' CreateHttpException.
    ''' </summary>
    Private Shared Async Function SendJsonAsync(
                                               model As LMModelDefinition,
                                               body As JObject,
                                               Optional cancellationToken As CancellationToken = Nothing
                                           ) As Task(Of LMModelResponse)
        Using client = CreateClient(model)
            Using request = New HttpRequestMessage(HttpMethod.Post, BuildEndpoint(model, False))
                request.Content = New StringContent(body.ToString(Formatting.None), Encoding.UTF8, "application/json")
                AddHeaders(model, request)

                Using response = Await client.SendAsync(request, cancellationToken).ConfigureAwait(False)
                    Dim json = Await response.Content.ReadAsStringAsync().ConfigureAwait(False)
                    cancellationToken.ThrowIfCancellationRequested()
                    If Not response.IsSuccessStatusCode Then Throw CreateHttpException(response, json)
                    Return ParseResponse(model, json)
                End Using
            End Using
        End Using
    End Function
End Class
End Namespace
