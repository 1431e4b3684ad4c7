' Holds the settings for one model entry, with defaults that apply when the source leaves a value
' unset. The read-only properties derive values from the raw fields at read time. EffectiveApiKey
' chooses among the key sources. ProviderNormalized feeds IsGemini. IsTranscription classifies the
' model from either its type or its endpoint path. ToString supplies a label, so an instance can
' be shown directly wherever a string is needed.
Imports System.IO

Namespace Models
Public NotInheritable Class ModelConfiguration
    ''' <summary>
    ''' Also serves as the fallback label in ToString when DisplayName is blank.
    ''' </summary>
    Public Property SectionName As String = String.Empty
    Public Property DisplayName As String = String.Empty
    Public Property Enabled As Boolean = True

    Public Property Provider As String = "OpenAICompatible"
    Public Property ModelType As String = "TextGeneration"
    Public Property Endpoint As String = String.Empty
    Public Property Model As String = String.Empty
    Public Property Language As String = String.Empty
    Public Property ApiKey As String = String.Empty
    Public Property ApiKeyEnvironment As String = String.Empty
    Public Property WeldenorKiKey As String = String.Empty
    ''' <summary>
    ''' When True, EffectiveApiKey throws before it looks at any other key source, so a valid ApiKey
    ''' or environment variable is not used either.
    ''' </summary>
    Public Property WeldenorKiKeyUnavailable As Boolean
    Public Property WeldenorKiKeyProtectedValue As String = String.Empty
    Public Property AuthHeader As String = "Authorization"
    Public Property AuthScheme As String = "Bearer"
    Public Property SystemPrompt As String = String.Empty
    Public Property ReasoningSelectionEnabled As Boolean
    Public Property ReasoningMode As String = "Body"
    Public Property ReasoningParameterPath As String = "reasoning_effort"
    Public Property ReasoningValues As List(Of String) = New List(Of String)
    Public Property ReasoningDefault As String = String.Empty
    Public Property ReasoningSystemPromptTemplate As String = "Reasoning: {value}."
    Public Property StreamingMode As String = "Auto"
    ''' <summary>
    ''' Temperature is the only sampling value with a non-null default of 0.7. TopP, TopK and both
    ''' penalties start as Nothing.
    ''' </summary>
    Public Property Temperature As Double? = 0.7R
    Public Property TopP As Double?
    Public Property TopK As Integer?
    Public Property FrequencyPenalty As Double?
    Public Property PresencePenalty As Double?
    Public Property MaxOutputTokens As Integer = 1024
    Public Property ContextWindow As Integer = 8192
    ''' <summary>
    ''' This is a fraction, not a whole-number percent. With the default ContextWindow of 8192, 0.85
    ''' corresponds to about 6963 tokens.
    ''' </summary>
    Public Property ContextWarningPercent As Double = 0.85R
    Public Property TimeoutSeconds As Integer = 120
    Public Property MaxTokensParameter As String = "max_tokens"
    Public Property StopSequences As List(Of String) = New List(Of String)
    Public Property ResponseTextPath As String = String.Empty
    Public Property ResponseTextFallbackPaths As List(Of String) = New List(Of String)
    Public Property UsagePromptTokensPath As String = String.Empty
    Public Property UsageCompletionTokensPath As String = String.Empty
    Public Property AttachmentMode As String = "Auto"
    Public Property SupportsFileInput As Boolean = True
    Public Property SupportsPdfInput As Boolean = True
    Public Property FileInputCapabilityConfigured As Boolean
    ''' <summary>
    ''' 20971520 is 20 * 1024 * 1024 bytes, that is, 20 MiB.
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
    ''' Keys are compared case-insensitively. Setting "content-type" after "Content-Type" through
    ''' the indexer therefore overwrites the first entry instead of adding a second.
    ''' </summary>
    Public Property ExtraHeaders As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' This also uses case-insensitive keys, so body fields that differ only in letter case cannot
    ''' coexist.
    ''' </summary>
    Public Property ExtraBody As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Key precedence: an unreadable stored WELDENOR key throws, then a non-blank WeldenorKiKey,
    ''' then a non-blank environment variable, then ApiKey. Reading this property can therefore
    ''' throw InvalidDataException.
    ''' </summary>
    Public ReadOnly Property EffectiveApiKey As String
        Get
            If WeldenorKiKeyUnavailable Then
                Throw New InvalidDataException("Der gespeicherte WELDENOR KI Key kann unter diesem Windows-Benutzer nicht entschlüsselt werden. Bitte den Schlüssel in LMSetup erneut eingeben.")
            End If

            ' A decodable WeldenorKiKey wins even when ApiKeyEnvironment or ApiKey are also set.
            If Not String.IsNullOrWhiteSpace(WeldenorKiKey) Then
                Return LMChatter.Services.WeldenorKiKeyService.Decode(WeldenorKiKey).ApiKey.Trim()
            End If

            If Not String.IsNullOrWhiteSpace(ApiKeyEnvironment) Then
                ' The variable name is trimmed before lookup. A variable that is missing or holds
                ' only whitespace falls through to ApiKey rather than returning an empty key.
                Dim environmentValue = Environment.GetEnvironmentVariable(ApiKeyEnvironment.Trim())
                If Not String.IsNullOrWhiteSpace(environmentValue) Then
                    Return environmentValue.Trim()
                End If
            End If

            ' The If guards against ApiKey having been assigned Nothing after construction, where
            ' the String.Empty initializer no longer applies.
            Return If(ApiKey, String.Empty).Trim()
        End Get
    End Property

    Public ReadOnly Property ProviderNormalized As String
        Get
            ' Trimming and lowercasing let " Gemini " and "GEMINI" both compare equal to "gemini"
            ' in IsGemini.
            Return If(Provider, String.Empty).Trim().ToLowerInvariant()
        End Get
    End Property

    Public ReadOnly Property IsGemini As Boolean
        Get
            Return ProviderNormalized = "gemini"
        End Get
    End Property

    Public ReadOnly Property IsTranscription As Boolean
        Get
            ' For example, ModelType "TextGeneration" with an Endpoint ending in
            ' "/v1/audio/transcriptions" still counts as a transcription model, because the
            ' endpoint check alone is enough.
            Dim typeText = If(ModelType, String.Empty).Trim()
            Return typeText.Equals("Transcription", StringComparison.OrdinalIgnoreCase) _
                OrElse typeText.Equals("Whisper", StringComparison.OrdinalIgnoreCase) _
                OrElse If(Endpoint, String.Empty).IndexOf("/audio/transcriptions", StringComparison.OrdinalIgnoreCase) >= 0
        End Get
    End Property

    Public Overrides Function ToString() As String
        ' A DisplayName that is blank or whitespace falls back to SectionName, which may itself be
        ' empty.
        Return If(String.IsNullOrWhiteSpace(DisplayName), SectionName, DisplayName)
    End Function
End Class
End Namespace
