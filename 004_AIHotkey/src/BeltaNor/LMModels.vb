' Holds model definitions read from lm.aspikey.ini and picks which ones the app offers and uses.
' Each LMModelDefinition carries raw settings and derives availability, transcription type,
' locality and the API key from them. LMModelCatalog keeps the whole list with the top-level
' DefaultModel, filters it into sorted text or transcription lists, and resolves a user reference
' to one definition. Text resolution falls back to DefaultModel and then to the first model, while
' transcription resolution has no fallback.
Imports System.Collections.Generic
Imports System.Linq
Imports Newtonsoft.Json.Linq

Namespace BeltaNor
    ''' <summary>
    ''' Eine Modelldefinition aus lm.aspikey.ini.
    ''' </summary>
    Public NotInheritable Class LMModelDefinition

        Public Property SectionName As String = String.Empty

        Public Property DisplayName As String = String.Empty

        ''' <summary>
        ''' Defaults to False while Tested defaults to True, so a model counts as available only
        ''' once Enabled is set.
        ''' </summary>
        Public Property Enabled As Boolean

        ''' <summary>
        ''' Nur Tested=True wird von AI-Hotkey zur Auswahl angeboten.
        ''' </summary>
        Public Property Tested As Boolean = True

        Public Property Provider As String = "OpenAICompatible"

        Public Property ModelType As String = "TextGeneration"

        Public Property Endpoint As String = String.Empty

        Public Property ModelId As String = String.Empty

        Public Property Language As String = String.Empty

        Public Property ApiKey As String = String.Empty

        Public Property ApiKeyEnvironment As String = String.Empty

        Public Property WeldenorKiKey As String = String.Empty

        Public Property AuthHeader As String = "Authorization"

        Public Property AuthScheme As String = "Bearer"

        Public Property SystemPrompt As String = String.Empty

        ''' <summary>
        ''' The sampling values are nullable so an absent setting can be told apart from an explicit
        ''' zero.
        ''' </summary>
        Public Property Temperature As Double?

        Public Property TopP As Double?

        Public Property TopK As Integer?

        Public Property FrequencyPenalty As Double?

        Public Property PresencePenalty As Double?

        Public Property MaxOutputTokens As Integer = 1024

        Public Property MaxTokensParameter As String = "max_tokens"

        Public Property TimeoutSeconds As Integer = 120

        Public Property ResponseTextPath As String = String.Empty

        Public Property ResponseTextFallbackPaths As New List(Of String)()

        Public Property UsagePromptTokensPath As String = String.Empty

        Public Property UsageCompletionTokensPath As String = String.Empty

        ''' <summary>
        ''' Keys compare case-insensitively, so two entries differing only in case share one slot.
        ''' </summary>
        Public Property ExtraHeaders As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        Public Property ExtraBody As New Dictionary(Of String, JToken)(StringComparer.OrdinalIgnoreCase)

        Public ReadOnly Property IsAvailable As Boolean
            Get
                Return Enabled AndAlso Tested
            End Get
        End Property

        Public ReadOnly Property IsGemini As Boolean
            Get
                ' Trims and ignores case, so " gemini " also counts.
                Return Provider.Trim().Equals("Gemini", StringComparison.OrdinalIgnoreCase)
            End Get
        End Property

        Public ReadOnly Property IsTranscription As Boolean
            Get
                ' Guards against Nothing, so a missing ModelType falls through to the endpoint
                ' check.
                Dim normalizedModelType = If(ModelType, String.Empty).Trim()
                If normalizedModelType.Equals("TRANSKRIPT", StringComparison.OrdinalIgnoreCase) OrElse
                   normalizedModelType.Equals("TRANSCRIPTION", StringComparison.OrdinalIgnoreCase) OrElse
                   normalizedModelType.Equals("WHISPER", StringComparison.OrdinalIgnoreCase) Then
                    Return True
                End If

                Return (If(Endpoint, String.Empty)).IndexOf("/audio/transcriptions", StringComparison.OrdinalIgnoreCase) >= 0
            End Get
        End Property

        ''' <summary>
        ''' True für lokale Modelle (DisplayName beginnt mit "Local") oder wenn der Host
        ''' eine private/loopback-IP-Adresse ist.
        ''' </summary>
        Public ReadOnly Property IsLocalEndpoint As Boolean
            Get
                If DisplayName.StartsWith("Local", StringComparison.OrdinalIgnoreCase) Then
                    Return True
                End If
                Dim endpointUri As Uri = Nothing
                ' Relative or malformed endpoints count as remote.
                If Not Uri.TryCreate(Endpoint, UriKind.Absolute, endpointUri) Then Return False
                ' IsLoopback covers "localhost" and loopback addresses; a ".local" suffix covers
                ' mDNS-style host names.
                If endpointUri.IsLoopback OrElse endpointUri.Host.EndsWith(".local", StringComparison.OrdinalIgnoreCase) Then
                    Return True
                End If
                Dim ip As Net.IPAddress = Nothing
                If Not Net.IPAddress.TryParse(endpointUri.Host, ip) Then Return False
                Dim b = ip.GetAddressBytes()
                ' IPv6 addresses have 16 bytes and are judged only by the link-local and
                ' site-local flags.
                If b.Length <> 4 Then Return ip.IsIPv6LinkLocal OrElse ip.IsIPv6SiteLocal
                Return b(0) = 10 OrElse
                       (b(0) = 172 AndAlso b(1) >= 16 AndAlso b(1) <= 31) OrElse
                       (b(0) = 192 AndAlso b(1) = 168) OrElse
                       b(0) = 127
            End Get
        End Property

        Public ReadOnly Property EffectiveApiKey As String
            Get
                ' A nonblank WeldenorKiKey wins outright, and its decoded result is returned even
                ' if the other two sources are set.
                If Not String.IsNullOrWhiteSpace(WeldenorKiKey) Then
                    Return LMSecretService.DecodeWeldenorKiKey(WeldenorKiKey)
                End If

                If Not String.IsNullOrWhiteSpace(ApiKeyEnvironment) Then
                    Dim envValue = Environment.GetEnvironmentVariable(ApiKeyEnvironment.Trim())
                    ' An unset or blank variable falls through to the plain ApiKey instead of
                    ' returning empty.
                    If Not String.IsNullOrWhiteSpace(envValue) Then
                        Return envValue.Trim()
                    End If
                End If

                Return If(ApiKey, String.Empty).Trim()
            End Get
        End Property

        Public Overrides Function ToString() As String
            ' A blank DisplayName falls back to SectionName so lists never show an empty entry.
            Return If(Not String.IsNullOrWhiteSpace(DisplayName), DisplayName, SectionName)
        End Function

    End Class

    ''' <summary>
    ''' Enthält die Modelle aus lm.aspikey.ini und die oberste DefaultModel-Angabe.
    ''' </summary>
    Public NotInheritable Class LMModelCatalog

        Public Property SourcePath As String = String.Empty

        Public Property DefaultModel As String = String.Empty

        Public Property Models As New List(Of LMModelDefinition)()

        ''' <summary>
        ''' Returns available non-transcription models sorted by DisplayName ignoring case. This
        ''' order also decides which model FindMatch hits first and which one is the last-resort
        ''' default.
        ''' </summary>
        Public Function EnabledTextModels() As List(Of LMModelDefinition)
            Return Models.
                Where(Function(model) model.IsAvailable AndAlso Not model.IsTranscription).
                OrderBy(Function(model) model.DisplayName, StringComparer.CurrentCultureIgnoreCase).
                ToList()
        End Function

        ''' <summary>
        ''' With localOnly set, only models whose IsLocalEndpoint is True are kept.
        ''' </summary>
        Public Function EnabledTranscriptionModels(Optional localOnly As Boolean = False) As List(Of LMModelDefinition)
            Return Models.
                Where(Function(model) model.IsAvailable AndAlso model.IsTranscription AndAlso (Not localOnly OrElse model.IsLocalEndpoint)).
                OrderBy(Function(model) model.DisplayName, StringComparer.CurrentCultureIgnoreCase).
                ToList()
        End Function

        ''' <summary>
        ''' Calls EnabledTranscriptionModels with localOnly False, so the result is the same as
        ''' calling it with no argument.
        ''' </summary>
        Public Function SelectableTranscriptionModels(Optional localMode As Boolean = False) As List(Of LMModelDefinition)
            ' Kein implizites Local-Filtering - Benutzer wählt explizit
            Return EnabledTranscriptionModels(localOnly:=False)
        End Function

        Public Function ResolveTextModel(reference As String) As LMModelDefinition
            ' Example: with reference "X" unmatched and DefaultModel "Y" matching, Y is returned.
            ' If neither matches, the alphabetically first enabled text model is returned. The
            ' result is Nothing only when no enabled text model exists.
            Return Resolve(reference, EnabledTextModels(), DefaultModel)
        End Function

        ''' <summary>
        ''' Returns Nothing rather than a default whenever the reference is blank, ambiguous,
        ''' unknown, or points to a disabled, untested or non-transcription model.
        ''' </summary>
        Public Function ResolveTranscriptionModel(reference As String, Optional localMode As Boolean = False) As LMModelDefinition
            If String.IsNullOrWhiteSpace(reference) Then
                Return Nothing
            End If

            Dim normalizedReference = reference.Trim()

            ' Exakter Treffer über den SectionName hat Vorrang
            Dim exactSectionMatches = Models.Where(Function(model) model.SectionName.Equals(normalizedReference, StringComparison.OrdinalIgnoreCase)).Take(2).ToList()
            ' Any section-name hit ends the search, so a section that fails the checks is not
            ' retried by DisplayName or ModelId.
            If exactSectionMatches.Count > 0 Then
                Return If(exactSectionMatches.Count = 1 AndAlso exactSectionMatches(0).IsAvailable AndAlso exactSectionMatches(0).IsTranscription,
                         exactSectionMatches(0), Nothing)
            End If

            ' Nur Suche nach DisplayName oder ModelId, nicht SectionName mit beliebigen Namen
            Dim displayMatch = Models.Where(Function(model) model.DisplayName.Equals(normalizedReference, StringComparison.OrdinalIgnoreCase) OrElse
                                                            model.ModelId.Equals(normalizedReference, StringComparison.OrdinalIgnoreCase)).Take(2).ToList()
            ' Searches all models, not only available ones, so a disabled model sharing a name
            ' with an enabled one makes the match ambiguous and returns Nothing.
            Return If(displayMatch.Count = 1 AndAlso displayMatch(0).IsAvailable AndAlso displayMatch(0).IsTranscription,
                     displayMatch(0), Nothing)
        End Function

        Private Shared Function Resolve(reference As String, candidates As IEnumerable(Of LMModelDefinition), fallbackReference As String) As LMModelDefinition
            ' The candidates are materialized once so all three lookups see the same ordered list.
            Dim models = candidates.ToList()
            Dim matchModel = FindMatch(reference, models)
            If matchModel Is Nothing Then matchModel = FindMatch(fallbackReference, models)
            If matchModel Is Nothing Then matchModel = models.FirstOrDefault()
            Return matchModel
        End Function

        Private Shared Function FindMatch(reference As String, candidates As IEnumerable(Of LMModelDefinition)) As LMModelDefinition
            ' A blank reference returns Nothing, so Resolve moves on to the next step.
            If String.IsNullOrWhiteSpace(reference) Then Return Nothing
            Dim normalizedReference = reference.Trim()
            ' Takes the first candidate matching SectionName, DisplayName or ModelId, ignoring
            ' case. Ties go to whichever comes first in the caller's order.
            Return candidates.FirstOrDefault(Function(model) _
                                                model.SectionName.Equals(normalizedReference, StringComparison.OrdinalIgnoreCase) OrElse
                                                model.DisplayName.Equals(normalizedReference, StringComparison.OrdinalIgnoreCase) OrElse
                                                model.ModelId.Equals(normalizedReference, StringComparison.OrdinalIgnoreCase))
        End Function

    End Class

End Namespace
