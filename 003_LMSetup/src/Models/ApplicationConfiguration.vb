' Holds the configuration in memory as an application object with general, agent and Ixdelix
' sections and a list of per-model entries. Each ModelConfiguration carries defaults for an
' OpenAI-compatible chat model and is changed by setting its properties. Read-only properties
' derive values from those settings when read: the API key to send, a lowercase provider name,
' whether the entry is text-to-speech or transcription, and a display label.
Imports System.IO
Imports LMSetup.Services

Namespace Models

    Public NotInheritable Class ApplicationConfiguration

        ''' <summary>
        ''' Every section and the model list are created with the object, so a new configuration has
        ''' no null members even when no source fills them.
        ''' </summary>
        Public Property General As GeneralConfiguration = New GeneralConfiguration()
        Public Property Agent As AgentConfiguration = New AgentConfiguration()
        Public Property Ixdelix As IxdelixConfiguration = New IxdelixConfiguration()
        Public Property Models As New List(Of ModelConfiguration)
        Public Property SourcePath As String = String.Empty

    End Class

    Public NotInheritable Class ModelConfiguration

        Public Property PreviousSectionNames As New List(Of String) From {}

        Public Property SectionName As String = String.Empty
        Public Property DisplayName As String = String.Empty
        Public Property Enabled As Boolean = True
        Public Property Provider As String = "OpenAICompatible"
        Public Property ModelType As String = "TextGeneration"
        Public Property Endpoint As String = String.Empty
        Public Property VoicesEndpoint As String = String.Empty
        Public Property Model As String = String.Empty
        Public Property Language As String = String.Empty
        Public Property ApiKey As String = String.Empty
        Public Property ApiKeyEnvironment As String = String.Empty
        Public Property WeldenorKiKey As String = String.Empty
        Public Property WeldenorKiKeyUnavailable As Boolean
        Public Property WeldenorKiKeyProtectedValue As String = String.Empty
        Public Property AuthHeader As String = "Authorization"
        Public Property AuthScheme As String = "Bearer"
        Public Property SystemPrompt As String = String.Empty
        Public Property ReasoningSelectionEnabled As Boolean
        Public Property ReasoningMode As String = "Body"
        Public Property ReasoningParameterPath As String = "reasoning_effort"
        Public Property ReasoningValues As New List(Of String) From {}
        Public Property ReasoningDefault As String = String.Empty
        Public Property ReasoningSystemPromptTemplate As String = "Reasoning: {value}."
        Public Property StreamingMode As String = "Auto"
        ''' <summary>
        ''' Temperature is the only sampling setting with a default value. TopP, TopK and both
        ''' penalties stay Nothing until they are set.
        ''' </summary>
        Public Property Temperature As Double? = 0.7
        Public Property TopP As Double?
        Public Property TopK As Integer?
        Public Property FrequencyPenalty As Double?
        Public Property PresencePenalty As Double?
        Public Property MaxOutputTokens As Integer = 1024
        Public Property ContextWindow As Integer = 8192
        ''' <summary>
        ''' The value is a fraction of ContextWindow, not a whole percent. With the defaults, 0.85 ×
        ''' 8192 is about 6963 tokens.
        ''' </summary>
        Public Property ContextWarningPercent As Double = 0.85
        Public Property TimeoutSeconds As Integer = 120
        Public Property MaxTokensParameter As String = "max_tokens"
        Public Property StopSequences As New List(Of String) From {}
        Public Property ResponseTextPath As String = String.Empty
        Public Property ResponseTextFallbackPaths As New List(Of String) From {}
        Public Property UsagePromptTokensPath As String = String.Empty
        Public Property UsageCompletionTokensPath As String = String.Empty
        Public Property SupportsFileInput As Boolean
        Public Property SupportsPdfInput As Boolean
        Public Property FileInputNotes As String = String.Empty
        Public Property AttachmentMode As String = "Auto"
        ''' <summary>
        ''' 20971520 bytes is 20 × 1024 × 1024, so the default limit is 20 MiB per file.
        ''' </summary>
        Public Property MaxFileBytes As Integer = 20971520
        Public Property ResponseFilesPath As String = String.Empty
        Public Property ResponseFileNamePath As String = "filename"
        Public Property ResponseFileMimeTypePath As String = "mime_type"
        Public Property ResponseFileDataPath As String = "data"
        Public Property ResponseFileUrlPath As String = "url"
        Public Property SupportsWebSearch As Boolean
        Public Property WebSearchMode As String = "LMStudioIntegrations"
        Public Property WebSearchEndpoint As String = String.Empty
        Public Property WebSearchTool As String = "mcp/web-search"
        Public Property WebSearchContextLength As Integer = 16384
        ''' <summary>
        ''' Both dictionaries compare keys with OrdinalIgnoreCase, so "content-type" and
        ''' "Content-Type" are the same entry and adding the second one fails as a duplicate.
        ''' </summary>
        Public Property ExtraHeaders As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Public Property ExtraBody As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>
        ''' Key sources are tried in a fixed order: the stored WELDENOR KI key, then the environment
        ''' variable, then the plain ApiKey. Every result is trimmed, and the result is empty when
        ''' no source has a value.
        ''' </summary>
        Public ReadOnly Property EffectiveApiKey As String
            Get
                ' This flag is checked before any source is tried. An undecryptable stored key
                ' throws InvalidDataException and does not fall back to the environment variable
                ' or ApiKey. The message says the key cannot be decrypted under this Windows user
                ' and must be entered again in LMSetup.
                If WeldenorKiKeyUnavailable Then
                    Throw New InvalidDataException(
                        "Der gespeicherte WELDENOR KI Key kann unter diesem Windows-Benutzer nicht entschlüsselt werden. " &
                        "Bitte den Schlüssel in LMSetup erneut eingeben.")
                End If

                If Not String.IsNullOrWhiteSpace(WeldenorKiKey) Then
                    ' Once a stored key is present, its decoded ApiKey is returned even if it is
                    ' blank. The lower-priority sources are then never consulted.
                    Return WeldenorKiKeyService.Decode(WeldenorKiKey).ApiKey.Trim()
                End If

                If Not String.IsNullOrWhiteSpace(ApiKeyEnvironment) Then
                    ' The variable name is trimmed before the lookup. If the variable is missing
                    ' or holds only whitespace, the code falls through to the plain ApiKey.
                    Dim keyFromEnvironment = Environment.GetEnvironmentVariable(ApiKeyEnvironment.Trim())
                    If Not String.IsNullOrWhiteSpace(keyFromEnvironment) Then
                        Return keyFromEnvironment.Trim()
                    End If
                End If

                ' ApiKey may have been set to Nothing through the property, so it is replaced with
                ' an empty string before Trim.
                Return If(ApiKey, String.Empty).Trim()
            End Get
        End Property

        Public ReadOnly Property ProviderNormalized As String
            Get
                ' Trimming and lowercasing let comparisons such as IsGemini match " Gemini " or
                ' "GEMINI".
                Return If(Provider, String.Empty).Trim().ToLowerInvariant()
            End Get
        End Property

        Public ReadOnly Property IsGemini As Boolean
            Get
                Return ProviderNormalized = "gemini"
            End Get
        End Property

        Public ReadOnly Property IsTextToSpeech As Boolean
            Get
                Dim modelTypeNormalized = If(ModelType, String.Empty).Trim()
                ' Any of the three aliases marks the entry as speech synthesis, compared without
                ' regard to case. Otherwise the endpoint decides. For example, ModelType
                ' "TextGeneration" with an Endpoint ending in "/v1/audio/speech" still returns
                ' True.
                If modelTypeNormalized.Equals("TextToSpeech", StringComparison.OrdinalIgnoreCase) OrElse
                   modelTypeNormalized.Equals("SpeechSynthesis", StringComparison.OrdinalIgnoreCase) OrElse
                   modelTypeNormalized.Equals("TTS", StringComparison.OrdinalIgnoreCase) Then
                    Return True
                End If

                Dim endpointValue = If(Endpoint, String.Empty)
                Return endpointValue.IndexOf("/audio/speech", StringComparison.OrdinalIgnoreCase) >= 0
            End Get
        End Property

        Public ReadOnly Property IsTranscription As Boolean
            Get
                Dim modelTypeNormalized = If(ModelType, String.Empty).Trim()
                If modelTypeNormalized.Equals("Transcription", StringComparison.OrdinalIgnoreCase) OrElse
                   modelTypeNormalized.Equals("Whisper", StringComparison.OrdinalIgnoreCase) Then
                    Return True
                End If

                Dim endpointValue = If(Endpoint, String.Empty)
                ' This is the same fallback as speech detection: a model type of Transcription or
                ' Whisper, or an endpoint that contains "/audio/transcriptions" in any case.
                Return endpointValue.IndexOf("/audio/transcriptions", StringComparison.OrdinalIgnoreCase) >= 0
            End Get
        End Property

        Public Overrides Function ToString() As String
            ' A DisplayName that is blank or only whitespace counts as missing. The SectionName is
            ' returned instead, and it may itself be empty.
            If Not String.IsNullOrWhiteSpace(DisplayName) Then
                Return DisplayName
            End If

            Return SectionName
        End Function

    End Class

End Namespace
