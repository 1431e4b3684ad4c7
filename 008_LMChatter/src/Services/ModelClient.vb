' Sends a chat history to the model server described by a ModelConfiguration and turns the reply
' into a ModelResponse, building an OpenAI-style chat body, a Gemini body or an integration body
' for server-side tools. SendAsync drives the flow: integration checks, optional PDF-to-image
' rendering, a live streaming attempt through SendStreamingAsync, otherwise one complete request
' through SendRequestAsync, then parsing and file downloads. Fallbacks are fixed: a rejected
' reasoning parameter is retried once without it, and a refused stream drops to the complete
' request unless streaming is forced. A failed integration is replaced by client-side web
' research.
Imports System.Globalization
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Web.Script.Serialization
Imports LMChatter.Models

Namespace Services

    ''' <summary>
    ''' The class holds no instance fields. Each request creates its own HttpClient, serializer and,
    ''' for streaming, its own StreamingState, so nothing from one call is kept on the instance for
    ''' the next. The ModelConfiguration passed in is read throughout. It is written in one place:
    ''' ReasoningSelectionEnabled is switched off after a rejected reasoning parameter.
    ''' </summary>
    Public NotInheritable Class ModelClient

        ''' <summary>
        ''' Maximale Größe, die LMChatter lokal aus Modellen/Servern übernimmt (Text,
        ''' Gesamt, gestreamter Ausgabepuffer). Bewusst großzügig, damit reasoningstarke
        ''' Modelle nicht schon durch ein kleines Caller-Limit abgeschnitten werden.
        ''' </summary>
        Private Const MaximumResponseCharacters As Integer = 67_108_864

        ' -------------------------------------------------------------------
        ' Bedarfsgesteuerter clientseitiger Web-Fallback (Retrieval-Augmented):
        ' scheitert die modellgestützte Integration – weil der Server keine
        ' (Web-)Plugins freigibt (HTTP 403) oder das Tool-Context überläuft –,
        ' ruft LMChatter Webseiten selbst sicher ab und übergibt die Inhalte
        ' als zusätzlichen Kontext.
        ' -------------------------------------------------------------------

        ''' <summary>
        ''' Entscheidet, ob eine Modellkommunikationsausnahme auf ein unbrauchbares
        ''' Server-Webtool hindeutet und LMChatter selbst recherchieren sollte.
        ''' </summary>
        Private Shared Function ShouldUseClientWebResearchFallback(ex As ModelCommunicationException) As Boolean
            ' A null exception yields an empty message, so the method returns False instead of
            ' throwing. SendRequestAsync formats failures as "HTTP <code> (<reason>): <details>".
            ' A 403 therefore qualifies only when the server's detail also mentions a plugin. A
            ' plain 403 such as "HTTP 403 (Forbidden): invalid key" returns False, and SendAsync
            ' lets that exception propagate.
            Dim message As String = If(ex Is Nothing, String.Empty, ex.Message)
            If message.IndexOf("Permission denied to use plugin", StringComparison.OrdinalIgnoreCase) >= 0 Then Return True
            If message.IndexOf("HTTP 403", StringComparison.OrdinalIgnoreCase) >= 0 AndAlso
               message.IndexOf("plugin", StringComparison.OrdinalIgnoreCase) >= 0 Then Return True
            ' Both the readable sentence and the error-code spelling of a context overflow count,
            ' so the check works whichever one the server's error detail carries.
            If message.IndexOf("exceeds the available context size", StringComparison.OrdinalIgnoreCase) >= 0 Then Return True
            If message.IndexOf("exceed_context_size_error", StringComparison.OrdinalIgnoreCase) >= 0 Then Return True
            Return False
        End Function

        ''' <summary>
        ''' Erkennt, dass der Server den konfigurierten Reasoning-Body-Parameter nicht
        ''' kennt (typisch OpenAI: "Unrecognized key(s) in object: 'x'" bzw. strikte
        ''' Schemata). Dann wird der Aufruf ohne diesen Body-Parameter wiederholt –
        ''' nur die Überlegungsstufe geht verloren, die Anfrage selbst bleibt intakt.
        ''' </summary>
        Private Shared Function IsUnsupportedReasoningParameter(ex As Exception,
                                                                configuration As ModelConfiguration,
                                                                reasoningOverride As String) As Boolean
            ' Only a call that actually sent a reasoning value can have been rejected for it. An
            ' empty override, a missing exception or a missing configuration therefore returns
            ' False. This also stops the fallback from repeating, because every retry passes
            ' Nothing as the override.
            If ex Is Nothing OrElse configuration Is Nothing OrElse
               String.IsNullOrWhiteSpace(reasoningOverride) Then Return False
            Dim path As String = If(configuration.ReasoningParameterPath, String.Empty).Trim()
            If path.Length = 0 Then Return False
            Dim message As String = If(ex.Message, String.Empty)
            ' The configured parameter path must appear literally in the error text. Example: path
            ' "reasoning_effort" and message "HTTP 400 (Bad Request): Unrecognized key(s) in
            ' object: 'reasoning_effort'" pass this check and the next one. A dotted path such as
            ' "a.b" is searched as that exact string, so an error that names only the leaf key
            ' does not match.
            If message.IndexOf(path, StringComparison.OrdinalIgnoreCase) < 0 Then Return False
            ' Any one of four phrasings that servers use for a rejected field is enough.
            Return message.IndexOf("Unrecognized key", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
                   message.IndexOf("unknown parameter", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
                   message.IndexOf("unsupported parameter", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
                   message.IndexOf("extra_forbidden", StringComparison.OrdinalIgnoreCase) >= 0
        End Function

        ''' <summary>
        ''' Called right before the retry that omits the reasoning parameter. Besides reporting
        ''' progress, it sets ReasoningSelectionEnabled to False on the configuration object. As a
        ''' result, ApplyReasoningBodyOverride and EffectiveSystemPrompt skip the reasoning value on
        ''' every later request made with that same configuration, not only on the retry.
        ''' </summary>
        Private Shared Sub ReportUnsupportedReasoningFallback(progress As IProgress(Of ModelRequestProgress),
                                                              configuration As ModelConfiguration)
            Dim path As String = If(configuration Is Nothing, String.Empty, If(configuration.ReasoningParameterPath, String.Empty).Trim())
            If configuration IsNot Nothing Then configuration.ReasoningSelectionEnabled = False
            ReportProgress(progress, ModelRequestPhase.Preparing,
                           $"Reasoning-Parameter '{path}' wird vom Endpunkt nicht akzeptiert – erneuter Versuch ohne diesen Body-Parameter.")
        End Sub

        ''' <summary>
        ''' Sammelt Text, Überlegungen, Rohdaten und Token-Angaben einer gestreamten Antwort.
        ''' </summary>
        Private NotInheritable Class StreamingState
            ''' <summary>
            ''' Text and Reasoning are filled by AppendStreamingPiece from each event. They are read
            ''' for the throttled live display and again by BuildStreamingResponse for the final
            ''' result.
            ''' </summary>
            Public ReadOnly Text As New StringBuilder()
            Public ReadOnly Reasoning As New StringBuilder()
            ''' <summary>
            ''' Each accepted event payload is kept verbatim. BuildStreamingResponse joins them with
            ''' newlines into RawJson, so RawJson for a streamed reply is a sequence of JSON objects
            ''' rather than one document.
            ''' </summary>
            Public ReadOnly RawPayloads As New List(Of String)()
            ''' <summary>
            ''' Started when the state is created, which happens after the response headers have
            ''' arrived. It is used only to throttle display updates.
            ''' </summary>
            Public ReadOnly Clock As Stopwatch = Stopwatch.StartNew()
            ''' <summary>
            ''' Starting at minus the interval makes the first check pass. At elapsed 0 ms, 0 -
            ''' (-80) = 80, which is not below 80, so the first event is shown immediately.
            ''' </summary>
            Public Property LastUpdateMilliseconds As Long = -ModelClient.StreamUpdateIntervalMilliseconds
            ''' <summary>
            ''' Counts events that are neither empty nor [DONE]. SendStreamingAsync treats zero as
            ''' "the server did not stream" and then parses the raw body as one complete JSON reply.
            ''' </summary>
            Public Property DataEventCount As Integer
            ''' <summary>
            ''' Running total of payload characters across all events. It is compared with
            ''' MaximumResponseCharacters after each event.
            ''' </summary>
            Public Property RawCharacterCount As Integer
            ''' <summary>
            ''' Nullable, so "no usage reported yet" differs from zero. LatestTokenValue keeps the
            ''' earlier value when a later event carries no usage.
            ''' </summary>
            Public Property PromptTokens As Integer?
            Public Property CompletionTokens As Integer?
            ''' <summary>
            ''' Overwritten on every event by the value found there, which may be empty. What
            ''' remains after the stream is therefore the last event's finish reason.
            ''' </summary>
            Public Property FinishReason As String = String.Empty
        End Class

        ''' <summary>
        ''' Signalisiert, dass genau ein Endpunkt das Live-Streaming nicht unterstützt.
        ''' Dieser Fehler wird bewusst nicht an den Benutzer gemeldet; er erlaubt einen
        ''' transparenten Fallback auf den normalen, vollständigen JSON-Pfad.
        ''' </summary>
        Private NotInheritable Class StreamingUnavailableException
            Inherits Exception

            Public Sub New(message As String)
                MyBase.New(message)
            End Sub
        End Class

        ''' <summary>
        ''' Minimum gap between two throttled live updates. ReportStreamState skips events that
        ''' arrive sooner. The forced final update and the update after BuildStreamingResponse still
        ''' show the complete text at the end.
        ''' </summary>
        Private Const StreamUpdateIntervalMilliseconds As Long = 80

        ''' <summary>
        ''' Zeigt nur fertig formatierte Textteile an. Für <c>&lt;think&gt;</c>-Blöcke muss
        ''' das schließende Tag vorliegen; erst dann wird der Denkteil zuverlässig abgetrennt.
        ''' </summary>
        Private Shared Sub PrepareStreamingDisplay(ByRef content As String, ByRef reasoning As String)
            ' Complete think blocks are moved to reasoning first. The open-tag search below
            ' therefore only finds a block whose closing tag has not arrived yet.
            ExtractEmbeddedReasoning(content, reasoning)
            ' Matches the first opening tag of any of the three names, in any case, together with
            ' the whitespace that follows it.
            Dim openTag = Regex.Match(content, "<(?:think|thinking|reasoning)>\s*", RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant)
            ' Only an unclosed block is split. Example: content "Intro <think>weighing options"
            ' becomes content "Intro", and "weighing options" is combined into reasoning.
            ' Half-finished thinking thus appears in the reasoning text instead of the answer
            ' while the stream is still running.
            If openTag.Success AndAlso
               Not Regex.Match(content.Substring(openTag.Index + openTag.Length), "</(?:think|thinking|reasoning)>", RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant).Success Then
                reasoning = CombineReasoning(reasoning, content.Substring(openTag.Index + openTag.Length))
                content = content.Substring(0, openTag.Index).TrimEnd()
            End If
        End Sub

        Private Shared Sub ReportStreamUpdate(streamProgress As IProgress(Of ModelStreamUpdate),
                                              content As String,
                                              reasoning As String)
            ' Live updates are optional; a null receiver simply gets nothing.
            If streamProgress Is Nothing Then Return
            streamProgress.Report(New ModelStreamUpdate(content, reasoning))
        End Sub

        ''' <summary>
        ''' Convenience overloads. Each forwards to the next with the missing argument set to
        ''' Nothing or False, ending in the seven-parameter version. The defaults are therefore: no
        ''' progress, no reasoning override, no live streaming and integrations off.
        ''' </summary>
        Public Async Function SendAsync(configuration As ModelConfiguration,
                                        turns As IReadOnlyCollection(Of ChatTurn),
                                        cancellationToken As CancellationToken) As Task(Of ModelResponse)
            Return Await SendAsync(configuration, turns, Nothing, cancellationToken).ConfigureAwait(False)
        End Function

        Public Async Function SendAsync(configuration As ModelConfiguration,
                                        turns As IReadOnlyCollection(Of ChatTurn),
                                        progress As IProgress(Of ModelRequestProgress),
                                        cancellationToken As CancellationToken) As Task(Of ModelResponse)
            Return Await SendAsync(configuration, turns, progress, Nothing, cancellationToken).ConfigureAwait(False)
        End Function

        Public Async Function SendAsync(configuration As ModelConfiguration,
                                        turns As IReadOnlyCollection(Of ChatTurn),
                                        progress As IProgress(Of ModelRequestProgress),
                                        reasoningOverride As String,
                                        cancellationToken As CancellationToken) As Task(Of ModelResponse)
            Return Await SendAsync(configuration, turns, progress, reasoningOverride, Nothing, cancellationToken).ConfigureAwait(False)
        End Function

        Public Async Function SendAsync(configuration As ModelConfiguration,
                                        turns As IReadOnlyCollection(Of ChatTurn),
                                        progress As IProgress(Of ModelRequestProgress),
                                        reasoningOverride As String,
                                        streamProgress As IProgress(Of ModelStreamUpdate),
                                        cancellationToken As CancellationToken) As Task(Of ModelResponse)
            Return Await SendAsync(configuration, turns, progress, reasoningOverride, streamProgress, False, cancellationToken).ConfigureAwait(False)
        End Function

        ''' <summary>
        ''' Runs the whole pipeline in a fixed order: integration preconditions, PDF conversion,
        ''' streaming attempt, complete request with fallbacks, parsing, file download. Streaming is
        ''' tried only when a live receiver is given and integrations are off. A successful stream
        ''' returns directly and skips the parse and download steps here, because SendStreamingAsync
        ''' finishes its response itself.
        ''' </summary>
        Public Async Function SendAsync(configuration As ModelConfiguration,
                                        turns As IReadOnlyCollection(Of ChatTurn),
                                        progress As IProgress(Of ModelRequestProgress),
                                        reasoningOverride As String,
                                        streamProgress As IProgress(Of ModelStreamUpdate),
                                        enableIntegrations As Boolean,
                                        cancellationToken As CancellationToken) As Task(Of ModelResponse)
            If enableIntegrations Then
                ' Integrations depend on the profile's web-search switch. A null configuration is
                ' rejected here with a user-facing message instead of failing further down.
                If configuration Is Nothing OrElse Not configuration.SupportsWebSearch Then
                    Throw New ModelCommunicationException("Plugin-/MCP-Integrationen sind für dieses Modellprofil nicht freigegeben.")
                End If
                If turns IsNot Nothing Then
                    ' Rejects the whole request if any turn carries an attachment, not only the
                    ' latest one. BuildIntegrationBody sends turn text only, so attachments would
                    ' not reach the server on this path.
                    If turns.Any(Function(turn) turn.Attachments.Count > 0) Then
                        Throw New ModelCommunicationException("Dateianhänge und Plugin-/MCP-Integrationen können in derselben Anfrage derzeit nicht kombiniert werden. Bitte den Anhang entfernen oder die Integration ausschalten.")
                    End If
                End If
            End If

            ' Modelle, die nur Bilder verstehen (z.B. Gemma 4), erhalten die von LMChatter
            ' gerenderten PDF-Seiten als normale Bildanhänge.
            If Not enableIntegrations AndAlso RequiresPdfPageImages(configuration, turns) Then
                ' The converted turns replace the originals for every later step, including the
                ' streaming attempt and the complete-mode retry. The PDF is therefore rendered
                ' only once per SendAsync call.
                ReportProgress(progress, ModelRequestPhase.Preparing, "PDF wird lokal in Seitenbilder umgewandelt.")
                turns = Await ConvertPdfAttachmentsToPageImagesAsync(configuration, turns, cancellationToken).ConfigureAwait(False)
                ReportProgress(progress, ModelRequestPhase.Preparing, "PDF-Seiten wurden aufbereitet und werden als Bildeingaben gesendet.")
            End If

            ' Live-Streaming ist für OpenAI-kompatible und Gemini-Bodies verfügbar. Der
            ' LMStudio-Integrationsendpoint bietet diesen SSE-Pfad nicht.
            If Not enableIntegrations AndAlso streamProgress IsNot Nothing AndAlso WillAttemptStreaming(configuration) Then
                ' Holds the last streaming rejection, so the code after the tries can choose
                ' between throwing (mode Enabled) and falling back to the complete request (mode
                ' Auto). Any other exception from the streaming path is not caught here and ends
                ' SendAsync, for example an HTTP 401 or a timeout.
                Dim streamingUnavailable As StreamingUnavailableException = Nothing
                Try
                    Return Await SendStreamingAsync(configuration,
                                                   turns,
                                                   progress,
                                                   reasoningOverride,
                                                   streamProgress,
                                                   cancellationToken).ConfigureAwait(False)
                Catch ex As StreamingUnavailableException
                    streamingUnavailable = ex
                End Try

                ' The retry without a reasoning value happens only when the rejection names the
                ' configured reasoning parameter. A second StreamingUnavailableException replaces
                ' the first, so the later message reflects the last attempt.
                If IsUnsupportedReasoningParameter(streamingUnavailable, configuration, reasoningOverride) Then
                    ReportUnsupportedReasoningFallback(progress, configuration)
                    Try
                        Return Await SendStreamingAsync(configuration,
                                                       turns,
                                                       progress,
                                                       Nothing,
                                                       streamProgress,
                                                       cancellationToken).ConfigureAwait(False)
                    Catch ex As StreamingUnavailableException
                        streamingUnavailable = ex
                    End Try
                End If

                ' Mode "Disabled" never reaches this block, because WillAttemptStreaming returned
                ' False for it. The value is therefore either Enabled, which turns the rejection
                ' into a hard error, or Auto, which continues to the complete request below. Every
                ' path that reaches this line has a caught rejection in streamingUnavailable.
                If NormalizeStreamingMode(configuration.StreamingMode).Equals("Enabled", StringComparison.OrdinalIgnoreCase) Then
                    Throw New ModelCommunicationException("Der Modellendpunkt unterstützt das im Profil erzwungene Live-Streaming nicht: " & streamingUnavailable.Message, streamingUnavailable)
                End If
                If streamingUnavailable IsNot Nothing Then
                    ReportProgress(progress, ModelRequestPhase.Preparing, "Live-Streaming wird vom Endpunkt nicht unterstützt – erneuter Abruf im Komplettmodus.")
                End If
            End If

            ' Decides which parser reads the reply. It starts equal to enableIntegrations and is
            ' cleared when the research fallback resends through the normal endpoint, whose reply
            ' has the ordinary chat shape.
            Dim preferIntegrations As Boolean = enableIntegrations
            Dim responseJson As String = String.Empty
            Dim integrationFailure As ModelCommunicationException = Nothing

            ' Only integration failures recognised by ShouldUseClientWebResearchFallback are
            ' caught. Without integrations, or for any other message, the exception propagates
            ' unchanged.
            Try
                responseJson = Await SendRequestWithReasoningFallbackAsync(configuration, turns, progress, reasoningOverride, cancellationToken, enableIntegrations).ConfigureAwait(False)
            Catch ex As ModelCommunicationException When enableIntegrations AndAlso ShouldUseClientWebResearchFallback(ex)
                integrationFailure = ex
            End Try

            ' Bedarfsgesteuerter clientseitiger Recherche-Fallback: scheitert die modellgestützte
            ' Integration (fehlendes/blockiertes Plugin, Context-Overflow), ruft LMChatter die
            ' Webseiten selbst sicher ab und übergibt sie als zusätzlichen Kontext erneut.
            If integrationFailure IsNot Nothing Then
                ReportProgress(progress, ModelRequestPhase.Preparing, "Server-Integration nicht nutzbar – Webseiten werden sicher durch LMChatter abgerufen.")
                Dim research As ClientWebResearchResult = Nothing
                Dim researchFailure As Exception = Nothing
                ' BuildAsync receives the original turns and the profile's WebSearchContextLength.
                ' Its result supplies both the source count and the turns to resend.
                Try
                    research = Await ClientWebResearchService.BuildAsync(turns,
                                                                          configuration.WebSearchContextLength,
                                                                          cancellationToken).ConfigureAwait(False)
                Catch ex As Exception When Not TypeOf ex Is OperationCanceledException
                    researchFailure = ex
                End Try
                If researchFailure IsNot Nothing Then
                    Throw New ModelCommunicationException($"{integrationFailure.Message}{Environment.NewLine}Die automatische anwendungsseitige Webrecherche ist ebenfalls fehlgeschlagen: {researchFailure.Message}", researchFailure)
                End If
                ReportProgress(progress, ModelRequestPhase.WaitingForResponse, $"{research.SourceCount} Webseite(n) geladen – Inhalte werden dem Modell uebergeben.")
                ' The resend uses enableIntegrations = False. It therefore goes to the normal chat
                ' endpoint with the provider body builders, and the reasoning-parameter fallback
                ' applies to it as to any normal request.
                responseJson = Await SendRequestWithReasoningFallbackAsync(configuration, research.Turns, progress, reasoningOverride, cancellationToken, False).ConfigureAwait(False)
                preferIntegrations = False
            End If

            ReportProgress(progress, ModelRequestPhase.Parsing, "Modellantwort wird ausgewertet und formatiert.")
            ' MaxJsonLength equals the character cap that SendRequestAsync enforces, so any reply
            ' accepted there can also be deserialized here.
            Dim serializer As New JavaScriptSerializer() With {.MaxJsonLength = MaximumResponseCharacters}
            Dim response As ModelResponse = If(preferIntegrations,
                                               ParseIntegrationResponse(configuration, responseJson, serializer),
                                               ParseResponse(configuration, responseJson, serializer))
            ' The download phase is announced only when some file has a URL.
            ' DownloadRemoteFilesAsync is still always called and returns at once when no file
            ' needs fetching.
            If response.Files.Any(Function(item) Not String.IsNullOrWhiteSpace(item.SourceUrl)) Then
                ReportProgress(progress, ModelRequestPhase.DownloadingFiles, "Vom Modell gelieferte Dateien werden geladen.")
            End If
            Await DownloadRemoteFilesAsync(configuration, response, cancellationToken).ConfigureAwait(False)
            ReportProgress(progress, ModelRequestPhase.Completed, "Antwort ist vollständig verarbeitet.")
            Return response
        End Function

        ''' <summary>
        ''' Sends once with the reasoning value. Only if the error text shows that the configured
        ''' reasoning parameter was rejected does it send once more without it. Any other
        ''' ModelCommunicationException, and any failure of the second attempt, propagates to the
        ''' caller.
        ''' </summary>
        Private Async Function SendRequestWithReasoningFallbackAsync(configuration As ModelConfiguration,
                                                                     turns As IReadOnlyCollection(Of ChatTurn),
                                                                     progress As IProgress(Of ModelRequestProgress),
                                                                     reasoningOverride As String,
                                                                     cancellationToken As CancellationToken,
                                                                     enableIntegrations As Boolean) As Task(Of String)
            Dim unsupported As Boolean = False
            Try
                Return Await SendRequestAsync(configuration, turns, progress, reasoningOverride, cancellationToken, enableIntegrations).ConfigureAwait(False)
            Catch ex As ModelCommunicationException When IsUnsupportedReasoningParameter(ex, configuration, reasoningOverride)
                unsupported = True
            End Try
            If unsupported Then ReportUnsupportedReasoningFallback(progress, configuration)
            Return Await SendRequestAsync(configuration, turns, progress, Nothing, cancellationToken, enableIntegrations).ConfigureAwait(False)
        End Function

        ''' <summary>
        ''' Streaming is attempted for modes Auto and Enabled, but not when the profile expects
        ''' generated files, because BuildStreamingResponse collects only text, reasoning and token
        ''' counts. A null configuration returns False, so SendAsync skips the streaming block.
        ''' </summary>
        Public Shared Function WillAttemptStreaming(configuration As ModelConfiguration) As Boolean
            If configuration Is Nothing Then Return False
            Return Not NormalizeStreamingMode(configuration.StreamingMode).Equals("Disabled", StringComparison.OrdinalIgnoreCase) AndAlso
                   String.IsNullOrWhiteSpace(configuration.ResponseFilesPath)
        End Function

        ''' <summary>
        ''' Builds the normal request URL from the profile. {model} is URL-escaped; {key} is filled
        ''' only if present and then requires an API key. The result must be an absolute http or
        ''' https URI, otherwise a ModelCommunicationException is thrown.
        ''' </summary>
        Private Shared Function BuildEndpoint(configuration As ModelConfiguration) As String
            Dim endpoint As String = configuration.Endpoint.Trim().
                Replace("{model}", Uri.EscapeDataString(configuration.Model))

            If endpoint.IndexOf("{key}", StringComparison.OrdinalIgnoreCase) >= 0 Then
                Dim apiKey As String = configuration.EffectiveApiKey
                If String.IsNullOrWhiteSpace(apiKey) Then
                    Throw New ModelCommunicationException("Der Endpoint erwartet {key}, aber es wurde kein API-Key konfiguriert.")
                End If
                endpoint = endpoint.Replace("{key}", Uri.EscapeDataString(apiKey))
            End If

            Dim resolved As Uri = Nothing
            If Not Uri.TryCreate(endpoint, UriKind.Absolute, resolved) OrElse
               Not ((resolved.Scheme = Uri.UriSchemeHttp) OrElse (resolved.Scheme = Uri.UriSchemeHttps)) Then
                Throw New ModelCommunicationException($"Ungültiger HTTP-Endpunkt im Profil {configuration.DisplayName}: {endpoint}")
            End If

            ' Non-Gemini endpoints given only as the API root are completed to the chat route:
            ' path "/v1" or "/v1/" becomes "/v1/chat/completions". Any other path, including
            ' "/v1/chat/completions" itself, is kept as configured.
            If Not configuration.IsGemini AndAlso resolved.AbsolutePath.TrimEnd("/"c).Equals("/v1", StringComparison.OrdinalIgnoreCase) Then
                Dim builder As New UriBuilder(resolved)
                builder.Path = resolved.AbsolutePath.TrimEnd("/"c) & "/chat/completions"
                endpoint = builder.Uri.AbsoluteUri
            End If

            Return endpoint
        End Function

        ''' <summary>
        ''' Chooses the URL for integration calls. An explicit WebSearchEndpoint wins; otherwise the
        ''' normal Endpoint is reused, with the same placeholder and scheme checks as BuildEndpoint.
        ''' The host check against the normal endpoint runs before the path rewrites below, and
        ''' those rewrites change only the path, so the server stays the same.
        ''' </summary>
        Private Shared Function BuildIntegrationEndpoint(configuration As ModelConfiguration) As String
            Dim endpoint As String = If(String.IsNullOrWhiteSpace(configuration.WebSearchEndpoint),
                                        configuration.Endpoint,
                                        configuration.WebSearchEndpoint).Trim().
                Replace("{model}", Uri.EscapeDataString(configuration.Model))

            If endpoint.IndexOf("{key}", StringComparison.OrdinalIgnoreCase) >= 0 Then
                Dim apiKey As String = configuration.EffectiveApiKey
                If String.IsNullOrWhiteSpace(apiKey) Then
                    Throw New ModelCommunicationException("Der Integrations-Endpunkt erwartet {key}, aber es wurde kein API-Key konfiguriert.")
                End If
                endpoint = endpoint.Replace("{key}", Uri.EscapeDataString(apiKey))
            End If

            Dim resolved As Uri = Nothing
            If Not Uri.TryCreate(endpoint, UriKind.Absolute, resolved) OrElse
               Not ((resolved.Scheme = Uri.UriSchemeHttp) OrElse (resolved.Scheme = Uri.UriSchemeHttps)) Then
                Throw New ModelCommunicationException($"Ungültiger Integrations-Endpunkt im Profil {configuration.DisplayName}: {endpoint}")
            End If
            EnsureSameServerAddress(configuration.Endpoint, resolved)

            ' Der praktische Standardfall verwendet LMStudio 0.4.x:
            ' /api/v1/chat – jedoch nur, wenn kein expliziter
            ' Integrationsendpunkt gesetzt ist.
            If String.IsNullOrWhiteSpace(configuration.WebSearchEndpoint) Then
                ' Rewrites apply only when the URL was derived from Endpoint. For
                ' "LMStudioIntegrations" the whole path is replaced, e.g. "/v1/chat/completions"
                ' becomes "/api/v1/chat", so any prefix before /v1 is dropped. Other paths are
                ' left untouched.
                Dim path As String = resolved.AbsolutePath.TrimEnd("/"c)
                Dim builder As New UriBuilder(resolved)
                If String.Equals(configuration.WebSearchMode, "LMStudioIntegrations", StringComparison.OrdinalIgnoreCase) Then
                    If path.Equals("/v1", StringComparison.OrdinalIgnoreCase) OrElse
                       path.EndsWith("/v1/chat/completions", StringComparison.OrdinalIgnoreCase) Then
                        builder.Path = "/api/v1/chat"
                        endpoint = builder.Uri.AbsoluteUri
                    End If
                ElseIf String.Equals(configuration.WebSearchMode, "OpenAIResponses", StringComparison.OrdinalIgnoreCase) Then
                    ' For "OpenAIResponses" the prefix is kept. "/v1" becomes "/v1/responses", and
                    ' "/proxy/v1/chat/completions" becomes "/proxy/v1/responses" by cutting the
                    ' 17-character "/chat/completions" suffix.
                    If path.Equals("/v1", StringComparison.OrdinalIgnoreCase) Then
                        builder.Path = path & "/responses"
                        endpoint = builder.Uri.AbsoluteUri
                    ElseIf path.EndsWith("/v1/chat/completions", StringComparison.OrdinalIgnoreCase) Then
                        builder.Path = path.Substring(0, path.Length - "/chat/completions".Length) & "/responses"
                        endpoint = builder.Uri.AbsoluteUri
                    End If
                End If
            End If

            Return endpoint
        End Function

        ''' <summary>
        ''' Builds the request body for server-side tool calls. Only user and assistant turns are
        ''' kept, and at least one must be a user turn. Attachments are not sent. The body shape
        ''' depends on WebSearchMode, and any unknown mode throws.
        ''' </summary>
        Private Shared Function BuildIntegrationBody(configuration As ModelConfiguration,
                                                     turns As IEnumerable(Of ChatTurn)) As Dictionary(Of String, Object)
            If configuration.IsGemini Then
                Throw New ModelCommunicationException("Plugin-/MCP-Integrationen sind derzeit nur über LMStudioIntegrations oder OpenAIResponses konfigurierbar.")
            End If
            Dim conversationTurns = turns.Where(Function(turn) turn.Role = ChatRole.User OrElse turn.Role = ChatRole.Assistant).ToList()
            If Not conversationTurns.Any(Function(turn) turn.Role = ChatRole.User) Then
                Throw New ModelCommunicationException("Für den Integrationsaufruf fehlt ein Benutzerprompt.")
            End If

            Dim mode As String = If(configuration.WebSearchMode, String.Empty).Trim()
            If mode.Equals("LMStudioIntegrations", StringComparison.OrdinalIgnoreCase) Then
                ' Das LMStudio-0.4.x-Integrationsmodul akzeptiert "input" als Text oder
                ' Content-Parts-Liste, jedoch keine OpenAI-Chatnachrichten mit "role".
                ' Für erneute Rückfragen wird der bisherige Dialog kompakt als Text
                ' übergeben, damit der Gesprächskontext nicht verloren geht.
                Dim body As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase) From {
                    {"model", configuration.Model},
                    {"input", BuildLmStudioIntegrationInput(conversationTurns)},
                    {"integrations", ParseToolList(configuration.WebSearchTool, False)},
                    {"context_length", configuration.WebSearchContextLength},
                    {"store", False}
                }
                ' The system prompt goes into its own field instead of the input text. It is the
                ' raw SystemPrompt, so reasoning directives from EffectiveSystemPrompt never reach
                ' integration calls.
                If Not String.IsNullOrWhiteSpace(configuration.SystemPrompt) Then
                    body("system_prompt") = configuration.SystemPrompt
                End If
                ' AddIfValue leaves a parameter out when the profile value is Nothing, so the
                ' server's default applies.
                AddIfValue(body, "temperature", configuration.Temperature)
                AddIfValue(body, "top_p", configuration.TopP)
                Return body
            ElseIf mode.Equals("OpenAIResponses", StringComparison.OrdinalIgnoreCase) Then
                ' Responses input keeps turns as separate role/content items, so no text
                ' flattening is needed here, unlike the integrations branch above.
                Dim input As New List(Of Object)
                For Each turn In conversationTurns
                    input.Add(New Dictionary(Of String, Object) From {
                        {"role", If(turn.Role = ChatRole.User, "user", "assistant")},
                        {"content", turn.Content}
                    })
                Next

                ' For a plain tool name, the tools entries become {"type": name} objects.
                ' "tool_choice" set to "auto" lets the model decide whether to call them.
                Dim body As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase) From {
                    {"model", configuration.Model},
                    {"input", input},
                    {"tools", ParseToolList(configuration.WebSearchTool, True)},
                    {"tool_choice", "auto"},
                    {"store", False}
                }
                ' OutputTokenPolicy.AddLimit writes the profile's token limit under the Responses
                ' field name max_output_tokens.
                OutputTokenPolicy.AddLimit(body, "max_output_tokens", configuration.MaxOutputTokens)
                If Not String.IsNullOrWhiteSpace(configuration.SystemPrompt) Then
                    body("instructions") = configuration.SystemPrompt
                End If
                AddIfValue(body, "temperature", configuration.Temperature)
                AddIfValue(body, "top_p", configuration.TopP)
                Return body
            Else
                ' Any other mode, including an empty one, is rejected before a request is sent.
                Throw New ModelCommunicationException($"Unbekanntes WebSearchMode '{configuration.WebSearchMode}'.")
            End If
        End Function

        ''' <summary>
        ''' Flattens a multi-turn conversation into one string, because this input field takes text.
        ''' Example with turns user A, assistant B, user C: a header line, "Benutzer: A", a blank
        ''' line, "Assistent: B", a blank line, then "Aktuelle Anfrage:" and C. The last turn is
        ''' always treated as the current request, whatever its role. A single turn is sent as its
        ''' bare content.
        ''' </summary>
        Private Shared Function BuildLmStudioIntegrationInput(turns As IList(Of ChatTurn)) As String
            If turns.Count = 1 Then Return turns(0).Content
            Dim builder As New StringBuilder()
            builder.AppendLine("Bisheriger Gesprächskontext:")
            For index As Integer = 0 To turns.Count - 2
                Dim turn = turns(index)
                builder.Append(If(turn.Role = ChatRole.User, "Benutzer: ", "Assistent: "))
                builder.AppendLine(turn.Content)
                builder.AppendLine()
            Next
            builder.AppendLine("Aktuelle Anfrage:")
            builder.Append(turns(turns.Count - 1).Content)
            Return builder.ToString()
        End Function

        ''' <summary>
        ''' Both endpoints must share scheme and authority (host and port); paths may differ.
        ''' Placeholders in the normal endpoint are replaced with the literal words "model" and
        ''' "key" only so the string parses as a URI. A normal endpoint that cannot be parsed also
        ''' fails the check.
        ''' </summary>
        Private Shared Sub EnsureSameServerAddress(normalEndpointValue As String, integrationEndpoint As Uri)
            Dim normalEndpoint As Uri = Nothing
            If Not Uri.TryCreate(If(normalEndpointValue, String.Empty).Trim().
                                 Replace("{model}", "model").
                                 Replace("{key}", "key"), UriKind.Absolute, normalEndpoint) OrElse
               Not integrationEndpoint.Scheme.Equals(normalEndpoint.Scheme, StringComparison.OrdinalIgnoreCase) OrElse
               Not integrationEndpoint.Authority.Equals(normalEndpoint.Authority, StringComparison.OrdinalIgnoreCase) Then
                Throw New ModelCommunicationException("Der Integrations-Endpunkt muss aus Sicherheitsgründen dieselbe Serveradresse wie der normale Modell-Endpunkt verwenden.")
            End If
        End Sub

        ''' <summary>
        ''' Turns the WebSearchTool setting into the tools or integrations array. JSON text is
        ''' parsed: an array is used as is, and a single object is wrapped into a one-element array.
        ''' A plain name becomes ["name"] for the integrations body or [{"type": "name"}] for
        ''' Responses. Empty text throws.
        ''' </summary>
        Private Shared Function ParseToolList(rawValue As String, openAiResponses As Boolean) As Object
            Dim value As String = If(rawValue, String.Empty).Trim()
            If value.Length = 0 Then
                Throw New ModelCommunicationException("Es wurde keine Plugin-/MCP-Integration bzw. kein Tool konfiguriert.")
            End If
            ' Only a leading [ or { triggers JSON parsing. Text that starts with anything else is
            ' treated as a name.
            If value.StartsWith("[", StringComparison.Ordinal) OrElse value.StartsWith("{", StringComparison.Ordinal) Then
                Try
                    Dim parser As New JavaScriptSerializer() With {.MaxJsonLength = MaximumResponseCharacters}
                    Dim deserialized As Object = parser.DeserializeObject(value)
                    If TypeOf deserialized Is IList Then Return deserialized
                    Return New Object() {deserialized}
                Catch ex As ArgumentException
                    Throw New ModelCommunicationException("Die JSON-Definition der Plugin-/MCP-Integration ist ungültig.", ex)
                End Try
            End If
            If openAiResponses Then
                Return New Object() {New Dictionary(Of String, Object) From {{"type", value}}}
            End If
            Return New Object() {value}
        End Function

        ''' <summary>
        ''' Derives the streaming URL from the normal one. Non-Gemini endpoints are returned
        ''' unchanged, because streaming is requested with "stream": true in the body. Gemini
        ''' instead needs the streaming method in the path and alt=sse in the query.
        ''' </summary>
        Private Shared Function BuildStreamingEndpoint(configuration As ModelConfiguration) As String
            Dim endpoint As String = BuildEndpoint(configuration)
            If Not configuration.IsGemini Then Return endpoint

            Dim resolved As New Uri(endpoint, UriKind.Absolute)
            Dim builder As New UriBuilder(resolved)
            ' Only a trailing :generateContent is rewritten. A path already ending in
            ' :streamGenerateContent passes; anything else throws StreamingUnavailableException,
            ' so SendAsync falls back, or fails in Enabled mode.
            builder.Path = Regex.Replace(builder.Path, ":generateContent$", ":streamGenerateContent",
                                         RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant)
            If Not builder.Path.EndsWith(":streamGenerateContent", StringComparison.OrdinalIgnoreCase) Then
                Throw New StreamingUnavailableException("Der Gemini-Endpunkt enthält weder :generateContent noch :streamGenerateContent.")
            End If

            ' Examples: query "?key=K&alt=json" becomes "key=K&alt=sse", "?key=K" becomes
            ' "key=K&alt=sse", and an empty query becomes "alt=sse". The regex group keeps the
            ' leading & or start of string, so neighbouring parameters stay intact.
            Dim query As String = builder.Query.TrimStart("?"c)
            If Regex.IsMatch(query, "(^|&)alt=", RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant) Then
                query = Regex.Replace(query, "(^|&)alt=[^&]*",
                                      Function(m) m.Groups(1).Value & "alt=sse",
                                      RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant)
            Else
                query &= If(query.Length = 0, String.Empty, "&") & "alt=sse"
            End If
            ' UriBuilder.Query adds the leading ? itself, which is why it was stripped above.
            builder.Query = query
            Return builder.Uri.AbsoluteUri
        End Function

        ''' <summary>
        ''' Accepts English and German words for on and off, trimmed and case-insensitive. Anything
        ''' else, including null or empty, means Auto. Example: " Ein " gives Enabled, "maybe" gives
        ''' Auto.
        ''' </summary>
        Private Shared Function NormalizeStreamingMode(value As String) As String
            Select Case If(value, String.Empty).Trim().ToLowerInvariant()
                Case "enabled", "ein", "on", "true" : Return "Enabled"
                Case "disabled", "aus", "off", "false" : Return "Disabled"
                Case Else : Return "Auto"
            End Select
        End Function

        ''' <summary>
        ''' Statuses in this list mean "this endpoint will not stream" and lead to a fallback. Any
        ''' other failing status, such as 401 or 500, is a real error and is not retried without
        ''' streaming.
        ''' </summary>
        Private Shared Function IsStreamingCompatibilityStatus(statusCode As HttpStatusCode) As Boolean
            ' 400/404/405/406/415/422/501 häufig beim Versuch, stream=true an ein
            ' inkompatibles oder stream-deaktiviertes Modell zu senden.
            Select Case CInt(statusCode)
                Case 400, 404, 405, 406, 415, 422, 501
                    Return True
                Case Else
                    Return False
            End Select
        End Function

        ''' <summary>
        ''' Handles one complete event whose data lines were gathered in eventData. The buffer is
        ''' cleared before parsing, so the next event starts empty. The [DONE] sentinel and empty
        ''' events are ignored and not counted.
        ''' </summary>
        Private Shared Sub ProcessPendingStreamEvent(configuration As ModelConfiguration,
                                                     eventData As StringBuilder,
                                                     serializer As JavaScriptSerializer,
                                                     state As StreamingState,
                                                     streamProgress As IProgress(Of ModelStreamUpdate))
            If eventData.Length = 0 Then Return

            Dim payload As String = eventData.ToString().Trim()
            eventData.Clear()
            If payload.Length = 0 OrElse payload.Equals("[DONE]", StringComparison.OrdinalIgnoreCase) Then Return

            state.DataEventCount += 1
            state.RawCharacterCount += payload.Length
            ' The character cap applies to the sum of all payloads, so a stream made of many small
            ' events is limited like one large reply.
            If state.RawCharacterCount > MaximumResponseCharacters Then
                Throw New ModelCommunicationException("Die gestreamte Modellantwort überschreitet das Sicherheitslimit von 64 MB.")
            End If
            state.RawPayloads.Add(payload)

            Dim root As Object
            Try
                root = serializer.DeserializeObject(payload)
            Catch ex As ArgumentException
                Throw New ModelCommunicationException("Der Server hat ein ungültiges JSON-Ereignis im Antwortstream geliefert.", ex)
            End Try

            ' An "error" key at the root ends the stream as a failure, even after text was
            ' received. The partial text shown so far is not returned.
            If JsonUtilities.GetPath(root, "error") IsNot Nothing Then
                Throw New ModelCommunicationException("Der Server hat im Antwortstream einen Fehler gemeldet: " & ExtractError(payload))
            End If

            Dim textPiece As String = String.Empty
            Dim reasoningPiece As String = String.Empty
            ' Gemini events carry text in candidates[0].content.parts, with thought parts flagged
            ' separately. Top-level reasoning or thinking fields are used only when the parts held
            ' no thought text.
            If configuration.IsGemini Then
                ExtractGeminiStreamText(root, textPiece, reasoningPiece)
                If String.IsNullOrEmpty(reasoningPiece) Then
                    reasoningPiece = FirstNonEmptyPath(root, "reasoning", "thinking")
                End If
                state.FinishReason = FirstNonEmptyPath(root,
                                                    "candidates[0].finishReason",
                                                    "candidates[0].finish_reason")
                ' Usage comes from the profile's configured path first and the provider default
                ' second; see LatestTokenValue.
                state.PromptTokens = LatestTokenValue(state.PromptTokens, root,
                                                      configuration.UsagePromptTokensPath,
                                                      "usageMetadata.promptTokenCount")
                state.CompletionTokens = LatestTokenValue(state.CompletionTokens, root,
                                                          configuration.UsageCompletionTokensPath,
                                                          "usageMetadata.candidatesTokenCount")
            Else
                ' `message.content` kommt bei vollständigen Non-Stream-Antworten vor. Die
                ' direkten Felder decken Responses-/Completion-artige Endpunkte ab, falls
                ' auch sie `stream=true` ignorieren.
                textPiece = FirstNonEmptyPath(root,
                                              "choices[0].delta.content",
                                              "choices[0].message.content",
                                              "choices[0].text",
                                              "output_text")
                ' Only the first non-empty of these paths is used per event, so a server that
                ' sends the same thought under two names is not counted twice.
                reasoningPiece = FirstNonEmptyPath(root,
                                                  "choices[0].delta.reasoning_content",
                                                  "choices[0].delta.reasoning",
                                                  "choices[0].delta.thinking",
                                                  "choices[0].message.reasoning_content",
                                                  "choices[0].message.reasoning",
                                                  "reasoning",
                                                  "thinking")
                state.FinishReason = FirstNonEmptyPath(root,
                                                       "choices[0].finish_reason",
                                                       "finish_reason")
                state.PromptTokens = LatestTokenValue(state.PromptTokens, root,
                                                      configuration.UsagePromptTokensPath,
                                                      "usage.prompt_tokens")
                state.CompletionTokens = LatestTokenValue(state.CompletionTokens, root,
                                                          configuration.UsageCompletionTokensPath,
                                                          "usage.completion_tokens")
            End If

            ' Pieces are merged with AppendStreamingPiece, so servers that resend the whole text
            ' so far do not duplicate it. The display update that follows is throttled.
            AppendStreamingPiece(state.Text, textPiece)
            AppendStreamingPiece(state.Reasoning, reasoningPiece)
            ReportStreamState(configuration, state, streamProgress, False)
        End Sub

        ''' <summary>
        ''' Splits one Gemini event into answer text and thought text using each part's "thought"
        ''' flag. Both outputs are empty when the event has no parts list.
        ''' </summary>
        Private Shared Sub ExtractGeminiStreamText(root As Object, ByRef text As String, ByRef reasoning As String)
            Dim textBuilder As New StringBuilder()
            Dim reasoningBuilder As New StringBuilder()
            Dim parts As IList = TryCast(JsonUtilities.GetPath(root, "candidates[0].content.parts"), IList)
            If parts Is Nothing Then
                text = String.Empty
                reasoning = String.Empty
                Return
            End If

            For Each part In parts
                Dim piece As String = JsonUtilities.ValueToText(JsonUtilities.GetPath(part, "text"))
                If piece.Length = 0 Then Continue For

                Dim isThought As Boolean = False
                Dim thoughtValue = JsonUtilities.GetPath(part, "thought")
                ' The flag may arrive as a boolean or as a string. Values that cannot be
                ' converted, such as "yes", count as normal text instead of failing the stream.
                If thoughtValue IsNot Nothing Then
                    Try
                        isThought = Convert.ToBoolean(thoughtValue, CultureInfo.InvariantCulture)
                    Catch ex As FormatException
                        isThought = False
                    Catch ex As InvalidCastException
                        isThought = False
                    End Try
                End If
                If isThought Then
                    reasoningBuilder.Append(piece)
                Else
                    textBuilder.Append(piece)
                End If
            Next

            text = textBuilder.ToString()
            reasoning = reasoningBuilder.ToString()
        End Sub

        ''' <summary>
        ''' Returns the first path whose value converts to non-empty text, or an empty string when
        ''' none does. Earlier paths win even if later ones also have text.
        ''' </summary>
        Private Shared Function FirstNonEmptyPath(root As Object, ParamArray paths() As String) As String
            For Each path In paths
                Dim value As String = JsonUtilities.ValueToText(JsonUtilities.GetPath(root, path))
                If Not String.IsNullOrEmpty(value) Then Return value
            Next
            Return String.Empty
        End Function

        ''' <summary>
        ''' Returns the first configured-or-default path that holds an integer. Blank paths, such as
        ''' an unset profile path, are skipped. When this event has none, the earlier value is
        ''' returned, so usage reported in an early event survives later events without usage.
        ''' </summary>
        Private Shared Function LatestTokenValue(current As Integer?,
                                                 root As Object,
                                                 ParamArray paths() As String) As Integer?
            For Each path In paths
                If String.IsNullOrWhiteSpace(path) Then Continue For
                Dim value = JsonUtilities.ValueToNullableInteger(JsonUtilities.GetPath(root, path))
                If value.HasValue Then Return value
            Next
            Return current
        End Function

        ''' <summary>
        ''' Merges a new piece into the buffer. Incremental deltas are appended; a cumulative
        ''' update, meaning a piece that starts with the whole buffer, replaces it. Example: buffer
        ''' "Hel" plus piece "lo" gives "Hello"; buffer "Hello" plus piece "Hello wor" gives "Hello
        ''' wor" instead of "HelloHello wor".
        ''' </summary>
        Private Shared Sub AppendStreamingPiece(target As StringBuilder, value As String)
            If String.IsNullOrEmpty(value) Then Return

            ' Beginnt ein neues Fragment mit dem gesamten bisherigen Puffer, wird es als
            ' kumulatives Update übernommen statt doppelt angehängt.
            If target.Length > 0 AndAlso value.Length >= target.Length Then
                Dim existing As String = target.ToString()
                If value.StartsWith(existing, StringComparison.Ordinal) Then
                    target.Clear()
                    target.Append(value)
                    Return
                End If
            End If
            target.Append(value)
        End Sub

        ''' <summary>
        ''' Sends a display update at most once per interval unless force is set. Events in between
        ''' are not lost: the buffers keep growing, and each update shows their full current
        ''' content.
        ''' </summary>
        Private Shared Sub ReportStreamState(configuration As ModelConfiguration,
                                             state As StreamingState,
                                             streamProgress As IProgress(Of ModelStreamUpdate),
                                             force As Boolean)
            If streamProgress Is Nothing Then Return

            Dim elapsed As Long = state.Clock.ElapsedMilliseconds
            If Not force AndAlso elapsed - state.LastUpdateMilliseconds < StreamUpdateIntervalMilliseconds Then Return
            state.LastUpdateMilliseconds = elapsed

            Dim content As String = state.Text.ToString()
            Dim reasoning As String = state.Reasoning.ToString()
            ' The display cleanup works on copies; the buffers in state keep the raw streamed text
            ' for BuildStreamingResponse.
            PrepareStreamingDisplay(content, reasoning)
            ReportStreamUpdate(streamProgress, content, reasoning)
        End Sub

        ''' <summary>
        ''' Turns the finished stream into a ModelResponse using the same rules as ParseResponse.
        ''' Embedded reasoning tags are split off. Reasoning without final text gives a placeholder
        ''' text and sets FinalTextMissing. A stream with neither throws. The result carries no
        ''' files.
        ''' </summary>
        Private Shared Function BuildStreamingResponse(configuration As ModelConfiguration,
                                                       state As StreamingState) As ModelResponse
            Dim text As String = state.Text.ToString()
            Dim reasoning As String = state.Reasoning.ToString()
            Dim finalTextMissing As Boolean = False
            Dim outputLimitReached As Boolean = False

            ' Manche Server streamen Reasoning und finalen Text gemeinsam in `content`.
            ' Nach vollständigem Empfang erfolgt deshalb noch einmal dieselbe Trennung
            ' wie beim normalen JSON-Pfad (`<think>`-Block → separates Feld).
            ExtractEmbeddedReasoning(text, reasoning)

            If String.IsNullOrWhiteSpace(text) Then
                If Not String.IsNullOrWhiteSpace(reasoning) Then
                    finalTextMissing = True
                    ' Both finish-reason spellings are checked: "length" is the OpenAI-style value
                    ' and "MAX_TOKENS" the Gemini one, so the MaxOutputTokens hint appears for
                    ' either provider.
                    outputLimitReached = state.FinishReason.Equals("length", StringComparison.OrdinalIgnoreCase) OrElse
                                         state.FinishReason.Equals("MAX_TOKENS", StringComparison.OrdinalIgnoreCase)
                    Dim limitSuffix As String = If(outputLimitReached,
                        " Das Ausgabelimit wurde erreicht; erhöhe `MaxOutputTokens` oder reduziere den Reasoning-Aufwand.", String.Empty)
                    text = "_Das Modell hat Überlegungen, aber keinen separaten finalen Antworttext geliefert._" & limitSuffix
                Else
                    Dim reason As String = If(String.IsNullOrWhiteSpace(state.FinishReason), String.Empty,
                                              $" Finish-Reason: {state.FinishReason}.")
                    Throw New ModelCommunicationException("Im gestreamten Antwortpfad wurde kein Text gefunden." & reason)
                End If
            End If

            Return New ModelResponse() With {.Text = text.Trim(),
                .ReasoningText = reasoning.Trim(),
                .PromptTokens = state.PromptTokens,
                .CompletionTokens = state.CompletionTokens,
                .FinalTextMissing = finalTextMissing,
                .OutputLimitReached = outputLimitReached,
                .RawJson = String.Join(Environment.NewLine, state.RawPayloads)}
        End Function

        ''' <summary>
        ''' Builds an OpenAI-style chat body. The system prompt, possibly rewritten with the
        ''' reasoning directive, goes first as a system message, followed by user and assistant
        ''' turns in order; other roles are dropped. "stream" starts as False, and
        ''' SendStreamingAsync overwrites it.
        ''' </summary>
        Private Shared Function BuildOpenAiBody(configuration As ModelConfiguration,
                                                turns As IEnumerable(Of ChatTurn),
                                                reasoningOverride As String) As Dictionary(Of String, Object)
            Dim messages As New List(Of Object)
            Dim systemPrompt As String = EffectiveSystemPrompt(configuration, reasoningOverride)
            If Not String.IsNullOrWhiteSpace(systemPrompt) Then
                messages.Add(New Dictionary(Of String, Object) From {
                    {"role", "system"},
                    {"content", systemPrompt}
                })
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

            ' OutputTokenPolicy resolves the token-limit field name from endpoint, model and the
            ' profile's MaxTokensParameter, so different servers can receive different names for
            ' the same limit.
            OutputTokenPolicy.AddLimit(body,
                                       OutputTokenPolicy.ResolveChatParameter(configuration.Endpoint,
                                                                              configuration.Model,
                                                                              configuration.MaxTokensParameter),
                                       configuration.MaxOutputTokens)
            AddIfValue(body, "temperature", configuration.Temperature)
            AddIfValue(body, "top_p", configuration.TopP)
            AddIfValue(body, "top_k", configuration.TopK)
            AddIfValue(body, "frequency_penalty", configuration.FrequencyPenalty)
            AddIfValue(body, "presence_penalty", configuration.PresencePenalty)
            ' Only a non-empty list is sent, so an empty profile setting leaves the "stop" key out
            ' of the body.
            If configuration.StopSequences.Count > 0 Then body("stop") = configuration.StopSequences
            Return body
        End Function

        ''' <summary>
        ''' Builds a Gemini body. Assistant turns use role "model", sampling settings live in
        ''' generationConfig under camelCase names, and the system prompt becomes systemInstruction
        ''' rather than a turn. Frequency and presence penalties are not added in this builder.
        ''' </summary>
        Private Shared Function BuildGeminiBody(configuration As ModelConfiguration,
                                                turns As IEnumerable(Of ChatTurn),
                                                reasoningOverride As String) As Dictionary(Of String, Object)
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
            Dim systemPrompt As String = EffectiveSystemPrompt(configuration, reasoningOverride)
            If Not String.IsNullOrWhiteSpace(systemPrompt) Then
                body("systemInstruction") = New Dictionary(Of String, Object) From {
                    {"parts", New Object() {New Dictionary(Of String, Object) From {{"text", systemPrompt}}}}
                }
            End If
            Return body
        End Function

        ''' <summary>
        ''' Returns plain text for turns without attachments and for non-user turns. Otherwise it
        ''' returns a content-part array: the prompt text first, then one part per attachment.
        ''' Images become image_url data URLs; every other type is sent as a file part with its
        ''' name.
        ''' </summary>
        Private Shared Function BuildOpenAiContent(configuration As ModelConfiguration,
                                                   turn As ChatTurn) As Object
            If turn.Attachments.Count = 0 OrElse turn.Role <> ChatRole.User Then Return turn.Content

            Dim mode As String = EffectiveAttachmentMode(configuration)
            ' Mode checks use the lowercased value from EffectiveAttachmentMode, so "TextInline"
            ' in the profile matches "textinline" here.
            If mode = "disabled" Then
                Throw New ModelCommunicationException($"Das Profil '{configuration.DisplayName}' erlaubt keine Dateianhänge.")
            ElseIf mode = "textinline" Then
                Return BuildTextInlineContent(configuration, turn)
            ElseIf mode <> "openaicontentparts" AndAlso mode <> "pdfpagesasimages" Then
                Throw New ModelCommunicationException($"AttachmentMode '{configuration.AttachmentMode}' passt nicht zum OpenAI-kompatiblen Provider.")
            End If

            Dim parts As New List(Of Object) From {
                New Dictionary(Of String, Object) From {
                    {"type", "text"},
                    {"text", turn.Content}
                }
            }
            For Each attachment In turn.Attachments
                ValidateAttachmentSize(configuration, attachment)
                ' The whole attachment is Base64-encoded in memory after the size check, at four
                ' characters per three bytes: a 3,000,000-byte file becomes 4,000,000 characters.
                Dim encoded As String = Convert.ToBase64String(attachment.Data)
                If attachment.MimeType.StartsWith("image/", StringComparison.OrdinalIgnoreCase) Then
                    parts.Add(New Dictionary(Of String, Object) From {
                        {"type", "image_url"},
                        {"image_url",
                         New Dictionary(Of String, Object) From {
                             {"url", $"data:{attachment.MimeType};base64,{encoded}"},
                             {"detail", "auto"}
                         }}
                    })
                Else
                    parts.Add(New Dictionary(Of String, Object) From {
                        {"type", "file"},
                        {"file",
                         New Dictionary(Of String, Object) From {
                             {"filename", attachment.FileName},
                             {"file_data", $"data:{attachment.MimeType};base64,{encoded}"}
                         }}
                    })
                End If
            Next
            Return parts
        End Function

        ''' <summary>
        ''' Gemini counterpart that returns a parts array per turn. Attachments go inline as Base64
        ''' with their MIME type, after the prompt text. TextInline merges text files into one text
        ''' part. Only geminiinlinedata, textinline and disabled are accepted for Gemini.
        ''' </summary>
        Private Shared Function BuildGeminiParts(configuration As ModelConfiguration,
                                                 turn As ChatTurn) As Object()
            If turn.Attachments.Count = 0 OrElse turn.Role <> ChatRole.User Then
                Return New Object() {New Dictionary(Of String, Object) From {{"text", turn.Content}}}
            End If

            Dim mode As String = EffectiveAttachmentMode(configuration)
            If mode = "disabled" Then
                Throw New ModelCommunicationException($"Das Profil '{configuration.DisplayName}' erlaubt keine Dateianhänge.")
            ElseIf mode = "textinline" Then
                Return New Object() {New Dictionary(Of String, Object) From {{"text", BuildTextInlineContent(configuration, turn)}}}
            ElseIf mode <> "geminiinlinedata" Then
                Throw New ModelCommunicationException($"AttachmentMode '{configuration.AttachmentMode}' passt nicht zum Gemini-Provider.")
            End If

            Dim parts As New List(Of Object) From {
                New Dictionary(Of String, Object) From {{"text", turn.Content}}
            }
            For Each attachment In turn.Attachments
                ValidateAttachmentSize(configuration, attachment)
                parts.Add(New Dictionary(Of String, Object) From {
                    {"inline_data",
                     New Dictionary(Of String, Object) From {
                         {"mime_type", attachment.MimeType},
                         {"data", Convert.ToBase64String(attachment.Data)}
                     }}
                })
            Next
            Return parts.ToArray()
        End Function

        ''' <summary>
        ''' Normalises AttachmentMode to lowercase. Null, blank and "Auto" pick the provider's
        ''' native mode: IsGemini True gives geminiinlinedata, otherwise openaicontentparts.
        ''' Explicit values pass through lowercased, which is why callers compare against lowercase
        ''' literals.
        ''' </summary>
        Private Shared Function EffectiveAttachmentMode(configuration As ModelConfiguration) As String
            Dim mode As String = If(configuration.AttachmentMode, "Auto").Trim().ToLowerInvariant()
            If mode = String.Empty OrElse mode = "auto" Then
                Return If(configuration.IsGemini, "geminiinlinedata", "openaicontentparts")
            End If
            Return mode
        End Function

        ''' <summary>
        ''' Decides whether PDFs must be rendered to images before sending. It is never done for
        ''' Gemini or when no turn has a PDF. Explicit mode PdfPagesAsImages forces it, and any
        ''' other explicit mode prevents it. For Auto or blank, the decision depends on a name match
        ''' against section name, display name and model.
        ''' </summary>
        Private Shared Function RequiresPdfPageImages(configuration As ModelConfiguration,
                                                       turns As IEnumerable(Of ChatTurn)) As Boolean
            If configuration Is Nothing OrElse configuration.IsGemini OrElse turns Is Nothing Then Return False
            If Not turns.Any(Function(turn) turn.Attachments.Any(AddressOf IsPdfAttachment)) Then Return False

            Dim configured As String = If(configuration.AttachmentMode, "Auto").Trim()
            If configured.Equals("PdfPagesAsImages", StringComparison.OrdinalIgnoreCase) Then Return True
            If configured.Length > 0 AndAlso Not configured.Equals("Auto", StringComparison.OrdinalIgnoreCase) Then Return False

            ' The three fields are joined with spaces, so one substring search covers all of them;
            ' a match in any field is enough.
            Dim identity As String = String.Join(" ", {If(configuration.SectionName, String.Empty),
                                                         If(configuration.DisplayName, String.Empty),
                                                         If(configuration.Model, String.Empty)})
            Return identity.IndexOf("gemma-4", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
                   identity.IndexOf("gemma 4", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
                   identity.IndexOf("gemma4", StringComparison.OrdinalIgnoreCase) >= 0
        End Function

        ''' <summary>
        ''' A PDF is recognised by MIME type or by the .pdf file extension, so a file with a generic
        ''' MIME type but a PDF name still counts.
        ''' </summary>
        Private Shared Function IsPdfAttachment(attachment As ChatAttachment) As Boolean
            If attachment Is Nothing Then Return False
            Return If(attachment.MimeType, String.Empty).Equals("application/pdf", StringComparison.OrdinalIgnoreCase) OrElse
                   If(attachment.FileName, String.Empty).EndsWith(".pdf", StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>
        ''' Appends each text attachment to the prompt under a "--- Datei: name ---" header after a
        ''' blank line, decoding its bytes as UTF-8. A non-text attachment aborts the whole request
        ''' instead of being skipped.
        ''' </summary>
        Private Shared Function BuildTextInlineContent(configuration As ModelConfiguration,
                                                       turn As ChatTurn) As String
            Dim builder As New StringBuilder(turn.Content)
            For Each attachment In turn.Attachments
                ValidateAttachmentSize(configuration, attachment)
                If Not IsTextMimeType(attachment.MimeType) Then
                    Throw New ModelCommunicationException($"Datei '{attachment.FileName}' kann im Modus TextInline nicht als Text gelesen werden ({attachment.MimeType}).")
                End If
                builder.AppendLine().AppendLine().Append("--- Datei: ").Append(attachment.FileName).AppendLine(" ---")
                builder.Append(Encoding.UTF8.GetString(attachment.Data))
            Next
            Return builder.ToString()
        End Function

        Private Shared Function IsTextMimeType(mimeType As String) As Boolean
            ' These are substring checks: "application/ld+json" and "text/csv" qualify, as does
            ' any type containing one of the listed words. Null counts as non-text.
            Dim value As String = If(mimeType, String.Empty).ToLowerInvariant()
            Return value.StartsWith("text/", StringComparison.Ordinal) OrElse
                   value.Contains("json") OrElse
                   value.Contains("xml") OrElse
                   value.Contains("javascript") OrElse
                   value.Contains("yaml") OrElse
                   value.Contains("csv")
        End Function

        ''' <summary>
        ''' A file of exactly MaxFileBytes is accepted; only larger ones throw. The check runs for
        ''' every attachment before it is encoded or rendered.
        ''' </summary>
        Private Shared Sub ValidateAttachmentSize(configuration As ModelConfiguration,
                                                  attachment As ChatAttachment)
            If attachment.Data.Length > configuration.MaxFileBytes Then
                Throw New ModelCommunicationException(
                    $"Datei '{attachment.FileName}' ist mit {attachment.Data.Length:N0} Bytes größer als MaxFileBytes={configuration.MaxFileBytes:N0}.")
            End If
        End Sub

        ''' <summary>
        ''' Applied after the provider body is built and before the reasoning parameter. The
        ''' reasoning parameter is set afterwards and so takes precedence on the same path.
        ''' </summary>
        Private Shared Sub ApplyExtraBody(configuration As ModelConfiguration,
                                          body As IDictionary(Of String, Object))
            For Each item In configuration.ExtraBody
                JsonUtilities.SetPath(body, item.Key, item.Value)
            Next
        End Sub

        ''' <summary>
        ''' Setzt den gewählten Überlegungsaufwand gezielt als Body-Eigenschaft
        ''' (OpenAI <c>reasoning_effort</c>, Gemini <c>generationConfig.thinkingConfig.thinkingLevel</c>),
        ''' falls der Modus <c>Body</c> bzw. <c>BodyAndSystemPrompt</c> ist. Dies erfolgt
        ''' nach <c>ExtraBody</c>, sodass der Benutzer-Wert die Vorgabe überschreibt.
        ''' </summary>
        Private Shared Sub ApplyReasoningBodyOverride(configuration As ModelConfiguration,
                                                      body As IDictionary(Of String, Object),
                                                      reasoningOverride As String)
            ' Skipped when reasoning selection is off (including after
            ' ReportUnsupportedReasoningFallback switched it off), when no value was chosen, when
            ' the mode does not include Body, or when no parameter path is set. Example: mode
            ' Body, path "reasoning_effort" and override " high " give the body entry
            ' reasoning_effort = "high".
            If Not configuration.ReasoningSelectionEnabled OrElse String.IsNullOrWhiteSpace(reasoningOverride) Then Return
            Dim mode As String = If(configuration.ReasoningMode, String.Empty).Trim()
            If Not mode.Equals("Body", StringComparison.OrdinalIgnoreCase) AndAlso
               Not mode.Equals("BodyAndSystemPrompt", StringComparison.OrdinalIgnoreCase) Then Return
            If String.IsNullOrWhiteSpace(configuration.ReasoningParameterPath) Then Return

            JsonUtilities.SetPath(body, configuration.ReasoningParameterPath.Trim(), reasoningOverride.Trim())
        End Sub

        ''' <summary>
        ''' Returns the system prompt with the reasoning directive applied for modes SystemPrompt
        ''' and BodyAndSystemPrompt. The template must contain {value}; otherwise the prompt is
        ''' returned unchanged.
        ''' </summary>
        Private Shared Function EffectiveSystemPrompt(configuration As ModelConfiguration,
                                                       reasoningOverride As String) As String
            Dim systemPrompt As String = If(configuration.SystemPrompt, String.Empty)
            If Not configuration.ReasoningSelectionEnabled OrElse String.IsNullOrWhiteSpace(reasoningOverride) Then Return systemPrompt

            Dim mode As String = If(configuration.ReasoningMode, String.Empty).Trim()
            If Not mode.Equals("SystemPrompt", StringComparison.OrdinalIgnoreCase) AndAlso
               Not mode.Equals("BodyAndSystemPrompt", StringComparison.OrdinalIgnoreCase) Then Return systemPrompt

            Dim template As String = If(configuration.ReasoningSystemPromptTemplate, String.Empty)
            If template.IndexOf("{value}", StringComparison.OrdinalIgnoreCase) < 0 Then Return systemPrompt
            Dim directive As String = ReplaceReasoningTemplateValue(template, reasoningOverride.Trim())
            ' The default directive is built from the same template, so a prompt that already
            ' states the default level can be found and updated in place.
            Dim defaultDirective As String = ReplaceReasoningTemplateValue(template, configuration.ReasoningDefault)

            ' Enthält die Systemanweisung bereits die Standardanweisung, wird diese ersetzt;
            ' andernfalls wird die Anweisung der Systemanweisung vorangestellt.
            If Not String.IsNullOrWhiteSpace(defaultDirective) AndAlso
               systemPrompt.IndexOf(defaultDirective, StringComparison.OrdinalIgnoreCase) >= 0 Then
                ' Example: template "Reasoning: {value}", default "low", override "high" and
                ' prompt "Reasoning: low. Be brief." give "Reasoning: high. Be brief.". Every
                ' occurrence is replaced, ignoring case.
                Return Regex.Replace(systemPrompt, Regex.Escape(defaultDirective), directive, RegexOptions.IgnoreCase)
            End If
            ' When the prompt does not contain the default directive, the new directive is put in
            ' front: prompt "Be brief." becomes "Reasoning: high Be brief.". With an empty prompt,
            ' only the directive is returned.
            Return directive & If(String.IsNullOrWhiteSpace(systemPrompt), String.Empty, " " & systemPrompt.TrimStart())
        End Function

        ''' <summary>
        ''' Replaces every {value}, in any case, and trims the result. A null value inserts nothing,
        ''' so template "Level {value}" with null gives "Level".
        ''' </summary>
        Private Shared Function ReplaceReasoningTemplateValue(template As String, value As String) As String
            Return Regex.Replace(If(template, String.Empty), "\{value\}", If(value, String.Empty), RegexOptions.IgnoreCase).Trim()
        End Function

        ''' <summary>
        ''' Adds the API key under the configured header, with the optional scheme in front: header
        ''' Authorization with scheme Bearer gives "Bearer &lt;key&gt;". Nothing is added when the
        ''' key or the header name is blank. A name the request headers refuse is tried on the
        ''' content headers, which exist only if Content was assigned first; both POST paths assign
        ''' Content before calling this.
        ''' </summary>
        Private Shared Sub AddAuthentication(configuration As ModelConfiguration,
                                             request As HttpRequestMessage)
            Dim apiKey As String = configuration.EffectiveApiKey
            If String.IsNullOrWhiteSpace(apiKey) OrElse String.IsNullOrWhiteSpace(configuration.AuthHeader) Then Return
            Dim value As String = If(String.IsNullOrWhiteSpace(configuration.AuthScheme),
                                     apiKey, configuration.AuthScheme.Trim() & " " & apiKey)
            If Not request.Headers.TryAddWithoutValidation(configuration.AuthHeader.Trim(), value) AndAlso
               request.Content IsNot Nothing Then
                request.Content.Headers.TryAddWithoutValidation(configuration.AuthHeader.Trim(), value)
            End If
        End Sub

        ''' <summary>
        ''' Uses the same two-step header placement as AddAuthentication for each extra header. A
        ''' header rejected by both collections is skipped without error.
        ''' </summary>
        Private Shared Sub AddExtraHeaders(configuration As ModelConfiguration,
                                           request As HttpRequestMessage)
            For Each item In configuration.ExtraHeaders
                If Not request.Headers.TryAddWithoutValidation(item.Key, item.Value) AndAlso
                   request.Content IsNot Nothing Then
                    request.Content.Headers.TryAddWithoutValidation(item.Key, item.Value)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Nothing means "not configured": the key is left out of the body instead of being sent as
        ''' JSON null. An existing key is overwritten.
        ''' </summary>
        Private Shared Sub AddIfValue(body As IDictionary(Of String, Object),
                                      name As String,
                                      value As Object)
            If value IsNot Nothing Then body(name) = value
        End Sub

        Private Shared Sub ReportProgress(progress As IProgress(Of ModelRequestProgress),
                                          phase As ModelRequestPhase,
                                          message As String)
            If progress Is Nothing Then Return
            progress.Report(New ModelRequestProgress(phase, message))
        End Sub

        ''' <summary>
        ''' Parses replies from the integration endpoints. Text comes from top-level output_text or,
        ''' if that is blank, from the message items in the output list joined by blank lines.
        ''' Reasoning and thinking items contribute both their content and their summary.
        ''' </summary>
        Private Shared Function ParseIntegrationResponse(configuration As ModelConfiguration,
                                                         responseJson As String,
                                                         serializer As JavaScriptSerializer) As ModelResponse
            Dim root As Object
            Try
                root = serializer.DeserializeObject(responseJson)
            Catch ex As ArgumentException
                Throw New ModelCommunicationException("Der Integrations-Endpunkt hat kein gültiges JSON zurückgegeben.", ex)
            End Try

            If JsonUtilities.GetPath(root, "error") IsNot Nothing Then
                Throw New ModelCommunicationException("Der Integrations-Endpunkt hat einen Fehler gemeldet: " & ExtractError(responseJson))
            End If

            ' LMStudios REST-Integrationsendpunkt liefert seine finale Antwort als
            ' output + output_text; die OpenAI-Responses-API liefert ebenfalls output_text.
            Dim text As String = JsonUtilities.ValueToText(JsonUtilities.GetPath(root, "output_text"))
            Dim reasoning As String = String.Empty
            Dim outputItems As IList = TryCast(JsonUtilities.GetPath(root, "output"), IList)
            If outputItems IsNot Nothing Then
                Dim messages As New List(Of String)
                For Each item In outputItems
                    Dim itemType As String = JsonUtilities.ValueToText(JsonUtilities.GetPath(item, "type"))
                    Dim content As String = JsonUtilities.ValueToText(JsonUtilities.GetPath(item, "content"))
                    If itemType.Equals("message", StringComparison.OrdinalIgnoreCase) OrElse
                       itemType.Equals("output_text", StringComparison.OrdinalIgnoreCase) Then
                        If Not String.IsNullOrWhiteSpace(content) Then messages.Add(content.Trim())
                    ElseIf itemType.Equals("reasoning", StringComparison.OrdinalIgnoreCase) OrElse
                           itemType.Equals("thinking", StringComparison.OrdinalIgnoreCase) Then
                        reasoning = CombineReasoning(reasoning, content)
                        reasoning = CombineReasoning(reasoning, JsonUtilities.ValueToText(JsonUtilities.GetPath(item, "summary")))
                    End If
                Next
                ' output_text wins over the collected messages; the message list is used only when
                ' it is blank.
                If String.IsNullOrWhiteSpace(text) Then text = String.Join(Environment.NewLine & Environment.NewLine, messages)
            End If

            Dim status As String = JsonUtilities.ValueToText(JsonUtilities.GetPath(root, "status"))
            Dim incompleteReason As String = JsonUtilities.ValueToText(JsonUtilities.GetPath(root, "incomplete_details.reason"))
            ' Example: status "incomplete", or incomplete_details.reason "max_output_tokens",
            ' marks the output limit as reached.
            Dim outputLimitReached As Boolean = incompleteReason.IndexOf("token", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
                                                 status.Equals("incomplete", StringComparison.OrdinalIgnoreCase)
            Dim finalTextMissing As Boolean = False
            If String.IsNullOrWhiteSpace(text) Then
                If Not String.IsNullOrWhiteSpace(reasoning) Then
                    finalTextMissing = True
                    text = "_Das Modell hat Überlegungen, aber nach dem Plugin-Aufruf keinen separaten finalen Antworttext geliefert._" &
                           If(outputLimitReached, " Das Ausgabelimit wurde erreicht.", String.Empty)
                Else
                    ' The error embeds at most 2000 characters of the raw reply, so the user can
                    ' see what the server actually returned.
                    Throw New ModelCommunicationException(
                        "Der Plugin-/MCP-Aufruf wurde beantwortet, enthielt aber keinen finalen Nachrichtentext." & Environment.NewLine &
                        "Serverantwort (gekürzt):" & Environment.NewLine &
                        "```json" & Environment.NewLine & LimitText(responseJson, 2000) & Environment.NewLine & "```")
                End If
            End If

            ' Usage field names differ per mode. LMStudioIntegrations reports stats.input_tokens
            ' and stats.total_output_tokens; every other mode is read from usage.input_tokens and
            ' usage.output_tokens.
            Dim usageInput As String = If(configuration.WebSearchMode IsNot Nothing AndAlso
                                           configuration.WebSearchMode.Equals("LMStudioIntegrations", StringComparison.OrdinalIgnoreCase),
                                           "stats.input_tokens", "usage.input_tokens")
            Dim usageOutput As String = If(configuration.WebSearchMode IsNot Nothing AndAlso
                                            configuration.WebSearchMode.Equals("LMStudioIntegrations", StringComparison.OrdinalIgnoreCase),
                                            "stats.total_output_tokens", "usage.output_tokens")
            Return New ModelResponse() With {
                .Text = text.Trim(),
                .ReasoningText = reasoning.Trim(),
                .PromptTokens = JsonUtilities.ValueToNullableInteger(JsonUtilities.GetPath(root, usageInput)),
                .CompletionTokens = JsonUtilities.ValueToNullableInteger(JsonUtilities.GetPath(root, usageOutput)),
                .FinalTextMissing = finalTextMissing,
                .OutputLimitReached = outputLimitReached,
                .RawJson = responseJson
            }
        End Function

        ''' <summary>
        ''' Parses a complete chat reply through the profile's JSON paths. The primary text path is
        ''' read first; if that path itself names reasoning (it contains reasoning, thinking or
        ''' thought), its text is moved into reasoning. Fallback text paths are tried only when
        ''' there is neither text nor a generated file.
        ''' </summary>
        Private Shared Function ParseResponse(configuration As ModelConfiguration,
                                              responseJson As String,
                                              serializer As JavaScriptSerializer) As ModelResponse
            Dim root As Object
            Try
                root = serializer.DeserializeObject(responseJson)
            Catch ex As ArgumentException
                Throw New ModelCommunicationException("Der Server hat kein gültiges JSON zurückgegeben.", ex)
            End Try

            If JsonUtilities.GetPath(root, "error") IsNot Nothing Then
                Throw New ModelCommunicationException("Der Server hat einen Fehler gemeldet: " & ExtractError(responseJson))
            End If

            Dim usedTextPath As String = configuration.ResponseTextPath
            Dim text As String = JsonUtilities.ValueToText(JsonUtilities.GetPath(root, usedTextPath))
            ' ExtractReasoning collects every known reasoning field, whichever text path is
            ' configured.
            Dim reasoning As String = ExtractReasoning(root)

            If IsReasoningPath(usedTextPath) AndAlso Not String.IsNullOrWhiteSpace(text) Then
                reasoning = CombineReasoning(reasoning, text)
                text = String.Empty
            End If
            ' Files count as a valid reply on their own, so a response with files but no text does
            ' not throw.
            Dim files As List(Of ModelGeneratedFile) = ExtractGeneratedFiles(configuration, root)

            Dim finalTextMissing As Boolean = False
            Dim outputLimitReached As Boolean = False
            If String.IsNullOrWhiteSpace(text) AndAlso files.Count = 0 Then
                ' Fallback paths are tried in the profile's order. The primary path is skipped.
                ' Reasoning-like paths only add to reasoning and never become text. The first
                ' other path with non-blank text stops the loop.
                For Each fallbackPath In configuration.ResponseTextFallbackPaths
                    If fallbackPath.Equals(configuration.ResponseTextPath, StringComparison.OrdinalIgnoreCase) Then Continue For
                    Dim fallbackText As String = JsonUtilities.ValueToText(JsonUtilities.GetPath(root, fallbackPath))
                    If IsReasoningPath(fallbackPath) Then
                        reasoning = CombineReasoning(reasoning, fallbackText)
                        Continue For
                    End If
                    text = fallbackText
                    If Not String.IsNullOrWhiteSpace(text) Then
                        usedTextPath = fallbackPath
                        Exit For
                    End If
                Next
            End If

            ' Runs after the fallbacks, so think tags are removed from whichever path supplied the
            ' text. Example: "<think>check units</think>42 km" gives text "42 km", and reasoning
            ' gains "check units".
            ExtractEmbeddedReasoning(text, reasoning)

            If String.IsNullOrWhiteSpace(text) AndAlso files.Count = 0 Then
                ' Only choices[0].finish_reason is read here. It decides between the output-limit
                ' hint and the Finish-Reason suffix of the error.
                Dim finishReason As String = JsonUtilities.ValueToText(
                    JsonUtilities.GetPath(root, "choices[0].finish_reason"))
                ' Bei sehr großem Reasoning hat das Modell sein Token-Budget schon für die
                ' Überlegung verbraucht – der finale Antworttext ist dann abgeschnitten
                ' (finish_reason "length"/"MAX_TOKENS") bzw. bleibt leer. Statt eines irreführenden
                ' Hinweises zur JSON-Antwortstruktur wird ein aussagekräftiger Inhalt angezeigt.
                If Not String.IsNullOrWhiteSpace(reasoning) Then
                    finalTextMissing = True
                    outputLimitReached = finishReason.Equals("length", StringComparison.OrdinalIgnoreCase) OrElse
                                         finishReason.Equals("MAX_TOKENS", StringComparison.OrdinalIgnoreCase)
                    Dim limitSuffix As String = If(outputLimitReached,
                        " Das Ausgabelimit wurde erreicht; erhöhe `MaxOutputTokens` oder reduziere den Reasoning-Aufwand.", String.Empty)
                    text = "_Das Modell hat Überlegungen, aber keinen separaten finalen Antworttext geliefert._" & limitSuffix
                Else
                    Dim reason As String = If(String.IsNullOrWhiteSpace(finishReason), String.Empty, $" Finish-Reason: {finishReason}.")
                    Throw New ModelCommunicationException(
                        $"In den konfigurierten Antwortpfaden wurde kein Text gefunden.{reason}" & Environment.NewLine &
                        $"Primärpfad: {configuration.ResponseTextPath}" & Environment.NewLine &
                        "Serverantwort (gekürzt):" & Environment.NewLine &
                        "```json" & Environment.NewLine & LimitText(responseJson, 2000) & Environment.NewLine & "```")
                End If
            End If

            ' With files but no text, a count such as "[2 Datei(en) vom Modell empfangen]" becomes
            ' the text, so Text is never empty.
            If String.IsNullOrWhiteSpace(text) Then
                text = $"[{files.Count:N0} Datei(en) vom Modell empfangen]"
            Else
                text = text.Trim()
            End If

            Dim reasoningText As String = reasoning.Trim()
            ' Token counts come only from the profile's usage paths, not from provider defaults as
            ' in the streaming path.
            Dim response As New ModelResponse() With {
                .Text = text,
                .ReasoningText = reasoningText,
                .PromptTokens = JsonUtilities.ValueToNullableInteger(
                    JsonUtilities.GetPath(root, configuration.UsagePromptTokensPath)),
                .CompletionTokens = JsonUtilities.ValueToNullableInteger(
                    JsonUtilities.GetPath(root, configuration.UsageCompletionTokensPath)),
                .FinalTextMissing = finalTextMissing,
                .OutputLimitReached = outputLimitReached,
                .RawJson = responseJson
            }
            response.Files.AddRange(files)
            Return response
        End Function

        ''' <summary>
        ''' Collects every reasoning field present, in this order, and merges them with
        ''' CombineReasoning. A value already contained in what was collected is skipped, so a
        ''' server that repeats the same text under two names shows it once.
        ''' </summary>
        Private Shared Function ExtractReasoning(root As Object) As String
            Dim reasoning As String = String.Empty
            Dim paths() As String = {
                "choices[0].message.reasoning_content",
                "choices[0].message.reasoning",
                "choices[0].message.thinking",
                "choices[0].reasoning",
                "reasoning",
                "thinking"
            }
            For Each path In paths
                reasoning = CombineReasoning(reasoning,
                    JsonUtilities.ValueToText(JsonUtilities.GetPath(root, path)))
            Next
            Return reasoning
        End Function

        ''' <summary>
        ''' This is a substring test on the path, so both "choices[0].message.reasoning_content" and
        ''' "candidates[0].content.parts[0].thought" count as reasoning paths.
        ''' </summary>
        Private Shared Function IsReasoningPath(path As String) As Boolean
            Dim value As String = If(path, String.Empty)
            Return value.IndexOf("reasoning", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
                   value.IndexOf("thinking", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
                   value.IndexOf("thought", StringComparison.OrdinalIgnoreCase) >= 0
        End Function

        ''' <summary>
        ''' Merges two reasoning texts with a blank line between them, trimming both. An empty
        ''' addition returns the existing text as it was. An addition already contained in the
        ''' current text is dropped. Example: "A" and "B" give A, a blank line, then B; "A B" and
        ''' "B" give "A B".
        ''' </summary>
        Private Shared Function CombineReasoning(existing As String, addition As String) As String
            Dim value As String = If(addition, String.Empty).Trim()
            If value.Length = 0 Then Return If(existing, String.Empty)

            Dim current As String = If(existing, String.Empty).Trim()
            If current.Length = 0 Then Return value
            If current.IndexOf(value, StringComparison.Ordinal) >= 0 Then Return current
            Return current & Environment.NewLine & Environment.NewLine & value
        End Function

        ''' <summary>
        ''' Moves every complete think, thinking or reasoning block out of the content into
        ''' reasoning, then removes the blocks and trims. Opening and closing tag names need not
        ''' match. The lazy match keeps two blocks separate instead of swallowing the text between
        ''' them.
        ''' </summary>
        Private Shared Sub ExtractEmbeddedReasoning(ByRef content As String, ByRef reasoning As String)
            If String.IsNullOrWhiteSpace(content) Then Return

            Const pattern As String = "<(?:think|thinking|reasoning)>\s*(?<text>[\s\S]*?)\s*</(?:think|thinking|reasoning)>"
            For Each found As Match In Regex.Matches(content, pattern, RegexOptions.IgnoreCase)
                reasoning = CombineReasoning(reasoning, found.Groups("text").Value)
            Next
            content = Regex.Replace(content, pattern, String.Empty, RegexOptions.IgnoreCase).Trim()
        End Sub

        ''' <summary>
        ''' Reads generated files from ResponseFilesPath, which may point at a list or at a single
        ''' value. Each item needs inline data or a URL; items with neither are skipped but still
        ''' advance the index, so names and error numbers follow the item's position in the server's
        ''' list.
        ''' </summary>
        Private Shared Function ExtractGeneratedFiles(configuration As ModelConfiguration,
                                                      root As Object) As List(Of ModelGeneratedFile)
            Dim result As New List(Of ModelGeneratedFile)
            If String.IsNullOrWhiteSpace(configuration.ResponseFilesPath) Then Return result

            Dim generatedFiles = JsonUtilities.GetPath(root, configuration.ResponseFilesPath)
            If generatedFiles Is Nothing Then Return result
            Dim sourceList As IList = TryCast(generatedFiles, IList)
            ' A single value is wrapped in a list, so the loop handles both shapes.
            If sourceList Is Nothing Then sourceList = New ArrayList From {generatedFiles}

            Dim index As Integer = 0
            For Each item In sourceList
                index += 1
                Dim dataText As String = ReadRelativeText(item, configuration.ResponseFileDataPath)
                Dim sourceUrl As String = ReadRelativeText(item, configuration.ResponseFileUrlPath)
                If String.IsNullOrWhiteSpace(dataText) AndAlso String.IsNullOrWhiteSpace(sourceUrl) Then Continue For

                Dim mimeType As String = ReadRelativeText(item, configuration.ResponseFileMimeTypePath)
                Dim fileName As String = ReadRelativeText(item, configuration.ResponseFileNamePath)
                Dim data() As Byte = Array.Empty(Of Byte)()
                If Not String.IsNullOrWhiteSpace(dataText) Then
                    ' Inline data may be plain Base64 or a data URL. For a data URL without a
                    ' separate MIME field, the type is taken from the data URL header.
                    data = DecodeFileData(dataText, mimeType)
                    If String.IsNullOrWhiteSpace(mimeType) AndAlso
                       dataText.StartsWith("data:", StringComparison.OrdinalIgnoreCase) Then
                        mimeType = DataUriMimeType(dataText)
                    End If
                    If data.Length > configuration.MaxFileBytes Then
                        Throw New ModelCommunicationException(
                            $"Rückgabedatei {index} ist größer als MaxFileBytes={configuration.MaxFileBytes:N0}.")
                    End If
                End If
                If String.IsNullOrWhiteSpace(mimeType) Then mimeType = "application/octet-stream"
                If String.IsNullOrWhiteSpace(fileName) Then
                    ' Example: the third item with MIME image/png and no name becomes
                    ' "model-file-003.png". Types not in ExtensionForMimeType get ".bin".
                    fileName = "model-file-" & index.ToString("000", CultureInfo.InvariantCulture) & ExtensionForMimeType(mimeType)
                End If

                result.Add(New ModelGeneratedFile() With {
                    .FileName = fileName,
                    .MimeType = mimeType,
                    .Data = data,
                    .SourceUrl = sourceUrl
                })
            Next
            Return result
        End Function

        ''' <summary>
        ''' An empty relative path means the item itself is the value, for example a list of plain
        ''' Base64 strings.
        ''' </summary>
        Private Shared Function ReadRelativeText(item As Object,
                                                 path As String) As String
            If String.IsNullOrWhiteSpace(path) Then
                Return JsonUtilities.ValueToText(item)
            End If
            Return JsonUtilities.ValueToText(JsonUtilities.GetPath(item, path))
        End Function

        ''' <summary>
        ''' For a data URL, everything up to the first comma is dropped and the rest is decoded as
        ''' Base64. Invalid Base64 becomes a ModelCommunicationException.
        ''' </summary>
        Private Shared Function DecodeFileData(value As String,
                                               mimeType As String) As Byte()
            Dim text As String = value.Trim()
            If text.StartsWith("data:", StringComparison.OrdinalIgnoreCase) Then
                Dim commaIndex As Integer = text.IndexOf(","c)
                If commaIndex < 0 Then Throw New ModelCommunicationException("Eine Rückgabedatei enthält eine ungültige Data-URL.")
                text = text.Substring(commaIndex + 1)
            End If
            Try
                Return Convert.FromBase64String(text)
            Catch ex As FormatException
                Throw New ModelCommunicationException("Eine Rückgabedatei enthält keine gültigen Base64-Daten.", ex)
            End Try
        End Function

        ''' <summary>
        ''' Example: "data:image/png;base64,…" has its ";" at index 14, so Substring(5, 9) gives
        ''' "image/png". Without a ";", or with an empty type as in "data:;…", the result is empty,
        ''' and ExtractGeneratedFiles then uses application/octet-stream.
        ''' </summary>
        Private Shared Function DataUriMimeType(value As String) As String
            Dim separator As Integer = value.IndexOf(";"c)
            If separator <= 5 Then Return String.Empty
            Return value.Substring(5, separator - 5)
        End Function

        Private Shared Function ExtensionForMimeType(mimeType As String) As String
            Select Case If(mimeType, String.Empty).ToLowerInvariant()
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
        ''' Builds a short error text from the first non-blank of error.message, message, detail and
        ''' error, capped at 800 characters. If the body is not JSON, the raw body is used instead,
        ''' with line breaks turned into spaces and the same cap.
        ''' </summary>
        Private Shared Function ExtractError(responseJson As String) As String
            If String.IsNullOrWhiteSpace(responseJson) Then Return "Leere Fehlerantwort des Servers."
            Try
                Dim serializer As New JavaScriptSerializer()
                Dim root As Object = serializer.DeserializeObject(responseJson)
                For Each path As String In {"error.message", "message", "detail", "error"}
                    Dim value As String = JsonUtilities.ValueToText(JsonUtilities.GetPath(root, path))
                    If Not String.IsNullOrWhiteSpace(value) Then Return LimitText(value, 800)
                Next
            Catch ex As ArgumentException
            End Try
            Return LimitText(responseJson.Replace(vbCr, " ").Replace(vbLf, " "), 800)
        End Function

        ''' <summary>
        ''' Cuts the text to maximumLength and marks the cut with " …", so the result can be two
        ''' characters longer than the limit.
        ''' </summary>
        Private Shared Function LimitText(value As String, maximumLength As Integer) As String
            If value.Length <= maximumLength Then Return value
            Return value.Substring(0, maximumLength) & " …"
        End Function

        ''' <summary>
        ''' Sends a one-line test prompt through the normal, non-streaming path with integrations
        ''' off and no reasoning value. Success means HTTP success, a non-empty body, valid JSON and
        ''' no "error" field. The answer text itself is not checked.
        ''' </summary>
        Public Async Function TestConnectionAsync(configuration As ModelConfiguration,
                                                  cancellationToken As CancellationToken) As Task
            If configuration Is Nothing Then Throw New ArgumentNullException(NameOf(configuration))

            Dim testTurns As New List(Of ChatTurn) From {
                New ChatTurn(ChatRole.User, "Antworte ausschließlich mit OK.", Nothing)
            }
            Dim answer As String = Await SendRequestAsync(configuration, testTurns, Nothing, Nothing, cancellationToken, False).ConfigureAwait(False)
            If String.IsNullOrWhiteSpace(answer) Then
                Throw New ModelCommunicationException("Der Endpunkt hat erfolgreich geantwortet, aber keinen Inhalt geliefert.")
            End If

            Dim serializer As New JavaScriptSerializer() With {.MaxJsonLength = MaximumResponseCharacters}
            Try
                Dim root As Object = serializer.DeserializeObject(answer)
                If JsonUtilities.GetPath(root, "error") IsNot Nothing Then
                    Throw New ModelCommunicationException("Der Server hat einen Fehler gemeldet: " & ExtractError(answer))
                End If
            Catch ex As ModelCommunicationException
                Throw
            Catch ex As ArgumentException
                Throw New ModelCommunicationException("Der Endpunkt wurde erreicht, hat aber kein gültiges JSON zurückgegeben.", ex)
            End Try
        End Function

        ''' <summary>
        ''' Performs one complete, non-streaming POST and returns the raw body text without parsing
        ''' it. Endpoint and body come from the integration builders when enableIntegrations is set,
        ''' otherwise from the provider builders. A failing status becomes "HTTP &lt;code&gt;
        ''' (&lt;reason&gt;): &lt;details&gt;", the format the fallback detectors search.
        ''' </summary>
        Private Async Function SendRequestAsync(configuration As ModelConfiguration,
                                                turns As IReadOnlyCollection(Of ChatTurn),
                                                progress As IProgress(Of ModelRequestProgress),
                                                reasoningOverride As String,
                                                cancellationToken As CancellationToken,
                                                Optional enableIntegrations As Boolean = False) As Task(Of String)
            If configuration Is Nothing Then Throw New ArgumentNullException(NameOf(configuration))
            If turns Is Nothing Then Throw New ArgumentNullException(NameOf(turns))
            ' AddAuthentication skips blank keys, so a header name without a key would send no
            ' authentication at all. Failing here gives a clear profile error before any request
            ' is made.
            If Not String.IsNullOrWhiteSpace(configuration.AuthHeader) AndAlso
               String.IsNullOrWhiteSpace(configuration.EffectiveApiKey) Then
                Throw New ModelCommunicationException(
                    $"Im Profil '{configuration.DisplayName}' ist der Authentifizierungsheader '{configuration.AuthHeader}' gesetzt, aber kein API-Key verfügbar. Prüfe WELDENOR KI Key, ApiKeyEnvironment oder ApiKey.")
            End If

            ReportProgress(progress, ModelRequestPhase.Preparing,
                           If(enableIntegrations, "Prompt, Kontext und Plugin-/MCP-Integration werden vorbereitet.",
                                                  "Prompt, Kontext und Parameter werden vorbereitet."))

            Dim endpoint As String = If(enableIntegrations,
                                        BuildIntegrationEndpoint(configuration),
                                        BuildEndpoint(configuration))
            Dim body As Dictionary(Of String, Object) = If(enableIntegrations,
                                                           BuildIntegrationBody(configuration, turns),
                                                           If(configuration.IsGemini,
                                                              BuildGeminiBody(configuration, turns, reasoningOverride),
                                                              BuildOpenAiBody(configuration, turns, reasoningOverride)))
            ' The order of body edits is: provider body, ExtraBody, reasoning parameter, forced
            ' stream flag, then OutputTokenPolicy.FinalizeBody last, so the final token-limit step
            ' sees every earlier change.
            ApplyExtraBody(configuration, body)
            ' Der Reasoning-Body-Parameter wird nach ExtraBody gesetzt und hat damit Vorrang;
            ' bei Integrationsaufrufen entfällt er.
            If Not enableIntegrations Then ApplyReasoningBodyOverride(configuration, body, reasoningOverride)
            If enableIntegrations Then
                ' Integrationsantworten werden komplett verarbeitet, da Tool-Aufrufe,
                ' Quellen und finale Nachricht erst vollständig vorliegen müssen.
                body("stream") = False
            End If
            OutputTokenPolicy.FinalizeBody(body, configuration.MaxOutputTokens, configuration.Endpoint, configuration.Model, configuration.MaxTokensParameter)

            Dim serializer As New JavaScriptSerializer() With {.MaxJsonLength = MaximumResponseCharacters}
            Dim encodedBody As String = serializer.Serialize(body)

            ' A fresh handler and client are created per request, with GZip and Deflate decoding,
            ' so the profile's timeout applies to this client only.
            Using handler As New HttpClientHandler() With {
                    .AutomaticDecompression = DecompressionMethods.GZip Or DecompressionMethods.Deflate
                  }
                Using client As New HttpClient(handler)
                    ' When this timeout fires, the call ends in a TaskCanceledException while the
                    ' caller's token is not cancelled; that is how the timeout case is told apart
                    ' from a user abort below.
                    client.Timeout = TimeSpan.FromSeconds(configuration.TimeoutSeconds)
                    Using request As New HttpRequestMessage(HttpMethod.Post, endpoint)
                        ' Auch bei expliziter Streamausgabe weiterhin eine komplette JSON-
                        ' Antwort anfordern. Der Live-Übertragungspfad wird bei Gemini bzw.
                        ' SSE-fähigen OpenAI-kompatiblen Endpunkten gesondert angefragt.
                        request.Headers.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json"))
                        request.Content = New StringContent(encodedBody, Encoding.UTF8, "application/json")
                        AddAuthentication(configuration, request)
                        AddExtraHeaders(configuration, request)
                        ReportProgress(progress, ModelRequestPhase.WaitingForResponse,
                                       If(enableIntegrations, "Anfrage übertragen – Modell und Plugin führen die Aufgabe aus.",
                                                              "Anfrage übertragen – das Modell berechnet die Antwort."))

                        Dim response As HttpResponseMessage
                        Try
                            ' ResponseHeadersRead returns once the headers arrive; the body is
                            ' then read completely by ReadAsStringAsync below.
                            response = Await client.SendAsync(request, HttpCompletionOption.ResponseHeadersRead,
                                                              cancellationToken).ConfigureAwait(False)
                        Catch ex As TaskCanceledException When Not cancellationToken.IsCancellationRequested
                            Throw New ModelCommunicationException(
                                $"Zeitüberschreitung nach {configuration.TimeoutSeconds} Sekunden.", ex)
                        Catch ex As OperationCanceledException
                            Throw
                        Catch ex As HttpRequestException
                            Throw New ModelCommunicationException(
                                $"Der Endpunkt konnte nicht erreicht werden: {ex.Message}", ex)
                        End Try

                        Using response
                            ReportProgress(progress, ModelRequestPhase.Receiving,
                                           "Serverantwort wird empfangen.")
                            Dim answer As String = Await response.Content.ReadAsStringAsync().ConfigureAwait(False)
                            ' Replies longer than MaximumResponseCharacters are rejected before
                            ' any parsing.
                            If answer.Length > MaximumResponseCharacters Then
                                Throw New ModelCommunicationException("Die Modellantwort überschreitet das Sicherheitslimit von 64 MB.")
                            End If
                            ' Error bodies go through ExtractError, so the exception holds the
                            ' server's message rather than the full body.
                            If Not response.IsSuccessStatusCode Then
                                Dim details As String = ExtractError(answer)
                                Throw New ModelCommunicationException(
                                    $"HTTP {CInt(response.StatusCode)} ({response.ReasonPhrase}): {details}")
                            End If
                            Return answer
                        End Using
                    End Using
                End Using
            End Using
        End Function

        ''' <summary>
        ''' Streaming counterpart of SendRequestAsync that also parses. It posts with streaming
        ''' enabled, reads server-sent events line by line, merges each event into a StreamingState
        ''' and reports live text. Statuses typical for "streaming not supported", and a body that
        ''' is neither event data nor a parseable reply, raise StreamingUnavailableException so
        ''' SendAsync can fall back.
        ''' </summary>
        Private Async Function SendStreamingAsync(configuration As ModelConfiguration,
                                                  turns As IReadOnlyCollection(Of ChatTurn),
                                                  progress As IProgress(Of ModelRequestProgress),
                                                  reasoningOverride As String,
                                                  streamProgress As IProgress(Of ModelStreamUpdate),
                                                  cancellationToken As CancellationToken) As Task(Of ModelResponse)
            If configuration Is Nothing Then Throw New ArgumentNullException(NameOf(configuration))
            If turns Is Nothing Then Throw New ArgumentNullException(NameOf(turns))
            If Not String.IsNullOrWhiteSpace(configuration.AuthHeader) AndAlso
               String.IsNullOrWhiteSpace(configuration.EffectiveApiKey) Then
                Throw New ModelCommunicationException(
                    $"Im Profil '{configuration.DisplayName}' ist der Authentifizierungsheader '{configuration.AuthHeader}' gesetzt, aber kein API-Key verfügbar. Prüfe WELDENOR KI Key, ApiKeyEnvironment oder ApiKey.")
            End If

            ReportProgress(progress, ModelRequestPhase.Preparing,
                           "Prompt, Kontext und Streaming-Parameter werden vorbereitet.")

            Dim endpoint As String = BuildStreamingEndpoint(configuration)
            Dim body As Dictionary(Of String, Object) = If(configuration.IsGemini,
                BuildGeminiBody(configuration, turns, reasoningOverride),
                BuildOpenAiBody(configuration, turns, reasoningOverride))
            ApplyExtraBody(configuration, body)
            ApplyReasoningBodyOverride(configuration, body, reasoningOverride)
            ' OpenAI-style servers need "stream": true in the body. Gemini gets streaming from the
            ' :streamGenerateContent URL and alt=sse, so its body is left unchanged.
            If Not configuration.IsGemini Then body("stream") = True
            OutputTokenPolicy.FinalizeBody(body, configuration.MaxOutputTokens, configuration.Endpoint, configuration.Model, configuration.MaxTokensParameter)

            Dim serializer As New JavaScriptSerializer() With {.MaxJsonLength = MaximumResponseCharacters}
            Dim encodedBody As String = serializer.Serialize(body)

            Try
                Using handler As New HttpClientHandler() With {
                        .AutomaticDecompression = DecompressionMethods.GZip Or DecompressionMethods.Deflate
                      }
                    Using client As New HttpClient(handler)
                        client.Timeout = TimeSpan.FromSeconds(configuration.TimeoutSeconds)
                        Using request As New HttpRequestMessage(HttpMethod.Post, endpoint)
                            request.Headers.Accept.Add(New MediaTypeWithQualityHeaderValue("text/event-stream"))
                            request.Content = New StringContent(encodedBody, Encoding.UTF8, "application/json")
                            AddAuthentication(configuration, request)
                            AddExtraHeaders(configuration, request)
                            ReportProgress(progress, ModelRequestPhase.WaitingForResponse,
                                           "Anfrage übertragen – das Modell berechnet die ersten Textteile.")

                            Dim httpResponse As HttpResponseMessage = Await client.SendAsync(request,
                                                                                             HttpCompletionOption.ResponseHeadersRead,
                                                                                             cancellationToken).ConfigureAwait(False)

                            Using httpResponse
                                If Not httpResponse.IsSuccessStatusCode Then
                                    Dim errorPayload As String = Await httpResponse.Content.ReadAsStringAsync().ConfigureAwait(False)
                                    Dim details As String = ExtractError(errorPayload)
                                    If IsStreamingCompatibilityStatus(httpResponse.StatusCode) Then
                                        Throw New StreamingUnavailableException(
                                            $"HTTP {CInt(httpResponse.StatusCode)} ({httpResponse.ReasonPhrase}): {details}")
                                    End If
                                    Throw New ModelCommunicationException(
                                        $"HTTP {CInt(httpResponse.StatusCode)} ({httpResponse.ReasonPhrase}): {details}")
                                End If

                                ReportProgress(progress, ModelRequestPhase.Receiving,
                                               "Antworttext wird live empfangen und angezeigt.")
                                ' rawEventBuffer keeps non-event lines in case the server ignored
                                ' streaming and sent ordinary JSON; eventData gathers the data
                                ' lines of the current event.
                                Dim state As New StreamingState()
                                Dim rawEventBuffer As New StringBuilder()
                                Dim eventData As New StringBuilder()
                                Using contentStream = Await httpResponse.Content.ReadAsStreamAsync().ConfigureAwait(False)
                                    ' The reader decodes UTF-8 but honours a byte order mark if
                                    ' the server sends one.
                                    Using reader As New IO.StreamReader(contentStream, Encoding.UTF8, True)
                                        Do
                                            Dim line As String = Await ReadLineWithCancellationAsync(reader, cancellationToken).ConfigureAwait(False)
                                            ' End of stream also ends the last event, so a final
                                            ' event without a trailing blank line is still
                                            ' processed.
                                            If line Is Nothing Then
                                                ProcessPendingStreamEvent(configuration, eventData, serializer, state, streamProgress)
                                                Exit Do
                                            End If

                                            If line.Length = 0 Then
                                                ' Eine leere Zeile beendet ein SSE-Ereignis. Kommentare
                                                ' (`: ...`) beginnen keine Datenfolge.
                                                ProcessPendingStreamEvent(configuration, eventData, serializer, state, streamProgress)
                                                Continue Do
                                            End If

                                            ' Several data lines of one event are joined with a
                                            ' line feed, and the whitespace after "data:" is
                                            ' dropped. Example: "data: {"a":1}" adds {"a":1} to
                                            ' eventData.
                                            If line.StartsWith("data:", StringComparison.OrdinalIgnoreCase) Then
                                                If eventData.Length > 0 Then eventData.Append(vbLf)
                                                eventData.Append(line.Substring(5).TrimStart())
                                            ElseIf line.StartsWith(":", StringComparison.Ordinal) OrElse eventData.Length > 0 Then
                                                Continue Do
                                            Else
                                                rawEventBuffer.AppendLine(line)
                                            End If
                                        Loop
                                    End Using
                                End Using

                                ' No data events means the server answered without event
                                ' streaming. The collected lines are parsed as one complete reply
                                ' with ParseResponse, shown once and finished here, including file
                                ' downloads.
                                If state.DataEventCount = 0 Then
                                    Dim completePayload As String = rawEventBuffer.ToString().Trim()
                                    If completePayload.Length = 0 Then
                                        Throw New StreamingUnavailableException("Der Server hat weder SSE-Ereignisse noch eine vollständige JSON-Antwort geliefert.")
                                    End If
                                    If completePayload.Length > MaximumResponseCharacters Then
                                        Throw New ModelCommunicationException("Die Modellantwort überschreitet das Sicherheitslimit von 64 MB.")
                                    End If

                                    ' Manche OpenAI-kompatiblen Endpunkte ignorieren stream=true und
                                    ' liefern eine normale vollständige JSON-Antwort.
                                    Try
                                        Dim fallbackResponse As ModelResponse = ParseResponse(configuration,
                                                                                             completePayload,
                                                                                             serializer)
                                        ReportStreamUpdate(streamProgress,
                                                          fallbackResponse.Text,
                                                          fallbackResponse.ReasoningText)
                                        Await DownloadRemoteFilesAsync(configuration, fallbackResponse, cancellationToken).ConfigureAwait(False)
                                        ReportProgress(progress, ModelRequestPhase.Completed, "Antwort ist vollständig verarbeitet; der Endpunkt lieferte sie ohne einzelne Textteile.")
                                        Return fallbackResponse
                                    Catch ex As ModelCommunicationException
                                        ' A failure here means the body was neither usable event
                                        ' data nor a valid reply. It is turned into a streaming
                                        ' rejection, so SendAsync can retry in complete mode
                                        ' instead of showing a parse error.
                                        Throw New StreamingUnavailableException(ex.Message)
                                    End Try
                                End If

                                ' Forced update, so the last throttled events are shown before
                                ' parsing starts. Afterwards the cleaned final text is reported
                                ' once more.
                                ReportStreamState(configuration, state, streamProgress, True)
                                ReportProgress(progress, ModelRequestPhase.Parsing,
                                               "Live-Antwort wird abschließend ausgewertet und formatiert.")
                                Dim response As ModelResponse = BuildStreamingResponse(configuration, state)
                                ReportStreamUpdate(streamProgress, response.Text, response.ReasoningText)
                                ReportProgress(progress, ModelRequestPhase.Completed, "Antwort ist vollständig verarbeitet.")
                                Return response
                            End Using
                        End Using
                    End Using
                End Using
            Catch ex As TaskCanceledException When Not cancellationToken.IsCancellationRequested
                ' A timeout is told apart from user cancellation by the caller's token, as in
                ' SendRequestAsync.
                Throw New ModelCommunicationException(
                    $"Zeitüberschreitung nach {configuration.TimeoutSeconds} Sekunden.", ex)
            Catch ex As OperationCanceledException
                Throw
            Catch ex As StreamingUnavailableException
                ' The class's own exception types pass through unchanged, so SendAsync can still
                ' recognise a streaming rejection.
                Throw
            Catch ex As ModelCommunicationException
                Throw
            Catch ex As HttpRequestException
                Throw New ModelCommunicationException(
                    $"Der Endpunkt konnte nicht erreicht werden: {ex.Message}", ex)
            Catch ex As IO.IOException
                ' An IOException while reading the stream, such as a dropped connection, becomes a
                ' ModelCommunicationException, so a broken stream is not treated as complete.
                Throw New ModelCommunicationException("Der Antwortstream wurde vorzeitig unterbrochen: " & ex.Message, ex)
            End Try
        End Function

        ''' <summary>
        ''' Lets a line read stop waiting when the token is cancelled, by racing the read against an
        ''' infinite delay tied to a linked token source.
        ''' </summary>
        Private Shared Async Function ReadLineWithCancellationAsync(reader As IO.StreamReader,
                                                                    cancellationToken As CancellationToken) As Task(Of String)
            Dim readTask As Task(Of String) = reader.ReadLineAsync()
            ' With a token that can never be cancelled the race is not needed, and the read is
            ' awaited directly.
            If Not cancellationToken.CanBeCanceled Then
                Return Await readTask.ConfigureAwait(False)
            End If

            ' ReadLineAsync besitzt keine Cancel-Überladung; das Warten wird deshalb
            ' über eine Abbruch-Task beendet.
            Using delayCts As CancellationTokenSource = CancellationTokenSource.CreateLinkedTokenSource(cancellationToken)
                Dim cancellationTask = Task.Delay(Timeout.Infinite, delayCts.Token)
                ' Task.WhenAny returns the first finished task without throwing. A cancelled delay
                ' therefore has to be turned into an exception explicitly below.
                Dim completed = Await Task.WhenAny(readTask, cancellationTask).ConfigureAwait(False)
                ' Ends the delay for this line, so neither it nor its registration outlives the read.
                delayCts.Cancel()
                ' The delay can only finish first when the caller's token is cancelled, so
                ' ThrowIfCancellationRequested then raises OperationCanceledException.
                If Not ReferenceEquals(completed, readTask) Then cancellationToken.ThrowIfCancellationRequested()
            End Using
            ' Reached only when the read finished first, so this await returns its result, or
            ' rethrows its exception, without waiting.
            Return Await readTask.ConfigureAwait(False)
        End Function

        ''' <summary>
        ''' Replaces every PDF attachment of a user turn with one JPEG attachment per rendered page,
        ''' keeping other attachments and their order. Turns without PDFs, and non-user turns, are
        ''' reused unchanged. Changed turns are rebuilt as new ChatTurn objects, so the caller's
        ''' turns are not modified.
        ''' </summary>
        Private Shared Async Function ConvertPdfAttachmentsToPageImagesAsync(configuration As ModelConfiguration,
                                                                             turns As IEnumerable(Of ChatTurn),
                                                                             cancellationToken As CancellationToken) As Task(Of IReadOnlyCollection(Of ChatTurn))
            Dim result As New List(Of ChatTurn)
            For Each turn In turns
                If turn.Role <> ChatRole.User OrElse Not turn.Attachments.Any(AddressOf IsPdfAttachment) Then
                    result.Add(turn)
                    Continue For
                End If

                Dim convertedAttachments As New List(Of ChatAttachment)
                For Each attachment In turn.Attachments
                    If Not IsPdfAttachment(attachment) Then
                        convertedAttachments.Add(attachment)
                        Continue For
                    End If
                    ' The size limit is checked on the PDF before it is rendered.
                    ValidateAttachmentSize(configuration, attachment)
                    Dim pages As IReadOnlyList(Of RenderedPdfPage) = Await PdfPageImageRenderer.RenderAsync(attachment.Data, cancellationToken).ConfigureAwait(False)
                    ' Example: "Bericht.pdf" with 12 pages gives "Bericht-Seite-001.jpg" through
                    ' "Bericht-Seite-012.jpg". A missing name gives the prefix "PDF".
                    Dim originName As String = IO.Path.GetFileNameWithoutExtension(attachment.FileName)
                    If String.IsNullOrWhiteSpace(originName) Then originName = "PDF"
                    For Each page In pages
                        convertedAttachments.Add(New ChatAttachment($"{originName}-Seite-{page.PageNumber:000}.jpg", "image/jpeg", page.Data))
                    Next
                Next
                result.Add(New ChatTurn(turn.Role, turn.Content, convertedAttachments))
            Next
            Return result
        End Function

        ''' <summary>
        ''' Fetches data, one file after another, for generated files that came only as URLs; files
        ''' with inline data are left alone. A bad URL, a failing download or an oversize file
        ''' aborts with an exception.
        ''' </summary>
        Private Async Function DownloadRemoteFilesAsync(configuration As ModelConfiguration,
                                                        response As ModelResponse,
                                                        cancellationToken As CancellationToken) As Task
            Dim pending = response.Files.Where(Function(file) file.Data.Length = 0 AndAlso
                                                 Not String.IsNullOrWhiteSpace(file.SourceUrl)).ToList()
            If pending.Count = 0 Then Return

            Dim allowedBase As Uri = Nothing
            ' The normal endpoint defines the origin that may receive credentials. If it cannot be
            ' parsed, allowedBase stays Nothing and no file request gets authentication.
            Uri.TryCreate(BuildEndpoint(configuration), UriKind.Absolute, allowedBase)

            Using client As New HttpClient()
                client.Timeout = TimeSpan.FromSeconds(configuration.TimeoutSeconds)
                For Each file In pending
                    Dim fileUri As Uri = Nothing
                    If Not Uri.TryCreate(file.SourceUrl, UriKind.Absolute, fileUri) OrElse
                       Not ((fileUri.Scheme = Uri.UriSchemeHttp) OrElse (fileUri.Scheme = Uri.UriSchemeHttps)) Then
                        Throw New ModelCommunicationException("Ungültige URL einer Rückgabedatei: " & file.SourceUrl)
                    End If

                    Using request As New HttpRequestMessage(HttpMethod.Get, fileUri)
                        ' Origin means scheme plus host and port; the path is not compared.
                        If allowedBase IsNot Nothing AndAlso
                           fileUri.Scheme.Equals(allowedBase.Scheme, StringComparison.OrdinalIgnoreCase) AndAlso
                           fileUri.Authority.Equals(allowedBase.Authority, StringComparison.OrdinalIgnoreCase) Then
                            ' Konfigurierte Header und API-Key nur an den gleichen Ursprung senden;
                            ' fremde CDN-URLs enthalten üblicherweise eigene Signaturen.
                            AddAuthentication(configuration, request)
                            AddExtraHeaders(configuration, request)
                        End If

                        Using fileResponse = Await client.SendAsync(request, HttpCompletionOption.ResponseContentRead,
                                                                    cancellationToken).ConfigureAwait(False)
                            If Not fileResponse.IsSuccessStatusCode Then
                                Throw New ModelCommunicationException(
                                    $"Rückgabedatei konnte nicht geladen werden: HTTP {CInt(fileResponse.StatusCode)} ({fileResponse.ReasonPhrase}).")
                            End If
                            Dim content() As Byte = Await fileResponse.Content.ReadAsByteArrayAsync().ConfigureAwait(False)
                            ' The size limit is applied after the download, as it is for inline
                            ' files in ExtractGeneratedFiles.
                            If content.Length > configuration.MaxFileBytes Then
                                Throw New ModelCommunicationException(
                                    $"Rückgabedatei '{file.FileName}' ist größer als MaxFileBytes={configuration.MaxFileBytes:N0}.")
                            End If
                            ' The downloaded bytes, and the server's media type when one is sent,
                            ' replace the values on the file object, so the caller sees them in
                            ' response.Files.
                            file.Data = content
                            If fileResponse.Content.Headers.ContentType IsNot Nothing Then
                                file.MimeType = fileResponse.Content.Headers.ContentType.MediaType
                            End If
                        End Using
                    End Using
                Next
            End Using
        End Function
    End Class
End Namespace
