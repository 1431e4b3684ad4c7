' A Windows Forms window that lists the cached dictation recordings for one user configuration,
' shows each recording's transcript and result, and re-runs a recording through chosen
' transcription and text models. The Shown event calls RefreshHistory, which builds the cache
' store from the user ini path last set by Configure and reloads the model lists from the model
' ini. Selecting a grid row drives DisplaySelection, which fills the text boxes and the mode
' combo. UpdateControls recomputes which controls are enabled from _busy, _closeRequested and the
' current selections. A replay sets _busy, runs asynchronously under a cancellation source and
' then reloads the list; a close requested during a replay waits until the replay ends.
Imports System.Globalization
Imports System.IO
Imports System.Threading

Namespace AI_Hotkey
Public Class DictationHistoryForm
    ''' <summary>
    ''' Paths and language settings set by Configure. Null arguments are stored as empty strings, so
    ''' later Length checks never meet Nothing.
    ''' </summary>
    Private _userIni As String = String.Empty
    Private _modelIni As String = String.Empty
    Private _rulesFile As String = String.Empty
    Private _mcPath As String = String.Empty
    Private _sourceLanguage As String = String.Empty
    Private _targetLanguage As String = String.Empty
    Private _transcriptionReference As String = String.Empty
    Private _textReference As String = String.Empty
    ''' <summary>
    ''' Created on the first RefreshHistory that gets this far and then kept. A later Configure with
    ''' a different user ini does not change which cache is shown.
    ''' </summary>
    Private _store As BeltaNor.DictationCacheStore
    ''' <summary>
    ''' The entry taken from the selected row's Tag. Refreshes use its Id to select the same
    ''' recording again.
    ''' </summary>
    Private _selectedEntry As BeltaNor.DictationCacheEntry
    ''' <summary>
    ''' Exists only for one replay: ReplayButton_Click creates it and the Finally in
    ''' ReplayEntryAsync clears and disposes it.
    ''' </summary>
    Private _cancellation As CancellationTokenSource
    ''' <summary>
    ''' Kept after the replay completes, so FormClosing can check IsCompleted to tell whether a
    ''' replay is still running.
    ''' </summary>
    Private _replayTask As Task
    ''' <summary>
    ''' True while ReloadEntries rebuilds the rows, so SelectionChanged does not fire
    ''' DisplaySelection once per row.
    ''' </summary>
    Private _refreshing As Boolean
    Private _busy As Boolean
    ''' <summary>
    ''' _closeRequested marks a close that is waiting for a replay to end; _allowClose lets the
    ''' second Close call go through.
    ''' </summary>
    Private _closeRequested As Boolean
    Private _allowClose As Boolean

    Public Sub New()
        Me.InitializeComponent()
    End Sub

    Public Sub Configure(ByVal userIni As String,
                                  ByVal modelIni As String,
                                  ByVal rulesFile As String,
                                  ByVal mcPath As String,
                                  ByVal sourceLanguage As String,
                                  ByVal targetLanguage As String,
                                  Optional ByVal transcriptionReference As String = "",
                                  Optional ByVal textReference As String = "")
        ' Throws during a replay so the settings stay fixed while it runs.
        If _busy Then
            Throw New InvalidOperationException("Eine Aufnahme wird bereits verarbeitet.")
        End If

        _userIni = If(userIni, String.Empty)
        _modelIni = If(modelIni, String.Empty)
        _rulesFile = If(rulesFile, String.Empty)
        _mcPath = If(mcPath, String.Empty)
        _sourceLanguage = If(sourceLanguage, String.Empty)
        _targetLanguage = If(targetLanguage, String.Empty)
        _transcriptionReference = If(transcriptionReference, String.Empty)
        _textReference = If(textReference, String.Empty)

        ' For example, an empty source and "en" as target give "Ausgangssprache: automatisch   ·
        ' Zielsprache: en".
        LanguageLabel.Text =
            "Ausgangssprache: " &
            If(_sourceLanguage.Length = 0, "automatisch", _sourceLanguage) &
            "   ·   Zielsprache: " &
            If(_targetLanguage.Length = 0, "nicht eingestellt", _targetLanguage)
    End Sub

    Private Sub DictationHistoryForm_Shown(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Shown
        RefreshHistory()
    End Sub

    ''' <summary>
    ''' Does nothing during a replay. Model loading gets its own handler, so the entry list still
    ''' loads and the model error replaces the status line. Any other failure goes to the outer
    ''' handler, and Finally always runs UpdateControls.
    ''' </summary>
    Private Sub RefreshHistory()
        If _busy Then Return

        Try
            If _store Is Nothing Then _store = New BeltaNor.DictationCacheStore(_userIni, Nothing)
            CachePathLabel.Text = "Speicherort: " & _store.ScopeDirectory
            HistoryToolTip.SetToolTip(CachePathLabel, _store.ScopeDirectory)

            Dim modelError = ""
            Try
                ReloadModels()
            Catch modelLoadException As Exception
                modelError = "Die Modellliste konnte nicht geladen werden: " & modelLoadException.Message
            End Try

            ' An empty Id makes ReloadEntries select the newest row.
            ReloadEntries(If(_selectedEntry Is Nothing, String.Empty, _selectedEntry.Id))
            ' These messages overwrite the status that DisplaySelection set inside ReloadEntries.
            If modelError.Length > 0 Then
                ShowStatus(modelError, True)
            ElseIf EntriesGrid.Rows.Count = 0 Then
                ShowStatus("Für diese Benutzerkonfiguration sind noch keine Aufnahmen gespeichert.", False)
            End If
        Catch ex As Exception
            ShowStatus("Der Diktatverlauf konnte nicht geladen werden: " & ex.Message, True)
        Finally
            UpdateControls()
        End Try
    End Sub

    ''' <summary>
    ''' Saves the current selections by section name before the combos are cleared, falling back to
    ''' the references from Configure when nothing is selected. It then reloads the catalog and
    ''' selects those names again, so a model missing from the new catalog leaves its combo without
    ''' a selection.
    ''' </summary>
    Private Sub ReloadModels()
        Dim previousTranscriptionReference = SelectedReference(TranscriptionModelCombo)
        Dim previousTextReference = SelectedReference(TextModelCombo)
        If previousTranscriptionReference.Length = 0 Then previousTranscriptionReference = _transcriptionReference
        If previousTextReference.Length = 0 Then previousTextReference = _textReference

        TranscriptionModelCombo.Items.Clear()
        TextModelCombo.Items.Clear()
        Dim catalog = New BeltaNor.LMModelConfigurationService().Load(_modelIni)
        For Each model In catalog.SelectableTranscriptionModels(False)
            TranscriptionModelCombo.Items.Add(model)
        Next
        For Each model In catalog.EnabledTextModels()
            TextModelCombo.Items.Add(model)
        Next

        SelectProfile(TranscriptionModelCombo, previousTranscriptionReference)
        SelectProfile(TextModelCombo, previousTextReference)
        HistoryToolTip.SetToolTip(TranscriptionModelCombo, "Modelle aus " & _modelIni)
        HistoryToolTip.SetToolTip(TextModelCombo, "Modelle aus " & _modelIni)
    End Sub

    ''' <summary>
    ''' Returns the selected model's section name, or an empty string when nothing is selected.
    ''' </summary>
    Private Shared Function SelectedReference(ByVal combo As ComboBox) As String
        Dim model = TryCast(combo.SelectedItem, BeltaNor.LMModelDefinition)
        Return If(model Is Nothing, String.Empty, model.SectionName)
    End Function

    ''' <summary>
    ''' Clears the selection first, so a blank or unmatched reference leaves the combo without a
    ''' selection. The first case-insensitive match wins. Items are cast with DirectCast, so the
    ''' combo may hold only LMModelDefinition objects.
    ''' </summary>
    Private Shared Sub SelectProfile(ByVal combo As ComboBox, ByVal reference As String)
        combo.SelectedIndex = -1
        If Not String.IsNullOrWhiteSpace(reference) Then
            For index = 0 To combo.Items.Count - 1
                If String.Equals(DirectCast(combo.Items(index), BeltaNor.LMModelDefinition).SectionName, reference, StringComparison.OrdinalIgnoreCase) Then
                    combo.SelectedIndex = index
                    Exit For
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Rows are sorted newest first by CreatedUtc, and each row's Tag holds its entry. The row
    ''' whose Id matches by ordinal comparison is selected; if none matches, the first row (the
    ''' newest) is selected, and an empty list leaves nothing selected. Finally resets _refreshing
    ''' even if the rebuild fails, and DisplaySelection runs once at the end.
    ''' </summary>
    Private Sub ReloadEntries(ByVal selectedId As String)
        Dim entries = _store.GetEntries().OrderByDescending(Function(entry) entry.CreatedUtc).ToList()
        _refreshing = True
        Try
            EntriesGrid.Rows.Clear()
            Dim selectedRow As DataGridViewRow = Nothing
            For Each entry In entries
                ' Columns are local creation time in short format, mode, duration and status, in
                ' that order.
                Dim rowIndex = EntriesGrid.Rows.Add(
                    entry.CreatedUtc.ToLocalTime().ToString("g", CultureInfo.CurrentCulture),
                    entry.Mode,
                    FormatDuration(entry.DurationSeconds),
                    entry.Status)
                Dim row = EntriesGrid.Rows(rowIndex)
                row.Tag = entry
                If String.Equals(entry.Id, selectedId, StringComparison.Ordinal) Then selectedRow = row
            Next

            EntriesGrid.ClearSelection()
            If selectedRow Is Nothing AndAlso EntriesGrid.Rows.Count > 0 Then selectedRow = EntriesGrid.Rows(0)
            If selectedRow IsNot Nothing Then
                selectedRow.Selected = True
                EntriesGrid.CurrentCell = selectedRow.Cells(0)
            End If
        Finally
            _refreshing = False
        End Try

        DisplaySelection()
    End Sub

    ''' <summary>
    ''' NaN, infinity or a negative value show an en dash. Otherwise one decimal in the current
    ''' culture, so 12.34 gives "12.3 s" in English and "12,3 s" in German.
    ''' </summary>
    Private Shared Function FormatDuration(ByVal seconds As Double) As String
        If Double.IsNaN(seconds) OrElse Double.IsInfinity(seconds) OrElse seconds < 0 Then Return "–"
        Return seconds.ToString("0.0", CultureInfo.CurrentCulture) & " s"
    End Function

    Private Sub EntriesGrid_SelectionChanged(ByVal sender As Object, ByVal e As EventArgs) Handles EntriesGrid.SelectionChanged
        ' Ignored during a row rebuild (ReloadEntries calls DisplaySelection itself) and during a
        ' replay.
        If _refreshing OrElse _busy Then Return
        DisplaySelection()
    End Sub

    ''' <summary>
    ''' Uses the first selected row's entry, or none. Mode names map to the indices that
    ''' SelectedMode reads back: Übersetzung 1, Frage 2, anything else 0. If the entry has an error
    ''' message, the status shows it in the error colour; otherwise it shows the entry's status.
    ''' </summary>
    Private Sub DisplaySelection()
        Dim entry As BeltaNor.DictationCacheEntry = Nothing
        If EntriesGrid.SelectedRows.Count > 0 Then entry = TryCast(EntriesGrid.SelectedRows(0).Tag, BeltaNor.DictationCacheEntry)
        _selectedEntry = entry

        TranscriptTextBox.Text = If(entry Is Nothing, String.Empty, entry.Transcription)
        ResultTextBox.Text = If(entry Is Nothing, String.Empty, entry.ResultText)

        If entry IsNot Nothing Then
            Select Case entry.Mode
                Case "Übersetzung" : ModeCombo.SelectedIndex = 1
                Case "Frage" : ModeCombo.SelectedIndex = 2
                Case Else : ModeCombo.SelectedIndex = 0
            End Select
            ShowStatus(If(String.IsNullOrWhiteSpace(entry.ErrorMessage), entry.Status, entry.ErrorMessage), Not String.IsNullOrWhiteSpace(entry.ErrorMessage))
        Else
            ShowStatus("Wählen Sie eine Aufnahme aus.", False)
        End If

        UpdateControls()
    End Sub

    ''' <summary>
    ''' The reverse of the mapping in DisplaySelection; index -1 and index 0 both give "Diktat".
    ''' </summary>
    Private Function SelectedMode() As String
        Select Case ModeCombo.SelectedIndex
            Case 1 : Return "Übersetzung"
            Case 2 : Return "Frage"
            Case Else : Return "Diktat"
        End Select
    End Function

    Private Sub SelectionChanged(ByVal sender As Object, ByVal e As EventArgs) Handles TranscriptionModelCombo.SelectedIndexChanged, TextModelCombo.SelectedIndexChanged, ModeCombo.SelectedIndexChanged
        UpdateControls()
    End Sub

    ''' <summary>
    ''' In "Diktat" mode the text model is neither editable nor required for a replay. Replay also
    ''' needs a selected entry and a transcription model. Abort is offered only during a replay and
    ''' before a close request. The copy buttons depend only on whether their text box has text.
    ''' </summary>
    Private Sub UpdateControls()
        Dim hasEntry = _selectedEntry IsNot Nothing
        Dim processesText = SelectedMode() <> "Diktat"

        EntriesGrid.Enabled = Not _busy
        TranscriptionModelCombo.Enabled = Not _busy
        TextModelCombo.Enabled = Not _busy AndAlso processesText
        ModeCombo.Enabled = Not _busy
        RefreshButton.Enabled = Not _busy
        ReplayButton.Enabled = Not _busy AndAlso hasEntry AndAlso TranscriptionModelCombo.SelectedItem IsNot Nothing AndAlso (Not processesText OrElse TextModelCombo.SelectedItem IsNot Nothing)
        AbortButton.Enabled = _busy AndAlso Not _closeRequested
        OpenAudioButton.Enabled = Not _busy AndAlso hasEntry AndAlso Not String.IsNullOrWhiteSpace(_selectedEntry.AudioFilePath)
        OpenCacheButton.Enabled = _store IsNot Nothing AndAlso Not _closeRequested
        CopyTranscriptButton.Enabled = TranscriptTextBox.TextLength > 0
        CopyResultButton.Enabled = ResultTextBox.TextLength > 0
        CloseHistoryButton.Enabled = Not _closeRequested
    End Sub

    Private Sub AbortButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles AbortButton.Click
        CancelPendingReplay()
        ' Disabled here at once because only the replay's Finally clears _busy and calls
        ' UpdateControls again.
        AbortButton.Enabled = False
        ShowStatus("Verarbeitung wird abgebrochen …", False)
    End Sub

    Private Sub CancelPendingReplay()
        ' Has no effect when no replay is running.
        If _cancellation IsNot Nothing Then _cancellation.Cancel()
    End Sub

    Private Sub RefreshButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles RefreshButton.Click
        RefreshHistory()
    End Sub

    Private Sub CloseHistoryButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles CloseHistoryButton.Click
        Close()
    End Sub

    Private Sub OpenAudioButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles OpenAudioButton.Click
        If _busy OrElse _selectedEntry Is Nothing Then Return
        Try
            ' Loads the entry from the store again instead of using the grid copy. A vanished
            ' entry or audio file is then reported in the status line, and the file opens in the
            ' shell's associated program.
            Dim entry = _store.Load(_selectedEntry.Id)
            If entry Is Nothing OrElse Not File.Exists(entry.AudioFilePath) Then
                Throw New FileNotFoundException("Die Audiodatei ist nicht mehr vorhanden.")
            End If
            Process.Start(New ProcessStartInfo() With {.FileName = entry.AudioFilePath, .UseShellExecute = True})
        Catch ex As Exception
            ShowStatus("Die Aufnahme konnte nicht geöffnet werden: " & ex.Message, True)
        End Try
    End Sub

    Private Sub OpenCacheButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles OpenCacheButton.Click
        If _store Is Nothing OrElse _closeRequested Then Return

        Try
            Dim cachePath = _store.ScopeDirectory
            ' A missing directory is shown as a normal notice, not an error, because the first
            ' recording creates it.
            If Not Directory.Exists(cachePath) Then
                ShowStatus("Der Cacheordner ist noch nicht vorhanden. Er wird mit der ersten Aufnahme angelegt.", False)
                Return
            End If

            Process.Start(New ProcessStartInfo() With {
                .FileName = cachePath,
                .UseShellExecute = True
            })
        Catch ex As Exception
            ShowStatus("Der Cacheordner konnte nicht im Explorer geöffnet werden: " & ex.Message, True)
        End Try
    End Sub

    Private Sub CopyTranscriptButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles CopyTranscriptButton.Click
        CopyText(TranscriptTextBox.Text)
    End Sub

    Private Sub CopyResultButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles CopyResultButton.Click
        CopyText(ResultTextBox.Text)
    End Sub

    Private Sub CopyText(ByVal value As String)
        ' Clipboard failures are shown in the status line instead of being thrown.
        If String.IsNullOrEmpty(value) Then Return
        Try
            Clipboard.SetText(value)
            ShowStatus("Text in die Zwischenablage kopiert.", False)
        Catch ex As Exception
            ShowStatus("Der Text konnte nicht kopiert werden: " & ex.Message, True)
        End Try
    End Sub

    Private Sub ShowStatus(ByVal value As String, ByVal isError As Boolean)
        ' Guarded because a replay's continuation can run after the form has begun disposing.
        If IsDisposed OrElse Disposing Then Return
        StatusTextBox.Text = If(value, String.Empty)
        StatusTextBox.ForeColor = If(isError, Drawing.Color.LightSalmon, Drawing.Color.Gainsboro)
    End Sub

    ''' <summary>
    ''' Reloads the models first, so the selections are checked against the current model ini.
    ''' Validation and loading failures throw before _busy is set, so the handler only needs to
    ''' report them and refresh the controls. As an Async Sub it catches everything itself.
    ''' </summary>
    Private Async Sub ReplayButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ReplayButton.Click
        If _busy OrElse _selectedEntry Is Nothing Then Return

        Try
            ReloadModels()
            Dim transcriptionModel = TryCast(TranscriptionModelCombo.SelectedItem, BeltaNor.LMModelDefinition)
            Dim textModel = TryCast(TextModelCombo.SelectedItem, BeltaNor.LMModelDefinition)
            If transcriptionModel Is Nothing Then Throw New InvalidOperationException("Bitte wählen Sie ein freigegebenes Transkriptionsmodell aus.")
            Dim mode = SelectedMode()
            If mode <> "Diktat" AndAlso textModel Is Nothing Then Throw New InvalidOperationException("Bitte wählen Sie ein freigegebenes Textmodell aus.")

            Dim entry = _store.Load(_selectedEntry.Id)
            If entry Is Nothing Then Throw New FileNotFoundException("Die ausgewählte Aufnahme ist nicht mehr vorhanden.")

            _busy = True
            _cancellation = New CancellationTokenSource()
            UpdateControls()
            ShowStatus("Aufnahme wird erneut verarbeitet …", False)
            ' Stored so FormClosing can await the same task.
            _replayTask = ReplayEntryAsync(entry, transcriptionModel, textModel, mode, _cancellation)
            Await _replayTask
        Catch ex As Exception
            ShowStatus("Die erneute Verarbeitung konnte nicht gestartet werden: " & ex.Message, True)
            UpdateControls()
        End Try
    End Sub

    ''' <summary>
    ''' Saves the displayed texts, so they can be put back if the refreshed row comes back empty
    ''' after a failure or cancellation. Cancellation and errors become a status message instead of
    ''' exceptions. Finally clears _busy and _cancellation before any UI work, so later clicks and a
    ''' waiting close see the idle state.
    ''' </summary>
    Private Async Function ReplayEntryAsync(ByVal entry As BeltaNor.DictationCacheEntry, ByVal audioModel As BeltaNor.LMModelDefinition, ByVal textModel As BeltaNor.LMModelDefinition, ByVal mode As String, ByVal cancellation As CancellationTokenSource) As Task
        Dim previousTranscript = TranscriptTextBox.Text
        Dim previousResult = ResultTextBox.Text
        Dim statusMessage = ""
        Try
            Dim service = New BeltaNor.DictationReplayService(_store)
            Await service.ReplayAsync(entry, audioModel, textModel, mode, _rulesFile, _mcPath, _sourceLanguage, _targetLanguage, cancellation.Token)
        Catch ex As OperationCanceledException
            statusMessage = "Erneute Verarbeitung abgebrochen. Vorhandene Texte bleiben verfügbar."
        Catch ex As Exception
            statusMessage = "Erneute Verarbeitung fehlgeschlagen: " & ex.Message
        Finally
            _busy = False
            _cancellation = Nothing
            cancellation.Dispose()
        End Try

        ' Skips all UI work once a close is pending or the form is disposing; FormClosing is then
        ' awaiting this task.
        If Not IsDisposed AndAlso Not Disposing AndAlso Not _closeRequested Then
            Try
                ReloadEntries(entry.Id)
            Catch ex As Exception
                ' Becomes the message if there is none yet; otherwise a short note without details
                ' is added on a new line.
                statusMessage = If(statusMessage.Length = 0, "Die Verlaufsliste konnte nicht aktualisiert werden: " & ex.Message, statusMessage & Environment.NewLine & "Die Verlaufsliste konnte nicht aktualisiert werden.")
            End Try
            ' Only after a failure or cancellation: empty boxes get the saved texts back and the
            ' message shows as an error. After a success, the status set by DisplaySelection
            ' stays.
            If statusMessage.Length > 0 Then
                If TranscriptTextBox.TextLength = 0 Then TranscriptTextBox.Text = previousTranscript
                If ResultTextBox.TextLength = 0 Then ResultTextBox.Text = previousResult
                ShowStatus(statusMessage, True)
            End If
            UpdateControls()
        End If
    End Function

    ''' <summary>
    ''' Closes at once when no replay is running or when _allowClose is already set. Otherwise this
    ''' close is cancelled, cancellation is requested once, and the handler waits for the replay to
    ''' end. It then calls Close again, which passes because _allowClose is now set. Further close
    ''' attempts in the meantime are just cancelled.
    ''' </summary>
    Private Async Sub DictationHistoryForm_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
        If _allowClose OrElse _replayTask Is Nothing OrElse _replayTask.IsCompleted Then Return
        e.Cancel = True
        If _closeRequested Then Return

        _closeRequested = True
        CancelPendingReplay()
        UpdateControls()
        ShowStatus("Verarbeitung wird beendet …", False)

        Try
            ' Replay exceptions are ignored here; the close goes ahead in every case.
            Await _replayTask
        Catch ex As Exception
        Finally
            _allowClose = True
        End Try

        If Not IsDisposed AndAlso Not Disposing Then Close()
    End Sub
End Class
End Namespace
