' Edits one transcript rule in a dialog. The constructor copies a cloned rule into the controls.
' ApplyActionState then enables fields and rewrites labels and hints to match the chosen action.
' Accepting builds a new rule through TranscriptRuleEditorSupport.CreateRule, and any exception it
' throws is shown instead of closing. SelectField and ConfigureRecognition are meant to be called
' before the form is shown. On Shown, the form focuses the requested field and, if a recognition
' context exists, checks the speech model. Three flags (checking, capture dialog open, closing)
' gate both speech buttons and stop async continuations from touching a closed form.
Imports System.Globalization
Imports System.IO
Imports System.Threading
Imports System.Windows.Forms

Namespace AI_Hotkey
Public Class TranscriptRuleEditorForm
    ''' <summary>
    ''' Root folder: it sets the browse dialog's start folder and lets chosen paths be rewritten as
    ''' {APPPATH}. When empty, both are skipped.
    ''' </summary>
    Private _mcPath As String = String.Empty
    Private _editedRule As BeltaNor.TranscriptRule
    ''' <summary>
    ''' Stays True while the constructor fills the controls, so SelectedIndexChanged does not run
    ''' ApplyActionState halfway through loading.
    ''' </summary>
    Private _loading As Boolean = True
    ''' <summary>
    ''' Index into the eight-control array used in the Shown handler; 2 is the patterns box.
    ''' </summary>
    Private _requestedField As Integer = 2
    Private _speechContext As SpeechRuleRecognitionContext
    Private _speechModel As BeltaNor.LMModelDefinition
    ''' <summary>
    ''' Kept so CancelSpeechCheck can abort a check that is still running when the form closes.
    ''' </summary>
    Private _speechCheckCancellation As CancellationTokenSource
    Private _speechChecking As Boolean
    Private _speechDialogOpen As Boolean
    Private _speechClosing As Boolean

    Public Sub New()
        InitializeComponent()
        ' Gives ApplyActionState an action to read before any rule is loaded.
        ActionComboBox.SelectedIndex = 0
        _loading = False
        ApplyActionState()
    End Sub

    Public Sub New(rule As BeltaNor.TranscriptRule, mcPath As String)
        Me.New()
        _mcPath = If(mcPath, String.Empty)
        ' Works on a clone so editing never changes the caller's instance; a null rule gives
        ' default values.
        Dim source = If(rule Is Nothing, New BeltaNor.TranscriptRule(), TranscriptRuleEditorSupport.CloneRule(rule))
        _loading = True
        Try
            EnabledCheckBox.Checked = source.Enabled
            ActionComboBox.SelectedItem = TranscriptRuleEditorSupport.GetActionText(source.Action)
            PatternsTextBox.Text = If(source.Patterns, String.Empty)
            ReplacementTextBox.Text = If(source.Replacement, String.Empty)
            ArgumentsTextBox.Text = If(source.Arguments, String.Empty)
            DescriptionTextBox.Text = If(source.Description, String.Empty)
            InsideWordsCheckBox.Checked = source.MatchInsideWords
            ' Clamps the tolerance into the numeric range 0..2; for example, 5 becomes 2 and -1
            ' becomes 0.
            ToleranceNumeric.Value = CDec(Math.Max(0, Math.Min(2, source.Tolerance)))
        Finally
            _loading = False
        End Try
        ' Runs once after loading so labels match the loaded action. For a non-text action this
        ' also resets tolerance and inside-words, and for scripts or key sequences it clears the
        ' arguments.
        ApplyActionState()
    End Sub

    Public ReadOnly Property EditedRule As BeltaNor.TranscriptRule
        Get
            ' Each read returns a fresh clone. The value is Nothing before acceptance and after a
            ' cancel or a failed accept.
            Return If(_editedRule Is Nothing, Nothing, TranscriptRuleEditorSupport.CloneRule(_editedRule))
        End Get
    End Property

    ''' <summary>
    ''' Tolerance is formatted with the invariant culture, so 1.5 always becomes "1.5" and never
    ''' "1,5".
    ''' </summary>
    Public Function BuildEditedRule() As BeltaNor.TranscriptRule
        Return TranscriptRuleEditorSupport.CreateRule(
            EnabledCheckBox.Checked,
            Convert.ToString(ActionComboBox.SelectedItem),
            PatternsTextBox.Text,
            ReplacementTextBox.Text,
            ArgumentsTextBox.Text,
            InsideWordsCheckBox.Checked,
            ToleranceNumeric.Value.ToString(CultureInfo.InvariantCulture),
            0,
            DescriptionTextBox.Text)
    End Function

    Public Sub SelectField(columnIndex As Integer)
        ' Any index outside 0..7 falls back to the patterns field; for example, 9 becomes 2.
        _requestedField = If(columnIndex >= 0 AndAlso columnIndex <= 7, columnIndex, 2)
    End Sub

    Public Sub ConfigureRecognition(context As SpeechRuleRecognitionContext)
        _speechContext = context
        ' Drops any earlier model, so speaking stays disabled until a new check succeeds.
        _speechModel = Nothing
        UpdateSpeechControls()
    End Sub

    Private Sub UpdateSpeechControls()
        ' Speaking needs a verified model, while checking only needs a context. Both buttons stay
        ' off during a check, while the capture dialog is open, and once the form is closing.
        SpeakRuleButton.Enabled = _speechModel IsNot Nothing AndAlso Not _speechChecking AndAlso Not _speechDialogOpen AndAlso Not _speechClosing
        CheckSpeechModelButton.Enabled = _speechContext IsNot Nothing AndAlso Not _speechChecking AndAlso Not _speechDialogOpen AndAlso Not _speechClosing
    End Sub

    Private Sub ApplyRecognizedPhrase(text As String)
        ' Adds the recognized phrase as another variant instead of replacing the existing
        ' patterns.
        PatternsTextBox.Text = SpeechRuleRecognitionContext.AppendVariant(PatternsTextBox.Text, text)
    End Sub

    ''' <summary>
    ''' Runs on both close and dispose. The flag lets pending async code skip UI updates afterwards.
    ''' </summary>
    Private Sub CancelSpeechCheck() Handles Me.FormClosed, Me.Disposed
        _speechClosing = True
        If _speechCheckCancellation IsNot Nothing Then _speechCheckCancellation.Cancel()
    End Sub

    Private Sub ActionComboBox_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ActionComboBox.SelectedIndexChanged
        If Not _loading Then ApplyActionState()
    End Sub

    Private Sub ApplyActionState()
        Dim action = TranscriptRuleEditorSupport.GetAction(Convert.ToString(ActionComboBox.SelectedItem))
        Dim textAction = action = BeltaNor.TranscriptRuleAction.TextReplacement
        Dim scriptAction = action = BeltaNor.TranscriptRuleAction.RunScript OrElse action = BeltaNor.TranscriptRuleAction.RunTextBlockScript
        Dim keyAction = action = BeltaNor.TranscriptRuleAction.SendKeySequence
        InsideWordsCheckBox.Enabled = textAction
        ToleranceNumeric.Enabled = textAction
        ToleranceLabel.Enabled = textAction
        ' Only text replacement uses these options, so they are reset rather than carrying hidden
        ' values into the built rule.
        If Not textAction Then
            InsideWordsCheckBox.Checked = False
            ToleranceNumeric.Value = 0D
        End If
        ' Scripts and key sequences take no start parameters. Clearing the box means
        ' BuildEditedRule receives empty arguments for them.
        ArgumentsTextBox.Enabled = Not scriptAction AndAlso Not keyAction
        ArgumentsTextBox.ReadOnly = scriptAction OrElse keyAction
        ArgumentsLabel.Enabled = ArgumentsTextBox.Enabled
        If scriptAction OrElse keyAction Then ArgumentsTextBox.Clear()
        ' Browsing is allowed only for actions that ConfigureBrowseDialog supports; any other
        ' action makes it throw.
        BrowsePathButton.Enabled = action = BeltaNor.TranscriptRuleAction.StartProgram OrElse scriptAction
        BrowsePathButton.Text = If(scriptAction, "Script auswählen …", "Programm auswählen …")
        PatternsLabel.Text = If(textAction, "Erkannter Text / Varianten (; oder neue Zeile)", "Sprachbefehl / Varianten (ganze Aufnahme)")
        ArgumentsLabel.Text = "Startparameter (unverändert, einschließlich Anführungszeichen)"
        Select Case action
            Case BeltaNor.TranscriptRuleAction.StartProgram
                ReplacementLabel.Text = "Programmdatei / Ziel"
                HintLabel.Text = "{APPPATH} = MCPATH; {PATIENTID} = aktuelle Patientennummer im IXDELIX-Modus." & Environment.NewLine &
                                 "Startparameter werden nicht zerlegt oder neu quotiert. Die Dateiauswahl startet kein Programm."
            Case BeltaNor.TranscriptRuleAction.RunScript, BeltaNor.TranscriptRuleAction.RunTextBlockScript
                ReplacementLabel.Text = "Scriptdatei (.MCFSCR)"
                ArgumentsLabel.Text = "Startparameter (bei Scripts nicht verfügbar)"
                If action = BeltaNor.TranscriptRuleAction.RunTextBlockScript Then
                    PatternsLabel.Text = "Textbaustein-Präfixe (ohne Bausteinname / Wildcard)"
                End If
                HintLabel.Text = If(action = BeltaNor.TranscriptRuleAction.RunTextBlockScript,
                                    "Name nach Präfix: SCRIPT_BAUSTEINNAME; Originaltext: SCRIPT_LAST_WHISPER.",
                                    "SCRIPT_LAST_WHISPER enthält den Originaltext; SCRIPT_BAUSTEINNAME bleibt leer.") & Environment.NewLine &
                                 "Separates Script (nicht MAIN). Ausgabe: SCRIPT_RESULT=True + SCRIPT_RESULT_TEXT; ohne Ausgabe: SCRIPT_RESULT_ABORT=True."
            Case BeltaNor.TranscriptRuleAction.SendKeySequence
                ReplacementLabel.Text = "Tastenfolge (z. B. CTRL+SHIFT+UP; CTRL+SHIFT+DOWN)"
                ArgumentsLabel.Text = "Startparameter (bei Tastenfolgen nicht verfügbar)"
                HintLabel.Text = "+ verbindet Modifier und Taste, ; trennt Schritte. Deutsche Aliase: STRG, UMSCHALT, OBEN, UNTEN." & Environment.NewLine &
                                 "{WAIT} pausiert 100 ms, auch direkt nach einer Tastenkombination. Hier werden keine Tasten gesendet."
            Case Else
                ReplacementLabel.Text = "Ersetzungstext (mehrzeilig)"
                HintLabel.Text = "Echte Zeilenumbrüche sind möglich. {RET} = neue Zeile, {TAB} = Tabulator, {APPPATH} = MCPATH." & Environment.NewLine &
                                 "Reiner {RET}-Befehl, allein gesprochen: echte Enter-Taste. Normale/gemischte Texte bleiben Textausgabe."
        End Select
        ' Switching actions clears any earlier error message.
        ErrorLabel.Text = String.Empty
    End Sub

    Private Sub ConfigureBrowseDialog()
        Dim action = TranscriptRuleEditorSupport.GetAction(Convert.ToString(ActionComboBox.SelectedItem))
        ' Resets the dialog so the previous selection or folder does not carry over between
        ' actions.
        OpenPathDialog.FileName = String.Empty
        OpenPathDialog.InitialDirectory = String.Empty
        If action = BeltaNor.TranscriptRuleAction.StartProgram Then
            OpenPathDialog.Title = "Programmdatei auswählen (wird nicht gestartet)"
            OpenPathDialog.Filter = "Programme (*.exe)|*.exe|Alle Dateien (*.*)|*.*"
            If Not String.IsNullOrWhiteSpace(_mcPath) Then OpenPathDialog.InitialDirectory = _mcPath
        ElseIf action = BeltaNor.TranscriptRuleAction.RunScript OrElse action = BeltaNor.TranscriptRuleAction.RunTextBlockScript Then
            OpenPathDialog.Title = "Scriptdatei auswählen (wird nicht ausgeführt)"
            OpenPathDialog.Filter = "IXDELIX-Scripts (*.MCFSCR)|*.MCFSCR|Alle Dateien (*.*)|*.*"
            ' Script selection starts in the CONFIG\SCRIPTS folder under the root.
            If Not String.IsNullOrWhiteSpace(_mcPath) Then OpenPathDialog.InitialDirectory = Path.Combine(_mcPath, "CONFIG", "SCRIPTS")
        Else
            ' BrowsePathButton_Click catches this exception and shows its message in ErrorLabel.
            Throw New InvalidOperationException("Für diese Aktion ist keine Dateiauswahl vorgesehen.")
        End If
    End Sub

    Private Sub ApplySelectedPath(filePath As String)
        If String.IsNullOrWhiteSpace(filePath) Then Throw New ArgumentException("Bitte eine Datei auswählen.", NameOf(filePath))
        Dim selectedPath = Path.GetFullPath(filePath)
        If Not String.IsNullOrWhiteSpace(_mcPath) Then
            ' The root is normalized to end with exactly one separator, so only whole folder names
            ' match. With root C:\MC, the file C:\MC\bin\a.exe becomes {APPPATH}\bin\a.exe, while
            ' C:\MCX\a.exe stays absolute.
            Dim rootPath = Path.GetFullPath(_mcPath).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
            If selectedPath.StartsWith(rootPath, StringComparison.OrdinalIgnoreCase) Then selectedPath = "{APPPATH}\" & selectedPath.Substring(rootPath.Length)
        End If
        ReplacementTextBox.Text = selectedPath
        ErrorLabel.Text = String.Empty
    End Sub

    Private Sub BrowsePathButton_Click(sender As Object, e As EventArgs) Handles BrowsePathButton.Click
        Try
            ConfigureBrowseDialog()
            ' Cancelling the file dialog leaves the replacement text unchanged.
            If OpenPathDialog.ShowDialog(Me) = DialogResult.OK Then ApplySelectedPath(OpenPathDialog.FileName)
        Catch ex As Exception
            ErrorLabel.Text = ex.Message
        End Try
    End Sub

    Private Sub AcceptRuleButton_Click(sender As Object, e As EventArgs) Handles AcceptRuleButton.Click
        Try
            ' Invalid input makes CreateRule throw, and the Catch block below shows the message
            ' while keeping the form open.
            Dim rule = BuildEditedRule()
            _editedRule = TranscriptRuleEditorSupport.CloneRule(rule)
            ' Fehlerfrei: set result AFTER validation; DialogResult setter closes the dialog.
            ErrorLabel.Text = String.Empty
            Me.DialogResult = DialogResult.OK
            Me.Close()
        Catch ex As Exception
            ' Validation failed: no dialog close, clear any stale result, show error.
            _editedRule = Nothing
            Me.DialogResult = DialogResult.None
            ErrorLabel.Text = ex.Message
            ' Focus goes to the patterns box when it is empty, otherwise to the replacement box.
            Dim target As Control = If(String.IsNullOrWhiteSpace(PatternsTextBox.Text), PatternsTextBox, ReplacementTextBox)
            Me.ActiveControl = target
            ' Focus is only called when the form is visible; setting ActiveControl alone covers
            ' the hidden case.
            If Me.Visible Then target.Focus()
        End Try
    End Sub

    Private Sub CancelRuleButton_Click(sender As Object, e As EventArgs) Handles CancelRuleButton.Click
        _editedRule = Nothing
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

    Private Async Sub TranscriptRuleEditorForm_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown
        ' The array order matches the column indices accepted by SelectField (0..7).
        Dim target As Control = {EnabledCheckBox, ActionComboBox, PatternsTextBox, ReplacementTextBox, ArgumentsTextBox, InsideWordsCheckBox, ToleranceNumeric, DescriptionTextBox}(_requestedField)
        ' A disabled control cannot take focus, so the replacement box is used instead, for
        ' example for the tolerance field on a non-text action.
        If Not target.Enabled Then target = ReplacementTextBox
        Me.ActiveControl = target
        If Me.Visible Then target.Focus()
        ' When recognition is configured, the model is checked automatically each time the form is
        ' shown.
        If _speechContext IsNot Nothing Then Await CheckSpeechModelAsync()
    End Sub

    Private Async Function CheckSpeechModelAsync() As Task(Of Boolean)
        ' Refuses a second check that would overlap, and refuses once the form is closing. The
        ' caller receives False.
        If _speechContext Is Nothing OrElse _speechChecking OrElse _speechClosing Then Return False
        Dim cancellation = New CancellationTokenSource()
        _speechCheckCancellation = cancellation
        _speechChecking = True
        ' The model is cleared first, so speaking stays disabled until this check reports a model.
        _speechModel = Nothing
        UpdateSpeechControls()
        ErrorLabel.Text = "Transkriptionsmodell wird geprüft …"
        Try
            Dim outcome = Await _speechContext.CheckAsync(cancellation.Token)
            ' The form may have closed while awaiting, so the result is thrown away instead of
            ' written to disposed controls.
            If _speechClosing OrElse IsDisposed OrElse Disposing Then Return False
            _speechModel = outcome.Model
            ErrorLabel.Text = outcome.Message
        Catch ex As OperationCanceledException
            If Not _speechClosing AndAlso Not IsDisposed Then ErrorLabel.Text = "Modellprüfung abgebrochen."
        Catch ex As Exception
            If Not _speechClosing AndAlso Not IsDisposed Then ErrorLabel.Text = "Die Modellprüfung konnte nicht abgeschlossen werden."
        Finally
            ' This clean-up runs on every path, so a failed or cancelled check never leaves the
            ' buttons locked.
            _speechCheckCancellation = Nothing
            _speechChecking = False
            cancellation.Dispose()
            If Not IsDisposed AndAlso Not Disposing Then UpdateSpeechControls()
        End Try
        ' Returns True only when a model was found and the form is not closing.
        ' SpeakRuleButton_Click relies on this.
        Return _speechModel IsNot Nothing AndAlso Not _speechClosing
    End Function

    Private Async Sub CheckSpeechModelButton_Click(sender As Object, e As EventArgs) Handles CheckSpeechModelButton.Click
        Await CheckSpeechModelAsync()
    End Sub

    Private Async Sub SpeakRuleButton_Click(sender As Object, e As EventArgs) Handles SpeakRuleButton.Click
        ' Re-entry guard against repeated clicks or clicks during a running check.
        If _speechDialogOpen OrElse _speechChecking OrElse _speechClosing Then Return
        ' Set before the await, so the buttons stay disabled for the whole check-and-capture
        ' sequence.
        _speechDialogOpen = True
        UpdateSpeechControls()
        Try
            Dim modelReady = Await CheckSpeechModelAsync()
            ' The check has already written its failure or cancellation message to ErrorLabel.
            If Not modelReady Then Return
            Using dialog = New SpeechRuleCaptureForm()
                ' The capture form receives the model verified just now, plus the context's user
                ' settings and hotkey.
                dialog.Configure(_speechModel, _speechContext.UserIni, _speechContext.Hotkey)
                If dialog.ShowDialog(Me) = DialogResult.OK Then ApplyRecognizedPhrase(dialog.RecognizedText)
            End Using
        Catch ex As Exception
            ErrorLabel.Text = "Sprachaufnahme nicht möglich: " & ex.Message
        Finally
            _speechDialogOpen = False
            ' The capture dialog is closed by now, so the buttons are re-enabled unless the form
            ' itself was disposed.
            If Not IsDisposed Then UpdateSpeechControls()
        End Try
    End Sub
End Class
End Namespace
