' Implements a WPF settings editor for an application configuration made of general options and a
' list of model profiles. The constructor clones the given or loaded configuration into
' _workingConfiguration, so edits touch only that copy until SaveButton_Click writes it through
' ConfigurationService. Switching profiles, adding, testing or saving first calls
' TryCaptureCurrentModel, which validates the model form and writes it into _currentModel;
' LoadModelFields does the reverse. A profile can be enabled only after a successful connection
' test, which is recorded as a SHA-256 fingerprint per profile object. Any later captured change
' to a fingerprinted field switches the profile off again.
Imports System.Globalization
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports Microsoft.Win32
Imports System.Web.Script.Serialization
Imports LMSetup.Models
Imports LMSetup.Services

''' <summary>
''' Code-behind for the XAML window. The named controls used throughout are created by
''' InitializeComponent, so no control may be touched in the constructor before that call.
''' </summary>
Public Class SettingsWindow
    Inherits Window

    ''' <summary>
    ''' Loads the configuration in the constructor, saves it in SaveButton_Click and supplies the
    ''' fallback path for export; the Friend constructor lets a caller pass its own instance.
    ''' </summary>
    Private ReadOnly _configurationService As ConfigurationService
    ''' <summary>
    ''' Used only for TestConnectionAsync. ValidateSpeechConfiguration is called through the type
    ''' name instead, because it is shared.
    ''' </summary>
    Private ReadOnly _modelClient As New ModelClient
    ''' <summary>
    ''' Deep copy of the configuration being edited. Profile buttons, form fields and saves all read
    ''' and write this object, not the instance the caller passed in.
    ''' </summary>
    Private ReadOnly _workingConfiguration As ApplicationConfiguration
    ''' <summary>
    ''' Maps each profile object to the fingerprint of its settings at the last successful test, or
    ''' at load time if the profile was already enabled. A profile that is missing from the map, or
    ''' whose current fingerprint differs, cannot be enabled without a new test.
    ''' </summary>
    Private ReadOnly _validatedActivationFingerprints As New Dictionary(Of ModelConfiguration, String)
    ''' <summary>
    ''' Profile shown in the model panel, or Nothing while the general panel is shown. It is a live
    ''' element of _workingConfiguration.Models, so capture writes straight into the list.
    ''' </summary>
    Private _currentModel As ModelConfiguration
    ''' <summary>
    ''' Another profile whose section name clashes with the one being typed. RefreshProfileButtons
    ''' paints it red, and LoadModelFields clears it when a new profile is opened.
    ''' </summary>
    Private _profileNameConflict As ModelConfiguration
    ''' <summary>
    ''' Set while SetEnabledCheckBox changes the check box from code. The Checked and Unchecked
    ''' handlers then ignore the change instead of starting a test or dropping the fingerprint.
    ''' </summary>
    Private _updatingEnabledCheckBox As Boolean
    ''' <summary>
    ''' True while a connection test is being awaited. During that time the handlers that switch,
    ''' add, delete, save or export return early, and TestCurrentModelConnectionAsync refuses to
    ''' start a second test.
    ''' </summary>
    Private _connectionTestInProgress As Boolean

    ''' <summary>
    ''' The parameterless form loads the shared configuration file through a new
    ''' ConfigurationService.
    ''' </summary>
    Public Sub New()
        Me.New(Nothing, New ConfigurationService)
    End Sub

    ''' <summary>
    ''' Edits a copy of the given configuration. Passing Nothing makes the constructor load the
    ''' configuration from disk instead.
    ''' </summary>
    Public Sub New(configuration As ApplicationConfiguration)
        Me.New(configuration, New ConfigurationService)
    End Sub

    ''' <summary>
    ''' Throws on a missing service before InitializeComponent runs. When no configuration is
    ''' passed, EnsureCommonConfiguration supplies the path and Load reads the file; in both cases
    ''' the window then works on a clone.
    ''' </summary>
    Friend Sub New(configuration As ApplicationConfiguration, configurationService As ConfigurationService)
        If configurationService Is Nothing Then
            Throw New ArgumentNullException(NameOf(configurationService))
        End If
        _configurationService = configurationService
        InitializeComponent()

        Dim configurationPath As String

        If configuration Is Nothing Then
            configurationPath = _configurationService.EnsureCommonConfiguration()
            configuration = _configurationService.Load(configurationPath)
        End If

        ' Cloning leaves the caller's configuration untouched when the window is closed without
        ' saving, and CancelButton_Click relies on this.
        _workingConfiguration = CloneConfiguration(configuration)
        ' Profiles that are already enabled in the loaded file are treated as tested. Their
        ' current fingerprint is stored, so they stay enabled through a capture unless a
        ' fingerprinted field changes. Example: editing the timeout of an enabled profile keeps it
        ' enabled, while editing its endpoint switches it off.
        For Each model In _workingConfiguration.Models.Where(Function(item) item.Enabled)
            RegisterSuccessfulConnectionTest(model)
        Next

        ' These strings are the provider values stored in profiles. LoadModelFields selects by the
        ' same text, and capture reads SelectedItem back, defaulting to OpenAICompatible.
        ProviderComboBox.ItemsSource = New String() {"OpenAICompatible", "Gemini"}
        ' Attachment modes offered to the user. Capture reads SelectedItem as text, and an unknown
        ' stored mode falls back to Auto on load.
        AttachmentModeComboBox.ItemsSource = New String() {"Auto", "OpenAIContentParts", "PdfPagesAsImages", "GeminiInlineData", "TextInline", "Disabled"}
        ' Must run after _workingConfiguration is assigned, because several suggestion lists start
        ' from the values already used by the profiles.
        InitializeEditableChoices()

        ' The full path goes into the text and the tooltip. The window title uses the bare file
        ' name, or the whole path when no file name can be split off it.
        ConfigurationPathText.Text = _workingConfiguration.SourcePath
        ConfigurationPathText.ToolTip = _workingConfiguration.SourcePath
        Dim configurationFileName = System.IO.Path.GetFileName(_workingConfiguration.SourcePath)
        If String.IsNullOrWhiteSpace(configurationFileName) Then configurationFileName = _workingConfiguration.SourcePath
        ConfigurationFileNameText.Text = configurationFileName
        ConfigurationFileNameText.ToolTip = _workingConfiguration.SourcePath
        Title = "LMSetup · " & configurationFileName
        LoadGeneralFields()
        RefreshProfileButtons()
        ShowGeneralPanel()
    End Sub

    ''' <summary>
    ''' Fills the drop-down suggestions of the editable combo boxes. Where a list joins profile
    ''' values with presets, the profile values come first. The user can still type any text, and
    ''' capture validates it.
    ''' </summary>
    Private Sub InitializeEditableChoices()
        SetEditableChoices(
            GeneralDefaultModelTextBox,
            _workingConfiguration.Models.SelectMany(Function(item) New String() {item.SectionName, item.DisplayName}))
        SetEditableChoices(
            EndpointTextBox,
            _workingConfiguration.Models.Select(Function(item) item.Endpoint).Concat(
            {"http://localhost:1234/v1/",
             "https://api.openai.com/v1/",
             "https://generativelanguage.googleapis.com/v1beta/models/{model}:generateContent?key={key}"}))
        ' Unlike SetEditableChoices, model ids are deduplicated ordinally, so ids that differ only
        ' in case both stay in the list. Null ids become empty entries.
        ModelIdTextBox.ItemsSource = _workingConfiguration.Models.Select(Function(item) item.Model).Concat({"whisper"}).Select(
            Function(value) If(value, String.Empty).Trim()).Distinct(StringComparer.Ordinal).ToList()
        SetEditableChoices(
            WebSearchEndpointTextBox,
            _workingConfiguration.Models.Select(Function(item) item.WebSearchEndpoint).Concat(
            {String.Empty, "https://api.openai.com/v1/responses"}))
        ' Tool suggestions include both plain integration names and JSON tool objects. The doubled
        ' quotes are how VB writes literal quote characters inside the JSON text.
        SetEditableChoices(
            WebSearchToolTextBox,
            {"mcp/web-search",
             "{""type"":""plugin"",""id"":""mcp/playwright""}",
             "web_search",
             "{""type"":""web_search""}"})
        SetEditableChoices(WebSearchContextLengthTextBox, {"4096", "8192", "16384", "32768", "65536", "131072"})
        SetEditableChoices(ApiKeyEnvironmentTextBox, {String.Empty, "LM_API_TOKEN", "OPENAI_API_KEY", "GOOGLE_API_KEY", "GEMINI_API_KEY", "ANTHROPIC_API_KEY"})
        SetEditableChoices(AuthHeaderTextBox, {String.Empty, "Authorization", "x-api-key", "X-API-Key", "api-key", "X-Goog-Api-Key"})
        SetEditableChoices(AuthSchemeTextBox, {String.Empty, "Bearer", "Basic", "Token"})
        SetEditableChoices(ReasoningParameterPathTextBox, {"reasoning_effort", "reasoning.effort", "reasoningEffort", "thinkingConfig.thinkingBudget"})
        ' Multi-value fields use || as separator, the same token SplitValues splits on and
        ' LoadModelFields joins with.
        SetEditableChoices(ReasoningValuesTextBox, {"low||medium||high||xhigh||max", "minimal||low||medium||high", "low||medium||high", "off||on"})
        SetEditableChoices(ReasoningDefaultTextBox, {String.Empty, "minimal", "low", "medium", "high", "xhigh", "max", "off", "on"})
        SetEditableChoices(TemperatureTextBox, {String.Empty, "0", "0.1", "0.2", "0.5", "0.7", "1"})
        SetEditableChoices(TopPTextBox, {String.Empty, "0.1", "0.5", "0.9", "0.95", "1"})
        SetEditableChoices(TopKTextBox, {String.Empty, "1", "20", "40", "50", "100"})
        SetEditableChoices(FrequencyPenaltyTextBox, {String.Empty, "0", "0.5", "1", "2"})
        SetEditableChoices(PresencePenaltyTextBox, {String.Empty, "0", "0.5", "1", "2"})
        ' 0 is offered because capture accepts 0 for max output tokens, and the connection test
        ' leaves 0 unchanged.
        SetEditableChoices(MaxOutputTokensTextBox, {"0", "256", "512", "1024", "2048", "4096", "8192", "16384", "32768"})
        SetEditableChoices(ContextWindowTextBox, {"4096", "8192", "16384", "32768", "65536", "131072"})
        SetEditableChoices(ContextWarningTextBox, {"0.7", "0.8", "0.85", "0.9", "0.95"})
        SetEditableChoices(TimeoutTextBox, {"30", "60", "120", "300", "600", "1200"})
        SetEditableChoices(MaxTokensParameterTextBox, {"max_tokens", "max_completion_tokens", "max_output_tokens", "generationConfig.maxOutputTokens"})
        SetEditableChoices(ResponseTextPathTextBox, {"choices[0].message.content", "output_text", "candidates[0].content.parts[0].text", "content[0].text"})
        SetEditableChoices(ResponseFallbackPathsTextBox, {"choices[0].text||choices[0].message.reasoning_content||output_text", "candidates[0].content.parts[0].text||text", "content[0].text||completion"})
        SetEditableChoices(UsagePromptPathTextBox, {String.Empty, "usage.prompt_tokens", "usage.input_tokens", "usageMetadata.promptTokenCount", "stats.input_tokens"})
        SetEditableChoices(UsageCompletionPathTextBox, {String.Empty, "usage.completion_tokens", "usage.output_tokens", "usageMetadata.candidatesTokenCount", "stats.total_output_tokens"})
        SetEditableChoices(MaxFileBytesTextBox, {"1048576", "5242880", "10485760", "20971520", "52428800"})
        SetEditableChoices(ResponseFilesPathTextBox, {String.Empty, "files", "output", "data", "candidates[0].content.parts"})
        SetEditableChoices(ResponseFileNamePathTextBox, {String.Empty, "filename", "name", "file_name"})
        SetEditableChoices(ResponseFileMimeTypePathTextBox, {String.Empty, "mime_type", "mimeType", "inlineData.mimeType"})
        SetEditableChoices(ResponseFileDataPathTextBox, {String.Empty, "data", "b64_json", "inlineData.data"})
        SetEditableChoices(ResponseFileUrlPathTextBox, {String.Empty, "url", "download_url"})
    End Sub

    ''' <summary>
    ''' Trims each value, maps Nothing to an empty entry and drops duplicates that differ only in
    ''' case, keeping the first. Example: {"Bearer", " bearer", Nothing} becomes {"Bearer", ""}.
    ''' ToList builds a fresh list, so later changes to the profiles do not alter the drop-down
    ''' until it is rebuilt.
    ''' </summary>
    Private Shared Sub SetEditableChoices(target As ComboBox, values As IEnumerable(Of String))
        target.ItemsSource = values.Select(Function(value) If(value, String.Empty).Trim()).Distinct(StringComparer.OrdinalIgnoreCase).ToList()
    End Sub

    ''' <summary>
    ''' Copies the general section into its controls. The counterpart, CaptureGeneralFields, reads
    ''' them back only at save time.
    ''' </summary>
    Private Sub LoadGeneralFields()
        GeneralDefaultModelTextBox.Text = _workingConfiguration.General.DefaultModel
        GeneralSendOnEnterCheckBox.IsChecked = _workingConfiguration.General.SendOnEnter
        GeneralShowWelcomeCheckBox.IsChecked = _workingConfiguration.General.ShowWelcomeMessage
        GeneralWelcomeTextBox.Text = _workingConfiguration.General.WelcomeMessage
    End Sub

    Private Sub CaptureGeneralFields()
        _workingConfiguration.General.DefaultModel = GeneralDefaultModelTextBox.Text.Trim()
        ' The agent default is overwritten with the general default, so after a save both hold the
        ' same value, whatever the file contained before.
        _workingConfiguration.Agent.DefaultModel = _workingConfiguration.General.DefaultModel
        ' GetValueOrDefault turns an indeterminate check box into False.
        _workingConfiguration.General.SendOnEnter = GeneralSendOnEnterCheckBox.IsChecked.GetValueOrDefault()
        _workingConfiguration.General.ShowWelcomeMessage = GeneralShowWelcomeCheckBox.IsChecked.GetValueOrDefault()
        _workingConfiguration.General.WelcomeMessage = GeneralWelcomeTextBox.Text
    End Sub

    ''' <summary>
    ''' Rebuilds the profile list from scratch on each call. It must run after any change to profile
    ''' names, enabled state, the filter, the current profile or the clash marker.
    ''' </summary>
    Private Sub RefreshProfileButtons()
        ProfileButtonsItems.Items.Clear()

        ' With the filter checked, only enabled profiles appear. Sorting uses the natural key
        ' first and the raw display name as tie breaker, both ignoring case.
        Dim models = If(OnlyConfiguredModelsCheckBox.IsChecked.GetValueOrDefault(),
            _workingConfiguration.Models.Where(Function(item) item.Enabled),
            _workingConfiguration.Models).
            OrderBy(Function(item) NaturalModelSortKey(item.DisplayName), StringComparer.OrdinalIgnoreCase).
            ThenBy(Function(item) item.DisplayName, StringComparer.OrdinalIgnoreCase)

        For Each model In models
            ' A filled circle marks an enabled profile and a hollow circle a disabled one.
            Dim statusPrefix = If(model.Enabled, "●  ", "○  ")
            Dim profileButton As Button = New Button With {
                .Content = statusPrefix & model.DisplayName & If(
                    model.SectionName.Equals(model.DisplayName, StringComparison.Ordinal),
                    String.Empty,
                    Environment.NewLine & "Profil: " & model.SectionName),
                .Tag = model,
                .HorizontalContentAlignment = HorizontalAlignment.Left,
                .Margin = New Thickness(0, 0, 0, 7),
                .Style = CType(FindResource("SecondaryButton"), Style),
                .ToolTip = "Profil: " & model.SectionName & Environment.NewLine &
                    "Modell: " & model.Model &
                    If(String.IsNullOrWhiteSpace(model.FileInputNotes), String.Empty, Environment.NewLine & model.FileInputNotes)
            }
            ' The clash marker is checked first. The clash search in TryCaptureCurrentModel
            ' excludes the current profile, so the red and the accent colour never fall on the
            ' same button.
            If ReferenceEquals(model, _profileNameConflict) Then
                profileButton.Background = New SolidColorBrush(Color.FromRgb(143, 50, 69))
            ElseIf ReferenceEquals(model, _currentModel) Then
                profileButton.Background = CType(FindResource("AccentBrush"), Brush)
            End If
            ' The Tag holds the profile object itself, which ProfileButton_Click reads back.
            AddHandler profileButton.Click, AddressOf ProfileButton_Click
            ProfileButtonsItems.Items.Add(profileButton)
        Next
    End Sub

    ''' <summary>
    ''' The guard covers a change event raised while InitializeComponent is still loading the
    ''' window, before the working configuration exists.
    ''' </summary>
    Private Sub OnlyConfiguredModelsCheckBox_Changed(sender As Object, e As RoutedEventArgs)
        If _workingConfiguration IsNot Nothing Then
            RefreshProfileButtons()
        End If
    End Sub

    ''' <summary>
    ''' Builds a sort key in which each run of digits is left-padded with zeros to 12 characters, so
    ''' numbers compare by value. Example: "Model 9" becomes "MODEL 000000000009" and "Model 10"
    ''' becomes "MODEL 000000000010", so 9 sorts before 10. Runs longer than 12 digits are left as
    ''' they are.
    ''' </summary>
    Private Shared Function NaturalModelSortKey(value As String) As String
        Return Regex.Replace(If(value, String.Empty).ToUpperInvariant(), "\d+",
            Function(match) match.Value.PadLeft(12, "0"c), RegexOptions.CultureInvariant)
    End Function

    ''' <summary>
    ''' Leaving a profile first captures it. If the capture fails, the warning or the name clash
    ''' stays visible and the profile remains open.
    ''' </summary>
    Private Sub GeneralSettingsButton_Click(sender As Object, e As RoutedEventArgs)
        If _connectionTestInProgress Then
            Return
        End If

        If _currentModel Is Nothing OrElse TryCaptureCurrentModel() Then
            _currentModel = Nothing
            RefreshProfileButtons()
            ShowGeneralPanel()
        End If
    End Sub

    ''' <summary>
    ''' Opens the help window modally, owned by this window.
    ''' </summary>
    Private Sub ModelHelpButton_Click(sender As Object, e As RoutedEventArgs)
        Dim helpWindow As New ModelHelpWindow With {.Owner = Me}
        helpWindow.ShowDialog()
    End Sub

    ''' <summary>
    ''' Ignores clicks on the profile that is already open. The open profile is captured before the
    ''' new one is loaded, so a failed capture keeps the user on the old profile with the unsaved
    ''' input still in the form.
    ''' </summary>
    Private Sub ProfileButton_Click(sender As Object, e As RoutedEventArgs)
        If _connectionTestInProgress Then
            Return
        End If

        Dim model = TryCast(CType(sender, Button).Tag, ModelConfiguration)
        If model Is Nothing OrElse ReferenceEquals(model, _currentModel) Then
            Return
        End If

        If _currentModel Is Nothing OrElse TryCaptureCurrentModel() Then
            _currentModel = model
            LoadModelFields(model)
            RefreshProfileButtons()
            ShowModelPanel()
        End If
    End Sub

    ''' <summary>
    ''' Delete is disabled in the general panel because deletion always acts on _currentModel.
    ''' </summary>
    Private Sub ShowGeneralPanel()
        GeneralPanel.Visibility = Visibility.Visible
        ModelPanel.Visibility = Visibility.Collapsed
        DeleteProfileButton.IsEnabled = False
        GeneralSettingsButton.Background = CType(FindResource("AccentBrush"), Brush)
        SettingsScroller.ScrollToTop()
    End Sub

    ''' <summary>
    ''' Delete follows whether a profile is open, and SetConnectionTestBusy applies the same rule
    ''' when a test ends.
    ''' </summary>
    Private Sub ShowModelPanel()
        GeneralPanel.Visibility = Visibility.Collapsed
        ModelPanel.Visibility = Visibility.Visible
        DeleteProfileButton.IsEnabled = _currentModel IsNot Nothing
        GeneralSettingsButton.Background = CType(FindResource("SurfaceRaisedBrush"), Brush)
        SettingsScroller.ScrollToTop()
    End Sub

    ''' <summary>
    ''' Copies a profile into the form. Any earlier clash marker is cleared first, because it
    ''' belonged to the profile edited before.
    ''' </summary>
    Private Sub LoadModelFields(model As ModelConfiguration)
        _profileNameConflict = Nothing
        ProfileNameConflictText.Visibility = Visibility.Collapsed

        ' Swapped auth values are corrected on the profile object itself as it is loaded, so the
        ' form and the model agree before editing starts.
        Dim authHeader = model.AuthHeader
        Dim authScheme = model.AuthScheme
        If NormalizeAuthenticationOrder(authHeader, authScheme) Then
            model.AuthHeader = authHeader
            model.AuthScheme = authScheme
        End If

        ModelEditorTitle.Text = model.DisplayName
        SectionNameTextBox.Text = model.SectionName
        DisplayNameTextBox.Text = model.DisplayName
        SetEnabledCheckBox(model.Enabled)
        ' When IsGemini is False the form shows OpenAICompatible, whatever other provider text the
        ' profile held.
        ProviderComboBox.SelectedItem = If(model.IsGemini, "Gemini", "OpenAICompatible")
        ' Transcription takes precedence over text-to-speech, and every other profile is shown as
        ' text generation.
        ModelTypeComboBox.SelectedValue = If(model.IsTranscription, "Transcription", If(model.IsTextToSpeech, "TextToSpeech", "TextGeneration"))
        LanguageTextBox.Text = model.Language
        EndpointTextBox.Text = model.Endpoint
        VoicesEndpointTextBox.Text = model.VoicesEndpoint
        ModelIdTextBox.Text = model.Model
        WeldenorKiKeyPasswordBox.Password = model.WeldenorKiKey
        ApiKeyPasswordBox.Password = model.ApiKey
        ApiKeyEnvironmentTextBox.Text = model.ApiKeyEnvironment
        AuthHeaderTextBox.Text = model.AuthHeader
        AuthSchemeTextBox.Text = model.AuthScheme
        SystemPromptTextBox.Text = model.SystemPrompt
        ReasoningSelectionEnabledCheckBox.IsChecked = model.ReasoningSelectionEnabled
        ' Blank modes show as Body. If the stored mode matches no item, SelectedItem stays Nothing
        ' and the next line falls back to Body, which capture would then save.
        ReasoningModeComboBox.SelectedValue = If(String.IsNullOrWhiteSpace(model.ReasoningMode), "Body", model.ReasoningMode)
        If ReasoningModeComboBox.SelectedItem Is Nothing Then ReasoningModeComboBox.SelectedValue = "Body"
        ReasoningParameterPathTextBox.Text = model.ReasoningParameterPath
        ' List fields are shown joined with ||, the inverse of SplitValues used by capture.
        ' Example: {low, high} shows as "low||high".
        ReasoningValuesTextBox.Text = String.Join("||", model.ReasoningValues)
        ReasoningDefaultTextBox.Text = model.ReasoningDefault
        ReasoningSystemPromptTemplateTextBox.Text = model.ReasoningSystemPromptTemplate
        StreamingModeComboBox.SelectedValue = If(String.IsNullOrWhiteSpace(model.StreamingMode), "Auto", model.StreamingMode)
        If StreamingModeComboBox.SelectedItem Is Nothing Then StreamingModeComboBox.SelectedValue = "Auto"
        ' Unset optional numbers show as empty text, which capture parses back to Nothing.
        TemperatureTextBox.Text = FormatNullable(model.Temperature)
        TopPTextBox.Text = FormatNullable(model.TopP)
        TopKTextBox.Text = FormatNullable(model.TopK)
        FrequencyPenaltyTextBox.Text = FormatNullable(model.FrequencyPenalty)
        PresencePenaltyTextBox.Text = FormatNullable(model.PresencePenalty)
        MaxOutputTokensTextBox.Text = model.MaxOutputTokens.ToString(CultureInfo.InvariantCulture)
        ContextWindowTextBox.Text = model.ContextWindow.ToString(CultureInfo.InvariantCulture)
        ' The R format writes the threshold so that it parses back to exactly the same Double.
        ContextWarningTextBox.Text = model.ContextWarningPercent.ToString("R", CultureInfo.InvariantCulture)
        TimeoutTextBox.Text = model.TimeoutSeconds.ToString(CultureInfo.InvariantCulture)
        MaxTokensParameterTextBox.Text = model.MaxTokensParameter
        StopSequencesTextBox.Text = String.Join("||", model.StopSequences)
        ResponseTextPathTextBox.Text = model.ResponseTextPath
        ResponseFallbackPathsTextBox.Text = String.Join("||", model.ResponseTextFallbackPaths)
        UsagePromptPathTextBox.Text = model.UsagePromptTokensPath
        UsageCompletionPathTextBox.Text = model.UsageCompletionTokensPath
        SupportsFileInputCheckBox.IsChecked = model.SupportsFileInput
        SupportsPdfInputCheckBox.IsChecked = model.SupportsPdfInput
        FileInputNotesTextBox.Text = model.FileInputNotes
        AttachmentModeComboBox.SelectedItem = If(String.IsNullOrWhiteSpace(model.AttachmentMode), "Auto", model.AttachmentMode)
        If AttachmentModeComboBox.SelectedItem Is Nothing Then AttachmentModeComboBox.SelectedItem = "Auto"
        MaxFileBytesTextBox.Text = model.MaxFileBytes.ToString(CultureInfo.InvariantCulture)
        ResponseFilesPathTextBox.Text = model.ResponseFilesPath
        ResponseFileNamePathTextBox.Text = model.ResponseFileNamePath
        ResponseFileMimeTypePathTextBox.Text = model.ResponseFileMimeTypePath
        ResponseFileDataPathTextBox.Text = model.ResponseFileDataPath
        ResponseFileUrlPathTextBox.Text = model.ResponseFileUrlPath
        SupportsWebSearchCheckBox.IsChecked = model.SupportsWebSearch
        WebSearchModeComboBox.SelectedValue = If(String.IsNullOrWhiteSpace(model.WebSearchMode), "LMStudioIntegrations", model.WebSearchMode)
        If WebSearchModeComboBox.SelectedItem Is Nothing Then WebSearchModeComboBox.SelectedValue = "LMStudioIntegrations"
        WebSearchEndpointTextBox.Text = model.WebSearchEndpoint
        WebSearchToolTextBox.Text = model.WebSearchTool
        WebSearchContextLengthTextBox.Text = model.WebSearchContextLength.ToString(CultureInfo.InvariantCulture)
        ' Extra headers and body values are shown as Header./Body. lines, the same format
        ' CaptureExtraSettings reads back.
        ExtraSettingsTextBox.Text = BuildExtraSettingsText(model)
        UpdateWeldenorKiKeyStatus(model)
        ' A text-only model id with file or PDF input still switched on shows a warning right
        ' away. Capture would reject the PDF flag outright, and file input unless the mode is
        ' TextInline.
        If IsKnownTextOnlyGptOss(model.Model) AndAlso (model.SupportsFileInput OrElse model.SupportsPdfInput) Then
            ConnectionTestStatusText.Text = "⚠ GPT-OSS ist ein reines Textmodell. Native Datei- und PDF-Eingaben müssen deaktiviert werden; Textdateien sind nur über TextInline möglich."
            ConnectionTestStatusText.Foreground = New SolidColorBrush(Color.FromRgb(255, 200, 92))
        Else
            ConnectionTestStatusText.Text = If(model.IsTextToSpeech,
                "Prüft die Spracherzeugung mit Modell und Stimme. Der kurze Testsatz wird nicht abgespielt.",
                "Prüft den tatsächlichen Chat-Endpunkt und bei aktivierter PDF-Freigabe zusätzlich eine kleine Test-PDF.")
            ConnectionTestStatusText.Foreground = CType(FindResource("MutedTextBrush"), Brush)
        End If
    End Sub

    ''' <summary>
    ''' Validates the open form and copies it into _currentModel. Returns True on success, or
    ''' immediately when no profile is open. Validation errors are thrown and turned into a single
    ''' warning box. A section-name clash instead marks the clashing profile and returns False
    ''' without a box. The optional flag hides the disabled-by-change notice when a test is about to
    ''' replace it.
    ''' </summary>
    Private Function TryCaptureCurrentModel(Optional suppressActivationWarning As Boolean = False) As Boolean
        If _currentModel Is Nothing Then Return True

        Try
            Dim sectionName = SectionNameTextBox.Text.Trim()
            If sectionName.Length = 0 Then
                Throw New InvalidDataException("Der interne Profilname darf nicht leer sein.")
            End If
            ' Brackets and line breaks are rejected because the configuration is written as INI,
            ' where such characters would end or split the section header line around the name.
            If sectionName.IndexOfAny({"["c, "]"c, ControlChars.Cr, ControlChars.Lf}) >= 0 Then
                Throw New InvalidDataException("Der interne Profilname darf keine eckigen Klammern oder Zeilenumbrüche enthalten.")
            End If
            ' The clash test trims stored names and ignores case, so "Local" clashes with an
            ' existing " local ". The current profile is excluded, so keeping its own name is
            ' allowed.
            _profileNameConflict = _workingConfiguration.Models.
                FirstOrDefault(Function(item) Not ReferenceEquals(item, _currentModel) AndAlso
                    item.SectionName.Trim().Equals(sectionName, StringComparison.OrdinalIgnoreCase))
            If _profileNameConflict IsNot Nothing Then
                ' Clearing the filter makes a disabled clashing profile visible. UpdateLayout
                ' makes the new buttons exist before BringIntoView scrolls to the red one.
                OnlyConfiguredModelsCheckBox.IsChecked = False
                RefreshProfileButtons()
                ProfileNameConflictText.Text = "Der interne Profilname '" & sectionName & "' ist bereits vergeben: '" & _profileNameConflict.DisplayName & "' (Modell: " & _profileNameConflict.Model & "). Das vorhandene Profil ist links rot markiert. Bitte einen anderen internen Profilnamen verwenden."
                ProfileNameConflictText.Visibility = Visibility.Visible
                ProfileButtonsItems.UpdateLayout()
                For Each item As Button In ProfileButtonsItems.Items
                    If ReferenceEquals(item.Tag, _profileNameConflict) Then
                        item.BringIntoView()
                        Exit For
                    End If
                Next
                SectionNameTextBox.Focus()
                SectionNameTextBox.SelectAll()
                Return False
            End If
            ProfileNameConflictText.Visibility = Visibility.Collapsed
            Dim displayName = DisplayNameTextBox.Text.Trim()
            If displayName.Length = 0 Then
                Throw New InvalidDataException("Der Anzeigename darf nicht leer sein.")
            End If

            Dim endpoint = EndpointTextBox.Text.Trim()

            Dim endpointUri As Uri = Nothing
            ' Placeholders are replaced with plain words before parsing, so templates containing
            ' {model} and {key} are checked like concrete URLs. Only absolute http and https
            ' addresses pass; text without a scheme, such as "localhost:1234/v1", fails either
            ' way.
            If Not Uri.TryCreate(endpoint.Replace("{model}", "model").Replace("{key}", "key"), UriKind.Absolute, endpointUri) OrElse
                (endpointUri.Scheme <> Uri.UriSchemeHttp AndAlso endpointUri.Scheme <> Uri.UriSchemeHttps) Then
                Throw New InvalidDataException("Endpoint muss eine absolute HTTP- oder HTTPS-URL sein.")
            End If
            If String.IsNullOrWhiteSpace(ModelIdTextBox.Text) Then
                Throw New InvalidDataException("Der Modell-Identifier darf nicht leer sein.")
            End If
            ' The request is read before any field is written. The enabled state is decided at the
            ' end from this request and the fingerprint.
            Dim enableRequested = EnabledCheckBox.IsChecked.GetValueOrDefault()

            ' From here on, fields are written into _currentModel as they are read. When a later
            ' check throws, the method returns False with the earlier fields already updated on
            ' the profile. Section and display names are applied only after every check has
            ' passed.
            _currentModel.Provider = Convert.ToString(ProviderComboBox.SelectedItem, CultureInfo.InvariantCulture)
            If String.IsNullOrWhiteSpace(_currentModel.Provider) Then _currentModel.Provider = "OpenAICompatible"
            _currentModel.ModelType = Convert.ToString(ModelTypeComboBox.SelectedValue, CultureInfo.InvariantCulture)
            If String.IsNullOrWhiteSpace(_currentModel.ModelType) Then _currentModel.ModelType = "TextGeneration"
            _currentModel.Endpoint = endpoint
            _currentModel.VoicesEndpoint = VoicesEndpointTextBox.Text.Trim()
            _currentModel.Model = ModelIdTextBox.Text.Trim()
            _currentModel.Language = LanguageTextBox.Text.Trim()
            ' When the stored protected key could not be read and the box is empty, the key fields
            ' are left as loaded. Otherwise a non-empty entry must pass
            ' WeldenorKiKeyService.Decode, whose result is discarded. The plain value then
            ' replaces the stored one, and the unavailable flag and the protected copy are
            ' cleared.
            Dim weldenorKiKey = WeldenorKiKeyPasswordBox.Password.Trim()
            If Not _currentModel.WeldenorKiKeyUnavailable OrElse weldenorKiKey.Length > 0 Then
                If weldenorKiKey.Length > 0 Then
                    WeldenorKiKeyService.Decode(weldenorKiKey)
                End If

                _currentModel.WeldenorKiKey = weldenorKiKey
                _currentModel.WeldenorKiKeyUnavailable = False
                _currentModel.WeldenorKiKeyProtectedValue = String.Empty
            End If
            _currentModel.ApiKey = ApiKeyPasswordBox.Password
            _currentModel.ApiKeyEnvironment = ApiKeyEnvironmentTextBox.Text.Trim()
            Dim authHeader = AuthHeaderTextBox.Text.Trim()
            Dim authScheme = AuthSchemeTextBox.Text.Trim()
            ' Swapping happens before validation, so a header and a scheme entered in each other's
            ' fields are accepted and written back to both the form and the profile.
            Dim authenticationWasSwapped = NormalizeAuthenticationOrder(authHeader, authScheme)
            ValidateAuthenticationFields(authHeader, authScheme)
            AuthHeaderTextBox.Text = authHeader
            AuthSchemeTextBox.Text = authScheme
            _currentModel.AuthHeader = authHeader
            _currentModel.AuthScheme = authScheme
            _currentModel.SystemPrompt = SystemPromptTextBox.Text
            _currentModel.ReasoningSelectionEnabled = ReasoningSelectionEnabledCheckBox.IsChecked.GetValueOrDefault()
            _currentModel.ReasoningMode = Convert.ToString(ReasoningModeComboBox.SelectedValue, CultureInfo.InvariantCulture)
            If String.IsNullOrWhiteSpace(_currentModel.ReasoningMode) Then _currentModel.ReasoningMode = "Body"
            _currentModel.ReasoningParameterPath = ReasoningParameterPathTextBox.Text.Trim()
            _currentModel.ReasoningValues = SplitValues(ReasoningValuesTextBox.Text)
            _currentModel.ReasoningDefault = ReasoningDefaultTextBox.Text.Trim()
            _currentModel.ReasoningSystemPromptTemplate = ReasoningSystemPromptTemplateTextBox.Text.Trim()
            _currentModel.StreamingMode = Convert.ToString(StreamingModeComboBox.SelectedValue, CultureInfo.InvariantCulture)
            If String.IsNullOrWhiteSpace(_currentModel.StreamingMode) Then _currentModel.StreamingMode = "Auto"
            ' Reasoning checks run only when selection is on. Body modes need a request path,
            ' SystemPrompt modes need a template containing {value}, and BodyAndSystemPrompt needs
            ' both. The default may be empty; otherwise it must be one of the values, ignoring
            ' case. Example: default "High" passes with values "low||high".
            If _currentModel.ReasoningSelectionEnabled Then
                If _currentModel.ReasoningValues.Count = 0 Then
                    Throw New InvalidDataException("Für die Reasoning-Auswahl muss mindestens ein Wert angegeben werden.")
                End If

                If _currentModel.ReasoningDefault.Length > 0 AndAlso
                    Not _currentModel.ReasoningValues.Any(Function(value) value.Equals(_currentModel.ReasoningDefault, StringComparison.OrdinalIgnoreCase)) Then
                    Throw New InvalidDataException("Der Reasoning-Vorgabewert muss in den Auswahlwerten enthalten sein.")
                End If

                If _currentModel.ReasoningMode.Equals("Body", StringComparison.OrdinalIgnoreCase) OrElse
                    _currentModel.ReasoningMode.Equals("BodyAndSystemPrompt", StringComparison.OrdinalIgnoreCase) Then
                    If _currentModel.ReasoningParameterPath.Length = 0 Then
                        Throw New InvalidDataException("Für die Reasoning-Übertragung als Request-Parameter ist ein Request-Pfad erforderlich.")
                    End If
                End If

                If _currentModel.ReasoningMode.Equals("SystemPrompt", StringComparison.OrdinalIgnoreCase) OrElse
                    _currentModel.ReasoningMode.Equals("BodyAndSystemPrompt", StringComparison.OrdinalIgnoreCase) Then
                    If _currentModel.ReasoningSystemPromptTemplate.IndexOf("{value}", StringComparison.OrdinalIgnoreCase) < 0 Then
                        Throw New InvalidDataException("Die Reasoning-Systemprompt-Vorlage muss den Platzhalter {value} enthalten.")
                    End If
                End If
            End If
            ' Empty optional fields become Nothing. Filled ones must parse, first with invariant
            ' culture and then with the current culture.
            _currentModel.Temperature = ParseNullableDouble(TemperatureTextBox.Text, "Temperatur")
            _currentModel.TopP = ParseNullableDouble(TopPTextBox.Text, "Top-P")
            _currentModel.TopK = ParseNullableInteger(TopKTextBox.Text, "Top-K")
            _currentModel.FrequencyPenalty = ParseNullableDouble(FrequencyPenaltyTextBox.Text, "Frequency Penalty")
            _currentModel.PresencePenalty = ParseNullableDouble(PresencePenaltyTextBox.Text, "Presence Penalty")
            ' Minimums: 0 for output tokens, where 0 means the server default; 128 for the context
            ' window; 1 for the timeout. The warning threshold must lie between 0.1 and 1.0
            ' inclusive.
            _currentModel.MaxOutputTokens = ParseRequiredInteger(MaxOutputTokensTextBox.Text, "Max. Antworttokens (0 = Serverstandard)", 0)
            _currentModel.ContextWindow = ParseRequiredInteger(ContextWindowTextBox.Text, "Kontextfenster", 128)
            _currentModel.ContextWarningPercent = ParseRequiredDouble(ContextWarningTextBox.Text, "Warnschwelle", 0.1, 1.0)
            _currentModel.TimeoutSeconds = ParseRequiredInteger(TimeoutTextBox.Text, "Timeout", 1)
            ' OutputTokenPolicy decides the stored parameter name from the endpoint, the model and
            ' the typed text. The resolved name is written back, so the form shows what is stored.
            _currentModel.MaxTokensParameter = OutputTokenPolicy.ResolveChatParameter(_currentModel.Endpoint, _currentModel.Model, MaxTokensParameterTextBox.Text)
            MaxTokensParameterTextBox.Text = _currentModel.MaxTokensParameter
            _currentModel.StopSequences = SplitValues(StopSequencesTextBox.Text)
            _currentModel.ResponseTextPath = ResponseTextPathTextBox.Text.Trim()
            ' Transcription profiles get "text" when the path is empty or still a chat path.
            ' Example: "choices[0].message.content" becomes "text".
            If _currentModel.IsTranscription AndAlso
                (String.IsNullOrWhiteSpace(_currentModel.ResponseTextPath) OrElse
                 _currentModel.ResponseTextPath.StartsWith("choices[", StringComparison.OrdinalIgnoreCase)) Then
                _currentModel.ResponseTextPath = "text"
                ResponseTextPathTextBox.Text = _currentModel.ResponseTextPath
            End If
            ' Only text-to-speech profiles may leave the primary response path empty.
            If Not _currentModel.IsTextToSpeech AndAlso _currentModel.ResponseTextPath.Length = 0 Then
                Throw New InvalidDataException("Der primäre Antwortpfad darf nicht leer sein.")
            End If
            _currentModel.ResponseTextFallbackPaths = SplitValues(ResponseFallbackPathsTextBox.Text)
            _currentModel.UsagePromptTokensPath = UsagePromptPathTextBox.Text.Trim()
            _currentModel.UsageCompletionTokensPath = UsageCompletionPathTextBox.Text.Trim()
            _currentModel.SupportsPdfInput = SupportsPdfInputCheckBox.IsChecked.GetValueOrDefault()
            ' PDF input implies file input: checking only the PDF box stores both as True.
            _currentModel.SupportsFileInput = SupportsFileInputCheckBox.IsChecked.GetValueOrDefault() OrElse _currentModel.SupportsPdfInput
            _currentModel.FileInputNotes = FileInputNotesTextBox.Text.Trim()
            _currentModel.AttachmentMode = Convert.ToString(AttachmentModeComboBox.SelectedItem, CultureInfo.InvariantCulture)
            If String.IsNullOrWhiteSpace(_currentModel.AttachmentMode) Then _currentModel.AttachmentMode = "Auto"
            ' Ids matched by IsKnownTextOnlyGptOss may not take PDFs at all, and may take files
            ' only in TextInline mode.
            If IsKnownTextOnlyGptOss(_currentModel.Model) Then
                If _currentModel.SupportsPdfInput Then
                    Throw New InvalidDataException("GPT-OSS 20B/120B ist ein reines Textmodell und unterstützt keine native PDF-Eingabe. Deaktiviere 'PDF-Dateien analysieren'. Für PDF-Inhalte kann LM-WORKER zuerst 'PDF OCR' ausführen und den erzeugten Text übergeben.")
                End If
                If _currentModel.SupportsFileInput AndAlso Not _currentModel.AttachmentMode.Equals("TextInline", StringComparison.OrdinalIgnoreCase) Then
                    Throw New InvalidDataException("GPT-OSS unterstützt keine nativen Datei- oder Bildeingaben. Deaktiviere die Dateifreigabe oder verwende ausschließlich für Textdateien den Sendemodus 'TextInline'.")
                End If
            End If
            _currentModel.MaxFileBytes = ParseRequiredInteger(MaxFileBytesTextBox.Text, "Maximale Dateigröße", 1)
            _currentModel.ResponseFilesPath = ResponseFilesPathTextBox.Text.Trim()
            _currentModel.ResponseFileNamePath = ResponseFileNamePathTextBox.Text.Trim()
            _currentModel.ResponseFileMimeTypePath = ResponseFileMimeTypePathTextBox.Text.Trim()
            _currentModel.ResponseFileDataPath = ResponseFileDataPathTextBox.Text.Trim()
            _currentModel.ResponseFileUrlPath = ResponseFileUrlPathTextBox.Text.Trim()
            _currentModel.SupportsWebSearch = SupportsWebSearchCheckBox.IsChecked.GetValueOrDefault()
            _currentModel.WebSearchMode = Convert.ToString(WebSearchModeComboBox.SelectedValue, CultureInfo.InvariantCulture)
            If String.IsNullOrWhiteSpace(_currentModel.WebSearchMode) Then _currentModel.WebSearchMode = "LMStudioIntegrations"
            _currentModel.WebSearchEndpoint = WebSearchEndpointTextBox.Text.Trim()
            _currentModel.WebSearchTool = WebSearchToolTextBox.Text.Trim()
            _currentModel.WebSearchContextLength = ParseRequiredInteger(WebSearchContextLengthTextBox.Text, "Web-Kontextlänge", 128)
            ' Web access checks apply only when web search is enabled. The Gemini provider is
            ' refused, a tool is required, and the protocol must be one of the two known modes. An
            ' optional separate endpoint must be an absolute http or https URL, with placeholders
            ' replaced as for the main endpoint.
            If _currentModel.SupportsWebSearch Then
                If _currentModel.IsGemini Then
                    Throw New InvalidDataException("Der konfigurierte Webzugriff unterstützt derzeit LM-Studio-integrations und OpenAI-Responses, nicht den Gemini-Provider.")
                End If
                If _currentModel.WebSearchTool.Length = 0 Then
                    Throw New InvalidDataException("Für den Webzugriff muss eine Integration bzw. Tooldefinition angegeben werden.")
                End If
                If Not _currentModel.WebSearchMode.Equals("LMStudioIntegrations", StringComparison.OrdinalIgnoreCase) AndAlso
                    Not _currentModel.WebSearchMode.Equals("OpenAIResponses", StringComparison.OrdinalIgnoreCase) Then
                    Throw New InvalidDataException("Unbekanntes Werkzeugprotokoll für den Webzugriff.")
                End If
                If _currentModel.WebSearchEndpoint.Length > 0 Then
                    Dim webEndpointUri As Uri = Nothing
                    If Not Uri.TryCreate(_currentModel.WebSearchEndpoint.Replace("{model}", "model").Replace("{key}", "key"), UriKind.Absolute, webEndpointUri) OrElse
                        (webEndpointUri.Scheme <> Uri.UriSchemeHttp AndAlso webEndpointUri.Scheme <> Uri.UriSchemeHttps) Then
                        Throw New InvalidDataException("Der abweichende Web-Endpunkt muss eine absolute HTTP- oder HTTPS-URL sein.")
                    End If
                End If
            End If
            ' Setting a files path requires a data path or a URL path as well; leaving both empty
            ' fails.
            If Not String.IsNullOrWhiteSpace(_currentModel.ResponseFilesPath) AndAlso
                String.IsNullOrWhiteSpace(_currentModel.ResponseFileDataPath) AndAlso String.IsNullOrWhiteSpace(_currentModel.ResponseFileUrlPath) Then
                Throw New InvalidDataException("Für Rückgabedateien muss mindestens ein Base64/Data- oder URL-Pfad angegeben werden.")
            End If
            ' Extra settings are parsed after all other checks, so a format error there still
            ' leaves the earlier fields written.
            CaptureExtraSettings(_currentModel)
            ' Speech profiles are also checked by ModelClient, and its exception reaches the same
            ' warning box.
            If _currentModel.IsTextToSpeech Then ModelClient.ValidateSpeechConfiguration(_currentModel)
            ' Names change only here, after every check has passed, and references to them
            ' elsewhere in the configuration are renamed with them.
            ApplyProfileRename(sectionName, displayName)
            UpdateWeldenorKiKeyStatus(_currentModel)

            If authenticationWasSwapped Then
                ConnectionTestStatusText.Text = "Auth-Header und Auth-Schema waren vertauscht und wurden automatisch zu 'Authorization' / 'Bearer' korrigiert."
                ConnectionTestStatusText.Foreground = New SolidColorBrush(Color.FromRgb(255, 200, 92))
            End If

            ' An enable request is honoured only if the profile's fingerprint still matches the
            ' last successful test. Otherwise the profile and the check box are both switched off.
            If enableRequested AndAlso IsActivationValidated(_currentModel) Then
                _currentModel.Enabled = True
            Else
                _currentModel.Enabled = False
                ' The check box is reset through SetEnabledCheckBox so the Unchecked handler does
                ' not also drop the stored fingerprint.
                If enableRequested Then
                    SetEnabledCheckBox(False)
                    If Not suppressActivationWarning Then
                        ConnectionTestStatusText.Text = "Das Profil wurde geändert und deshalb deaktiviert. Bitte die Modellprüfung erneut erfolgreich ausführen."
                        ConnectionTestStatusText.Foreground = New SolidColorBrush(Color.FromRgb(255, 189, 102))
                    End If
                End If
            End If

            ModelEditorTitle.Text = _currentModel.DisplayName
            RefreshProfileButtons()
            Return True
        Catch ex As Exception
            ' Every thrown error, including those from Decode or ParseTypedValue, is shown with
            ' its message and reported as a failed capture.
            MessageBox.Show(Me, ex.Message, "Profil kann nicht übernommen werden", MessageBoxButton.OK, MessageBoxImage.Warning)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Moves the profile to its new names. The old section name is added to PreviousSectionNames
    ''' once, ignoring case, so a chain of renames keeps every earlier name. A change in letter case
    ''' alone is not recorded.
    ''' </summary>
    Private Sub ApplyProfileRename(sectionName As String, displayName As String)
        Dim previousSectionName = _currentModel.SectionName
        Dim previousDisplayName = _currentModel.DisplayName
        If Not previousSectionName.Equals(sectionName, StringComparison.OrdinalIgnoreCase) AndAlso
            Not _currentModel.PreviousSectionNames.Contains(previousSectionName, StringComparer.OrdinalIgnoreCase) Then
            _currentModel.PreviousSectionNames.Add(previousSectionName)
        End If
        _currentModel.SectionName = sectionName
        _currentModel.DisplayName = displayName

        ' Default-model references that named the old section or display name follow the rename.
        ' This applies to the stored general and agent settings and to the unsaved text box.
        _workingConfiguration.General.DefaultModel = RenameModelReference(_workingConfiguration.General.DefaultModel, previousSectionName, previousDisplayName, sectionName, displayName)
        _workingConfiguration.Agent.DefaultModel = RenameModelReference(_workingConfiguration.Agent.DefaultModel, previousSectionName, previousDisplayName, sectionName, displayName)
        ' The box text is computed before its suggestion list is replaced and assigned afterwards,
        ' so the box shows the renamed value after the list change.
        Dim defaultModelText = RenameModelReference(GeneralDefaultModelTextBox.Text, previousSectionName, previousDisplayName, sectionName, displayName)
        SetEditableChoices(GeneralDefaultModelTextBox, _workingConfiguration.Models.SelectMany(
            Function(item) New String() {item.SectionName, item.DisplayName}))
        GeneralDefaultModelTextBox.Text = defaultModelText
    End Sub

    ''' <summary>
    ''' Returns the new name that matches the kind of reference. A value equal to the old section
    ''' name, trimmed and ignoring case, becomes the new section name; otherwise a value equal to
    ''' the old display name becomes the new display name. Anything else is returned unchanged and
    ''' untrimmed. Example: old "lm1"/"Local", new "lm2"/"Local 2", value " LM1 " gives "lm2".
    ''' </summary>
    Private Shared Function RenameModelReference(value As String, previousSectionName As String, previousDisplayName As String,
                                                 sectionName As String, displayName As String) As String

        If String.Equals(If(value, String.Empty).Trim(), previousSectionName, StringComparison.OrdinalIgnoreCase) Then
            Return sectionName
        ElseIf String.Equals(If(value, String.Empty).Trim(), previousDisplayName, StringComparison.OrdinalIgnoreCase) Then
            Return displayName
        End If
        Return value
    End Function


    ''' <summary>
    ''' Trims both values and swaps them when a known scheme sits in the header field and a known
    ''' header name in the scheme field, returning True on a swap. Example: header "Bearer" with
    ''' scheme "Authorization" becomes "Authorization"/"Bearer", while header "Bearer" with an empty
    ''' scheme stays unchanged. Nothing becomes empty text in both cases.
    ''' </summary>
    Private Shared Function NormalizeAuthenticationOrder(ByRef authHeader As String, ByRef authScheme As String) As Boolean
        authHeader = If(authHeader, String.Empty).Trim()
        authScheme = If(authScheme, String.Empty).Trim()

        If IsKnownAuthenticationScheme(authHeader) AndAlso IsKnownAuthenticationHeader(authScheme) Then
            Dim temporary = authHeader
            authHeader = authScheme
            authScheme = temporary
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' These header names serve only to detect swapped fields; other header names are still allowed
    ''' by validation.
    ''' </summary>
    Private Shared Function IsKnownAuthenticationHeader(value As String) As Boolean
        Dim normalized = If(value, String.Empty).Trim()
        Return normalized.Equals("Authorization", StringComparison.OrdinalIgnoreCase) OrElse
            normalized.Equals("x-api-key", StringComparison.OrdinalIgnoreCase) OrElse
            normalized.Equals("api-key", StringComparison.OrdinalIgnoreCase) OrElse
            normalized.Equals("X-Goog-Api-Key", StringComparison.OrdinalIgnoreCase)
    End Function

    Private Shared Function IsKnownAuthenticationScheme(value As String) As Boolean
        Dim normalized = If(value, String.Empty).Trim()
        Return normalized.Equals("Bearer", StringComparison.OrdinalIgnoreCase) OrElse
            normalized.Equals("Basic", StringComparison.OrdinalIgnoreCase) OrElse
            normalized.Equals("Token", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Header name and scheme must consist of HTTP token characters, so spaces, colons and line
    ''' breaks are rejected. Either may be empty, but a scheme without a header fails; a header
    ''' without a scheme is allowed.
    ''' </summary>
    Private Shared Sub ValidateAuthenticationFields(authHeader As String, authScheme As String)
        If authHeader.Length > 0 AndAlso
            Not Regex.IsMatch(authHeader, "^[!#$%&'*+\-.^_`|~0-9A-Za-z]+$", RegexOptions.CultureInvariant) Then
            Throw New InvalidDataException("Der Auth-Header ist kein gültiger HTTP-Headername. Für LM Studio 'Authorization' auswählen.")
        End If

        If authScheme.Length > 0 AndAlso
            Not Regex.IsMatch(authScheme, "^[!#$%&'*+\-.^_`|~0-9A-Za-z]+$", RegexOptions.CultureInvariant) Then
            Throw New InvalidDataException("Das Auth-Schema enthält ungültige Zeichen. Für LM Studio 'Bearer' auswählen.")
        End If

        If authHeader.Length = 0 AndAlso authScheme.Length > 0 Then
            Throw New InvalidDataException("Ein Auth-Schema ist gesetzt, aber der Auth-Header fehlt.")
        End If
    End Sub

    ''' <summary>
    ''' Removes the stored key completely, including an unreadable protected value, so the profile
    ''' no longer counts as unavailable. Because the key is part of the fingerprint, an enabled
    ''' profile that had a key is disabled at its next capture.
    ''' </summary>
    Private Sub ClearWeldenorKiKeyButton_Click(sender As Object, e As RoutedEventArgs)

        If _currentModel Is Nothing Then Return

        WeldenorKiKeyPasswordBox.Clear()
        _currentModel.WeldenorKiKey = String.Empty
        _currentModel.WeldenorKiKeyUnavailable = False
        _currentModel.WeldenorKiKeyProtectedValue = String.Empty
        UpdateWeldenorKiKeyStatus(_currentModel)
    End Sub

    ''' <summary>
    ''' Shows one of three states: a stored key that is unavailable, no key at all, or a key that
    ''' Decode accepts. For an accepted key, the license name, expiry and token limit are appended
    ''' when its metadata has them. A Decode failure is shown in red with its message instead of
    ''' being thrown.
    ''' </summary>
    Private Sub UpdateWeldenorKiKeyStatus(model As ModelConfiguration)
        If model Is Nothing Then Return
        If model.WeldenorKiKeyUnavailable Then
            WeldenorKiKeyStatusText.Text = "Der verschlüsselte WELDENOR KI Key gehört zu einem anderen Windows-Benutzer oder Rechner. Bitte neu eingeben oder entfernen."
            WeldenorKiKeyStatusText.Foreground = New SolidColorBrush(Color.FromRgb(255, 139, 157))
        ElseIf String.IsNullOrWhiteSpace(model.WeldenorKiKey) Then
            WeldenorKiKeyStatusText.Text = "Optional. Wird benutzergebunden verschlüsselt gespeichert und ersetzt bei Verwendung ApiKeyEnvironment und API-Key."
            WeldenorKiKeyStatusText.Foreground = CType(FindResource("MutedTextBrush"), Brush)
        Else
            Try
                Dim information = WeldenorKiKeyService.Decode(model.WeldenorKiKey)
                Dim details As New List(Of String)
                If information.HasMetadata AndAlso Not String.IsNullOrWhiteSpace(information.LicenseName) Then
                    details.Add("Lizenz: " & information.LicenseName)
                End If
                If information.HasMetadata AndAlso Not String.IsNullOrWhiteSpace(information.ExpirationDate) Then
                    details.Add("Ablauf: " & information.ExpirationDate)
                End If
                If information.HasMetadata AndAlso Not String.IsNullOrWhiteSpace(information.MaxTokens) Then
                    details.Add("MaxTokens: " & information.MaxTokens)
                End If

                WeldenorKiKeyStatusText.Text = "WELDENOR-KI-Key-Format gültig und vorrangig" &
                    If(details.Count = 0, String.Empty, " · " & String.Join(" · ", details))
                WeldenorKiKeyStatusText.Foreground = New SolidColorBrush(Color.FromRgb(114, 214, 160))
            Catch ex As Exception
                WeldenorKiKeyStatusText.Text = "WELDENOR KI Key ungültig: " & ex.Message
                WeldenorKiKeyStatusText.Foreground = New SolidColorBrush(Color.FromRgb(255, 139, 157))
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds ExtraHeaders and ExtraBody from the text, one Name=Value pair per line, so deleted
    ''' lines remove their entries. Blank lines and lines starting with ; or # are skipped. Only the
    ''' first = splits, so values may contain =. Example: "Body.options.seed=42" stores key
    ''' "options.seed" with ParseTypedValue("42"), and a repeated key keeps the last line.
    ''' </summary>
    Private Sub CaptureExtraSettings(model As ModelConfiguration)
        model.ExtraHeaders.Clear()
        model.ExtraBody.Clear()

        ' Line endings are unified first, so all three break styles split into the same lines.
        ' lineIndex counts from 1 for the error messages.
        Dim lines = ExtraSettingsTextBox.Text.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Split({vbLf},
            StringSplitOptions.None)
        For lineIndex = 1 To lines.Length
            Dim line = lines(lineIndex - 1).Trim()
            If line.Length = 0 OrElse line.StartsWith(";", StringComparison.Ordinal) OrElse line.StartsWith("#", StringComparison.Ordinal) Then Continue For
            Dim separatorIndex = line.IndexOf("="c)
            ' Index 0 means an empty name and -1 means no separator; both are format errors.
            If separatorIndex <= 0 Then
                Throw New InvalidDataException($"Zusatzparameter in Zeile {lineIndex} benötigt das Format Name=Wert.")
            End If

            Dim rawKey = line.Substring(0, separatorIndex).Trim()
            Dim rawValue = line.Substring(separatorIndex + 1).Trim()
            If rawKey.StartsWith("Header.", StringComparison.OrdinalIgnoreCase) Then
                Dim headerName = rawKey.Substring("Header.".Length).Trim()
                If headerName.Length = 0 Then Throw New InvalidDataException($"Leerer Headername in Zeile {lineIndex}.")
                model.ExtraHeaders(headerName) = rawValue
            ElseIf rawKey.StartsWith("Body.", StringComparison.OrdinalIgnoreCase) Then
                Dim bodyPath = rawKey.Substring("Body.".Length).Trim()
                If bodyPath.Length = 0 Then Throw New InvalidDataException($"Leerer Body-Pfad in Zeile {lineIndex}.")
                model.ExtraBody(bodyPath) = ConfigurationService.ParseTypedValue(rawValue)
            Else
                Throw New InvalidDataException($"Zusatzparameter in Zeile {lineIndex} muss mit Header. oder Body. beginnen.")
            End If
        Next
    End Sub

    ''' <summary>
    ''' Shows the speech panel only for the item tagged TextToSpeech. The null check covers calls
    ''' made while the XAML is still loading, before the panel field is set.
    ''' </summary>
    Private Sub ModelTypeComboBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If TtsSettingsPanel Is Nothing Then Return
        Dim selected = TryCast(ModelTypeComboBox.SelectedItem, ComboBoxItem)
        TtsSettingsPanel.Visibility = If(selected IsNot Nothing AndAlso String.Equals(Convert.ToString(selected.Tag, CultureInfo.InvariantCulture), "TextToSpeech", StringComparison.OrdinalIgnoreCase), Visibility.Visible, Visibility.Collapsed)
    End Sub

    ''' <summary>
    ''' Stops during a test, or when capturing the open profile fails. A free section name is found
    ''' by numbering: first the base name, then the base name followed by 2, 3 and so on, compared
    ''' ignoring case.
    ''' </summary>
    Private Sub AddTtsProfileButton_Click(sender As Object, e As RoutedEventArgs)
        If _connectionTestInProgress OrElse (_currentModel IsNot Nothing AndAlso Not TryCaptureCurrentModel()) Then Return

        ' The filter is cleared because the new profile starts disabled and would otherwise be
        ' hidden.
        OnlyConfiguredModelsCheckBox.IsChecked = False

        Dim sectionName = "Local Qwen3 TTS"
        Dim suffix = 2
        While _workingConfiguration.Models.Any(Function(item) item.SectionName.Equals(sectionName, StringComparison.OrdinalIgnoreCase))
            sectionName = "Local Qwen3 TTS " & suffix.ToString(CultureInfo.InvariantCulture)
            suffix += 1
        End While

        ' New profiles start disabled; enabling one requires a successful test, like any other
        ' change.
        Dim model = New ModelConfiguration With {
            .SectionName = sectionName,
            .DisplayName = sectionName,
            .Enabled = False,
            .Provider = "OpenAICompatible",
            .ModelType = "TextToSpeech",
            .Endpoint = "http://localhost:8080/v1/audio/speech",
            .VoicesEndpoint = "/v1/audio/voices",
            .Model = "qwen3-tts-customvoice",
            .AuthHeader = String.Empty,
            .AuthScheme = String.Empty,
            .TimeoutSeconds = 180,
            .Temperature = Nothing,
            .AttachmentMode = "Disabled",
            .FileInputNotes = "Sprachausgabe für LM-SPEECH; PCM mit 24 kHz, 16 Bit, Mono."
        }
        ' Speech request options are stored in ExtraBody, so they appear as Body. lines in the
        ' extra-settings editor.
        model.ExtraBody("voice") = "ryan"
        model.ExtraBody("response_format") = "pcm"
        model.ExtraBody("max_new_tokens") = 2048

        _workingConfiguration.Models.Add(model)
        _currentModel = model
        LoadModelFields(model)
        RefreshProfileButtons()
        ShowModelPanel()
        EndpointTextBox.Focus()
    End Sub

    ''' <summary>
    ''' Same flow as the speech profile: capture, clear the filter, find a free name starting at
    ''' "Neues Profil 1", add a disabled profile with chat defaults and open it with its name
    ''' selected for renaming.
    ''' </summary>
    Private Sub AddProfileButton_Click(sender As Object, e As RoutedEventArgs)
        If _connectionTestInProgress OrElse (_currentModel IsNot Nothing AndAlso Not TryCaptureCurrentModel()) Then Return

        OnlyConfiguredModelsCheckBox.IsChecked = False

        Dim profileNumber = 1
        Dim sectionName As String

        Do
            sectionName = $"Neues Profil {profileNumber}"
            profileNumber += 1
        Loop While _workingConfiguration.Models.Any(Function(item) item.SectionName.Equals(sectionName, StringComparison.OrdinalIgnoreCase))

        Dim model As New ModelConfiguration With {
            .SectionName = sectionName,
            .DisplayName = sectionName,
            .Enabled = False,
            .Provider = "OpenAICompatible",
            .ModelType = "TextGeneration",
            .Endpoint = "http://localhost:1234/v1/",
            .Model = "model-id",
            .Language = String.Empty,
            .AuthHeader = String.Empty,
            .AuthScheme = String.Empty,
            .SystemPrompt = "Du bist ein hilfreicher Assistent.",
            .StreamingMode = "Auto",
            .Temperature = 0.7R,
            .TopP = 0.95R,
            .MaxOutputTokens = 2048,
            .ContextWindow = 8192,
            .ContextWarningPercent = 0.85R,
            .TimeoutSeconds = 180,
            .ResponseTextPath = "choices[0].message.content",
            .UsagePromptTokensPath = "usage.prompt_tokens",
            .UsageCompletionTokensPath = "usage.completion_tokens",
            .SupportsFileInput = False,
            .SupportsPdfInput = False,
            .FileInputNotes = "Ungeprüftes Profil: Dateieingaben nach einem erfolgreichen Endpunkttest manuell freigeben.",
            .AttachmentMode = "Auto",
            .MaxFileBytes = 20971520,
            .ResponseFileNamePath = "filename",
            .ResponseFileMimeTypePath = "mime_type",
            .ResponseFileDataPath = "data",
            .ResponseFileUrlPath = "url",
            .SupportsWebSearch = False,
            .WebSearchMode = "LMStudioIntegrations",
            .WebSearchTool = "mcp/web-search",
            .WebSearchContextLength = 16384
        }
        ' Fallback paths are appended in this order and appear joined with || in the form.
        model.ResponseTextFallbackPaths.AddRange({"choices[0].text", "output_text", "choices[0].message.reasoning_content", "choices[0].message.reasoning"})

        _workingConfiguration.Models.Add(model)
        _currentModel = model
        LoadModelFields(model)
        RefreshProfileButtons()
        ShowModelPanel()
        SectionNameTextBox.Focus()
        SectionNameTextBox.SelectAll()
    End Sub

    ''' <summary>
    ''' Refuses during a test, when no profile is open, or when only one profile is left. Only the
    ''' working copy changes, so the deletion reaches disk when Save is clicked. The profile's
    ''' fingerprint entry is removed along with it.
    ''' </summary>
    Private Sub DeleteProfileButton_Click(sender As Object, e As RoutedEventArgs)
        If _connectionTestInProgress OrElse _currentModel Is Nothing Then Return

        If _workingConfiguration.Models.Count <= 1 Then
            MessageBox.Show(Me, "Mindestens ein Modellprofil muss bestehen bleiben.", "Profil kann nicht gelöscht werden",
                MessageBoxButton.OK, MessageBoxImage.Information)
            Return
        End If

        If MessageBox.Show(Me, $"Profil '{_currentModel.DisplayName}' wirklich löschen?", "Profil löschen",
            MessageBoxButton.YesNo, MessageBoxImage.Question) <> MessageBoxResult.Yes Then
            Return
        End If

        _workingConfiguration.Models.Remove(_currentModel)
        _validatedActivationFingerprints.Remove(_currentModel)
        _currentModel = Nothing
        RefreshProfileButtons()
        ShowGeneralPanel()
    End Sub

    ''' <summary>
    ''' Async Sub because this is an event handler. The profile is captured first, so the test uses
    ''' the current values in the form; that capture may itself disable a changed profile.
    ''' </summary>
    Private Async Sub TestConnectionButton_Click(sender As Object, e As RoutedEventArgs)
        If _currentModel Is Nothing OrElse Not TryCaptureCurrentModel() Then
            Return
        End If

        Await TestCurrentModelConnectionAsync(False)
    End Sub

    ''' <summary>
    ''' Tests a clone of the open profile, so the token cap below never changes the stored value.
    ''' Returns True only on success while the same profile is still open. With
    ''' activateAfterSuccess, the profile is enabled on success and disabled on any failure,
    ''' including a missing or unusable key.
    ''' </summary>
    Private Async Function TestCurrentModelConnectionAsync(activateAfterSuccess As Boolean) As Task(Of Boolean)
        If _currentModel Is Nothing OrElse _connectionTestInProgress Then
            Return False
        End If

        Dim testModel = CloneModel(_currentModel)
        ' Caps output to keep the test short: reasoning models get at most 4096 tokens, other
        ' models 32. Example: 2048 becomes 32 for a chat model and stays 2048 for a reasoning
        ' model, and 0, the server default, is left as it is.
        If testModel.MaxOutputTokens > 0 Then
            Dim testTokenLimit = If(OutputTokenPolicy.IsReasoningModel(testModel.Model), 4096, 32)
            testModel.MaxOutputTokens = Math.Min(testModel.MaxOutputTokens, testTokenLimit)
        End If

        ' A key is required when an auth header is set or the endpoint template contains {key}.
        ' Resolving EffectiveApiKey can throw, and that case is reported as an unusable key.
        Dim requiresApiKey = Not String.IsNullOrWhiteSpace(testModel.AuthHeader) OrElse
            testModel.Endpoint.IndexOf("{key}", StringComparison.OrdinalIgnoreCase) >= 0
        Dim apiKey As String
        Try
            apiKey = testModel.EffectiveApiKey
        Catch ex As Exception
            ConnectionTestStatusText.Text = "✕ WELDENOR KI Key kann nicht verwendet werden: " & ex.Message
            ConnectionTestStatusText.Foreground = New SolidColorBrush(Color.FromRgb(255, 139, 157))
            If activateAfterSuccess Then
                _currentModel.Enabled = False
                SetEnabledCheckBox(False)
                RefreshProfileButtons()
            End If
            Return False
        End Try

        If requiresApiKey AndAlso String.IsNullOrWhiteSpace(apiKey) Then
            ConnectionTestStatusText.Text = "✕ API-Key erforderlich, aber weder als WELDENOR KI Key, direkt noch über die konfigurierte Umgebungsvariable verfügbar."
            ConnectionTestStatusText.Foreground = New SolidColorBrush(Color.FromRgb(255, 139, 157))
            If activateAfterSuccess Then
                _currentModel.Enabled = False
                SetEnabledCheckBox(False)
                RefreshProfileButtons()
            End If
            Return False
        End If

        ' The live profile object is kept so the result can be matched to it after the await.
        Dim testedModel = _currentModel
        ' The busy state is set before the await and reset in Finally, so the UI is re-enabled
        ' after success, after failure and after the early returns inside the Try.
        _connectionTestInProgress = True
        SetConnectionTestBusy(True)
        ConnectionTestSpinner.Visibility = Visibility.Visible
        ConnectionTestStatusText.Text = "Verbindung wird getestet …"
        ConnectionTestStatusText.Foreground = CType(FindResource("MutedTextBrush"), Brush)
        Dim elapsedTimer = Stopwatch.StartNew()
        Try
            Await _modelClient.TestConnectionAsync(testModel, CancellationToken.None)
            elapsedTimer.Stop()
            ' If another profile became current during the await, the result is dropped without
            ' touching the status text or the enabled state.
            If Not ReferenceEquals(testedModel, _currentModel) Then
                Return False
            End If

            ' The fingerprint is taken from the live profile, not from the capped clone, because
            ' the clone's token limit may differ. This is what later lets capture and the Checked
            ' handler accept the profile without a new test.
            RegisterSuccessfulConnectionTest(testedModel)
            If activateAfterSuccess Then
                testedModel.Enabled = True
                SetEnabledCheckBox(True)
                RefreshProfileButtons()
            End If

            Dim keyText = If(requiresApiKey,
                If(String.IsNullOrWhiteSpace(testModel.WeldenorKiKey), "API-Key akzeptiert", "WELDENOR KI Key akzeptiert"),
                "kein API-Key erforderlich")
            Dim activationText = If(activateAfterSuccess,
                " · Profil wurde aktiviert und kann gespeichert werden.",
                If(testedModel.Enabled, String.Empty, " · Profil kann jetzt aktiviert werden."))
            Dim capabilityText = If(testModel.IsTextToSpeech, " · Audio empfangen",
                If(testModel.SupportsWebSearch, " · Websuche/Toolaufruf akzeptiert",
                If(testModel.SupportsPdfInput, " · PDF-Eingabe akzeptiert", String.Empty)))
            ' Example status: "✓ Erfolgreich · 350 ms · API-Key akzeptiert · gültige Serverantwort
            ' empfangen · PDF-Eingabe akzeptiert". Only the first matching capability is named, in
            ' the order speech, web search, PDF.
            ConnectionTestStatusText.Text = String.Format("✓ Erfolgreich · {0:N0} ms · {1} · gültige Serverantwort empfangen{2}{3}",
                elapsedTimer.ElapsedMilliseconds, keyText, capabilityText, activationText)
            ConnectionTestStatusText.Foreground = New SolidColorBrush(Color.FromRgb(114, 214, 160))
            Return True
        Catch ex As Exception
            elapsedTimer.Stop()
            If Not ReferenceEquals(testedModel, _currentModel) Then
                Return False
            End If

            If activateAfterSuccess Then
                testedModel.Enabled = False
                SetEnabledCheckBox(False)
                RefreshProfileButtons()
            End If

            Dim failureText = If(ex.Message, "Unbekannter Verbindungsfehler.").Trim()
            ' A plugin permission refusal from the server is replaced by setup instructions, with
            ' the server's original message appended.
            If failureText.IndexOf("Permission denied to use plugin", StringComparison.OrdinalIgnoreCase) >= 0 Then
                failureText = "LM Studio verweigert den Zugriff auf die konfigurierte MCP-Integration. Aktivieren Sie in LM Studio unter Developer > Server Settings 'Allow calling servers from mcp.json'. Wenn Server Authentication aktiv ist, erzeugen Sie einen API-Token mit Plugin-Berechtigung und tragen ihn in diesem Profil als API-Key mit Auth-Header 'Authorization' und Schema 'Bearer' ein. Prüfen Sie außerdem, dass '" & testModel.WebSearchTool & "' in mcp.json eingerichtet ist." &
                    Environment.NewLine & Environment.NewLine & "Servermeldung: " & failureText
            End If
            ConnectionTestStatusText.Text = "✕ Test fehlgeschlagen: " & failureText
            ConnectionTestStatusText.Foreground = New SolidColorBrush(Color.FromRgb(255, 139, 157))
            Return False
        Finally
            ConnectionTestSpinner.Visibility = Visibility.Collapsed
            _connectionTestInProgress = False
            SetConnectionTestBusy(False)
        End Try
    End Function


    ''' <summary>
    ''' Selects the whole status text before copying it. When the clipboard is busy, the selection
    ''' stays so the user can copy by hand.
    ''' </summary>
    Private Sub CopyConnectionTestStatusButton_Click(sender As Object, e As RoutedEventArgs)
        ConnectionTestStatusText.SelectAll()
        Try
            ConnectionTestStatusText.Copy()
        Catch ex As System.Runtime.InteropServices.ExternalException
            MessageBox.Show(Me, "Die Zwischenablage ist momentan nicht verfügbar. Bitte erneut kopieren oder den markierten Text mit Strg+C übernehmen.",
                "Meldung kopieren", MessageBoxButton.OK, MessageBoxImage.Information)
        End Try
    End Sub

    ''' <summary>
    ''' Checking the box captures the form without the change notice, and a failed capture unchecks
    ''' the box again. If the fingerprint still matches, capture has already enabled the profile;
    ''' otherwise a test runs and enables it only on success.
    ''' </summary>
    Private Async Sub EnabledCheckBox_Checked(sender As Object, e As RoutedEventArgs)
        If _updatingEnabledCheckBox OrElse _connectionTestInProgress OrElse _currentModel Is Nothing Then Return

        Dim model = _currentModel
        If Not TryCaptureCurrentModel(True) Then
            model.Enabled = False
            SetEnabledCheckBox(False)
            Return
        End If

        ' Enabled is already True after capture only when the profile's fingerprint still
        ' matches, so no test is needed.
        If model.Enabled Then
            RefreshProfileButtons()
            Return
        End If

        Await TestCurrentModelConnectionAsync(True)
    End Sub

    ''' <summary>
    ''' When the user unchecks the box, the profile is disabled and its fingerprint forgotten, so
    ''' even unchanged settings need a new test before it can be enabled again.
    ''' </summary>
    Private Sub EnabledCheckBox_Unchecked(sender As Object, e As RoutedEventArgs)
        If _updatingEnabledCheckBox OrElse _connectionTestInProgress OrElse _currentModel Is Nothing Then Return
        _currentModel.Enabled = False
        _validatedActivationFingerprints.Remove(_currentModel)
        RefreshProfileButtons()
        ConnectionTestStatusText.Text = "Profil deaktiviert. Für eine erneute Aktivierung ist eine erfolgreiche Modellprüfung erforderlich."
        ConnectionTestStatusText.Foreground = CType(FindResource("MutedTextBrush"), Brush)
    End Sub

    ''' <summary>
    ''' Locks navigation, saving, export and the whole model panel during a test. Afterwards, Delete
    ''' is re-enabled only if a profile is open.
    ''' </summary>
    Private Sub SetConnectionTestBusy(isBusy As Boolean)
        TestConnectionButton.IsEnabled = Not isBusy
        SaveButton.IsEnabled = Not isBusy
        ExportConfigurationButton.IsEnabled = Not isBusy
        GeneralSettingsButton.IsEnabled = Not isBusy
        OnlyConfiguredModelsCheckBox.IsEnabled = Not isBusy
        ProfileButtonsItems.IsEnabled = Not isBusy
        AddProfileButton.IsEnabled = Not isBusy
        AddTtsProfileButton.IsEnabled = Not isBusy
        DeleteProfileButton.IsEnabled = Not isBusy AndAlso _currentModel IsNot Nothing
        ModelPanel.IsEnabled = Not isBusy
    End Sub

    ''' <summary>
    ''' Changes the check box from code with the guard flag set. Finally clears the flag even if a
    ''' handler throws.
    ''' </summary>
    Private Sub SetEnabledCheckBox(value As Boolean)
        _updatingEnabledCheckBox = True
        Try
            EnabledCheckBox.IsChecked = value
        Finally
            _updatingEnabledCheckBox = False
        End Try
    End Sub


    ''' <summary>
    ''' Records the profile's current settings as tested.
    ''' </summary>
    Private Sub RegisterSuccessfulConnectionTest(model As ModelConfiguration)
        If model Is Nothing Then
            Return
        End If
        _validatedActivationFingerprints(model) = ComputeActivationFingerprint(model)
    End Sub

    ''' <summary>
    ''' True only when a fingerprint was recorded for this profile object and it equals one computed
    ''' now. The Base64 strings are compared ordinally.
    ''' </summary>
    Private Function IsActivationValidated(model As ModelConfiguration) As Boolean
        If model Is Nothing Then
            Return False
        End If

        Dim expectedFingerprint As String = Nothing
        Return _validatedActivationFingerprints.TryGetValue(model, expectedFingerprint) AndAlso
            expectedFingerprint.Equals(ComputeActivationFingerprint(model), StringComparison.Ordinal)
    End Function

    ''' <summary>
    ''' Hashes the listed settings. Section name, display name, enabled flag, context window,
    ''' warning threshold, timeout, usage paths, file notes and response-file paths are not
    ''' included, so changing any of them keeps an enabled profile enabled.
    ''' </summary>
    Private Shared Function ComputeActivationFingerprint(model As ModelConfiguration) As String
        Dim values As String() = {
                model.Provider,
                model.ModelType,
                model.Endpoint,
                model.VoicesEndpoint,
                model.Model,
                model.Language,
                model.ApiKey,
                model.ApiKeyEnvironment,
                model.WeldenorKiKey,
                model.WeldenorKiKeyProtectedValue,
                SafeEffectiveApiKey(model),
                model.AuthHeader,
                model.AuthScheme,
                model.SystemPrompt,
                model.ReasoningSelectionEnabled.ToString(CultureInfo.InvariantCulture),
                model.ReasoningMode,
                model.ReasoningParameterPath,
                String.Join("||", model.ReasoningValues),
                model.ReasoningDefault,
                model.ReasoningSystemPromptTemplate,
                model.StreamingMode,
                FormatNullable(model.Temperature),
                FormatNullable(model.TopP),
                FormatNullable(model.TopK),
                FormatNullable(model.FrequencyPenalty),
                FormatNullable(model.PresencePenalty),
                model.MaxOutputTokens.ToString(CultureInfo.InvariantCulture),
                model.MaxTokensParameter,
                String.Join("||", model.StopSequences),
                model.ResponseTextPath,
                String.Join("||", model.ResponseTextFallbackPaths),
                model.SupportsFileInput.ToString(CultureInfo.InvariantCulture),
                model.SupportsPdfInput.ToString(CultureInfo.InvariantCulture),
                model.AttachmentMode,
                model.MaxFileBytes.ToString(CultureInfo.InvariantCulture),
                model.SupportsWebSearch.ToString(CultureInfo.InvariantCulture),
                model.WebSearchMode,
                model.WebSearchEndpoint,
                model.WebSearchTool,
                model.WebSearchContextLength.ToString(CultureInfo.InvariantCulture),
                BuildExtraSettingsText(model)
            }
        ' Values are joined with the record separator character, code 30, so neighbouring fields
        ' cannot run together: "ab" followed by "c" and "a" followed by "bc" give different
        ' material. Nothing becomes empty text.
        Dim material = String.Join(ChrW(30).ToString(), values.Select(Function(value) If(value, String.Empty)))

        ' SHA-256 over the UTF-8 bytes gives 32 bytes, which Base64 turns into a 44-character
        ' string of fixed length.
        Using sha = SHA256.Create()
            Return Convert.ToBase64String(
                sha.ComputeHash(Encoding.UTF8.GetBytes(material)))
        End Using
    End Function

    ''' <summary>
    ''' Searches for the two spellings, with a hyphen or with a space, anywhere in the id and
    ''' ignoring case, so text before or after them does not matter. Nothing is treated as empty
    ''' text and never matches.
    ''' </summary>
    Private Shared Function IsKnownTextOnlyGptOss(modelId As String) As Boolean
        Dim normalized = If(modelId, String.Empty).Trim()
        Return normalized.IndexOf("gpt-oss", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
            normalized.IndexOf("gpt oss", StringComparison.OrdinalIgnoreCase) >= 0
    End Function

    ''' <summary>
    ''' Turns a failing key resolution into a marker that includes the exception type. The
    ''' fingerprint can still be computed, and it differs from the one for a resolved key.
    ''' </summary>
    Private Shared Function SafeEffectiveApiKey(model As ModelConfiguration) As String
        Try
            Return model.EffectiveApiKey
        Catch ex As Exception
            Return "<UNAVAILABLE>" & ex.GetType().FullName
        End Try
    End Function

    ''' <summary>
    ''' Exports the file on disk, not the working copy, so unsaved edits are missing from the
    ''' export. The path falls back to the service's path when the configuration has none. The
    ''' dialog suggests "&lt;name&gt;.export.ini" in the same folder.
    ''' </summary>
    Private Sub ExportConfigurationButton_Click(sender As Object, e As RoutedEventArgs)
        If _connectionTestInProgress Then
            Return
        End If

        Try
            Dim configurationPath = _workingConfiguration.SourcePath
            If String.IsNullOrWhiteSpace(configurationPath) Then
                configurationPath = _configurationService.ConfigurationPath
            End If

            ' GetFullPath resolves a relative path so its folder can serve as the dialog's start
            ' folder, which is set only if that folder exists.
            Dim directory = IO.Path.GetDirectoryName(IO.Path.GetFullPath(configurationPath))
            Dim fileName = IO.Path.GetFileNameWithoutExtension(configurationPath)
            Dim dialog As New SaveFileDialog With {
                .Title = "INI exportieren / sichern – gespeicherter Stand; Änderungen vorher speichern",
                .FileName = fileName & ".export.ini",
                .DefaultExt = ".ini",
                .Filter = "INI-Konfiguration (*.ini)|*.ini|Alle Dateien (*.*)|*.*",
                .AddExtension = True,
                .OverwritePrompt = True,
                .CheckPathExists = True
            }
            If IO.Directory.Exists(directory) Then dialog.InitialDirectory = directory

            If dialog.ShowDialog(Me) <> True Then Return

            ' Yes is the default button and drops credentials, No keeps them, and Cancel or
            ' closing the box stops the export.
            Dim choice = MessageBox.Show(Me,
                "Sollen die gespeicherten Schlüssel und Zugangsdaten im Export entfernt werden?" & Environment.NewLine & Environment.NewLine &
                "Ja: Export ohne Schlüssel und Zugangsdaten." & Environment.NewLine &
                "Nein: Sicherung mit gespeicherten Schlüsseln – nur vertrauenswürdig aufbewahren." & Environment.NewLine &
                "Abbrechen: Kein Export." & Environment.NewLine & Environment.NewLine &
                "In beiden Fällen werden nur URLs lokaler Modelle auf localhost umgestellt, nicht OpenAI-, Gemini- oder Claude-Endpunkte. Dadurch kann auch eine Sicherung mit Schlüsseln von der Originaldatei abweichen.",
                "Schlüssel im INI-Export", MessageBoxButton.YesNoCancel, MessageBoxImage.Question, MessageBoxResult.Yes)
            If choice = MessageBoxResult.Cancel OrElse choice = MessageBoxResult.None Then Return

            Dim excludeCredentials = choice = MessageBoxResult.Yes
            ' ExportFile reads the saved file at configurationPath and writes the chosen target,
            ' and the flag decides whether stored keys are kept.
            ConfigurationExportService.ExportFile(configurationPath, dialog.FileName, excludeCredentials)

            Dim keyMessage = If(excludeCredentials,
                "Der Export wurde ohne Schlüssel und Zugangsdaten erstellt.",
                "Die Sicherung enthält die gespeicherten Schlüssel und Zugangsdaten. Bitte nur vertrauenswürdig aufbewahren.")
            MessageBox.Show(Me, keyMessage & Environment.NewLine & Environment.NewLine &
                "Nur URLs lokaler Modelle wurden auf localhost umgestellt, nicht OpenAI-, Gemini- oder Claude-Endpunkte. Dadurch kann die Datei auch mit Schlüsseln von der Originaldatei abweichen." &
                Environment.NewLine & Environment.NewLine &
                "Exportiert wurde der gespeicherte Stand; Änderungen vorher speichern. Noch nicht gespeicherte Editoränderungen sind nicht enthalten." & Environment.NewLine &
                "Originaldatei und aktuell geladener Konfigurationspfad bleiben unverändert.",
                "INI exportiert", MessageBoxButton.OK, MessageBoxImage.Information)
        Catch
            ' Every export error ends in the same generic message; the exception text is not
            ' shown.
            MessageBox.Show(Me, "Der Export konnte nicht erstellt werden. Bitte prüfen Sie, ob die gespeicherte Quelldatei vorhanden und lesbar und das Ziel beschreibbar ist. Wählen Sie eine andere Zieldatei als die Originalkonfiguration.",
                "INI-Export fehlgeschlagen", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Captures the open profile, then the general fields, and saves the whole working copy to its
    ''' source path. A failed capture stops before anything is written. Save errors are shown
    ''' without closing the window.
    ''' </summary>
    Private Sub SaveButton_Click(sender As Object, e As RoutedEventArgs)
        If _connectionTestInProgress Then
            Return
        End If

        If _currentModel IsNot Nothing AndAlso Not TryCaptureCurrentModel() Then
            Return
        End If

        CaptureGeneralFields()
        Try
            _configurationService.Save(_workingConfiguration, _workingConfiguration.SourcePath)
            ConfigurationPathText.Text = "Gespeichert: " & _workingConfiguration.SourcePath
            ConfigurationPathText.ToolTip = _workingConfiguration.SourcePath
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, "Konfiguration konnte nicht gespeichert werden", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub


    ''' <summary>
    ''' Closes without saving. The working copy is discarded, and the caller's configuration was
    ''' never changed.
    ''' </summary>
    Private Sub CancelButton_Click(sender As Object, e As RoutedEventArgs)
        Close()
    End Sub

    ''' <summary>
    ''' Copies the general, agent and Ixdelix settings and every profile into new objects, so edits
    ''' to the clone do not reach the source.
    ''' </summary>
    Private Shared Function CloneConfiguration(source As ApplicationConfiguration) As ApplicationConfiguration
        Dim clone As New ApplicationConfiguration With {.SourcePath = source.SourcePath}
        clone.General.DefaultModel = source.General.DefaultModel
        clone.General.SendOnEnter = source.General.SendOnEnter
        clone.General.ShowWelcomeMessage = source.General.ShowWelcomeMessage
        clone.General.WelcomeMessage = source.General.WelcomeMessage
        clone.Agent.DefaultModel = source.Agent.DefaultModel
        clone.Agent.ProjectsRoot = source.Agent.ProjectsRoot
        clone.Ixdelix.InitPath = source.Ixdelix.InitPath
        clone.Ixdelix.LoginName = source.Ixdelix.LoginName
        clone.Ixdelix.Password = source.Ixdelix.Password
        clone.Ixdelix.SetDialogLogin = source.Ixdelix.SetDialogLogin

        For Each model In source.Models
            clone.Models.Add(CloneModel(model))
        Next
        Return clone
    End Function

    ''' <summary>
    ''' Copies a profile field by field. Lists get new List instances holding the same items, and
    ''' dictionary entries are copied one by one. Adding or removing entries on the clone therefore
    ''' leaves the source alone, but ExtraBody values that are reference objects remain shared.
    ''' </summary>
    Private Shared Function CloneModel(source As ModelConfiguration) As ModelConfiguration
        Dim clone As New ModelConfiguration With {
            .SectionName = source.SectionName,
            .DisplayName = source.DisplayName,
            .Enabled = source.Enabled,
            .Provider = source.Provider,
            .ModelType = source.ModelType,
            .Endpoint = source.Endpoint,
            .VoicesEndpoint = source.VoicesEndpoint,
            .Model = source.Model,
            .Language = source.Language,
            .ApiKey = source.ApiKey,
            .ApiKeyEnvironment = source.ApiKeyEnvironment,
            .WeldenorKiKey = source.WeldenorKiKey,
            .WeldenorKiKeyUnavailable = source.WeldenorKiKeyUnavailable,
            .WeldenorKiKeyProtectedValue = source.WeldenorKiKeyProtectedValue,
            .AuthHeader = source.AuthHeader,
            .AuthScheme = source.AuthScheme,
            .SystemPrompt = source.SystemPrompt,
            .ReasoningSelectionEnabled = source.ReasoningSelectionEnabled,
            .ReasoningMode = source.ReasoningMode,
            .ReasoningParameterPath = source.ReasoningParameterPath,
            .ReasoningDefault = source.ReasoningDefault,
            .ReasoningSystemPromptTemplate = source.ReasoningSystemPromptTemplate,
            .StreamingMode = source.StreamingMode,
            .Temperature = source.Temperature,
            .TopP = source.TopP,
            .TopK = source.TopK,
            .FrequencyPenalty = source.FrequencyPenalty,
            .PresencePenalty = source.PresencePenalty,
            .MaxOutputTokens = source.MaxOutputTokens,
            .ContextWindow = source.ContextWindow,
            .ContextWarningPercent = source.ContextWarningPercent,
            .TimeoutSeconds = source.TimeoutSeconds,
            .MaxTokensParameter = source.MaxTokensParameter,
            .ResponseTextPath = source.ResponseTextPath,
            .UsagePromptTokensPath = source.UsagePromptTokensPath,
            .UsageCompletionTokensPath = source.UsageCompletionTokensPath,
            .SupportsFileInput = source.SupportsFileInput,
            .SupportsPdfInput = source.SupportsPdfInput,
            .FileInputNotes = source.FileInputNotes,
            .AttachmentMode = source.AttachmentMode,
            .MaxFileBytes = source.MaxFileBytes,
            .ResponseFilesPath = source.ResponseFilesPath,
            .ResponseFileNamePath = source.ResponseFileNamePath,
            .ResponseFileMimeTypePath = source.ResponseFileMimeTypePath,
            .ResponseFileDataPath = source.ResponseFileDataPath,
            .ResponseFileUrlPath = source.ResponseFileUrlPath,
            .SupportsWebSearch = source.SupportsWebSearch,
            .WebSearchMode = source.WebSearchMode,
            .WebSearchEndpoint = source.WebSearchEndpoint,
            .WebSearchTool = source.WebSearchTool,
            .WebSearchContextLength = source.WebSearchContextLength
        }

        clone.PreviousSectionNames.AddRange(source.PreviousSectionNames)
        clone.StopSequences.AddRange(source.StopSequences)
        clone.ResponseTextFallbackPaths.AddRange(source.ResponseTextFallbackPaths)
        clone.ReasoningValues.AddRange(source.ReasoningValues)
        For Each item In source.ExtraHeaders
            clone.ExtraHeaders(item.Key) = item.Value
        Next
        For Each item In source.ExtraBody
            clone.ExtraBody(item.Key) = item.Value
        Next
        Return clone
    End Function

    ''' <summary>
    ''' Writes the extra settings back as editor lines, headers first, each group sorted by key
    ''' ignoring case. Body values are written as follows: Nothing as null, Booleans as lowercase
    ''' true or false, strings unchanged, numbers and other formattables in invariant culture (0.5
    ''' as "0.5" even under a German culture), and anything else as JSON through
    ''' JavaScriptSerializer.
    ''' </summary>
    Private Shared Function BuildExtraSettingsText(model As ModelConfiguration) As String
        Dim lines As New List(Of String)
        For Each entry In model.ExtraHeaders.OrderBy(Function(item) item.Key, StringComparer.OrdinalIgnoreCase)
            lines.Add("Header." & entry.Key & "=" & entry.Value)
        Next
        Dim serializer As New JavaScriptSerializer()
        For Each entry In model.ExtraBody.OrderBy(Function(item) item.Key, StringComparer.OrdinalIgnoreCase)
            Dim serialized As String
            If entry.Value Is Nothing Then
                serialized = "null"
            ElseIf TypeOf entry.Value Is Boolean Then
                serialized = DirectCast(entry.Value, Boolean).ToString().ToLowerInvariant()
            ElseIf TypeOf entry.Value Is String Then
                serialized = DirectCast(entry.Value, String)
            ElseIf TypeOf entry.Value Is IFormattable AndAlso Not TypeOf entry.Value Is IDictionary(Of String, Object) Then
                serialized = DirectCast(entry.Value, IFormattable).ToString(Nothing, CultureInfo.InvariantCulture)
            Else
                serialized = serializer.Serialize(entry.Value)
            End If
            lines.Add("Body." & entry.Key & "=" & serialized)
        Next
        Return String.Join(Environment.NewLine, lines)
    End Function

    ''' <summary>
    ''' Splits on ||, trims each part and drops empty parts. Example: "low|| medium ||||high" gives
    ''' low, medium and high. Blank input gives an empty list.
    ''' </summary>
    Private Shared Function SplitValues(value As String) As List(Of String)
        If String.IsNullOrWhiteSpace(value) Then Return New List(Of String)()
        Return value.Split(New String() {"||"}, StringSplitOptions.RemoveEmptyEntries).Select(Function(item As String) item.Trim()).
            Where(Function(item) item.Length > 0).ToList()
    End Function

    ''' <summary>
    ''' Blank text means unset. Any other text must parse as a number, otherwise the labelled error
    ''' is thrown.
    ''' </summary>
    Private Shared Function ParseNullableDouble(raw As String, label As String) As Double?
        If String.IsNullOrWhiteSpace(raw) Then Return Nothing
        Dim value As Double
        If TryParseDouble(raw, value) Then Return value
        Throw New InvalidDataException($"{label} ist keine gültige Dezimalzahl.")
    End Function

    ''' <summary>
    ''' Integer variant of the nullable parse. Only invariant culture is tried, so decimals such as
    ''' "1.5" are rejected.
    ''' </summary>
    Private Shared Function ParseNullableInteger(raw As String, label As String) As Integer?
        If String.IsNullOrWhiteSpace(raw) Then Return Nothing
        Dim value As Integer
        If Integer.TryParse(raw.Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, value) Then Return value
        Throw New InvalidDataException($"{label} ist keine gültige Ganzzahl.")
    End Function

    ''' <summary>
    ''' Required integer with a lower bound. Example: a context window of "64" fails because its
    ''' minimum is 128.
    ''' </summary>
    Private Shared Function ParseRequiredInteger(raw As String, label As String, minimum As Integer) As Integer
        Dim value As Integer
        If Not Integer.TryParse(raw.Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, value) OrElse value < minimum Then
            Throw New InvalidDataException($"{label} muss eine Ganzzahl ab {minimum} sein.")
        End If
        Return value
    End Function

    ''' <summary>
    ''' Both bounds are inclusive: with 0.1 and 1.0, the values 0.1 and 1.0 pass and 1.01 fails.
    ''' </summary>
    Private Shared Function ParseRequiredDouble(raw As String, label As String, minimum As Double, maximum As Double) As Double
        Dim value As Double
        If Not TryParseDouble(raw, value) OrElse value < minimum OrElse value > maximum Then
            Throw New InvalidDataException($"{label} muss zwischen {minimum} und {maximum} liegen.")
        End If
        Return value
    End Function

    ''' <summary>
    ''' Tries invariant culture first, then the current culture. Example under a German culture:
    ''' "0.5" parses invariantly as 0.5. "0,5" fails invariantly, because Float allows no group
    ''' separators, and then parses as 0.5 under the current culture.
    ''' </summary>
    Private Shared Function TryParseDouble(raw As String, ByRef value As Double) As Boolean
        Return Double.TryParse(raw.Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, value) OrElse
            Double.TryParse(raw.Trim(), NumberStyles.Float, CultureInfo.CurrentCulture, value)
    End Function

    ''' <summary>
    ''' The R format keeps a Double exact in text, so load followed by capture gives back the same
    ''' value.
    ''' </summary>
    Private Shared Function FormatNullable(value As Double?) As String
        Return If(value.HasValue, value.Value.ToString("R", CultureInfo.InvariantCulture), String.Empty)
    End Function

    ''' <summary>
    ''' Integer counterpart; Nothing becomes empty text.
    ''' </summary>
    Private Shared Function FormatNullable(value As Integer?) As String
        Return If(value.HasValue, value.Value.ToString(CultureInfo.InvariantCulture), String.Empty)
    End Function

End Class
