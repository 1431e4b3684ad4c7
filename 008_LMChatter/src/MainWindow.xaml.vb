' Runs a chat window that sends a conversation to a configured language-model profile and shows
' the replies, including live streamed text, reasoning, attachments and generated files. Two lists
' run side by side: the display list _messages and the context list _turns. Only messages flagged
' IsInContext have a matching turn, in the same order, and saving and reloading history rely on
' that pairing. SendPromptAsync checks the input, commits the user turn and calls ModelClient,
' then either records the answer or removes the failed turn again. History is saved after each
' request, before a new or other chat opens and on closing, and LoadChatHistory reads it back.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.IO
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Threading
Imports LMChatter.Models
Imports LMChatter.Services

Public Partial Class MainWindow

    ''' <summary>
    ''' Messages shown in the chat list through MessageItems. Entries flagged IsInContext match the
    ''' entries of _turns in order. System notices, errors and streaming placeholders stay out of
    ''' context.
    ''' </summary>
    Private ReadOnly _messages As New ObservableCollection(Of ChatMessageViewModel)
    ''' <summary>
    ''' Summaries shown in the history sidebar. RefreshChatHistoryList replaces the whole contents
    ''' from the history service each time rather than patching single entries.
    ''' </summary>
    Private ReadOnly _historyItems As New ObservableCollection(Of ChatHistorySummary)
    ''' <summary>
    ''' The conversation that is actually sent to the model. A user turn is added before the request
    ''' and removed again by DiscardFailedTurnFromContext if the request fails or is cancelled, so a
    ''' failed prompt leaves no turn here.
    ''' </summary>
    Private ReadOnly _turns As New List(Of ChatTurn)
    ''' <summary>
    ''' Files chosen for the next prompt. They are copied into the user turn on send and the list is
    ''' then cleared.
    ''' </summary>
    Private ReadOnly _pendingAttachments As New ObservableCollection(Of ChatAttachment)
    Private ReadOnly _modelClient As New ModelClient()
    Private ReadOnly _contextAnalyzer As New ContextAnalyzer()
    Private ReadOnly _configurationService As New ConfigurationService()
    Private ReadOnly _chatHistoryService As New ChatHistoryService(Nothing)

    ''' <summary>
    ''' Reasoning choice per profile section name, kept for the session so that switching models and
    ''' back restores the earlier pick. An empty value stands for the model-default entry.
    ''' </summary>
    Private ReadOnly _reasoningSelections As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Whether the integration checkbox was ticked, per profile section. A missing entry reads as
    ''' off.
    ''' </summary>
    Private ReadOnly _integrationSelections As New Dictionary(Of String, Boolean)(StringComparer.OrdinalIgnoreCase)
    Private _configuration As ApplicationConfiguration
    ''' <summary>
    ''' Resolved on the first load and then kept, so reloads and the settings launcher use the same
    ''' file.
    ''' </summary>
    Private _configurationPath As String = String.Empty
    ''' <summary>
    ''' Exists only while a request runs. The cancel button and window closing cancel it, and the
    ''' Finally in SendPromptAsync disposes and clears it.
    ''' </summary>
    Private _requestCancellation As CancellationTokenSource
    Private _isBusy As Boolean
    ''' <summary>
    ''' These flags are set while the code itself changes a selector, so the matching change
    ''' handlers ignore program-made changes and react only to the user.
    ''' </summary>
    Private _suppressModelChanged As Boolean
    Private _suppressReasoningChanged As Boolean
    Private _suppressIntegrationChanged As Boolean
    ''' <summary>
    ''' Created on the first request and reused. It ticks once a second to refresh the elapsed-time
    ''' text.
    ''' </summary>
    Private _requestProgressTimer As DispatcherTimer
    Private _requestStopwatch As Stopwatch
    ''' <summary>
    ''' Empty until the chat is first saved. BuildHistoryDocument then assigns an id, and later
    ''' saves reuse it so they target the same history entry.
    ''' </summary>
    Private _currentChatId As String = String.Empty
    ''' <summary>
    ''' Kept with the id so that a chat's creation time stays fixed across saves while only
    ''' UpdatedUtc moves.
    ''' </summary>
    Private _currentChatCreatedUtc As String = String.Empty

    Public Sub New()
        InitializeComponent()
        ' Window placement is restored before the window first shows.
        Services.WindowSettingsService.Restore(Me)
        ' The three observable collections are bound once here. They are ReadOnly fields, so later
        ' code only changes their contents and the bindings stay valid.
        MessageItems.ItemsSource = _messages
        HistoryListBox.ItemsSource = _historyItems
        PendingAttachmentsItems.ItemsSource = _pendingAttachments
        ' Configuration and history load on Loaded rather than in the constructor. Closing
        ' persists the chat, the model choice and the window state.
        AddHandler Loaded, AddressOf MainWindow_Loaded
        AddHandler Closing, AddressOf MainWindow_Closing
    End Sub

    Private Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs)
        ' The last used model section is passed as the preferred selection, so the window reopens
        ' on the earlier profile while it is still enabled.
        LoadConfiguration(Services.WindowSettingsService.LoadLastModelSection())
        ' Silent, so a failure to list history at startup raises no dialog.
        RefreshChatHistoryList(silent:=True)
        PromptTextBox.Focus()
    End Sub

    Private Sub LoadConfiguration(preferredSection As String)
        Try
            ' The path is resolved only on the first call, and later calls reuse it.
            If String.IsNullOrWhiteSpace(_configurationPath) Then
                _configurationPath = ModelConfigurationPathResolver.GetConfigurationPath(App.RequestedModelConfigurationPath)
            End If
            UpdateConfigurationPathDisplay(_configurationPath)
            ' EnsureConfiguration yields the path that is actually loaded, while the display set
            ' above keeps showing the resolved path.
            Dim activeConfigurationPath = LMSetupLauncher.EnsureConfiguration(_configurationPath)
            Dim configuration = _configurationService.Load(activeConfigurationPath)
            _configuration = configuration

            ' Disabled profiles and transcription profiles are never offered in the selector. The
            ' status line below reports this count against the total number of profiles.
            Dim activeModels = configuration.Models.
                Where(Function(item) item.Enabled AndAlso Not item.IsTranscription).
                ToList()

            ' Replacing ItemsSource and SelectedItem raises SelectionChanged. The flag stops
            ' ModelComboBox_SelectionChanged from posting a switch notice and saving history
            ' during a load. The Catch also clears the flag, because an exception can occur before
            ' the reset below.
            _suppressModelChanged = True
            ModelComboBox.ItemsSource = activeModels

            ' Selection falls back in three steps: the preferred section, then the configured
            ' DefaultModel matched by section or display name, then the first active model. A
            ' Nothing preferred section simply matches nothing. If no model is enabled,
            ' activeModels(0) throws and the Catch reports the error.
            Dim selected = activeModels.FirstOrDefault(Function(item) item.SectionName.Equals(preferredSection, StringComparison.OrdinalIgnoreCase))
            If selected Is Nothing AndAlso Not String.IsNullOrWhiteSpace(configuration.General.DefaultModel) Then
                selected = activeModels.FirstOrDefault(Function(item) item.SectionName.Equals(configuration.General.DefaultModel, StringComparison.OrdinalIgnoreCase) OrElse
                    item.DisplayName.Equals(configuration.General.DefaultModel, StringComparison.OrdinalIgnoreCase))
            End If

            ModelComboBox.SelectedItem = If(selected, activeModels(0))
            _suppressModelChanged = False

            ' The suppressed handler did not run, so the chosen profile is persisted here instead.
            Dim currentModel = SelectedModel
            If currentModel IsNot Nothing Then
                WindowSettingsService.SaveLastModelSection(currentModel.SectionName)
            End If

            ' Only the hint text depends on SendOnEnter. The key handling reads the setting itself
            ' in PromptTextBox_PreviewKeyDown.
            InputHintText.Text = If(configuration.General.SendOnEnter,
                                     "Enter = Senden · Shift+Enter = Zeilenumbruch",
                                     "Ctrl+Enter = Senden")
            ' The panel is updated first, then the context gauge. Both read SelectedModel, which
            ' is set by now.
            UpdateModelPanel()
            UpdateContextStatus()
            StatusText.Text = $"Konfiguration geladen · {activeModels.Count} Modelle aktiv / {configuration.Models.Count} gesamt"

            ' The welcome notice is added only to an empty chat, so reloading the configuration
            ' mid-conversation does not insert it again.
            If _messages.Count = 0 AndAlso configuration.General.ShowWelcomeMessage Then
                AddVisualMessage(ChatRole.SystemMessage, configuration.General.WelcomeMessage)
            End If
        Catch ex As Exception
            _suppressModelChanged = False
            StatusText.Text = "Konfigurationsfehler"
            ' Any failure is shown to the user. If the configuration service's Load itself throws,
            ' _configuration keeps its previous value, because it is assigned only after a
            ' successful load.
            MessageBox.Show(Me, ex.Message, "LMASPI.INI konnte nicht geladen werden", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub UpdateConfigurationPathDisplay(iniPath As String)
        ConfigurationPathText.Text = "INI: " & iniPath
        SettingsButton.ToolTip = "Diese Konfiguration bearbeiten: " & iniPath
    End Sub

    ''' <summary>
    ''' Returns Nothing when no item is selected or the selection is not a ModelConfiguration.
    ''' Callers check for Nothing before use.
    ''' </summary>
    Private ReadOnly Property SelectedModel As ModelConfiguration
        Get
            Return TryCast(ModelComboBox.SelectedItem, ModelConfiguration)
        End Get
    End Property

    ''' <summary>
    ''' Undoes the early _turns.Add in SendPromptAsync, so the next request does not resend a prompt
    ''' that got no answer. Nothing arguments are ignored.
    ''' </summary>
    Private Shared Sub DiscardFailedTurnFromContext(turns As IList(Of ChatTurn), userTurn As ChatTurn)
        If turns Is Nothing OrElse userTurn Is Nothing Then Return
        turns.Remove(userTurn)
    End Sub

    ''' <summary>
    ''' Builds a copy of the context plus one extra user instruction asking only for the short final
    ''' answer. The copy is sent once for the retry and never stored in _turns, so the instruction
    ''' does not become part of the saved conversation.
    ''' </summary>
    Private Shared Function BuildFinalAnswerRetryTurns(turns As IEnumerable(Of ChatTurn)) As List(Of ChatTurn)
        Return New List(Of ChatTurn)(turns) From {
            New ChatTurn(ChatRole.User,
                         "Die vorige Ausgabe endete in internen Überlegungen, bevor eine finale Antwort ausgegeben wurde. " &
                         "Antworte jetzt ausschließlich mit der kurzen finalen Antwort auf meine ursprüngliche Anfrage. " &
                         "Keine Analyse, keine Denkschritte und keine Vorbemerkung ausgeben.",
                         Nothing)
        }
    End Function

    ''' <summary>
    ''' Picks the lightest reasoning level the profile offers, trying "none", "minimal" and "low" in
    ''' that order and returning the profile's own spelling. Example: ReasoningValues {"Low",
    ''' "Medium", "High"} yields "Low". Profiles without reasoning selection, or with none of the
    ''' three, keep the current override.
    ''' </summary>
    Private Shared Function FinalAnswerRetryReasoning(model As ModelConfiguration, currentValue As String) As String
        If model Is Nothing OrElse Not model.ReasoningSelectionEnabled Then Return currentValue

        For Each preferred In {"none", "minimal", "low"}
            Dim candidate = model.ReasoningValues.FirstOrDefault(Function(value) value.Equals(preferred, StringComparison.OrdinalIgnoreCase))
            If Not String.IsNullOrWhiteSpace(candidate) Then Return candidate
        Next

        Return currentValue
    End Function

    ''' <summary>
    ''' Applies one streaming report to the placeholder bubble. The Contains check drops reports
    ''' still queued after the placeholder was removed on failure or cancellation.
    ''' </summary>
    Private Sub UpdateStreamingMessage(message As ChatMessageViewModel, update As ModelStreamUpdate, model As ModelConfiguration)
        If message Is Nothing OrElse update Is Nothing OrElse Not _messages.Contains(message) Then Return

        ' Measured before the content grows. Auto-scroll follows only when the view was already
        ' within 55 units of the bottom, so a user reading earlier messages is not pulled down.
        Dim nearBottom = ChatScroller.ScrollableHeight - ChatScroller.VerticalOffset < 55

        ' Content is replaced, not appended, so each update must carry the full answer text so
        ' far. Empty text is skipped so that a reasoning-only update does not blank the answer
        ' already shown.
        If Not String.IsNullOrEmpty(update.Text) Then
            message.Content = update.Text
        End If

        message.Reasoning = update.ReasoningText
        ' While only reasoning has arrived, the status counts reasoning characters. Once answer
        ' text exists, it counts answer characters instead.
        If String.IsNullOrEmpty(update.Text) AndAlso Not String.IsNullOrEmpty(update.ReasoningText) Then
            StatusText.Text = $"Reasoning von {model.DisplayName}: {update.ReasoningText.Length:N0} Zeichen verarbeitet"
        Else
            StatusText.Text = $"Live-Antwort von {model.DisplayName}: {Math.Max(0, If(update.Text, String.Empty).Length):N0} Zeichen empfangen"
        End If

        If nearBottom Then
            Dispatcher.BeginInvoke(New Action(Sub() ChatScroller.ScrollToEnd()), DispatcherPriority.Background)
        End If
    End Sub

    ''' <summary>
    ''' Moves the caret to the end and scrolls on every text change, so the live reasoning box stays
    ''' on its newest line.
    ''' </summary>
    Private Sub ReasoningLiveTextBox_TextChanged(sender As Object, e As TextChangedEventArgs)
        Dim reasoningBox = TryCast(sender, TextBox)
        If reasoningBox Is Nothing Then Return
        reasoningBox.CaretIndex = reasoningBox.Text.Length
        reasoningBox.ScrollToEnd()
    End Sub

    Private Sub RemoveStreamingMessage(message As ChatMessageViewModel)
        If message Is Nothing Then Return
        _messages.Remove(message)
    End Sub

    ''' <summary>
    ''' Returns the first reason the pending files cannot go to this model, or Nothing when they
    ''' can. The checks run in this order: attachments disabled, known text-only model, capability
    ''' recorded as no file input, no PDF support, TextInline mode with non-text files. Example: on
    ''' a profile whose capability checks pass, AttachmentMode "TextInline" with a .png (image/png)
    ''' fails only the last check. An empty file list always passes.
    ''' </summary>
    Private Shared Function ValidateAttachmentsForModel(model As ModelConfiguration,
                                                        attachments As IEnumerable(Of ChatAttachment)) As String
        Dim pendingFiles = If(attachments, Enumerable.Empty(Of ChatAttachment)()).ToList
        If pendingFiles.Count = 0 Then Return Nothing

        ' Trimming and case-insensitive comparisons accept variants such as " textinline " from
        ' the configuration.
        Dim attachmentMode = If(model.AttachmentMode, String.Empty).Trim

        If attachmentMode.Equals("Disabled", StringComparison.OrdinalIgnoreCase) Then
            Return $"Das Profil '{model.DisplayName}' erlaubt keine Datei- oder Bildeingaben. " &
                   "Bitte wähle ein geeignetes Modell oder aktiviere die Fähigkeit nach erfolgreichem Modelltest in LMSetup."
        End If

        ' For the text-only family, any non-text file is rejected first, and even text files are
        ' accepted only in TextInline mode.
        If IsKnownTextOnlyGptOss(model) Then
            If pendingFiles.Any(Function(item) Not IsTextAttachment(item.MimeType)) Then
                Return $"Das Profil '{model.DisplayName}' verwendet ein GPT-OSS-Textmodell. " &
                       "GPT-OSS 20B/120B kann PDF- und Bilddateien nicht nativ verarbeiten. " &
                       "Bitte wähle für die PDF-Analyse ein dafür freigegebenes OpenAI- oder Gemini-Modell. " &
                       "Alternativ kann im LM_AGENT zuerst der Prozessschritt 'PDF OCR' ausgeführt und dessen Text an GPT-OSS übergeben werden. " &
                       "Deaktiviere für dieses Profil in LMSetup die Datei- und PDF-Freigabe."
            End If

            If Not attachmentMode.Equals("TextInline", StringComparison.OrdinalIgnoreCase) Then
                Return $"Das Profil '{model.DisplayName}' ist ein reines Textmodell. " &
                       "Textdateien können nur mit AttachmentMode 'TextInline' gesendet werden; " &
                       "native Datei- oder Bildeingaben werden von GPT-OSS nicht unterstützt."
            End If
        End If

        ' FileInputCapabilityConfigured means a capability result is recorded. When none is
        ' recorded, this check and the PDF check below do not block files.
        If model.FileInputCapabilityConfigured AndAlso Not model.SupportsFileInput Then
            Return $"Das Profil '{model.DisplayName}' ist in LMSetup nicht für Datei- oder Bildeingaben freigegeben. " &
                   "Bitte wähle ein multimodales Modell oder prüfe und aktiviere diese Fähigkeit in LMSetup."
        End If

        If model.FileInputCapabilityConfigured AndAlso
           Not model.SupportsPdfInput AndAlso
           pendingFiles.Any(Function(item) item.MimeType.Equals("application/pdf", StringComparison.OrdinalIgnoreCase)) Then
            Return $"Das Profil '{model.DisplayName}' ist in LMSetup nicht für PDF-Eingaben freigegeben."
        End If

        If attachmentMode.Equals("TextInline", StringComparison.OrdinalIgnoreCase) Then
            If pendingFiles.Any(Function(item) Not IsTextAttachment(item.MimeType)) Then
                Return $"Das Profil '{model.DisplayName}' übernimmt Anhänge nur als Text. " &
                       "Bilder und PDF-Dateien können damit nicht gesendet werden."
            End If
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Joins the model id, section name and display name, so a profile matches if any of them
    ''' contains the marker, with either a hyphen or a space and in any case.
    ''' </summary>
    Private Shared Function IsKnownTextOnlyGptOss(model As ModelConfiguration) As Boolean
        If model Is Nothing Then Return False

        Dim identity = String.Join(" ", {
            model.Model,
            model.SectionName,
            model.DisplayName
        })

        Return identity.IndexOf("gpt-oss", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
               identity.IndexOf("gpt oss", StringComparison.OrdinalIgnoreCase) >= 0
    End Function

    Private Shared Function IsTextAttachment(mimeType As String) As Boolean
        Dim value = (If(mimeType, String.Empty)).Trim.ToLowerInvariant

        Return value.StartsWith("text/", StringComparison.Ordinal) OrElse
               value = "application/json" OrElse
               value = "application/xml" OrElse
               value = "application/yaml" OrElse
               value = "application/x-yaml"
    End Function

    ''' <summary>
    ''' Switches the window between idle and request mode. The controls for model, reasoning,
    ''' integration, history, settings, attachments and prompt are disabled while busy, and the
    ''' cancel button appears. The progress timer starts and stops with the same flag.
    ''' </summary>
    Private Sub SetBusy(value As Boolean)
        ' Set first, so that UpdateRequestProgress, called from StartRequestProgress, sees the
        ' busy state and does not ignore the initial report.
        _isBusy = value
        MainBusySpinner.Visibility = If(value, Visibility.Visible, Visibility.Collapsed)
        RequestBusyBubble.Visibility = If(value, Visibility.Visible, Visibility.Collapsed)
        If value Then
            Dim selected = SelectedModel
            RequestBusyStatusText.Text = If(selected Is Nothing,
                                            "Die Anfrage wird verarbeitet.",
                                            "Anfrage an " & selected.DisplayName & " wird verarbeitet.")
            ' Queued at background priority, so the scroll runs after the busy bubble has been
            ' laid out.
            Dispatcher.BeginInvoke(New Action(Sub() ChatScroller.ScrollToEnd()), DispatcherPriority.Background)
            StartRequestProgress()
        Else
            StopRequestProgress()
        End If
        SendButton.IsEnabled = Not value
        ModelComboBox.IsEnabled = Not value
        ReasoningComboBox.IsEnabled = Not value
        UseIntegrationCheckBox.IsEnabled = Not value
        ReloadButton.IsEnabled = Not value
        ' The history list keeps IsEnabled but ignores the mouse and focus, so no other chat can
        ' be opened mid-request. HistoryListBox_MouseDoubleClick checks _isBusy as well.
        HistoryListBox.IsHitTestVisible = Not value
        HistoryListBox.Focusable = Not value
        RefreshHistoryButton.IsEnabled = Not value
        NewChatButton.IsEnabled = Not value
        SettingsButton.IsEnabled = Not value
        AddAttachmentButton.IsEnabled = Not value
        PendingAttachmentsItems.IsEnabled = Not value
        CancelButton.Visibility = If(value, Visibility.Visible, Visibility.Collapsed)
        PromptTextBox.IsEnabled = Not value
    End Sub

    Private Sub StartRequestProgress()
        ' Each request gets a fresh stopwatch. The timer is created once and afterwards only
        ' started and stopped, so its Tick handler is attached exactly once.
        _requestStopwatch = Stopwatch.StartNew()
        If _requestProgressTimer Is Nothing Then
            _requestProgressTimer = New DispatcherTimer(DispatcherPriority.Background) With {
                .Interval = TimeSpan.FromSeconds(1)
            }
            AddHandler _requestProgressTimer.Tick, AddressOf RequestProgressTimer_Tick
        End If

        _requestProgressTimer.Start()
        ' Clears the long-wait notice left from the previous request. UpdateRequestElapsedText
        ' shows it again only after 15 seconds.
        RequestLongWaitText.Visibility = Visibility.Collapsed
        RequestLongWaitText.Text = String.Empty
        UpdateRequestProgress(New ModelRequestProgress(
            ModelRequestPhase.Preparing,
            "Prompt, Kontext und Parameter werden vorbereitet."))
        UpdateRequestElapsedText()
    End Sub

    Private Sub StopRequestProgress()
        If _requestProgressTimer IsNot Nothing Then _requestProgressTimer.Stop()
        If _requestStopwatch IsNot Nothing Then _requestStopwatch.Stop()
    End Sub

    Private Sub RequestProgressTimer_Tick(sender As Object, e As EventArgs)
        UpdateRequestElapsedText()
    End Sub

    ''' <summary>
    ''' Minutes use the floored total, so waits longer than an hour keep counting up. Example: 75
    ''' seconds gives "01:15", and 3725 seconds gives "62:05". From 15 seconds a reassurance note
    ''' appears, and from 60 seconds a stronger one that mentions cancelling.
    ''' </summary>
    Private Sub UpdateRequestElapsedText()
        If _requestStopwatch Is Nothing Then Return

        Dim elapsed = _requestStopwatch.Elapsed
        RequestElapsedText.Text = $"Verstrichen: {CInt(Math.Floor(elapsed.TotalMinutes)):00}:{elapsed.Seconds:00} Minuten"

        If elapsed.TotalSeconds >= 60 Then
            RequestLongWaitText.Text = "Die Antwort steht weiterhin aus. Reasoning-Modelle und lokale Modelle können je nach Hardware länger rechnen; die Anfrage kann jederzeit abgebrochen werden."
            RequestLongWaitText.Visibility = Visibility.Visible
        ElseIf elapsed.TotalSeconds >= 15 Then
            RequestLongWaitText.Text = "Das Modell arbeitet weiterhin. Eine längere Wartezeit ist bei lokalen oder ausführlich schlussfolgernden Modellen normal."
            RequestLongWaitText.Visibility = Visibility.Visible
        End If
    End Sub

    ''' <summary>
    ''' Ignored once the window is no longer busy, because callbacks posted by Progress can still
    ''' arrive after SetBusy(False).
    ''' </summary>
    Private Sub UpdateRequestProgress(progress As ModelRequestProgress)
        If progress Is Nothing OrElse Not _isBusy Then Return

        RequestBusyStatusText.Text = progress.Message

        ' Phases map to steps 1 to 4. Parsing and DownloadingFiles share step 4, and Completed is
        ' 5 so that all four steps show as done. An unknown phase becomes 0 and shows every step
        ' as pending.
        Dim phaseNumber As Integer
        Select Case progress.Phase
            Case ModelRequestPhase.Preparing : phaseNumber = 1
            Case ModelRequestPhase.WaitingForResponse : phaseNumber = 2
            Case ModelRequestPhase.Receiving : phaseNumber = 3
            Case ModelRequestPhase.Parsing, ModelRequestPhase.DownloadingFiles : phaseNumber = 4
            Case ModelRequestPhase.Completed : phaseNumber = 5
            Case Else : phaseNumber = 0
        End Select

        SetRequestStep(RequestPrepareStep, "Anfrage vorbereiten", StepState(1, phaseNumber))
        SetRequestStep(RequestWaitStep, "Modell verarbeitet die Anfrage", StepState(2, phaseNumber))
        SetRequestStep(RequestReceiveStep, "Serverantwort empfangen", StepState(3, phaseNumber))
        SetRequestStep(RequestParseStep,
                       If(progress.Phase = ModelRequestPhase.DownloadingFiles,
                          "Antwort auswerten und Dateien laden",
                          "Antwort auswerten und formatieren"),
                       StepState(4, phaseNumber))
    End Sub

    ''' <summary>
    ''' Compares a step with the current phase and returns 2 for done, 1 for active and 0 for
    ''' pending. Example: Receiving is phase 3, so steps 1 and 2 return 2, step 3 returns 1 and step
    ''' 4 returns 0.
    ''' </summary>
    Private Shared Function StepState(stepNumber As Integer, phaseNumber As Integer) As Integer
        If phaseNumber > stepNumber Then Return 2 ' completed
        If phaseNumber = stepNumber Then Return 1 ' active
        Return 0 ' pending
    End Function

    ''' <summary>
    ''' Each state gets its own marker, brush and font weight. A new brush is created on every call.
    ''' </summary>
    Private Shared Sub SetRequestStep(stepText As TextBlock, label As String, state As Integer)
        Select Case state
            Case 1
                stepText.Text = "●  " & label
                stepText.Foreground = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Color.FromRgb(&HBB, &HAE, &HFF))
                stepText.FontWeight = FontWeights.SemiBold
            Case 2
                stepText.Text = "✓  " & label
                stepText.Foreground = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Color.FromRgb(&H72, &HD6, &HA0))
                stepText.FontWeight = FontWeights.Normal
            Case Else
                stepText.Text = "○  " & label
                stepText.Foreground = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Color.FromRgb(&H78, &H85, &H9D))
                stepText.FontWeight = FontWeights.Normal
        End Select
    End Sub

    ''' <summary>
    ''' Only requests cancellation. The running SendPromptAsync handles the resulting
    ''' OperationCanceledException and does the cleanup.
    ''' </summary>
    Private Sub CancelButton_Click(sender As Object, e As RoutedEventArgs)
        _requestCancellation?.Cancel()
    End Sub

    ''' <summary>
    ''' An Async Sub, so WPF can wire it as an event handler. The Enter-key path calls it as well.
    ''' </summary>
    Private Async Sub SendButton_Click(sender As Object, e As RoutedEventArgs)
        Await SendPromptAsync()
    End Sub

    ''' <summary>
    ''' This is the main request pipeline. All checks that can abort run before any state changes.
    ''' The prompt is then committed to _turns and the UI, and the request runs. Every outcome ends
    ''' in the Finally, which clears the busy state and saves history.
    ''' </summary>
    Private Async Function SendPromptAsync() As Task
        ' Blocks re-entry while a request is already running.
        If _isBusy Then Return

        Dim currentModel = SelectedModel
        If currentModel Is Nothing Then
            MessageBox.Show(Me,
                            "Bitte zuerst ein Modellprofil auswählen.",
                            "Kein Modell",
                            MessageBoxButton.OK,
                            MessageBoxImage.Information)
            Return
        End If

        Dim prompt = PromptTextBox.Text.Trim()
        Dim attachments = _pendingAttachments.ToList()
        ' Nothing is sent when the prompt is blank and no file is pending. A prompt made only of
        ' files is allowed.
        If prompt.Length = 0 AndAlso attachments.Count = 0 Then Return

        ' Integration applies only when the box is ticked and the profile supports web search.
        ' Combined with attachments, the request is refused before anything changes.
        Dim useIntegration = UseIntegrationCheckBox.IsChecked.GetValueOrDefault() AndAlso currentModel.SupportsWebSearch
        If useIntegration AndAlso attachments.Count > 0 Then
            StatusText.Text = "Integration und Anhang nicht kombinierbar"
            MessageBox.Show(Me,
                            "Dateianhänge und Plugin-/MCP-Integrationen können in derselben Anfrage derzeit nicht kombiniert werden. Bitte den Anhang entfernen oder die Integration ausschalten.",
                            "Plugin-/MCP-Integration",
                            MessageBoxButton.OK,
                            MessageBoxImage.Information)
            PromptTextBox.Focus()
            Return
        End If

        Dim attachmentError = ValidateAttachmentsForModel(currentModel, attachments)
        If Not String.IsNullOrWhiteSpace(attachmentError) Then
            StatusText.Text = "Anhang für dieses Modell nicht unterstützt"
            MessageBox.Show(Me, attachmentError, "Anhang nicht unterstützt", MessageBoxButton.OK, MessageBoxImage.Information)
            PromptTextBox.Focus()
            Return
        End If

        Dim userTurn As New ChatTurn(ChatRole.User, prompt, attachments)
        ' Measures the context as if the prompt were already added, without touching _turns, so a
        ' declined warning leaves the chat unchanged.
        Dim projectedTurns As New List(Of ChatTurn)(_turns) From {userTurn}
        Dim assessment = _contextAnalyzer.Analyze(currentModel, projectedTurns)
        ' Near or over the limit, the user must confirm in ContextWarningWindow. Closing it
        ' without confirming aborts the send and keeps the typed prompt.
        If assessment.IsExceeded OrElse assessment.IsNearLimit Then
            Dim warning As New ContextWarningWindow(assessment, currentModel.DisplayName) With {.Owner = Me}
            If warning.ShowDialog() <> True Then
                PromptTextBox.Focus()
                Return
            End If
        End If

        ' From here the prompt is part of the context. Every failure path below removes it again
        ' and marks its bubble as out of context.
        _turns.Add(userTurn)
        ' A file-only prompt shows placeholder text while the turn keeps the empty prompt, and
        ' BuildHistoryDocument saves both forms. The bubble is created in context so it pairs with
        ' the turn just added.
        Dim userMessage = AddVisualMessage(ChatRole.User, If(prompt.Length = 0, "_Nur Dateianhang_", prompt), attachments, Nothing, Nothing, Nothing, True)
        _pendingAttachments.Clear()
        UpdatePendingAttachmentsPanel()
        PromptTextBox.Clear()
        UpdateContextStatus()
        SetBusy(True)
        StatusText.Text = If(useIntegration,
                             $"Plugin-Anfrage an {currentModel.DisplayName} wird gesendet …",
                             $"Anfrage an {currentModel.DisplayName} wird gesendet …")
        UsageText.Text = String.Empty
        _requestCancellation = New CancellationTokenSource()
        Dim streamingMessage As ChatMessageViewModel = Nothing

        Try
            ' Progress(Of T) captures the UI synchronization context here, so reports from the
            ' client run UpdateRequestProgress on the UI thread.
            Dim requestProgress As IProgress(Of ModelRequestProgress) = New Progress(Of ModelRequestProgress)(AddressOf UpdateRequestProgress)
            Dim streamProgress As IProgress(Of ModelStreamUpdate) = Nothing
            ' A streaming placeholder is created only when the client will try streaming and no
            ' integration is used. Otherwise streamProgress stays Nothing and the answer is added
            ' as a new bubble afterwards. The placeholder starts out of context and joins only on
            ' success.
            If Not useIntegration AndAlso ModelClient.WillAttemptStreaming(currentModel) Then
                streamingMessage = AddVisualMessage(ChatRole.Assistant, String.Empty)
                streamingMessage.IsStreaming = True
                streamProgress = New Progress(Of ModelStreamUpdate)(Sub(update) UpdateStreamingMessage(streamingMessage, update, currentModel))
            End If

            Dim reasoningOverride = SelectedReasoningOverride()
            ' The client gets a copy of _turns made with ToList, not the list itself.
            Dim response = Await _modelClient.SendAsync(currentModel, _turns.ToList(), requestProgress, reasoningOverride, streamProgress, useIntegration, _requestCancellation.Token)

            ' When the final answer text is missing, one retry is made with the extra instruction
            ' and the lightest reasoning level. The placeholder is emptied first so the retry
            ' streams into a clean bubble. Whatever the retry returns is used, and there is no
            ' second retry.
            If response.FinalTextMissing Then
                requestProgress.Report(New ModelRequestProgress(
                    ModelRequestPhase.Preparing,
                    "Das Modell hat sein Ausgabelimit im Reasoning erreicht – eine kurze finale Antwort wird automatisch erneut angefordert."))
                If streamProgress IsNot Nothing Then
                    streamingMessage.Content = String.Empty
                    streamingMessage.Reasoning = String.Empty
                End If
                response = Await _modelClient.SendAsync(currentModel, BuildFinalAnswerRetryTurns(_turns), requestProgress, FinalAnswerRetryReasoning(currentModel, reasoningOverride), streamProgress, useIntegration, _requestCancellation.Token)
            End If

            ' Only the answer text enters the context. Reasoning and generated files stay with the
            ' visual message.
            _turns.Add(New ChatTurn(ChatRole.Assistant, response.Text, Nothing))
            If streamingMessage Is Nothing Then
                AddVisualMessage(ChatRole.Assistant, response.Text, Nothing, response.Files, response.ReasoningText, Nothing, True)
            Else
                streamingMessage.Content = response.Text
                streamingMessage.Reasoning = response.ReasoningText
                streamingMessage.IsStreaming = False
                streamingMessage.IsInContext = True
            End If

            ' Estimated over the whole conversation including the new answer, and passed to
            ' UpdateContextStatus as the known prompt size.
            Dim conversationTokens = _contextAnalyzer.EstimateConversationTokens(currentModel.SystemPrompt, _turns)
            ' Token counts reported by the server are shown as exact numbers. Missing counts fall
            ' back to estimates marked with "≈": the prompt from the earlier assessment, the
            ' completion from the answer text.
            Dim promptTokensText = If(response.PromptTokens Is Nothing,
                                      "≈ " & assessment.PromptTokens.ToString("N0"),
                                      response.PromptTokens.Value.ToString("N0"))
            Dim completionTokensText = If(response.CompletionTokens Is Nothing,
                                          "≈ " & _contextAnalyzer.EstimateTextTokens(response.Text).ToString("N0"),
                                          response.CompletionTokens.Value.ToString("N0"))
            UsageText.Text = $"Letzte Anfrage: {promptTokensText} rein · {completionTokensText} raus"
            StatusText.Text = $"Antwort von {currentModel.DisplayName} empfangen" &
                              If(String.IsNullOrWhiteSpace(response.ReasoningText), String.Empty, " · Reasoning abgeschlossen")
            UpdateContextStatus(conversationTokens)
        Catch ex As OperationCanceledException
            DiscardFailedTurnFromContext(_turns, userTurn)
            userMessage.IsInContext = False
            RemoveStreamingMessage(streamingMessage)
            StatusText.Text = "Anfrage abgebrochen"
            AddVisualMessage(ChatRole.SystemMessage,
                             "Die laufende Anfrage wurde abgebrochen. Der nicht beantwortete Prompt wurde nicht in den weiteren Chatkontext übernommen.")
        Catch ex As ModelCommunicationException
            DiscardFailedTurnFromContext(_turns, userTurn)
            userMessage.IsInContext = False
            RemoveStreamingMessage(streamingMessage)
            StatusText.Text = "Kommunikationsfehler"
            AddVisualMessage(ChatRole.Error,
                             ex.Message & Environment.NewLine & Environment.NewLine &
                             "_Der fehlgeschlagene Prompt samt Anhang wurde aus dem weiteren Chatkontext entfernt._")
        Catch ex As Exception
            DiscardFailedTurnFromContext(_turns, userTurn)
            userMessage.IsInContext = False
            RemoveStreamingMessage(streamingMessage)
            StatusText.Text = "Unerwarteter Fehler"
            AddVisualMessage(ChatRole.Error,
                             $"Unerwarteter Fehler: {ex.Message}" & Environment.NewLine & Environment.NewLine &
                             "_Der fehlgeschlagene Prompt samt Anhang wurde aus dem weiteren Chatkontext entfernt._")
        Finally
            ' The source is disposed and cleared before SetBusy(False), so CancelButton_Click and
            ' MainWindow_Closing later find Nothing instead of a disposed object. History is saved
            ' silently after every request, failed ones included.
            If _requestCancellation IsNot Nothing Then
                _requestCancellation.Dispose()
                _requestCancellation = Nothing
            End If
            SetBusy(False)
            UpdateContextStatus()
            SaveCurrentChatHistory(silent:=True)
            PromptTextBox.Focus()
        End Try
    End Function

    ''' <summary>
    ''' These pre-checks repeat part of ValidateAttachmentsForModel, so files are refused before the
    ''' dialog opens. The full check, including the PDF and TextInline rules, still runs on send.
    ''' </summary>
    Private Sub AddAttachmentButton_Click(sender As Object, e As RoutedEventArgs)
        Dim currentModel = SelectedModel
        If currentModel Is Nothing Then
            MessageBox.Show(Me,
                            "Bitte zuerst ein Modellprofil auswählen.",
                            "Kein Modell",
                            MessageBoxButton.OK,
                            MessageBoxImage.Information)
            Return
        End If

        If IsKnownTextOnlyGptOss(currentModel) AndAlso
           Not If(currentModel.AttachmentMode, String.Empty).Trim.Equals("TextInline", StringComparison.OrdinalIgnoreCase) Then
            MessageBox.Show(Me,
                            $"Das Profil '{currentModel.DisplayName}' verwendet ein reines GPT-OSS-Textmodell. " &
                            "PDF- und Bilddateien können nicht nativ angehängt werden. " &
                            "Nutze für PDF ein entsprechend freigegebenes Modell oder bereite die Datei im LM_AGENT mit 'PDF OCR' als Text auf.",
                            "GPT-OSS unterstützt keine nativen Anhänge",
                            MessageBoxButton.OK,
                            MessageBoxImage.Information)
            Return
        End If

        If If(currentModel.AttachmentMode, String.Empty).Trim.Equals("Disabled", StringComparison.OrdinalIgnoreCase) Then
            MessageBox.Show(Me,
                            $"Das Profil '{currentModel.DisplayName}' erlaubt keine Dateianhänge.",
                            "Anhänge deaktiviert",
                            MessageBoxButton.OK,
                            MessageBoxImage.Information)
            Return
        End If

        If currentModel.FileInputCapabilityConfigured AndAlso Not currentModel.SupportsFileInput Then
            MessageBox.Show(Me,
                            $"Das Profil '{currentModel.DisplayName}' ist in LMSetup nicht für Datei- oder Bildeingaben freigegeben. " &
                            "Bitte führe dort zuerst einen erfolgreichen Modelltest durch.",
                            "Anhänge nicht unterstützt",
                            MessageBoxButton.OK,
                            MessageBoxImage.Information)
            Return
        End If

        Dim dialog As New Microsoft.Win32.OpenFileDialog With {
            .Title = "Dateien an den Prompt anhängen",
            .Multiselect = True,
            .CheckFileExists = True,
            .Filter = "Unterstützte Dateien|*.png;*.jpg;*.jpeg;*.gif;*.webp;*.pdf;*.txt;*.md;*.csv;*.json;*.xml;*.yaml;*.yml|Bilder|*.png;*.jpg;*.jpeg;*.gif;*.webp|Dokumente und Text|*.pdf;*.txt;*.md;*.csv;*.json;*.xml;*.yaml;*.yml|Alle Dateien|*.*"
        }

        If dialog.ShowDialog(Me) <> True Then Return

        Dim skippedFiles As New List(Of String)
        For Each filePath In dialog.FileNames
            Try
                Dim selectedFile As New FileInfo(filePath)
                ' Files larger than the profile's MaxFileBytes are listed as skipped and not read.
                ' Each accepted file is read fully into memory when chosen, so later edits on disk
                ' do not change the attachment.
                If selectedFile.Length > currentModel.MaxFileBytes Then
                    skippedFiles.Add($"{selectedFile.Name}: {selectedFile.Length:N0} Bytes (Maximum {currentModel.MaxFileBytes:N0})")
                Else
                    Dim bytes = File.ReadAllBytes(selectedFile.FullName)
                    _pendingAttachments.Add(New ChatAttachment(selectedFile.Name, MimeTypeForFile(selectedFile.Name), bytes))
                End If
            Catch ex As IOException
                skippedFiles.Add($"{Path.GetFileName(filePath)}: {ex.Message}")
            Catch ex As UnauthorizedAccessException
                skippedFiles.Add($"{Path.GetFileName(filePath)}: Zugriff verweigert")
            End Try
        Next

        UpdatePendingAttachmentsPanel()

        If skippedFiles.Count > 0 Then
            MessageBox.Show(Me,
                            "Folgende Dateien konnten nicht angehängt werden:" & Environment.NewLine & Environment.NewLine &
                            String.Join(Environment.NewLine, skippedFiles),
                            "Anhänge teilweise abgelehnt",
                            MessageBoxButton.OK,
                            MessageBoxImage.Warning)
        End If

        PromptTextBox.Focus()
    End Sub

    Private Sub RemoveAttachmentButton_Click(sender As Object, e As RoutedEventArgs)
        Dim senderButton = TryCast(sender, Button)
        ' The remove button carries its attachment in Tag, and that attachment is removed from the
        ' pending list.
        Dim attachment = If(senderButton Is Nothing, Nothing, TryCast(senderButton.Tag, ChatAttachment))
        If attachment Is Nothing Then Return

        _pendingAttachments.Remove(attachment)
        UpdatePendingAttachmentsPanel()
        PromptTextBox.Focus()
    End Sub

    ''' <summary>
    ''' Shows the pending panel only while files are waiting, and puts their count in the add
    ''' button's tooltip.
    ''' </summary>
    Private Sub UpdatePendingAttachmentsPanel()
        PendingAttachmentsBorder.Visibility = If(_pendingAttachments.Count > 0,
            Visibility.Visible,
            Visibility.Collapsed)
        AddAttachmentButton.ToolTip = If(_pendingAttachments.Count = 0,
            "Dateien oder Bilder anhängen",
            $"Weitere Dateien anhängen ({_pendingAttachments.Count} ausgewählt)")
    End Sub

    ''' <summary>
    ''' Decided by the extension alone. Any unlisted extension becomes application/octet-stream,
    ''' which IsTextAttachment treats as non-text.
    ''' </summary>
    Private Shared Function MimeTypeForFile(fileName As String) As String
        Select Case Path.GetExtension(fileName).ToLowerInvariant
            Case ".png" : Return "image/png"
            Case ".jpg", ".jpeg" : Return "image/jpeg"
            Case ".gif" : Return "image/gif"
            Case ".webp" : Return "image/webp"
            Case ".pdf" : Return "application/pdf"
            Case ".json" : Return "application/json"
            Case ".xml" : Return "application/xml"
            Case ".csv" : Return "text/csv"
            Case ".md", ".txt" : Return "text/plain"
            Case ".yaml", ".yml" : Return "application/yaml"
            Case Else : Return "application/octet-stream"
        End Select
    End Function

    ''' <summary>
    ''' Decides whether Enter sends. With SendOnEnter on, Enter sends unless Shift is held, so
    ''' Ctrl+Enter sends too. With it off, only Ctrl+Enter sends, and a plain Enter reaches the text
    ''' box. Marking the event handled keeps the newline out of a sent prompt. Before a
    ''' configuration is loaded, nothing is intercepted.
    ''' </summary>
    Private Sub PromptTextBox_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        If e.Key <> Key.Enter OrElse _isBusy OrElse _configuration Is Nothing Then Return

        Dim shiftPressed = (Keyboard.Modifiers And ModifierKeys.Shift) = ModifierKeys.Shift
        Dim ctrlPressed = (Keyboard.Modifiers And ModifierKeys.Control) = ModifierKeys.Control

        Dim sendRequested = (_configuration.General.SendOnEnter AndAlso Not shiftPressed) OrElse
                            (Not _configuration.General.SendOnEnter AndAlso ctrlPressed)

        If sendRequested Then
            e.Handled = True
            ' Calls the Async Sub handler directly. It returns at its first Await, so this key
            ' handler does not wait for the request.
            SendButton_Click(SendButton, New RoutedEventArgs())
        End If
    End Sub

    ''' <summary>
    ''' A change made by the user refreshes both panels and remembers the profile. Once the chat has
    ''' turns, it also posts a notice and saves, so the history records the new profile. Changes
    ''' made by the program are filtered out by _suppressModelChanged.
    ''' </summary>
    Private Sub ModelComboBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If _suppressModelChanged Then Return

        UpdateModelPanel()
        UpdateContextStatus()

        Dim currentModel = SelectedModel
        If currentModel Is Nothing Then Return
        WindowSettingsService.SaveLastModelSection(currentModel.SectionName)
        StatusText.Text = $"Zielmodell: {currentModel.DisplayName}"

        If _turns.Count > 0 Then
            AddVisualMessage(ChatRole.SystemMessage,
                             $"Zielmodell auf **{currentModel.DisplayName}** gewechselt. Beim nächsten Senden wird der bisherige Kontext an dieses Modell übertragen.")
            SaveCurrentChatHistory(silent:=True)
        End If
    End Sub

    ''' <summary>
    ''' Stores the choice under the current profile so that UpdateReasoningSelector can restore it
    ''' later. The suppress flag skips the changes that the selector makes itself.
    ''' </summary>
    Private Sub ReasoningComboBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If _suppressReasoningChanged Then Return

        Dim currentModel = SelectedModel
        Dim reasoning = TryCast(ReasoningComboBox.SelectedItem, ModelReasoningOption)
        If currentModel Is Nothing OrElse reasoning Is Nothing Then Return

        _reasoningSelections(currentModel.SectionName) = reasoning.Value
        StatusText.Text = If(reasoning.IsModelDefault,
                             $"Reasoning für {currentModel.DisplayName}: Modellstandard",
                             $"Reasoning für {currentModel.DisplayName}: {reasoning.DisplayName}")
    End Sub

    ''' <summary>
    ''' Stores the state per profile. Profiles without web search support ignore the event, since
    ''' UpdateIntegrationSelector hides and unticks their checkbox.
    ''' </summary>
    Private Sub UseIntegrationCheckBox_Changed(sender As Object, e As RoutedEventArgs)
        If _suppressIntegrationChanged Then Return

        Dim currentModel = SelectedModel
        If currentModel Is Nothing OrElse Not currentModel.SupportsWebSearch Then Return

        Dim enabled = UseIntegrationCheckBox.IsChecked.GetValueOrDefault(False)
        _integrationSelections(currentModel.SectionName) = enabled
        StatusText.Text = If(enabled,
                             $"Plugin-/MCP-Zugriff für {currentModel.DisplayName} eingeschaltet",
                             $"Plugin-/MCP-Zugriff für {currentModel.DisplayName} ausgeschaltet")
    End Sub

    ''' <summary>
    ''' Nothing means the profile's own default is used. The model-default entry is recognised by
    ''' IsModelDefault.
    ''' </summary>
    Private Function SelectedReasoningOverride() As String
        Dim selected = TryCast(ReasoningComboBox.SelectedItem, ModelReasoningOption)
        Return If(selected Is Nothing OrElse selected.IsModelDefault, Nothing, selected.Value)
    End Function

    ''' <summary>
    ''' Rebuilds the reasoning dropdown for a profile. The first entry is always the model default
    ''' with an empty value; the rest are the profile's non-blank values, with duplicates removed
    ''' ignoring case. The remembered choice is reselected. The Finally clears the suppress flag on
    ''' the early Return too.
    ''' </summary>
    Private Sub UpdateReasoningSelector(model As ModelConfiguration)
        _suppressReasoningChanged = True
        Try
            If model Is Nothing OrElse Not model.ReasoningSelectionEnabled OrElse model.ReasoningValues.Count = 0 Then
                ReasoningComboBox.ItemsSource = Nothing
                ReasoningSelectionPanel.Visibility = Visibility.Collapsed
                Return
            End If

            Dim options As New List(Of ModelReasoningOption) From {
                New ModelReasoningOption(String.Empty, "Modellstandard", True)
            }
            For Each value In model.ReasoningValues.Where(Function(item) Not String.IsNullOrWhiteSpace(item)).Distinct(StringComparer.OrdinalIgnoreCase)
                options.Add(New ModelReasoningOption(value.Trim, ReasoningDisplayName(value.Trim), False))
            Next

            ReasoningComboBox.ItemsSource = options
            Dim current As String = Nothing
            _reasoningSelections.TryGetValue(model.SectionName, current)
            ' A missing stored value compares as empty and matches the default entry. A stored
            ' value the profile no longer offers finds no match and also falls back to the first
            ' option.
            Dim selected = options.FirstOrDefault(Function(item) item.Value.Equals(If(current, String.Empty), StringComparison.OrdinalIgnoreCase))
            ReasoningComboBox.SelectedItem = If(selected, options(0))
            ReasoningSelectionHintText.Text = "Vorgabe im Profil: " & If(String.IsNullOrWhiteSpace(model.ReasoningDefault), "Providerstandard", ReasoningDisplayName(model.ReasoningDefault))
            ReasoningSelectionPanel.Visibility = Visibility.Visible
        Finally
            _suppressReasoningChanged = False
        End Try
    End Sub

    ''' <summary>
    ''' Follows the same pattern as the reasoning selector. Unsupported profiles get the checkbox
    ''' unticked and hidden. Supported ones get their remembered state and a hint built from mode
    ''' and tool.
    ''' </summary>
    Private Sub UpdateIntegrationSelector(model As ModelConfiguration)
        _suppressIntegrationChanged = True
        Try
            If model Is Nothing OrElse Not model.SupportsWebSearch Then
                UseIntegrationCheckBox.IsChecked = False
                IntegrationSelectionPanel.Visibility = Visibility.Collapsed
                Return
            End If

            Dim enabled As Boolean = False
            _integrationSelections.TryGetValue(model.SectionName, enabled)
            UseIntegrationCheckBox.IsChecked = enabled

            Dim toolDisplay = If(String.IsNullOrWhiteSpace(model.WebSearchTool), "nicht konfiguriert", model.WebSearchTool.Trim)
            ' Long tool texts are cut to 69 characters plus " …", 71 characters in total.
            If toolDisplay.Length > 72 Then
                toolDisplay = toolDisplay.Substring(0, 69) & " …"
            End If

            IntegrationSelectionHintText.Text = $"{model.WebSearchMode} · {toolDisplay} · bei Server-403 interne Webrecherche"

            IntegrationSelectionPanel.Visibility = Visibility.Visible
        Finally
            _suppressIntegrationChanged = False
        End Try
    End Sub

    ''' <summary>
    ''' Known values get display labels. Anything else is shown as given, untrimmed.
    ''' </summary>
    Private Shared Function ReasoningDisplayName(value As String) As String
        Select Case (If(value, String.Empty)).Trim.ToLowerInvariant
            Case "minimal" : Return "Minimal"
            Case "low" : Return "Einfach"
            Case "medium" : Return "Mittel"
            Case "high" : Return "Hoch"
            Case "off" : Return "Aus"
            Case "on" : Return "Ein"
            Case Else : Return value
        End Select
    End Function

    ''' <summary>
    ''' Refreshes the profile details panel. The selectors are updated first, even for Nothing, so
    ''' their panels collapse when no profile is chosen.
    ''' </summary>
    Private Sub UpdateModelPanel()
        Dim currentModel = SelectedModel
        UpdateReasoningSelector(currentModel)
        UpdateIntegrationSelector(currentModel)
        If currentModel Is Nothing Then
            ProviderText.Text = "Kein Profil"
            ModelNameText.Text = String.Empty
            EndpointText.Text = String.Empty
            MediaSupportText.Text = String.Empty
            StreamingSupportText.Text = String.Empty
            Return
        End If

        ProviderText.Text = If(currentModel.IsGemini, "Google Gemini", "OpenAI-kompatibel / lokal")
        ModelNameText.Text = currentModel.Model
        ' The endpoint can carry the key through the {key} placeholder, so the placeholder is
        ' masked for display.
        EndpointText.Text = currentModel.Endpoint.Replace("{key}", "••••••")
        TemperatureText.Text = If(currentModel.Temperature Is Nothing,
            "–",
            currentModel.Temperature.Value.ToString("0.##", Globalization.CultureInfo.InvariantCulture))
        OutputTokenText.Text = If(currentModel.MaxOutputTokens <> 0,
            currentModel.MaxOutputTokens.ToString("N0"),
            "Serverstandard")
        ContextWindowText.Text = currentModel.ContextWindow.ToString("N0")

        Dim hasApiKey As Boolean = False
        Dim keyReadError As String = Nothing

        ' Reading the effective key can throw. The message is then shown as a tooltip instead of
        ' stopping the panel update.
        Try
            hasApiKey = Not String.IsNullOrWhiteSpace(currentModel.EffectiveApiKey)
        Catch ex As Exception
            keyReadError = ex.Message
        End Try

        ' A key counts as needed when an auth header is set or the endpoint has the {key}
        ' placeholder. The display shows the first case that applies: read error, key present
        ' (with its own label and tooltip when the profile's separate key replaces the standard
        ' one), needed but missing, not needed.
        Dim requiresApiKey = Not String.IsNullOrWhiteSpace(currentModel.AuthHeader) OrElse
                             currentModel.Endpoint.IndexOf("{key}", StringComparison.OrdinalIgnoreCase) >= 0

        If Not String.IsNullOrWhiteSpace(keyReadError) Then
            ApiKeyText.Text = "WELDENOR-Key nicht lesbar"
            ApiKeyText.ToolTip = keyReadError
            ApiKeyText.Foreground = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Color.FromRgb(&HFF, &H8B, &H9D))
        ElseIf hasApiKey Then
            ApiKeyText.Text = If(String.IsNullOrWhiteSpace(currentModel.WeldenorKiKey), "vorhanden", "WELDENOR KI Key")
            ApiKeyText.ToolTip = If(String.IsNullOrWhiteSpace(currentModel.WeldenorKiKey),
                                    Nothing,
                                    "Der WELDENOR KI Key ersetzt den Standard-API-Key dieses Profils.")
            ApiKeyText.Foreground = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Color.FromRgb(&H72, &HD6, &HA0))
        ElseIf requiresApiKey Then
            ApiKeyText.Text = "fehlt"
            ApiKeyText.ToolTip = Nothing
            ApiKeyText.Foreground = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Color.FromRgb(&HFF, &H8B, &H9D))
        Else
            ApiKeyText.Text = "nicht nötig"
            ApiKeyText.ToolTip = Nothing
            ApiKeyText.Foreground = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Color.FromRgb(&HAA, &HB3, &HC5))
        End If

        ' Attachments count as supported unless the mode is Disabled or a recorded capability
        ' result says there is no file input.
        Dim supportsAttachments =
            Not If(currentModel.AttachmentMode, String.Empty).Trim.Equals("Disabled", StringComparison.OrdinalIgnoreCase) AndAlso
            (Not currentModel.FileInputCapabilityConfigured OrElse currentModel.SupportsFileInput)

        ' A responseModalities entry in ExtraBody is labelled as input and output support, which
        ' outranks plain attachment support.
        If currentModel.ExtraBody.ContainsKey("generationConfig.responseModalities") Then
            MediaSupportText.Text = "Ein- und Ausgabe"
            MediaSupportText.Foreground = New System.Windows.Media.SolidColorBrush(
                System.Windows.Media.Color.FromRgb(&H72, &HD6, &HA0))
        ElseIf supportsAttachments Then
            MediaSupportText.Text = "Anhänge"
            MediaSupportText.Foreground = New System.Windows.Media.SolidColorBrush(
                System.Windows.Media.Color.FromRgb(&HAA, &HB3, &HC5))
        Else
            MediaSupportText.Text = "deaktiviert"
            MediaSupportText.Foreground = New System.Windows.Media.SolidColorBrush(
                System.Windows.Media.Color.FromRgb(&HFF, &H8B, &H9D))
        End If

        ' A missing StreamingMode reads as Auto, and German and English on/off spellings are
        ' accepted. In the enabled and automatic cases, the label still depends on whether the
        ' client will really stream for this profile.
        Select Case If(currentModel.StreamingMode, "Auto").Trim.ToLowerInvariant
            Case "disabled", "aus", "off", "false"
                StreamingSupportText.Text = "aus"
                StreamingSupportText.Foreground = New System.Windows.Media.SolidColorBrush(
                    System.Windows.Media.Color.FromRgb(&HAA, &HB3, &HC5))
            Case "enabled", "ein", "on", "true"
                StreamingSupportText.Text = If(ModelClient.WillAttemptStreaming(currentModel), "erzwungen", "Komplettmodus")
                StreamingSupportText.Foreground = New System.Windows.Media.SolidColorBrush(
                    System.Windows.Media.Color.FromRgb(&H72, &HD6, &HA0))
            Case Else
                StreamingSupportText.Text = If(ModelClient.WillAttemptStreaming(currentModel), "automatisch", "Komplettmodus")
                StreamingSupportText.Foreground = New System.Windows.Media.SolidColorBrush(
                    System.Windows.Media.Color.FromRgb(&H72, &HD6, &HA0))
        End Select
    End Sub

    ''' <summary>
    ''' Redraws the context gauge from a fresh analysis of _turns. A known prompt size replaces the
    ''' estimate, and the total is recomputed as prompt plus output tokens. Example: 3,000 known
    ''' prompt tokens plus 1,000 output tokens in a 4,096 window show 4,000 of 4,096. The bar is
    ''' capped at the window size. The colours follow the analyzer's IsExceeded and IsNearLimit
    ''' flags, which this method does not recompute.
    ''' </summary>
    Private Sub UpdateContextStatus(Optional knownPromptTokens As Integer? = Nothing)
        Dim currentModel = SelectedModel
        If currentModel Is Nothing Then
            ContextProgress.Value = 0
            ContextDetailText.Text = "Kein Modell gewählt"
            Return
        End If

        Dim assessment = _contextAnalyzer.Analyze(currentModel, _turns)

        If knownPromptTokens IsNot Nothing Then
            assessment.PromptTokens = knownPromptTokens.Value
        End If

        assessment.TotalTokens = assessment.PromptTokens + assessment.OutputTokens

        ContextProgress.Maximum = currentModel.ContextWindow
        ContextProgress.Value = Math.Min(currentModel.ContextWindow, assessment.TotalTokens)
        ContextDetailText.Text = $"≈ {assessment.PromptTokens:N0} Kontext + {assessment.OutputTokens:N0} Antwort von {currentModel.ContextWindow:N0}"

        If assessment.IsExceeded Then
            ContextProgress.Foreground = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Color.FromRgb(&HFF, &H64, &H7C))
            ContextDetailText.Foreground = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Color.FromRgb(&HFF, &H8B, &H9D))
        ElseIf assessment.IsNearLimit Then
            ContextProgress.Foreground = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Color.FromRgb(&HFF, &HBD, &H66))
            ContextDetailText.Foreground = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Color.FromRgb(&HFF, &HD1, &H78))
        Else
            ContextProgress.Foreground = CType(FindResource("AccentBrush"), System.Windows.Media.Brush)
            ContextDetailText.Foreground = CType(FindResource("MutedTextBrush"), System.Windows.Media.Brush)
        End If
    End Sub

    ''' <summary>
    ''' The single place where bubbles enter the chat. Messages default to out of context, so a
    ''' prompt or answer that belongs to _turns must pass True or have IsInContext set later. Each
    ''' addition queues a scroll to the end.
    ''' </summary>
    Private Function AddVisualMessage(role As ChatRole,
                                      messageContent As String,
                                      Optional attachments As IEnumerable(Of ChatAttachment) = Nothing,
                                      Optional files As IEnumerable(Of ModelGeneratedFile) = Nothing,
                                      Optional reasoning As String = Nothing,
                                      Optional timestamp As Date? = Nothing,
                                      Optional isInContext As Boolean = False) As ChatMessageViewModel
        Dim message As New ChatMessageViewModel(role, messageContent, timestamp, attachments, files, reasoning, isInContext)
        _messages.Add(message)
        Dispatcher.BeginInvoke(New Action(Sub() ChatScroller.ScrollToEnd()), DispatcherPriority.Background)
        Return message
    End Function

    ''' <summary>
    ''' Writes the raw bytes of a model-generated file. Empty data is refused. A name without a
    ''' usable file part falls back to a generic .bin name, and the filter offers the file's own
    ''' extension plus all files.
    ''' </summary>
    Private Sub SaveGeneratedFileButton_Click(sender As Object, e As RoutedEventArgs)
        Dim senderButton = TryCast(sender, Button)
        Dim generatedFile = If(senderButton Is Nothing, Nothing, TryCast(senderButton.Tag, ModelGeneratedFile))
        If generatedFile Is Nothing Then Return

        If generatedFile.Data Is Nothing OrElse generatedFile.Data.Length = 0 Then
            MessageBox.Show(Me,
                            "Die Datei enthält keine speicherbaren Daten.",
                            "Datei speichern",
                            MessageBoxButton.OK,
                            MessageBoxImage.Warning)
            Return
        End If

        Dim defaultName = Path.GetFileName(generatedFile.FileName)
        If String.IsNullOrWhiteSpace(defaultName) Then defaultName = "model-file.bin"

        Dim dialog As New Microsoft.Win32.SaveFileDialog With {
            .Title = "Modellergebnis speichern",
            .FileName = defaultName,
            .Filter = "Datei (" & Path.GetExtension(defaultName) & ")|*" & Path.GetExtension(defaultName) & "|Alle Dateien|*.*",
            .AddExtension = True,
            .OverwritePrompt = True
        }

        If dialog.ShowDialog(Me) <> True Then Return

        Try
            File.WriteAllBytes(dialog.FileName, generatedFile.Data)
            StatusText.Text = $"Datei gespeichert: {dialog.FileName}"
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
            MessageBox.Show(Me, ex.Message, "Datei konnte nicht gespeichert werden", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub CopyGeneratedImageButton_Click(sender As Object, e As RoutedEventArgs)
        Dim senderButton = TryCast(sender, Button)
        Dim generatedFile = If(senderButton Is Nothing, Nothing, TryCast(senderButton.Tag, ModelGeneratedFile))
        If generatedFile Is Nothing OrElse generatedFile.PreviewImage Is Nothing Then Return

        Try
            Clipboard.SetImage(generatedFile.PreviewImage)
            StatusText.Text = $"Bild in die Zwischenablage kopiert: {generatedFile.FileName}"
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, "Bild konnte nicht kopiert werden", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' An Async Sub, so the button can show a check mark for one second and then restore its label
    ''' without blocking the UI. A clipboard failure leaves an error mark and a tooltip on the
    ''' button.
    ''' </summary>
    Private Async Sub CopyMessageButton_Click(sender As Object, e As RoutedEventArgs)
        Dim senderButton = TryCast(sender, Button)
        If senderButton Is Nothing Then Return
        Dim messageText = TryCast(senderButton.Tag, String)
        If String.IsNullOrEmpty(messageText) Then Return

        Try
            Clipboard.SetText(messageText)
            senderButton.Content = "✓"
            senderButton.ToolTip = "In die Zwischenablage kopiert"
            Await Task.Delay(1000)
            senderButton.Content = "⧉  Kopieren"
            senderButton.ToolTip = "Nachricht kopieren"
        Catch ex As Exception
            senderButton.Content = "!"
            senderButton.ToolTip = $"Kopieren fehlgeschlagen: {ex.Message}"
            StatusText.Text = "Text konnte nicht in die Zwischenablage kopiert werden"
        End Try
    End Sub

    ''' <summary>
    ''' ContentSaveService.DetectResponse supplies the suggested name, extension, filter and
    ''' content. The file receives detected.Content rather than the raw Tag text, written as UTF-8
    ''' without a byte order mark.
    ''' </summary>
    Private Sub SaveMessageButton_Click(sender As Object, e As RoutedEventArgs)
        Dim senderButton = TryCast(sender, Button)
        Dim sourceText = If(senderButton Is Nothing, Nothing, TryCast(senderButton.Tag, String))
        If String.IsNullOrEmpty(sourceText) Then Return

        Dim detected = ContentSaveService.DetectResponse(sourceText)

        Dim dialog As New Microsoft.Win32.SaveFileDialog With {
            .Title = "Chatinhalt speichern",
            .FileName = detected.SuggestedFileName,
            .DefaultExt = detected.Extension,
            .Filter = detected.Filter,
            .AddExtension = True,
            .OverwritePrompt = True
        }

        If dialog.ShowDialog(Me) <> True Then Return

        Try
            File.WriteAllText(dialog.FileName, detected.Content, New Text.UTF8Encoding(encoderShouldEmitUTF8Identifier:=False))
            StatusText.Text = $"Chatinhalt gespeichert: {dialog.FileName}"
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
            MessageBox.Show(Me, ex.Message, "Chatinhalt konnte nicht gespeichert werden", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Asks for confirmation only when the chat has prompts, answers or errors. The current chat is
    ''' saved before it is cleared.
    ''' </summary>
    Private Sub NewChatButton_Click(sender As Object, e As RoutedEventArgs)
        If HasHistoryContent() AndAlso
           MessageBox.Show(Me,
                           "Einen neuen Chat beginnen? Die aktuelle Unterhaltung bleibt in der Historie gespeichert.",
                           "Neuer Chat",
                           MessageBoxButton.YesNo,
                           MessageBoxImage.Question) <> MessageBoxResult.Yes Then Return

        SaveCurrentChatHistory(silent:=True)
        StartEmptyChat()
        StatusText.Text = "Neuer Chat gestartet"
        PromptTextBox.Focus()
    End Sub

    Private Sub RefreshHistoryButton_Click(sender As Object, e As RoutedEventArgs)
        RefreshChatHistoryList(silent:=False)
    End Sub

    Private Sub HistoryListBox_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs)
        If _isBusy Then Return
        Dim selected = TryCast(HistoryListBox.SelectedItem, ChatHistorySummary)
        If selected Is Nothing Then Return
        OpenChatHistoryItem(selected.Id)
    End Sub

    ''' <summary>
    ''' Opening the chat that is already shown does nothing. The current chat is saved first.
    ''' LoadChatHistory reads the document before clearing anything, so if the history service's
    ''' Load fails, the current chat stays on screen and an error is shown.
    ''' </summary>
    Private Sub OpenChatHistoryItem(chatId As String)
        If _isBusy OrElse String.IsNullOrWhiteSpace(chatId) Then Return
        If chatId.Equals(_currentChatId, StringComparison.OrdinalIgnoreCase) Then Return

        SaveCurrentChatHistory(silent:=True)
        Try
            LoadChatHistory(chatId)
            RefreshChatHistoryList(silent:=True)
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, "Chat konnte nicht geöffnet werden", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' The delete button carries the chat id in Tag, and the id must still be present in the
    ''' sidebar list.
    ''' </summary>
    Private Sub DeleteHistoryItemButton_Click(sender As Object, e As RoutedEventArgs)
        If _isBusy Then Return

        Dim senderButton = TryCast(sender, Button)
        Dim chatId = If(senderButton Is Nothing, String.Empty, TryCast(senderButton.Tag, String))
        Dim item = _historyItems.FirstOrDefault(Function(entry) entry.Id.Equals(If(chatId, String.Empty), StringComparison.OrdinalIgnoreCase))
        If item Is Nothing Then Return

        If MessageBox.Show(Me,
                           $"Den Chat '{item.Title}' endgültig aus der Historie löschen?",
                           "Chat löschen",
                           MessageBoxButton.YesNo,
                           MessageBoxImage.Question) <> MessageBoxResult.Yes Then Return

        Try
            _chatHistoryService.Delete(item.Id)
            ' Deleting the open chat also empties the window and clears _currentChatId. A later
            ' save then creates a new entry instead of writing the deleted id back.
            If item.Id.Equals(_currentChatId, StringComparison.OrdinalIgnoreCase) Then
                StartEmptyChat()
                StatusText.Text = "Der geöffnete Chat wurde aus der Historie gelöscht"
            Else
                RefreshChatHistoryList(silent:=True)
                StatusText.Text = "Chat aus der Historie gelöscht"
            End If
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, "Chat konnte nicht gelöscht werden", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Reloads the sidebar and reselects the open chat so the highlight follows it. In silent mode,
    ''' errors are swallowed.
    ''' </summary>
    Private Sub RefreshChatHistoryList(silent As Boolean)
        Try
            Dim summaries = _chatHistoryService.ListSummaries()
            _historyItems.Clear()
            For Each item In summaries
                _historyItems.Add(item)
            Next

            Dim hasItems = _historyItems.Count > 0
            HistoryListBox.Visibility = If(hasItems, Visibility.Visible, Visibility.Collapsed)
            HistoryEmptyText.Visibility = If(hasItems, Visibility.Collapsed, Visibility.Visible)

            If hasItems AndAlso Not String.IsNullOrWhiteSpace(_currentChatId) Then
                HistoryListBox.SelectedItem = _historyItems.FirstOrDefault(Function(item) item.Id.Equals(_currentChatId, StringComparison.OrdinalIgnoreCase))
                If HistoryListBox.SelectedItem IsNot Nothing Then HistoryListBox.ScrollIntoView(HistoryListBox.SelectedItem)
            Else
                HistoryListBox.SelectedItem = Nothing
            End If
        Catch ex As Exception
            If Not silent Then
                MessageBox.Show(Me, ex.Message, "Chat-Historie konnte nicht aktualisiert werden", MessageBoxButton.OK, MessageBoxImage.Error)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Resets both chat lists, the pending files and the chat identity, so the next save starts a
    ''' new history entry with a new creation time.
    ''' </summary>
    Private Sub StartEmptyChat()
        _turns.Clear()
        _messages.Clear()
        _pendingAttachments.Clear()
        _currentChatId = String.Empty
        _currentChatCreatedUtc = String.Empty
        UpdatePendingAttachmentsPanel()
        UsageText.Text = String.Empty

        If _configuration IsNot Nothing AndAlso _configuration.General.ShowWelcomeMessage Then
            AddVisualMessage(ChatRole.SystemMessage, _configuration.General.WelcomeMessage)
        End If

        UpdateContextStatus()
        RefreshChatHistoryList(silent:=True)
    End Sub

    ''' <summary>
    ''' A chat is worth saving only if it has a prompt, an answer or an error. A chat holding only
    ''' the welcome or system notices is never written.
    ''' </summary>
    Private Function HasHistoryContent() As Boolean
        Return _messages.Any(Function(message) message.Role = ChatRole.User OrElse
                                              message.Role = ChatRole.Assistant OrElse
                                              message.Role = ChatRole.Error)
    End Function

    ''' <summary>
    ''' Stores the id returned by the service, so the first save of a new chat fixes its identity
    ''' for later saves. Errors always go to the status line, and a dialog appears only when not
    ''' silent.
    ''' </summary>
    Private Sub SaveCurrentChatHistory(silent As Boolean)
        If Not HasHistoryContent() Then Return

        Try
            Dim document = BuildHistoryDocument()
            Dim summary = _chatHistoryService.Save(document)
            _currentChatId = summary.Id
            _currentChatCreatedUtc = document.CreatedUtc
            RefreshChatHistoryList(silent:=True)
        Catch ex As Exception
            StatusText.Text = "Chat-Historie konnte nicht gespeichert werden"
            If Not silent Then
                MessageBox.Show(Me, ex.Message, "Chat-Historie konnte nicht gespeichert werden", MessageBoxButton.OK, MessageBoxImage.Error)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Serialises the visible chat. Each message keeps its display text in Content. For in-context
    ''' messages, ContextContent holds the matching turn's text, found by walking _turns in order as
    ''' in-context messages appear, which relies on both lists keeping the same order. Example: a
    ''' file-only prompt stores "_Nur Dateianhang_" as Content and an empty ContextContent.
    ''' </summary>
    Private Function BuildHistoryDocument() As ChatHistoryDocument
        Dim currentModel = SelectedModel
        Dim nowUtc = DateTime.UtcNow.ToString("o", Globalization.CultureInfo.InvariantCulture)

        ' The first save of a chat generates a 32-character hexadecimal id and fixes the creation
        ' time. Later saves keep both and move only UpdatedUtc.
        If String.IsNullOrWhiteSpace(_currentChatId) Then _currentChatId = Guid.NewGuid().ToString("N")
        If String.IsNullOrWhiteSpace(_currentChatCreatedUtc) Then _currentChatCreatedUtc = nowUtc

        Dim document As New ChatHistoryDocument With {
            .Id = _currentChatId,
            .Title = BuildCurrentChatTitle(),
            .Source = "LMChatter",
            .ModelProfile = If(currentModel Is Nothing, String.Empty, currentModel.SectionName),
            .ModelDisplayName = If(currentModel Is Nothing, String.Empty, currentModel.DisplayName),
            .Reasoning = If(SelectedReasoningOverride(), String.Empty),
            .CreatedUtc = _currentChatCreatedUtc,
            .UpdatedUtc = nowUtc
        }

        Dim contextIndex = 0
        For Each message In _messages
            Dim contextContent = message.Content
            ' The bounds check keeps a count mismatch from throwing. Surplus in-context messages
            ' then keep their display text as context.
            If message.IsInContext AndAlso contextIndex < _turns.Count Then
                contextContent = _turns(contextIndex).Content
                contextIndex += 1
            End If

            Dim historyMessage As New ChatHistoryMessageData With {
                .Role = HistoryRole(message.Role),
                .Content = message.Content,
                .ContextContent = contextContent,
                .Reasoning = message.Reasoning,
                .TimestampUtc = message.Timestamp.ToUniversalTime().ToString("o", Globalization.CultureInfo.InvariantCulture),
                .IsInContext = message.IsInContext
            }

            ' Attachment and generated-file bytes are embedded as Base64, so a history entry
            ' carries its files. Missing data is stored as an empty string.
            For Each attachment In message.Attachments
                historyMessage.Attachments.Add(New ChatHistoryFileData With {
                    .FileName = attachment.FileName,
                    .MimeType = attachment.MimeType,
                    .Base64Data = Convert.ToBase64String(If(attachment.Data, Array.Empty(Of Byte)()))
                })
            Next

            For Each generated In message.Files
                historyMessage.Files.Add(New ChatHistoryFileData With {
                    .FileName = generated.FileName,
                    .MimeType = generated.MimeType,
                    .Base64Data = Convert.ToBase64String(If(generated.Data, Array.Empty(Of Byte)())),
                    .SourceUrl = generated.SourceUrl
                })
            Next

            document.Messages.Add(historyMessage)
        Next

        Return document
    End Function

    ''' <summary>
    ''' Rebuilds the window from a stored chat. The stored profile is reselected only if it is still
    ''' enabled, and the suppress flag prevents a switch notice. Otherwise the current model stays
    ''' and the status line says so.
    ''' </summary>
    Private Sub LoadChatHistory(chatId As String)
        Dim document = _chatHistoryService.Load(chatId)

        _turns.Clear()
        _messages.Clear()
        _pendingAttachments.Clear()
        UpdatePendingAttachmentsPanel()
        UsageText.Text = String.Empty

        _currentChatId = document.Id
        _currentChatCreatedUtc = document.CreatedUtc

        Dim profile = If(_configuration Is Nothing, Nothing,
                         _configuration.Models.FirstOrDefault(Function(item) item.Enabled AndAlso
                                                              item.SectionName.Equals(document.ModelProfile, StringComparison.OrdinalIgnoreCase)))
        If profile IsNot Nothing Then
            ' The stored reasoning goes into the per-profile memory before UpdateModelPanel, so
            ' the rebuilt selector picks it up.
            If Not String.IsNullOrWhiteSpace(document.Reasoning) Then _reasoningSelections(profile.SectionName) = document.Reasoning
            _suppressModelChanged = True
            Try
                ModelComboBox.SelectedItem = profile
            Finally
                _suppressModelChanged = False
            End Try
            WindowSettingsService.SaveLastModelSection(profile.SectionName)
            UpdateModelPanel()
        End If

        ' Every stored message is shown, but only in-context user and assistant messages become
        ' turns, using their ContextContent. The bubble and the turn share the same decoded
        ' attachment list.
        For Each item In document.Messages
            Dim role = ChatRoleFromHistory(item.Role)
            Dim attachments = item.Attachments.Select(AddressOf HistoryAttachment).ToList()
            Dim files = item.Files.Select(AddressOf HistoryGeneratedFile).ToList()
            Dim timestamp = HistoryTimestamp(item.TimestampUtc)
            AddVisualMessage(role, item.Content, attachments, files, item.Reasoning, timestamp, item.IsInContext)
            If item.IsInContext AndAlso (role = ChatRole.User OrElse role = ChatRole.Assistant) Then
                _turns.Add(New ChatTurn(role, item.ContextContent, attachments))
            End If
        Next

        UpdateContextStatus()
        StatusText.Text = If(profile Is Nothing AndAlso Not String.IsNullOrWhiteSpace(document.ModelProfile),
                             $"Chat geöffnet · Modellprofil '{document.ModelDisplayName}' ist derzeit nicht aktiviert",
                             $"Chat geöffnet: {document.Title}")
        RefreshChatHistoryList(silent:=True)
        PromptTextBox.Focus()
    End Sub

    ''' <summary>
    ''' Takes the title from the first user prompt, with runs of whitespace collapsed. A file-only
    ''' prompt uses the first file name instead. Titles over 72 characters are cut to 69, trimmed
    ''' and given "...", so an 80-character prompt becomes at most 72 characters.
    ''' </summary>
    Private Function BuildCurrentChatTitle() As String
        Dim firstUserMessage = _messages.FirstOrDefault(Function(message) message.Role = ChatRole.User)
        If firstUserMessage Is Nothing Then Return "Neue Unterhaltung"

        Dim chatTitle = Text.RegularExpressions.Regex.Replace(If(firstUserMessage.Content, String.Empty), "\s+", " ").Trim()
        If chatTitle.Length = 0 OrElse chatTitle.Equals("_Nur Dateianhang_", StringComparison.OrdinalIgnoreCase) Then
            If firstUserMessage.Attachments.Count > 0 Then chatTitle = "Datei: " & firstUserMessage.Attachments(0).FileName
        End If
        If chatTitle.Length = 0 Then chatTitle = "Neue Unterhaltung"
        If chatTitle.Length > 72 Then chatTitle = chatTitle.Substring(0, 69).TrimEnd() & "..."
        Return chatTitle
    End Function

    ''' <summary>
    ''' HistoryRole and ChatRoleFromHistory are inverses for user, assistant and error. Every other
    ''' role is stored as "system" and read back as SystemMessage, and unknown strings also become
    ''' SystemMessage.
    ''' </summary>
    Private Shared Function HistoryRole(role As ChatRole) As String
        Select Case role
            Case ChatRole.User : Return "user"
            Case ChatRole.Assistant : Return "assistant"
            Case ChatRole.Error : Return "error"
            Case Else : Return "system"
        End Select
    End Function

    Private Shared Function ChatRoleFromHistory(role As String) As ChatRole
        Select Case (If(role, String.Empty)).Trim.ToLowerInvariant
            Case "user" : Return ChatRole.User
            Case "assistant" : Return ChatRole.Assistant
            Case "error" : Return ChatRole.Error
            Case Else : Return ChatRole.SystemMessage
        End Select
    End Function

    Private Shared Function HistoryAttachment(fileData As ChatHistoryFileData) As ChatAttachment
        Return New ChatAttachment(fileData.FileName, fileData.MimeType, DecodeHistoryData(fileData.Base64Data))
    End Function

    Private Shared Function HistoryGeneratedFile(fileData As ChatHistoryFileData) As ModelGeneratedFile
        Return New ModelGeneratedFile With {
            .FileName = fileData.FileName,
            .MimeType = fileData.MimeType,
            .Data = DecodeHistoryData(fileData.Base64Data),
            .SourceUrl = fileData.SourceUrl
        }
    End Function

    ''' <summary>
    ''' Blank or malformed Base64 yields an empty array, so one damaged file entry does not stop the
    ''' chat from loading.
    ''' </summary>
    Private Shared Function DecodeHistoryData(value As String) As Byte()
        If String.IsNullOrWhiteSpace(value) Then Return Array.Empty(Of Byte)()
        Try
            Return Convert.FromBase64String(value)
        Catch ex As FormatException
            Return Array.Empty(Of Byte)()
        End Try
    End Function

    ''' <summary>
    ''' Round-trip parsing keeps the UTC kind written by BuildHistoryDocument before converting to
    ''' local time. An unparsable value shows the current time.
    ''' </summary>
    Private Shared Function HistoryTimestamp(value As String) As DateTime
        Dim parsed As DateTime
        If DateTime.TryParse(value, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.RoundtripKind, parsed) Then
            Return parsed.ToLocalTime()
        End If
        Return DateTime.Now
    End Function

    ''' <summary>
    ''' Opens the external setup and, once it returns, reloads the configuration while trying to
    ''' keep the selected profile. The button stays disabled meanwhile and is re-enabled only if no
    ''' request is running.
    ''' </summary>
    Private Async Sub SettingsButton_Click(sender As Object, e As RoutedEventArgs)
        Dim currentModel = SelectedModel
        SettingsButton.IsEnabled = False
        Try
            Try
                Await LMSetupLauncher.OpenAsync(_configurationPath)
                LoadConfiguration(If(currentModel Is Nothing, Nothing, currentModel.SectionName))
            Catch ex As Exception
                MessageBox.Show(Me, ex.Message, "LMSetup konnte nicht geöffnet werden", MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        Finally
            SettingsButton.IsEnabled = Not _isBusy
        End Try
    End Sub

    ''' <summary>
    ''' Rereads the configuration file, keeping the current profile if it is still enabled.
    ''' </summary>
    Private Sub ReloadButton_Click(sender As Object, e As RoutedEventArgs)
        Dim currentModel = SelectedModel
        LoadConfiguration(If(currentModel Is Nothing, Nothing, currentModel.SectionName))
    End Sub

    ''' <summary>
    ''' Cancels any running request, then saves the chat, and persists the model and window layout
    ''' last.
    ''' </summary>
    Private Sub MainWindow_Closing(sender As Object, e As CancelEventArgs)
        _requestCancellation?.Cancel()
        ' While a request runs, the last turn is the unanswered prompt. It is taken out of the
        ' context before saving, as the cancellation handler would do.
        If _isBusy AndAlso _turns.Count > 0 Then
            ' The streaming placeholder needs no change here, because it joins the context only on
            ' success.
            Dim pendingMessage = _messages.LastOrDefault(Function(message) message.IsInContext AndAlso message.Role = ChatRole.User)
            If pendingMessage IsNot Nothing Then pendingMessage.IsInContext = False
            _turns.RemoveAt(_turns.Count - 1)
        End If
        SaveCurrentChatHistory(silent:=True)
        Dim currentModel = SelectedModel
        If currentModel IsNot Nothing Then WindowSettingsService.SaveLastModelSection(currentModel.SectionName)
        WindowSettingsService.[Save](Me)
    End Sub

End Class
