' Reads and writes the application's INI configuration: Load parses the file into case-insensitive
' sections, fills the General settings from [General] and builds one ModelConfiguration per
' [Model:name] section through ReadModel, while Save checks an ApplicationConfiguration and writes
' every setting back in the same key format. Both directions share one text encoding for values:
' Escape on write and Unescape on read turn line breaks and tabs into \n and \t, lists are joined
' with "||", and nullable numbers use the word null. Load and Save each require at least one
' enabled profile that is not a transcription profile, and both store the full file path in
' SourcePath.
Imports System.IO
Imports System.Text
Imports System.Web.Script.Serialization
Imports LMChatter.Models

Namespace Services
    ''' <summary>
    ''' Holds no fields; Load and Save are instance members while every helper is Shared, so one
    ''' instance can be used for any number of files.
    ''' </summary>
    Public NotInheritable Class ConfigurationService
        ''' <summary>
        ''' Throws on a blank path, a missing file, malformed INI text, an invalid value in a
        ''' profile, or a file without an enabled text profile; the configuration is returned only
        ''' after all of these checks have passed.
        ''' </summary>
        Public Function Load(path As String) As ApplicationConfiguration
            If String.IsNullOrWhiteSpace(path) Then
                Throw New ArgumentException("Kein Konfigurationspfad angegeben.", NameOf(path))
            End If

            If Not File.Exists(path) Then
                Throw New FileNotFoundException("Die Konfigurationsdatei wurde nicht gefunden.", path)
            End If

            ' The file is read as UTF-8 and parsed in full before anything is built, so a syntax
            ' error anywhere stops the load with its line number in the message.
            Dim sections = ParseIni(File.ReadAllLines(path, Encoding.UTF8))
            ' SourcePath is stored as an absolute path, so a relative path given here is resolved
            ' against the current directory at load time.
            Dim configuration As New ApplicationConfiguration() With {
                .SourcePath = System.IO.Path.GetFullPath(path)
            }

            ' Without a [General] section the general settings keep the values a new
            ' ApplicationConfiguration starts with.
            Dim generalSection As Dictionary(Of String, String) = Nothing
            If sections.TryGetValue("General", generalSection) Then
                ' A missing DefaultModel becomes an empty string, and old label prefixes are
                ' rewritten the same way ReadModel rewrites profile display names.
                configuration.General.DefaultModel = NormalizeLocalModelLabel(GetValue(generalSection, "DefaultModel", String.Empty))
                configuration.General.SendOnEnter = GetBoolean(generalSection, "SendOnEnter", True)
                configuration.General.ShowWelcomeMessage = GetBoolean(generalSection, "ShowWelcomeMessage", True)
                ' The current WelcomeMessage is passed as the fallback, so a missing key keeps the
                ' built-in text, while a present key, even an empty one, replaces it; stored \n
                ' and \t become real line breaks and tabs.
                configuration.General.WelcomeMessage = Unescape(GetValue(generalSection, "WelcomeMessage", configuration.General.WelcomeMessage))
            End If

            ' Section names are matched without regard to case, so [model:Chat] is read like
            ' [Model:Chat]; the part after the prefix is trimmed again, so "[Model: Chat]" gives
            ' the SectionName "Chat".
            For Each section In sections
                If section.Key.StartsWith("Model:", StringComparison.OrdinalIgnoreCase) Then
                    Dim model = ReadModel(section.Key.Substring("Model:".Length).Trim(), section.Value)
                    configuration.Models.Add(model)
                End If
            Next

            ' The check runs after every profile has been read, so a file with only disabled
            ' profiles or only transcription profiles is rejected even though each profile on its
            ' own is valid.
            If Not configuration.Models.Any(Function(model) model.Enabled AndAlso Not model.IsTranscription) Then
                Throw New InvalidDataException("LMASPI.INI enthält kein aktiviertes Textmodellprofil.")
            End If

            Return configuration
        End Function

        ''' <summary>
        ''' Every check runs before any text is built, and the file is written in a single call at
        ''' the end, so a rejected configuration leaves the existing file untouched.
        ''' </summary>
        Public Sub Save(configuration As ApplicationConfiguration, path As String)
            If configuration Is Nothing Then
                Throw New ArgumentNullException(NameOf(configuration))
            End If

            If String.IsNullOrWhiteSpace(path) Then
                Throw New ArgumentException("Kein Konfigurationspfad angegeben.", NameOf(path))
            End If

            ' At least one profile is required, and at least one must be an enabled text profile;
            ' this is the same rule Load enforces, so Load does not reject the written file on
            ' that count.
            If configuration.Models Is Nothing OrElse configuration.Models.Count = 0 Then
                Throw New InvalidDataException("Mindestens ein Modellprofil ist erforderlich.")
            End If

            If Not configuration.Models.Any(Function(model) model.Enabled AndAlso Not model.IsTranscription) Then
                Throw New InvalidDataException("Mindestens ein Textmodellprofil muss aktiviert sein.")
            End If

            ' Section names are compared without regard to case because ParseIni merges sections
            ' that way; profiles named "Chat" and "chat" would otherwise be written as two
            ' sections and read back as one.
            Dim duplicateSections = configuration.Models _
                .GroupBy(Function(model) model.SectionName, StringComparer.OrdinalIgnoreCase) _
                .FirstOrDefault(Function(group) group.Count() > 1)
            If duplicateSections IsNot Nothing Then
                Throw New InvalidDataException($"Der Profilname '{duplicateSections.Key}' ist mehrfach vorhanden.")
            End If

            Dim builder As New StringBuilder()
            builder.AppendLine("; LMChatter-Konfiguration")
            builder.AppendLine("; Bearbeitet über das integrierte Konfigurationsfenster.")
            ' These header lines start with a semicolon, so ParseIni skips them on the next load.
            builder.AppendLine("; API-Schlüssel möglichst über ApiKeyEnvironment bereitstellen. WELDENOR KI Keys werden DPAPI-verschlüsselt gespeichert.")
            builder.AppendLine()
            builder.AppendLine("[General]")
            ' Every value goes through AppendSetting, which writes invariant-culture text, so
            ' booleans come out as True or False and numbers with a dot, the forms the Get helpers
            ' read back.
            AppendSetting(builder, "DefaultModel", configuration.General.DefaultModel)
            AppendSetting(builder, "SendOnEnter", configuration.General.SendOnEnter)
            AppendSetting(builder, "ShowWelcomeMessage", configuration.General.ShowWelcomeMessage)
            ' Free-text fields are escaped so that multi-line text stays on one INI line; Load
            ' unescapes the same fields.
            AppendSetting(builder, "WelcomeMessage", Escape(configuration.General.WelcomeMessage))

            For Each model In configuration.Models
                builder.AppendLine()
                ' The name is trimmed because Load trims the text after "Model:", so the written
                ' header reads back to the same SectionName.
                builder.AppendLine($"[Model:{model.SectionName.Trim()}]")
                AppendSetting(builder, "DisplayName", model.DisplayName)
                AppendSetting(builder, "Enabled", model.Enabled)
                AppendSetting(builder, "Provider", model.Provider)
                AppendSetting(builder, "ModelType", model.ModelType)
                AppendSetting(builder, "Endpoint", model.Endpoint)
                AppendSetting(builder, "Model", model.Model)
                AppendSetting(builder, "Language", model.Language)
                AppendSetting(builder, "ApiKey", model.ApiKey)
                AppendSetting(builder, "ApiKeyEnvironment", model.ApiKeyEnvironment)
                ' The key and its two status values go to SerializeForStorage, which returns the
                ' single string stored under this key; ReadModel later passes that string back to
                ' DeserializeFromStorage.
                AppendSetting(builder, "WeldenorKiKey", WeldenorKiKeyService.SerializeForStorage(model.WeldenorKiKey, model.WeldenorKiKeyUnavailable, model.WeldenorKiKeyProtectedValue))
                AppendSetting(builder, "AuthHeader", model.AuthHeader)
                AppendSetting(builder, "AuthScheme", model.AuthScheme)
                AppendSetting(builder, "SystemPrompt", Escape(model.SystemPrompt))
                AppendSetting(builder, "ReasoningSelectionEnabled", model.ReasoningSelectionEnabled)
                AppendSetting(builder, "ReasoningMode", model.ReasoningMode)
                AppendSetting(builder, "ReasoningParameterPath", model.ReasoningParameterPath)
                ' List settings are joined with "||", the separator ReadModel splits on; each
                ' element is escaped so that a line break inside one entry does not end the INI
                ' line.
                AppendSetting(builder, "ReasoningValues", String.Join("||", model.ReasoningValues.Select(Function(value) Escape(value))))
                AppendSetting(builder, "ReasoningDefault", model.ReasoningDefault)
                AppendSetting(builder, "ReasoningSystemPromptTemplate", Escape(model.ReasoningSystemPromptTemplate))
                AppendSetting(builder, "StreamingMode", model.StreamingMode)
                ' FormatNullable writes the word null for an unset value, which GetNullableDouble
                ' reads back as no value; leaving the key out instead would bring back the load
                ' default, which for Temperature is 0.7.
                AppendSetting(builder, "Temperature", FormatNullable(model.Temperature))
                AppendSetting(builder, "TopP", FormatNullable(model.TopP))
                AppendSetting(builder, "TopK", FormatNullable(model.TopK))
                AppendSetting(builder, "FrequencyPenalty", FormatNullable(model.FrequencyPenalty))
                AppendSetting(builder, "PresencePenalty", FormatNullable(model.PresencePenalty))
                AppendSetting(builder, "MaxOutputTokens", model.MaxOutputTokens)
                AppendSetting(builder, "MaxTokensParameter", model.MaxTokensParameter)
                AppendSetting(builder, "ContextWindow", model.ContextWindow)
                ' The "R" format writes the double so that parsing it gives the same value, e.g.
                ' 0.85 stays 0.85 and still fits the inclusive 0.1 to 1.0 range that Load checks.
                AppendSetting(builder, "ContextWarningPercent", model.ContextWarningPercent.ToString("R", Globalization.CultureInfo.InvariantCulture))
                AppendSetting(builder, "TimeoutSeconds", model.TimeoutSeconds)
                AppendSetting(builder, "StopSequences", String.Join("||", model.StopSequences.Select(Function(value) Escape(value))))
                AppendSetting(builder, "ResponseTextPath", model.ResponseTextPath)
                ' Fallback paths are joined without escaping, which matches ReadFallbackPaths,
                ' because that method only trims the entries.
                AppendSetting(builder, "ResponseTextFallbackPaths", String.Join("||", model.ResponseTextFallbackPaths))
                AppendSetting(builder, "UsagePromptTokensPath", model.UsagePromptTokensPath)
                AppendSetting(builder, "UsageCompletionTokensPath", model.UsageCompletionTokensPath)
                AppendSetting(builder, "AttachmentMode", model.AttachmentMode)
                AppendSetting(builder, "SupportsFileInput", model.SupportsFileInput)
                AppendSetting(builder, "SupportsPdfInput", model.SupportsPdfInput)
                AppendSetting(builder, "MaxFileBytes", model.MaxFileBytes)
                AppendSetting(builder, "ResponseFilesPath", model.ResponseFilesPath)
                AppendSetting(builder, "ResponseFileNamePath", model.ResponseFileNamePath)
                AppendSetting(builder, "ResponseFileMimeTypePath", model.ResponseFileMimeTypePath)
                AppendSetting(builder, "ResponseFileDataPath", model.ResponseFileDataPath)
                AppendSetting(builder, "ResponseFileUrlPath", model.ResponseFileUrlPath)
                AppendSetting(builder, "SupportsWebSearch", model.SupportsWebSearch)
                AppendSetting(builder, "WebSearchMode", model.WebSearchMode)
                AppendSetting(builder, "WebSearchEndpoint", model.WebSearchEndpoint)
                AppendSetting(builder, "WebSearchTool", model.WebSearchTool)
                AppendSetting(builder, "WebSearchContextLength", model.WebSearchContextLength)

                ' Headers and body entries are written sorted by key, ignoring case, so saving the
                ' same configuration twice gives the same file; the Header. and Body. prefixes are
                ' what ReadModel looks for.
                For Each header In model.ExtraHeaders.OrderBy(Function(item) item.Key, StringComparer.OrdinalIgnoreCase)
                    AppendSetting(builder, "Header." & header.Key, Escape(header.Value))
                Next

                ' Body values keep their kind through SerializeTypedValue here and ParseTypedValue
                ' on load.
                For Each body In model.ExtraBody.OrderBy(Function(item) item.Key, StringComparer.OrdinalIgnoreCase)
                    AppendSetting(builder, "Body." & body.Key, SerializeTypedValue(body.Value))
                Next
            Next

            ' The directory is created first so that a path in a folder that does not exist yet
            ' can still be written; a path without a directory part skips this step.
            Dim normalizedPath = System.IO.Path.GetFullPath(path)
            Dim directoryPath = System.IO.Path.GetDirectoryName(normalizedPath)
            If Not String.IsNullOrWhiteSpace(directoryPath) Then
                Directory.CreateDirectory(directoryPath)
            End If

            ' The file is written as UTF-8 without a byte order mark; Load reads it as UTF-8 in
            ' either case.
            File.WriteAllText(normalizedPath, builder.ToString(), New UTF8Encoding(False))
            ' SourcePath changes only after the write succeeded, so after an exception it keeps
            ' its previous value.
            configuration.SourcePath = normalizedPath
        End Sub

        ''' <summary>
        ''' Returns the shared configuration path only when a file exists there, and Nothing
        ''' otherwise, so a caller must check for Nothing before passing the result to Load.
        ''' </summary>
        Public Shared Function FindConfigurationPath() As String
            Dim sharedPath = LMSetupLauncher.GetCommonConfigurationPath()
            If File.Exists(sharedPath) Then
                Return sharedPath
            End If

            Return Nothing
        End Function

        ''' <summary>
        ''' Builds one profile from its section in a fixed order: plain settings with their
        ''' defaults, then the required-field checks, response paths per provider, lists, extra
        ''' headers and body entries, legacy reasoning settings and finally the token parameter.
        ''' Throws InvalidDataException for a missing Endpoint or Model or for any value the Get
        ''' helpers reject.
        ''' </summary>
        Private Shared Function ReadModel(sectionName As String, values As Dictionary(Of String, String)) As ModelConfiguration
            Dim storedWeldenorKiKey = GetValue(values, "WeldenorKiKey", String.Empty)
            Dim weldenorKiKeyUnavailable = False
            Dim weldenorKiKeyProtectedValue = String.Empty
            ' The two locals are handed to DeserializeFromStorage and copied into the profile
            ' after it returns, so the profile carries the key together with both status values; a
            ' missing key entry is passed on as an empty string.
            Dim weldenorKiKey = WeldenorKiKeyService.DeserializeFromStorage(storedWeldenorKiKey, weldenorKiKeyUnavailable, weldenorKiKeyProtectedValue)

            ' GetValue applies its default only when a key is absent, so "Language=" yields an
            ' empty string; the boolean and number readers also treat an empty value as absent. An
            ' unset ModelType is inferred: an Endpoint containing "/audio/transcriptions" gives
            ' "Transcription", any other Endpoint gives "TextGeneration". Integer minimums are 0
            ' for MaxOutputTokens, 128 for ContextWindow and WebSearchContextLength, and 1 for
            ' TimeoutSeconds and MaxFileBytes, whose default 20971520 equals 20 × 1024 × 1024.
            Dim model As New ModelConfiguration() With {
                .SectionName = sectionName,
                .DisplayName = NormalizeLocalModelLabel(GetValue(values, "DisplayName", sectionName)),
                .Enabled = GetBoolean(values, "Enabled", True),
                .Provider = GetValue(values, "Provider", "OpenAICompatible"),
                .ModelType = GetValue(values, "ModelType", If(GetValue(values, "Endpoint", String.Empty).IndexOf("/audio/transcriptions", StringComparison.OrdinalIgnoreCase) >= 0, "Transcription", "TextGeneration")),
                .Endpoint = GetValue(values, "Endpoint", String.Empty),
                .Model = GetValue(values, "Model", String.Empty),
                .Language = GetValue(values, "Language", String.Empty),
                .ApiKey = GetValue(values, "ApiKey", String.Empty),
                .ApiKeyEnvironment = GetValue(values, "ApiKeyEnvironment", String.Empty),
                .WeldenorKiKey = weldenorKiKey,
                .WeldenorKiKeyUnavailable = weldenorKiKeyUnavailable,
                .WeldenorKiKeyProtectedValue = weldenorKiKeyProtectedValue,
                .AuthHeader = GetValue(values, "AuthHeader", "Authorization"),
                .AuthScheme = GetValue(values, "AuthScheme", "Bearer"),
                .SystemPrompt = Unescape(GetValue(values, "SystemPrompt", String.Empty)),
                .ReasoningSelectionEnabled = GetBoolean(values, "ReasoningSelectionEnabled", False),
                .ReasoningMode = GetValue(values, "ReasoningMode", "Body"),
                .ReasoningParameterPath = GetValue(values, "ReasoningParameterPath", "reasoning_effort"),
                .ReasoningDefault = GetValue(values, "ReasoningDefault", String.Empty),
                .ReasoningSystemPromptTemplate = Unescape(GetValue(values, "ReasoningSystemPromptTemplate", "Reasoning: {value}.")),
                .StreamingMode = NormalizeStreamingMode(GetValue(values, "StreamingMode", "Auto")),
                .Temperature = GetNullableDouble(values, "Temperature", 0.7),
                .TopP = GetNullableDouble(values, "TopP", Nothing),
                .TopK = GetNullableInteger(values, "TopK", Nothing),
                .FrequencyPenalty = GetNullableDouble(values, "FrequencyPenalty", Nothing),
                .PresencePenalty = GetNullableDouble(values, "PresencePenalty", Nothing),
                .MaxOutputTokens = GetInteger(values, "MaxOutputTokens", 1024, 0),
                .ContextWindow = GetInteger(values, "ContextWindow", 8192, 128),
                .ContextWarningPercent = GetDouble(values, "ContextWarningPercent", 0.85, 0.1, 1.0),
                .TimeoutSeconds = GetInteger(values, "TimeoutSeconds", 120, 1),
                .MaxTokensParameter = GetValue(values, "MaxTokensParameter", "max_tokens"),
                .AttachmentMode = GetValue(values, "AttachmentMode", "Auto"),
                .SupportsFileInput = GetBoolean(values, "SupportsFileInput", True),
                .SupportsPdfInput = GetBoolean(values, "SupportsPdfInput", True),
                .FileInputCapabilityConfigured = values.ContainsKey("SupportsFileInput") OrElse values.ContainsKey("SupportsPdfInput"),
                .MaxFileBytes = GetInteger(values, "MaxFileBytes", 20971520, 1),
                .ResponseFilesPath = GetValue(values, "ResponseFilesPath", String.Empty),
                .ResponseFileNamePath = GetValue(values, "ResponseFileNamePath", "filename"),
                .ResponseFileMimeTypePath = GetValue(values, "ResponseFileMimeTypePath", "mime_type"),
                .ResponseFileDataPath = GetValue(values, "ResponseFileDataPath", "data"),
                .ResponseFileUrlPath = GetValue(values, "ResponseFileUrlPath", "url"),
                .SupportsWebSearch = GetBoolean(values, "SupportsWebSearch", False),
                .WebSearchMode = GetValue(values, "WebSearchMode", "LMStudioIntegrations"),
                .WebSearchEndpoint = GetValue(values, "WebSearchEndpoint", String.Empty),
                .WebSearchTool = GetValue(values, "WebSearchTool", "mcp/web-search"),
                .WebSearchContextLength = GetInteger(values, "WebSearchContextLength", 16384, 128)
            }

            ' A profile that accepts PDF input is treated as accepting files in general, even when
            ' the file says SupportsFileInput=False.
            If model.SupportsPdfInput Then
                model.SupportsFileInput = True
            End If

            ' Both required fields are checked only after reading, because GetValue returns an
            ' empty string both for a missing entry and for an empty one.
            If String.IsNullOrWhiteSpace(model.Endpoint) Then
                Throw New InvalidDataException($"Im Profil [Model:{sectionName}] fehlt Endpoint.")
            End If

            If String.IsNullOrWhiteSpace(model.Model) Then
                Throw New InvalidDataException($"Im Profil [Model:{sectionName}] fehlt Model.")
            End If

            ' The property tested here is read only now that Provider, Endpoint and Model are set.
            ' In this branch the response file paths from the initializer are replaced only where
            ' the section has no entry of its own, so an explicit empty entry stays empty.
            If model.IsGemini Then
                If Not values.ContainsKey("ResponseFilesPath") Then model.ResponseFilesPath = "candidates[0].content.parts"
                If Not values.ContainsKey("ResponseFileNamePath") Then model.ResponseFileNamePath = String.Empty
                If Not values.ContainsKey("ResponseFileMimeTypePath") Then model.ResponseFileMimeTypePath = "inlineData.mimeType"
                If Not values.ContainsKey("ResponseFileDataPath") Then model.ResponseFileDataPath = "inlineData.data"
                If Not values.ContainsKey("ResponseFileUrlPath") Then model.ResponseFileUrlPath = String.Empty
                ' The text path, fallback paths and usage paths get no value in the initializer;
                ' each branch sets them with its own defaults.
                model.ResponseTextPath = GetValue(values, "ResponseTextPath", "candidates[0].content.parts[0].text")
                ReadFallbackPaths(values, model, "candidates[0].content.parts||text||output_text")
                model.UsagePromptTokensPath = GetValue(values, "UsagePromptTokensPath", "usageMetadata.promptTokenCount")
                model.UsageCompletionTokensPath = GetValue(values, "UsageCompletionTokensPath", "usageMetadata.candidatesTokenCount")
            Else
                model.ResponseTextPath = GetValue(values, "ResponseTextPath", "choices[0].message.content")
                ReadFallbackPaths(values, model, "choices[0].text||output_text||response||choices[0].message.reasoning_content||choices[0].message.reasoning")
                model.UsagePromptTokensPath = GetValue(values, "UsagePromptTokensPath", "usage.prompt_tokens")
                model.UsageCompletionTokensPath = GetValue(values, "UsageCompletionTokensPath", "usage.completion_tokens")
            End If

            ' The raw text is split on "||" before unescaping, so an escaped line break cannot
            ' create an extra entry; "END||\n\n" gives two entries, "END" and a string of two line
            ' breaks.
            Dim stopSequences = GetValue(values, "StopSequences", String.Empty)
            If Not String.IsNullOrWhiteSpace(stopSequences) Then
                model.StopSequences.AddRange(stopSequences.Split(New String() {"||"}, StringSplitOptions.RemoveEmptyEntries).Select(Function(value) Unescape(value.Trim())))
            End If

            ' Header. and Body. keys are matched without regard to case, and the rest of the key,
            ' with its case as written, becomes the dictionary key; header values are unescaped,
            ' while body values are turned into typed values.
            For Each item In values
                If item.Key.StartsWith("Header.", StringComparison.OrdinalIgnoreCase) Then
                    model.ExtraHeaders(item.Key.Substring("Header.".Length)) = Unescape(item.Value)
                ElseIf item.Key.StartsWith("Body.", StringComparison.OrdinalIgnoreCase) Then
                    model.ExtraBody(item.Key.Substring("Body.".Length)) = ParseTypedValue(item.Value)
                End If
            Next

            ' ReasoningSystemPromptTemplate wurde oben bereits unescapt gelesen (consistent mit anderen Prompt-Feldern).

            Dim reasoningValues = GetValue(values, "ReasoningValues", String.Empty)
            If Not String.IsNullOrWhiteSpace(reasoningValues) Then
                model.ReasoningValues.AddRange(reasoningValues.Split(New String() {"||"}, StringSplitOptions.RemoveEmptyEntries).Select(Function(value) Unescape(value.Trim())))
            End If

            ' This must run after the Body. loop because it reads a reasoning_effort body entry,
            ' and after ReasoningValues were read because it replaces that list.
            ApplyLegacyReasoningDefaults(model, values)
            ' Runs last so the token parameter is chosen from the final Endpoint, Model and
            ' configured MaxTokensParameter.
            model.MaxTokensParameter = OutputTokenPolicy.ResolveChatParameter(model.Endpoint, model.Model, model.MaxTokensParameter)

            Return model
        End Function

        ''' <summary>
        ''' Maps English and German on and off words, in any case and with surrounding spaces, to
        ''' "Enabled" or "Disabled"; anything else, including null, empty or "Auto", gives "Auto".
        ''' Example: " OFF " gives "Disabled", and "maybe" gives "Auto".
        ''' </summary>
        Private Shared Function NormalizeStreamingMode(value As String) As String
            Select Case (If(value, String.Empty)).Trim().ToLowerInvariant()
                Case "enabled", "ein", "on", "true"
                    Return "Enabled"
                Case "disabled", "aus", "off", "false"
                    Return "Disabled"
                Case Else
                    Return "Auto"
            End Select
        End Function

        ''' <summary>
        ''' Applies fixed reasoning settings only to profiles whose section has no
        ''' ReasoningSelectionEnabled entry.
        ''' </summary>
        Private Shared Sub ApplyLegacyReasoningDefaults(model As ModelConfiguration, values As Dictionary(Of String, String))
            ' An explicit entry, True or False, leaves the profile as read; because Save writes
            ' this key for every profile, a file saved once skips this method on the next load.
            If values.ContainsKey("ReasoningSelectionEnabled") Then
                Return
            End If

            ' Only model names that start with this prefix, in any case, are changed; all other
            ' profiles are left as read.
            If (If(model.Model, String.Empty)).StartsWith("openai/gpt-oss-", StringComparison.OrdinalIgnoreCase) Then
                Dim legacyValue As Object = Nothing
                Dim legacyDefault = "low"
                ' An existing reasoning_effort body value becomes the default choice, e.g.
                ' Body.reasoning_effort=high gives "high"; a missing, null or blank value leaves
                ' "low".
                If model.ExtraBody.TryGetValue("reasoning_effort", legacyValue) AndAlso legacyValue IsNot Nothing Then
                    legacyDefault = Convert.ToString(legacyValue, Globalization.CultureInfo.InvariantCulture).Trim()
                End If

                ' The list read from the file is cleared first, so the result is exactly low,
                ' medium and high.
                model.ReasoningSelectionEnabled = True
                model.ReasoningMode = "BodyAndSystemPrompt"
                model.ReasoningParameterPath = "reasoning_effort"
                model.ReasoningValues.Clear()
                model.ReasoningValues.AddRange({"low", "medium", "high"})
                model.ReasoningDefault = If(String.IsNullOrWhiteSpace(legacyDefault), "low", legacyDefault)
                model.ReasoningSystemPromptTemplate = "Reasoning: {value}."
            End If
        End Sub

        ''' <summary>
        ''' Rewrites labels that start with either old prefix, in any case, so that they start with
        ''' "Local": a suffix such as " Chat" gives "Local Chat", the bare prefix gives "Local", and
        ''' a suffix of only "lokal" gives a fixed German label. Other values are only trimmed, and
        ''' null gives an empty string.
        ''' </summary>
        Private Shared Function NormalizeLocalModelLabel(value As String) As String
            Dim rawValue = (If(value, String.Empty)).Trim()
            For Each oldPrefix In {"LM Studio", "LM-Studio"}
                If rawValue.StartsWith(oldPrefix, StringComparison.OrdinalIgnoreCase) Then
                    Dim suffix = rawValue.Substring(oldPrefix.Length).TrimStart()
                    If suffix.Equals("lokal", StringComparison.OrdinalIgnoreCase) Then
                        Return "Local · Benutzerdefiniertes Modell"
                    End If

                    Return "Local" + If(suffix.Length = 0, String.Empty, " " + suffix)
                End If
            Next

            Return rawValue
        End Function

        ''' <summary>
        ''' A configured ResponseTextFallbackPaths entry replaces the defaults entirely rather than
        ''' adding to them, and an entry that is present but empty adds no paths at all. Entries are
        ''' trimmed and empty ones dropped, so "a|| ||b" gives a and b.
        ''' </summary>
        Private Shared Sub ReadFallbackPaths(values As Dictionary(Of String, String), model As ModelConfiguration, defaultPaths As String)
            Dim fallbackPaths = GetValue(values, "ResponseTextFallbackPaths", defaultPaths)
            If Not String.IsNullOrWhiteSpace(fallbackPaths) Then
                model.ResponseTextFallbackPaths.AddRange(fallbackPaths.Split(New String() {"||"}, StringSplitOptions.RemoveEmptyEntries).Select(Function(path) path.Trim()).Where(Function(path) path.Length > 0))
            End If
        End Sub

        ''' <summary>
        ''' Turns the lines into a map of sections to key/value maps, both compared without regard
        ''' to case. Blank lines and lines starting with ; or # are skipped, and only whole lines
        ''' count as comments, so in "Key=abc ; x" the value is "abc ; x".
        ''' </summary>
        Private Shared Function ParseIni(lines As IEnumerable(Of String)) As Dictionary(Of String, Dictionary(Of String, String))
            Dim result As New Dictionary(Of String, Dictionary(Of String, String))(StringComparer.OrdinalIgnoreCase)
            Dim currentSection As Dictionary(Of String, String) = Nothing

            ' The counter starts at 1 so that error messages give line numbers as a text editor
            ' shows them.
            For lineNumber = 1 To lines.Count()
                Dim rawLine = lines.ElementAt(lineNumber - 1)
                Dim line = rawLine.Trim()
                If line.Length = 0 OrElse line.StartsWith(";", StringComparison.Ordinal) OrElse line.StartsWith("#", StringComparison.Ordinal) Then
                    Continue For
                End If

                ' A line counts as a header only if it both starts with [ and ends with ];
                ' "[Model:A" without the closing bracket is treated as a key/value line and then
                ' fails for lacking an =.
                If line.StartsWith("[", StringComparison.Ordinal) AndAlso line.EndsWith("]", StringComparison.Ordinal) Then
                    Dim sectionName = line.Substring(1, line.Length - 2).Trim()
                    If sectionName.Length = 0 Then
                        Throw New InvalidDataException($"Leerer Abschnittsname in Zeile {lineNumber}.")
                    End If

                    ' A repeated section name, in any case, reuses the existing map, so its keys
                    ' merge with the earlier ones and later values win.
                    If Not result.TryGetValue(sectionName, currentSection) Then
                        currentSection = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                        result.Add(sectionName, currentSection)
                    End If
                Else
                    ' Any key/value line before the first section header is rejected.
                    If currentSection Is Nothing Then
                        Throw New InvalidDataException($"Wert außerhalb eines Abschnitts in Zeile {lineNumber}.")
                    End If

                    ' Only the first = separates key from value, so values may contain =
                    ' themselves: "Header.X=a=b" gives key Header.X and value a=b. A line starting
                    ' with = has no key and is rejected, and since both sides are trimmed, spaces
                    ' around = do not matter.
                    Dim separatorIndex = line.IndexOf("="c)
                    If separatorIndex <= 0 Then
                        Throw New InvalidDataException($"Ungültiger INI-Eintrag in Zeile {lineNumber}: {rawLine}")
                    End If

                    Dim key = line.Substring(0, separatorIndex).Trim()
                    Dim value = line.Substring(separatorIndex + 1).Trim()
                    ' A repeated key within a section overwrites the earlier value without an
                    ' error.
                    currentSection(key) = value
                End If
            Next

            Return result
        End Function

        ''' <summary>
        ''' Returns the stored text whenever the key exists, even if it is empty, and the fallback
        ''' only for an absent key; callers that want empty to mean absent check the length
        ''' themselves, as GetBoolean and the number readers do.
        ''' </summary>
        Private Shared Function GetValue(values As Dictionary(Of String, String), key As String, fallback As String) As String
            Dim result As String = Nothing
            If values.TryGetValue(key, result) Then
                Return result
            End If

            Return fallback
        End Function

        ''' <summary>
        ''' Empty or missing gives the fallback. Boolean.TryParse accepts true and false in any
        ''' case, then 1 and 0 and yes/no or ja/nein in any case are accepted, and any other text
        ''' throws with the key name instead of falling back.
        ''' </summary>
        Private Shared Function GetBoolean(values As Dictionary(Of String, String), key As String, fallback As Boolean) As Boolean
            Dim rawValue = GetValue(values, key, String.Empty)
            If rawValue.Length = 0 Then
                Return fallback
            End If

            Dim parsed As Boolean
            If Boolean.TryParse(rawValue, parsed) Then
                Return parsed
            End If

            If rawValue = "1" OrElse rawValue.Equals("yes", StringComparison.OrdinalIgnoreCase) OrElse rawValue.Equals("ja", StringComparison.OrdinalIgnoreCase) Then
                Return True
            End If

            If rawValue = "0" OrElse rawValue.Equals("no", StringComparison.OrdinalIgnoreCase) OrElse rawValue.Equals("nein", StringComparison.OrdinalIgnoreCase) Then
                Return False
            End If

            Throw New InvalidDataException($"{key} muss True oder False sein (aktuell: {rawValue}).")
        End Function

        ''' <summary>
        ''' Adds a lower bound to GetNullableInteger; since the word null yields no value, a
        ''' required integer written as null is rejected like one below the minimum. Example:
        ''' ContextWindow=64 with minimum 128 throws, while a missing ContextWindow gives 8192.
        ''' </summary>
        Private Shared Function GetInteger(values As Dictionary(Of String, String), key As String, fallback As Integer, minimum As Integer) As Integer
            Dim value = GetNullableInteger(values, key, fallback)
            If Not value.HasValue OrElse value.Value < minimum Then
                Throw New InvalidDataException($"{key} muss mindestens {minimum} sein.")
            End If

            Return value.Value
        End Function

        ''' <summary>
        ''' Empty or missing gives the fallback, the word null gives no value, and otherwise the
        ''' text must be a whole number in invariant format; "1.5" or a number outside the Integer
        ''' range throws.
        ''' </summary>
        Private Shared Function GetNullableInteger(values As Dictionary(Of String, String), key As String, fallback As Integer?) As Integer?
            Dim rawValue = GetValue(values, key, String.Empty)
            If rawValue.Length = 0 Then
                Return fallback
            End If

            If rawValue.Equals("null", StringComparison.OrdinalIgnoreCase) Then
                Return Nothing
            End If

            Dim parsed As Integer
            If Integer.TryParse(rawValue, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, parsed) Then
                Return parsed
            End If

            Throw New InvalidDataException($"{key} ist keine gültige Ganzzahl (aktuell: {rawValue}).")
        End Function

        ''' <summary>
        ''' Both bounds are inclusive: for ContextWarningPercent, 0.1 and 1.0 pass while 1.5 or null
        ''' throw.
        ''' </summary>
        Private Shared Function GetDouble(values As Dictionary(Of String, String), key As String, fallback As Double, minimum As Double, maximum As Double) As Double
            Dim value = GetNullableDouble(values, key, fallback)
            If Not value.HasValue OrElse value.Value < minimum OrElse value.Value > maximum Then
                Throw New InvalidDataException($"{key} muss zwischen {minimum} und {maximum} liegen.")
            End If

            Return value.Value
        End Function

        ''' <summary>
        ''' Parses with the invariant culture, so the decimal separator is a dot; "0,7" fails and
        ''' throws with a hint to use a dot, while "7e-1" is accepted as 0.7.
        ''' </summary>
        Private Shared Function GetNullableDouble(values As Dictionary(Of String, String), key As String, fallback As Double?) As Double?
            Dim rawValue = GetValue(values, key, String.Empty)
            If rawValue.Length = 0 Then
                Return fallback
            End If

            If rawValue.Equals("null", StringComparison.OrdinalIgnoreCase) Then
                Return Nothing
            End If

            Dim parsed As Double
            If Double.TryParse(rawValue, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, parsed) Then
                Return parsed
            End If

            Throw New InvalidDataException($"{key} ist keine gültige Dezimalzahl. Bitte einen Punkt verwenden (aktuell: {rawValue}).")
        End Function

        ''' <summary>
        ''' Reverses Escape for its two sequences: "\n" becomes the platform line break and "\t" a
        ''' tab; null gives an empty string.
        ''' </summary>
        Private Shared Function Unescape(value As String) As String
            Return (If(value, String.Empty)).Replace("\n", Environment.NewLine).Replace("\t", vbTab)
        End Function

        ''' <summary>
        ''' CR LF pairs are replaced first so that one line break becomes one "\n" and not two; lone
        ''' CR and LF are then replaced as well. Example: "a", CR LF, "b", CR, "c" becomes a\nb\nc
        ''' on a single line.
        ''' </summary>
        Private Shared Function Escape(value As String) As String
            Return (If(value, String.Empty)).Replace(ChrW(13) & ChrW(10), "\n").Replace(ChrW(13), "\n").Replace(ChrW(10), "\n").Replace(vbTab, "\t")
        End Function

        ''' <summary>
        ''' A null value leaves nothing after the =, which the boolean and number readers treat as
        ''' absent and which plain string keys read back as empty text.
        ''' </summary>
        Private Shared Sub AppendSetting(builder As StringBuilder, key As String, value As Object)
            builder.Append(key).Append("=").AppendLine(If(value Is Nothing, String.Empty, Convert.ToString(value, Globalization.CultureInfo.InvariantCulture)))
        End Sub

        ''' <summary>
        ''' Uses "R" so that the double reads back to the same value; no value gives the word null,
        ''' which the nullable readers turn back into no value.
        ''' </summary>
        Private Shared Function FormatNullable(value As Double?) As String
            If Not value.HasValue Then
                Return "null"
            End If

            Return value.Value.ToString("R", Globalization.CultureInfo.InvariantCulture)
        End Function

        Private Shared Function FormatNullable(value As Integer?) As String
            If Not value.HasValue Then
                Return "null"
            End If

            Return value.Value.ToString(Globalization.CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' Writes a body value so that ParseTypedValue returns the same kind: null as the word
        ''' null, booleans as lower-case true or false, strings escaped, formattable numbers in
        ''' invariant format, and anything else, such as dictionaries or arrays, as JSON. A string
        ''' that reads like a number, a boolean or JSON is written unchanged and therefore comes
        ''' back typed on load.
        ''' </summary>
        Private Shared Function SerializeTypedValue(value As Object) As String
            If value Is Nothing Then
                Return "null"
            End If

            If TypeOf value Is Boolean Then
                Return DirectCast(value, Boolean).ToString().ToLowerInvariant()
            End If

            If TypeOf value Is String Then
                Return Escape(DirectCast(value, String))
            End If

            If TypeOf value Is IFormattable AndAlso Not TypeOf value Is IDictionary(Of String, Object) Then
                Return DirectCast(value, IFormattable).ToString(Nothing, Globalization.CultureInfo.InvariantCulture)
            End If

            Return New JavaScriptSerializer().Serialize(value)
        End Function

        ''' <summary>
        ''' Tries the kinds in a fixed order: null, boolean, Integer, Double, JSON object or array,
        ''' and plain string last. Example: "3" gives Integer 3, "3.5" gives Double 3.5,
        ''' "3000000000" does not fit an Integer and becomes the Double 3E9, and "fast" stays a
        ''' string.
        ''' </summary>
        Friend Shared Function ParseTypedValue(raw As String) As Object
            ' Unescaping comes before trimming, so an escaped line break at either end of the
            ' value is removed.
            Dim value = Unescape(raw).Trim()
            If value.Equals("null", StringComparison.OrdinalIgnoreCase) Then
                Return Nothing
            End If

            Dim boolValue As Boolean
            If Boolean.TryParse(value, boolValue) Then
                Return boolValue
            End If

            Dim integerValue As Integer
            If Integer.TryParse(value, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, integerValue) Then
                Return integerValue
            End If

            Dim doubleValue As Double
            If Double.TryParse(value, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, doubleValue) Then
                Return doubleValue
            End If

            ' Only text wrapped in braces or brackets is tried as JSON; JavaScriptSerializer
            ' returns objects as dictionaries and arrays as object arrays, and a parse failure is
            ' rethrown as InvalidDataException like the other configuration errors.
            If (value.StartsWith("{", StringComparison.Ordinal) AndAlso value.EndsWith("}", StringComparison.Ordinal)) OrElse
               (value.StartsWith("[", StringComparison.Ordinal) AndAlso value.EndsWith("]", StringComparison.Ordinal)) Then
                Try
                    Return New JavaScriptSerializer().DeserializeObject(value)
                Catch ex As ArgumentException
                    Throw New InvalidDataException($"Ungültiges JSON in Body.*: {value}", ex)
                End Try
            End If

            Return value
        End Function
    End Class
End Namespace
