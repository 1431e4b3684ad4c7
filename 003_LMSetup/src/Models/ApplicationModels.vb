' Plain configuration objects that hold one shared model file in memory: ApplicationConfiguration
' groups the [General], [Agent] and [IXDELIX] settings with an ordered list of model profiles, and
' ConfigurationService fills and writes them. Each ModelConfiguration stands for one [Model:...]
' section. Its collection properties are read-only and backed by fields, so loaders fill them in
' place instead of replacing them. The Is... properties classify a profile whenever they are read,
' by substring tests over a joined descriptor of provider, display name, section name, model id
' and endpoint, so editing any of those fields can change the classification. AttachedFileInfo and
' RuntimeFileAttachment carry file content and extracted text toward a request.
Imports System.IO

Namespace Models
    ''' <summary>
    ''' Root of a loaded model file. The settings groups are created once and changed in place, and
    ''' SourcePath holds the full path after Load or Save.
    ''' </summary>
    Public Class ApplicationConfiguration
        Public Property SourcePath As String = String.Empty
        Public ReadOnly Property General As New GeneralSettings
        Public ReadOnly Property Agent As New AgentSettings
        Public ReadOnly Property Ixdelix As New IxdelixSettings
        ''' <summary>
        ''' List order is the order in which profiles are written back, so reordering the list
        ''' reorders the [Model:...] sections in the file.
        ''' </summary>
        Public ReadOnly Property Models As New List(Of ModelConfiguration)
    End Class

    Public Class GeneralSettings
        ''' <summary>
        ''' Holds a profile SectionName, not a display name; Load redirects it to the profile's
        ''' final section name when that name was normalized.
        ''' </summary>
        Public Property DefaultModel As String = String.Empty
        Public Property SendOnEnter As Boolean = True
        Public Property ShowWelcomeMessage As Boolean = True
        Public Property WelcomeMessage As String = "Willkommen bei LMChatter."
    End Class

    Public Class AgentSettings
        Public Property DefaultModel As String = String.Empty
        ''' <summary>
        ''' A relative value is resolved by EffectiveProjectsRootPath against the application base
        ''' directory, not against the current directory.
        ''' </summary>
        Public Property ProjectsRoot As String = "Projects"

        ''' <summary>
        ''' Resolves the projects folder to an absolute path. Nothing or whitespace falls back to
        ''' "Projects", a rooted value is only normalized, and a relative value is first combined
        ''' with AppContext.BaseDirectory. Example: " Work\Out " trims to "Work\Out" and yields
        ''' &lt;base directory&gt;\Work\Out, while "C:\Data\..\P" yields "C:\P".
        ''' </summary>
        Public ReadOnly Property EffectiveProjectsRootPath As String
            Get
                Dim configuredPath = (If(ProjectsRoot, String.Empty)).Trim()
                If String.IsNullOrWhiteSpace(configuredPath) Then
                    configuredPath = "Projects"
                End If

                If Path.IsPathRooted(configuredPath) Then
                    Return Path.GetFullPath(configuredPath)
                End If

                Return Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, configuredPath))
            End Get
        End Property
    End Class

    Public Class IxdelixSettings
        Public Property InitPath As String = String.Empty
        Public Property LoginName As String = "INTERNAL"
        Public Property Password As String = String.Empty
        Public Property SetDialogLogin As Boolean = True
    End Class

    ''' <summary>
    ''' One model profile. SectionName is its identity in the file and must be unique, compared
    ''' case-insensitively after Trim, which the writer enforces; the other values describe the
    ''' endpoint, the request shape and the response paths.
    ''' </summary>
    Public Class ModelConfiguration
        Public Property SectionName As String = "Local"
        ''' <summary>
        ''' Former section names of this profile. The catalog import treats a match here as an
        ''' existing profile, so a renamed profile is not imported again under its former name.
        ''' </summary>
        Public ReadOnly Property PreviousSectionNames As New List(Of String)
        Public Property DisplayName As String = "Local · GPT OSS 20B"
        Public Property Enabled As Boolean = True
        Public Property Provider As String = "OpenAICompatible"

        ''' <summary>
        ''' Backward compatible model type. TextGeneration is resolved to Chat or OpenAIVideo
        ''' by the endpoint when the request is executed.
        ''' </summary>
        Public Property ModelType As String = "TextGeneration"
        Public Property Endpoint As String = "http://localhost:1234/v1/chat/completions"
        Public Property VoicesEndpoint As String = String.Empty
        Public Property Model As String = "Local"
        Public Property Language As String = String.Empty
        Public Property ApiKey As String = String.Empty
        Public Property ApiKeyEnvironment As String = String.Empty
        ''' <summary>
        ''' WeldenorKiKey, WeldenorKiKeyUnavailable and WeldenorKiKeyProtectedValue are produced
        ''' together by WeldenorKiKeyService.DeserializeFromStorage and handed back together to
        ''' SerializeForStorage, so they should be changed as a set.
        ''' </summary>
        Public Property WeldenorKiKey As String = String.Empty
        Public Property WeldenorKiKeyUnavailable As Boolean = False
        Public Property WeldenorKiKeyProtectedValue As String = String.Empty
        Public Property AuthHeader As String = "Authorization"
        Public Property AuthScheme As String = "Bearer"
        Public Property SystemPrompt As String = String.Empty
        Public Property ReasoningSelectionEnabled As Boolean = False
        ''' <summary>
        ''' Load writes "BodyAndSystemPrompt" here when it upgrades a legacy profile; other values
        ''' are interpreted by the request code.
        ''' </summary>
        Public Property ReasoningMode As String = "Body"
        Public Property ReasoningParameterPath As String = "reasoning_effort"
        ''' <summary>
        ''' Backing list for ReasoningValues, stored in the file as one "||"-separated value with
        ''' each entry escaped.
        ''' </summary>
        ReadOnly _reasoningValues As New List(Of String)
        Public Property ReasoningDefault As String = String.Empty
        Public Property ReasoningSystemPromptTemplate As String = "Reasoning: {value}."
        ''' <summary>
        ''' Load normalizes any stored text to exactly "Enabled", "Disabled" or "Auto".
        ''' </summary>
        Public Property StreamingMode As String = "Auto"
        ''' <summary>
        ''' Nullable sampling values: Nothing is written as the literal "null" and read back as
        ''' Nothing, whereas an absent key restores the default.
        ''' </summary>
        Public Property Temperature As Double? = 0.7
        Public Property TopP As Double? = Nothing
        Public Property TopK As Integer? = Nothing
        Public Property FrequencyPenalty As Double? = Nothing
        Public Property PresencePenalty As Double? = Nothing
        ''' <summary>
        ''' Load rejects values below these floors: MaxOutputTokens 0, ContextWindow 128 and
        ''' TimeoutSeconds 1. ContextWarningPercent must lie between 0.1 and 1.0.
        ''' </summary>
        Public Property MaxOutputTokens As Integer = 1024
        Public Property ContextWindow As Integer = 8192
        Public Property ContextWarningPercent As Double = 0.85
        Public Property TimeoutSeconds As Integer = 120
        ''' <summary>
        ''' Every load overwrites this with the result of OutputTokenPolicy.ResolveChatParameter, so
        ''' the stored value is only an input to that resolution.
        ''' </summary>
        Public Property MaxTokensParameter As String = "max_tokens"
        ReadOnly _stopSequences As New List(Of String)
        ''' <summary>
        ''' Dotted paths with [index] segments into the response JSON. Load replaces this default
        ''' with a transcription-specific or Gemini-specific path when the profile is classified
        ''' that way.
        ''' </summary>
        Public Property ResponseTextPath As String = "choices[0].message.content"
        ReadOnly _responseTextFallbackPaths As New List(Of String)
        Public Property UsagePromptTokensPath As String = "usage.prompt_tokens"
        Public Property UsageCompletionTokensPath As String = "usage.completion_tokens"
        ''' <summary>
        ''' Orientation only. Actual uploading uses the explicit file controls in MainWindow.
        ''' </summary>
        Public Property SupportsFileInput As Boolean = False

        ''' <summary>
        ''' Explicit, provider-specific document-analysis capability. Image-only
        ''' models must not receive PDFs in file_data and OpenAI embedding models
        ''' must not receive documents through multimodal chat requests.
        ''' </summary>
        Public Property SupportsPdfInput As Boolean = False

        ''' <summary>
        ''' Load replaces this default with a note chosen from the model id and endpoint, unless the
        ''' file states FileInputNotes explicitly.
        ''' </summary>
        Public Property FileInputNotes As String = "Standardprofil ohne freigegebene lokale Dateisprache."

        ''' <summary>
        ''' Native attachment mode for compatible local or remote model endpoints.
        ''' Auto chooses text extraction, a tested native route, or OCR fast pass
        ''' according to the file type. NativeChat and NativeTranscription force
        ''' a specific provider payload such as input_file/OpenAI Chat or file for
        ''' LM Studio Whisper.
        ''' </summary>
        Public Property AttachmentMode As String = "Auto"

        ''' <summary>
        ''' Maximum size of a complete attachment before base64 encoding. Large file
        ''' requests can exhaust the compound AI Suite payload limit even with 50 MB.
        ''' </summary>
        Public Property MaxFileBytes As Integer = 20971520

        ''' <summary>
        ''' Native assistant-message file extraction for OpenAI-compatible APIs.
        ''' IMAGEZAI, for example, returns contenttype=file with dataurl, url and text.
        ''' </summary>
        Public Property ResponseFilesPath As String = String.Empty
        ''' <summary>
        ''' For Gemini profiles Load swaps these defaults for inlineData paths and empties the name
        ''' and URL paths, unless the file sets them.
        ''' </summary>
        Public Property ResponseFileNamePath As String = "filename"
        Public Property ResponseFileMimeTypePath As String = "mime_type"
        Public Property ResponseFileDataPath As String = "data"
        Public Property ResponseFileUrlPath As String = "url"
        ''' <summary>
        ''' Native tool advertisement for OpenAI-compatible web search. When enabled,
        ''' LMChatter sends a `tools` array and optionally `tool_choice` with every
        ''' mapped chat request instead of injecting local web results into the prompt.
        ''' </summary>
        Public Property SupportsWebSearch As Boolean = False
        Public Property WebSearchMode As String = "LMStudioIntegrations"
        Public Property WebSearchEndpoint As String = String.Empty
        Public Property WebSearchTool As String = "mcp/web-search"
        Public Property WebSearchContextLength As Integer = 16384
        ''' <summary>
        ''' Header names are case-insensitive, so keys that differ only in case collapse into one
        ''' entry; each entry is stored as a Header.&lt;name&gt; key.
        ''' </summary>
        ReadOnly _extraHeaders As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        ''' <summary>
        ''' Values come from ParseTypedValue and can be Nothing, Boolean, Integer, Double,
        ''' deserialized JSON or String; each is stored as a Body.&lt;name&gt; key.
        ''' </summary>
        ReadOnly _extraBody As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Public ReadOnly Property ExtraHeaders As Dictionary(Of String, String)
            Get
                Return _extraHeaders
            End Get
        End Property

        Public ReadOnly Property ExtraBody As Dictionary(Of String, Object)
            Get
                Return _extraBody
            End Get
        End Property

        Public ReadOnly Property StopSequences As List(Of String)
            Get
                Return _stopSequences
            End Get
        End Property

        Public ReadOnly Property ReasoningValues As List(Of String)
            Get
                Return _reasoningValues
            End Get
        End Property

        Public ReadOnly Property ResponseTextFallbackPaths As List(Of String)
            Get
                Return _responseTextFallbackPaths
            End Get
        End Property

        ''' <summary>
        ''' Joins the five descriptive fields with spaces (String.Join writes Nothing as empty) and
        ''' looks for "gemini" anywhere in the result, so a display name alone can mark a profile as
        ''' Gemini.
        ''' </summary>
        Public ReadOnly Property IsGemini As Boolean
            Get
                Dim descriptor = String.Join(" ", {Provider, DisplayName, SectionName, Model, Endpoint})
                Return descriptor.IndexOf("gemini", StringComparison.OrdinalIgnoreCase) >= 0
            End Get
        End Property

        ''' <summary>
        ''' An explicit ModelType of ImageGeneration decides at once; otherwise the descriptor is
        ''' scanned. AndAlso binds tighter than OrElse, so the last clause reads (IsGemini AndAlso
        ''' contains "image"). Example: model "gemini-2.5-flash-image" is true through that clause,
        ''' while "gemini-2.5-pro" is false.
        ''' </summary>
        Public ReadOnly Property IsImageGeneration As Boolean
            Get
                Dim type = (If(ModelType, String.Empty)).Trim()
                Dim descriptor = String.Join(" ", {Provider, DisplayName, SectionName, Model, Endpoint})

                If type.Equals("ImageGeneration", StringComparison.OrdinalIgnoreCase) Then
                    Return True
                End If

                Return descriptor.IndexOf("imagegenerate.de", StringComparison.OrdinalIgnoreCase) >= 0 _
                    OrElse descriptor.IndexOf("gpt-image", StringComparison.OrdinalIgnoreCase) >= 0 _
                    OrElse descriptor.IndexOf("imagen", StringComparison.OrdinalIgnoreCase) >= 0 _
                    OrElse descriptor.IndexOf("/images/generations", StringComparison.OrdinalIgnoreCase) >= 0 _
                    OrElse IsGemini AndAlso descriptor.IndexOf("image", StringComparison.OrdinalIgnoreCase) >= 0
            End Get
        End Property

        ''' <summary>
        ''' Unlike image generation, no ModelType value can switch this off: any descriptor
        ''' containing "whisper", "transcrib" or the transcription path marks the profile, even when
        ''' ModelType says TextGeneration.
        ''' </summary>
        Public ReadOnly Property IsTranscription As Boolean
            Get
                Dim type = (If(ModelType, String.Empty)).Trim()
                Dim descriptor = String.Join(" ", {Provider, DisplayName, SectionName, Model, Endpoint})

                Return type.Equals("Transcription", StringComparison.OrdinalIgnoreCase) _
                    OrElse type.Equals("Whisper", StringComparison.OrdinalIgnoreCase) _
                    OrElse type.Equals("OpenAIWhisper", StringComparison.OrdinalIgnoreCase) _
                    OrElse type.Equals("OpenAITranscription", StringComparison.OrdinalIgnoreCase) _
                    OrElse descriptor.IndexOf("/audio/transcriptions", StringComparison.OrdinalIgnoreCase) >= 0 _
                    OrElse descriptor.IndexOf("whisper", StringComparison.OrdinalIgnoreCase) >= 0 _
                    OrElse descriptor.IndexOf("transcrib", StringComparison.OrdinalIgnoreCase) >= 0
            End Get
        End Property

        ''' <summary>
        ''' Narrows image generation to the OpenAI image family. The profile must already be an
        ''' image profile and not Gemini; then either a model id prefix or an api.openai.com
        ''' endpoint qualifies it. Example: model "dall-e-3" behind any non-Gemini endpoint gives
        ''' True.
        ''' </summary>
        Public ReadOnly Property IsOpenAIImageGeneration As Boolean
            Get
                Return IsImageGeneration _
                    AndAlso Not IsGemini _
                    AndAlso (Model.StartsWith("gpt-image-", StringComparison.OrdinalIgnoreCase) _
                        OrElse Model.StartsWith("chatgpt-image", StringComparison.OrdinalIgnoreCase) _
                        OrElse Model.StartsWith("chatgpt-image-latest", StringComparison.OrdinalIgnoreCase) _
                        OrElse Model.StartsWith("dall-e", StringComparison.OrdinalIgnoreCase) _
                        OrElse Endpoint.IndexOf("api.openai.com", StringComparison.OrdinalIgnoreCase) >= 0)
            End Get
        End Property

        ''' <summary>
        ''' Also true for any descriptor containing "sora" or "videos", such as an endpoint path
        ''' ending in /videos.
        ''' </summary>
        Public ReadOnly Property IsVideoGeneration As Boolean
            Get
                Dim type = (If(ModelType, String.Empty)).Trim()
                Dim descriptor = String.Join(" ", {Provider, DisplayName, SectionName, Model, Endpoint})

                Return type.Equals("VideoGeneration", StringComparison.OrdinalIgnoreCase) _
                    OrElse type.Equals("OpenAIVideo", StringComparison.OrdinalIgnoreCase) _
                    OrElse descriptor.IndexOf("sora", StringComparison.OrdinalIgnoreCase) >= 0 _
                    OrElse descriptor.IndexOf("videos", StringComparison.OrdinalIgnoreCase) >= 0
            End Get
        End Property

        ''' <summary>
        ''' Accepts the marker with or without the space, anywhere in the descriptor.
        ''' </summary>
        Public ReadOnly Property IsMicrosoftFoundry As Boolean
            Get
                Dim descriptor = String.Join(" ", {Provider, DisplayName, SectionName, Model, Endpoint})
                Return descriptor.IndexOf("Microsoft Foundry", StringComparison.OrdinalIgnoreCase) >= 0 _
                    OrElse descriptor.IndexOf("MicrosoftFoundry", StringComparison.OrdinalIgnoreCase) >= 0
            End Get
        End Property

        ''' <summary>
        ''' Matches the ltx.cloud host or the vendor name anywhere in the descriptor, or a model id
        ''' that starts with "ltx-2-fast".
        ''' </summary>
        Public ReadOnly Property IsLightricksVideo As Boolean
            Get
                Dim descriptor = String.Join(" ", {Provider, DisplayName, SectionName, Model, Endpoint})
                Return descriptor.IndexOf("ltx.cloud", StringComparison.OrdinalIgnoreCase) >= 0 _
                    OrElse descriptor.IndexOf("lightricks", StringComparison.OrdinalIgnoreCase) >= 0 _
                    OrElse Model.StartsWith("ltx-2-fast", StringComparison.OrdinalIgnoreCase)
            End Get
        End Property

        Public ReadOnly Property HasEndpoint As Boolean
            Get
                Return Not String.IsNullOrWhiteSpace(Endpoint)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Describes one file chosen by the user, with its bytes, any provider-side file id and any
    ''' extracted or OCR text. The flags record whether OCR ran, whether the content was cut and
    ''' whether only a preview is held.
    ''' </summary>
    Public NotInheritable Class AttachedFileInfo
        Public Property Path As String = String.Empty
        Public Property SourceDirectory As String = String.Empty
        Public Property Name As String = String.Empty
        Public Property Extension As String = String.Empty
        Public Property FileSizeBytes As Long
        Public Property IsImage As Boolean
        Public Property ContentBytes As Byte() = Array.Empty(Of Byte)()
        Public Property ProviderFileId As String = String.Empty
        Public Property ExtractedText As String = String.Empty
        Public Property UsedOcr As Boolean
        Public Property TruncatedContent As Boolean
        Public Property IsPreviewOnly As Boolean
        Public Property Notice As String = String.Empty

        ''' <summary>
        ''' Returns Name alone when SourceDirectory is blank, otherwise the two combined. Example:
        ''' SourceDirectory "C:\In" and Name "a.pdf" give "C:\In\a.pdf". Path is not consulted.
        ''' </summary>
        Public ReadOnly Property FileReference As String
            Get
                If String.IsNullOrWhiteSpace(Me.SourceDirectory) Then Return Me.Name
                Return IO.Path.Combine(Me.SourceDirectory, Me.Name)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Three payload forms for an attachment; the native names mirror the NativeChat and
    ''' NativeTranscription values described for AttachmentMode.
    ''' </summary>
    Friend Enum RuntimeAttachmentPayloadMode
        EmbeddedTextAndImages
        NativeChat
        NativeTranscription
    End Enum

    ''' <summary>
    ''' Per-request form of an attachment that links back to its AttachedFileInfo and carries
    ''' permission flags. Native image payloads are allowed by default; native file payloads are
    ''' not.
    ''' </summary>
    Friend NotInheritable Class RuntimeFileAttachment
        Public Property Info As AttachedFileInfo
        Public Property IsImage As Boolean
        Public Property ContentBytes As Byte() = Array.Empty(Of Byte)()
        Public Property ProviderFileId As String = String.Empty
        Public Property ExtractedText As String = String.Empty
        Public Property UsedOcr As Boolean
        Public Property TruncatedContent As Boolean
        Public Property AllowNativeFilePayload As Boolean
        Public Property AllowNativeImagePayload As Boolean = True
    End Class
End Namespace
