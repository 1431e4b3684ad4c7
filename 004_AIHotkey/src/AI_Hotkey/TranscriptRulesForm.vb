' Edits a list of transcript rules in a grid and writes them back to the rule file. Load restores
' the saved window placement and fills the grid from the rule file. The user can edit rows inline
' or in a detail dialog, pick programs or scripts, test input against an engine built from the
' current rows, and save. The Action column's display texts drive ApplyActionState, which locks
' and resets the cells that a command action does not use. _loading keeps programmatic fills from
' counting as edits, and _dirty decides whether closing asks to save. When a speech context is
' configured, a model check runs on Shown, and recognized speech is added to the current row as a
' pattern variant.
Imports System.Globalization

Namespace AI_Hotkey
Public Class TranscriptRulesForm

    ''' <summary>
    ''' AddRuleRow and ConfigureScriptRuleCore write these strings into Action cells, and
    ''' ApplyActionState compares cell values against them ignoring case, so each string stands for
    ''' its action throughout the form.
    ''' </summary>
    Private Const ReplaceActionText As String = "Text ersetzen"
    Private Const StartProgramActionText As String = "Programm starten"
    Private Const RunScriptActionText As String = "Script ausführen"
    Private Const RunTextBlockActionText As String = "Textbaustein-Script"
    Private Const SendKeySequenceActionText As String = "Tastenfolge senden"
    ''' <summary>
    ''' HKCU subkey that holds the DWORD values Left, Top, Width and Height for the window
    ''' placement.
    ''' </summary>
    Private Const WindowPlacementRegistryPath As String = "Software\WELDENOR SOFTWARE\AI\KEYDEF"
    ''' <summary>
    ''' Placement code calls the registry through these delegates rather than calling the shared
    ''' methods directly.
    ''' </summary>
    Private _readWindowBounds As Func(Of Rectangle) = AddressOf ReadWindowBounds
    Private _writeWindowBounds As Action(Of Rectangle) = AddressOf WriteWindowBounds
    ''' <summary>
    ''' Set in Shown and cleared on the first persist, so bounds are written only for a form that
    ''' was actually displayed, and only once.
    ''' </summary>
    Private _windowWasShown As Boolean
    Private ReadOnly _ruleFilePath As String
    Private ReadOnly _mcPath As String = String.Empty
    Private ReadOnly _userName As String = String.Empty
    Private ReadOnly _isIxdelix As Boolean
    ''' <summary>
    ''' True while rows are filled programmatically, so CellValueChanged neither marks the form
    ''' dirty nor lets ApplyActionState assign text-block default patterns.
    ''' </summary>
    Private _loading As Boolean
    Private _dirty As Boolean
    ''' <summary>
    ''' Set once the user has answered the save prompt with No, or with Yes and a successful save,
    ''' so a repeated FormClosing does not ask again.
    ''' </summary>
    Private _closeWithoutPrompt As Boolean
    ''' <summary>
    ''' Blocks re-entry into OpenRuleEditor, which both a cell double click and an editing-box
    ''' double click can trigger.
    ''' </summary>
    Private _detailEditorOpen As Boolean
    ''' <summary>
    ''' The editing text box whose DoubleClick is currently hooked; it is kept so the handler can be
    ''' removed before another control is hooked.
    ''' </summary>
    Private _detailEditingControl As DataGridViewTextBoxEditingControl
    ''' <summary>
    ''' Returns the edited rule, or Nothing when the dialog is cancelled.
    ''' </summary>
    Private _editRuleDetails As Func(Of BeltaNor.TranscriptRule, Integer, BeltaNor.TranscriptRule) = AddressOf ShowRuleDetails
    Private _speechContext As SpeechRuleRecognitionContext
    Private _speechModel As BeltaNor.LMModelDefinition
    ''' <summary>
    ''' Source for the running model check; CancelSpeechCheck cancels it, and CheckSpeechModelAsync
    ''' clears and disposes it in its Finally block.
    ''' </summary>
    Private _speechCheckCancellation As System.Threading.CancellationTokenSource
    Private _speechChecking As Boolean
    Private _speechDialogOpen As Boolean
    ''' <summary>
    ''' Set on close or dispose and never reset, so after that no new check starts, late results are
    ''' dropped and the speech buttons stay disabled.
    ''' </summary>
    Private _speechClosing As Boolean

    Public Sub New()
        InitializeComponent()
        ' With an empty path, Load reports an error and disables Save.
        _ruleFilePath = String.Empty
    End Sub

    Public Sub New(ByVal ruleFilePath As String)
        ' Each overload chains to the shorter one, so InitializeComponent runs exactly once; null
        ' arguments become empty strings.
        Me.New()
        _ruleFilePath = If(ruleFilePath, String.Empty)
    End Sub

    Public Sub New(ByVal ruleFilePath As String, ByVal mcPath As String)
        Me.New(ruleFilePath)
        _mcPath = If(mcPath, String.Empty)
    End Sub

    Public Sub New(ByVal ruleFilePath As String, ByVal mcPath As String, ByVal userName As String, ByVal isIxdelix As Boolean)
        Me.New(ruleFilePath, mcPath)
        _userName = If(userName, String.Empty)
        _isIxdelix = isIxdelix
    End Sub

    Private Shared Function ReadWindowBounds() As Rectangle
        Try
            ' Returns Empty if the key is missing, if any of the four values is not a DWORD, or on
            ' any exception; GetValueKind throws for a missing value name, which also lands in the
            ' Catch. NormalizeWindowBounds treats Empty as "nothing saved".
            Using key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(WindowPlacementRegistryPath, False)
                If key Is Nothing Then Return Rectangle.Empty
                Dim names = New String() {"Left", "Top", "Width", "Height"}
                Dim values(0 To 3) As Integer
                For index = 0 To names.Length - 1
                    If key.GetValueKind(names(index)) <> Microsoft.Win32.RegistryValueKind.DWord Then Return Rectangle.Empty
                    Dim value = key.GetValue(names(index), Nothing, Microsoft.Win32.RegistryValueOptions.DoNotExpandEnvironmentNames)
                    If TypeOf value IsNot Integer Then Return Rectangle.Empty
                    values(index) = CInt(value)
                Next
                Return New Rectangle(values(0), values(1), values(2), values(3))
            End Using
        Catch ex As Exception
            Return Rectangle.Empty
        End Try
    End Function

    Private Shared Sub WriteWindowBounds(ByVal value As Rectangle)
        ' A non-positive size is skipped, so Empty is never persisted.
        If value.Width <= 0 OrElse value.Height <= 0 Then Return
        Using key = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(WindowPlacementRegistryPath)
            key.SetValue("Left", value.Left, Microsoft.Win32.RegistryValueKind.DWord)
            key.SetValue("Top", value.Top, Microsoft.Win32.RegistryValueKind.DWord)
            key.SetValue("Width", value.Width, Microsoft.Win32.RegistryValueKind.DWord)
            key.SetValue("Height", value.Height, Microsoft.Win32.RegistryValueKind.DWord)
        End Using
    End Sub

    ' Schützt vor einem nicht sichtbaren Off-Screen-Fenster.
    Private Shared Function NormalizeWindowBounds(ByVal saved As Rectangle, ByVal defaultSize As Size, ByVal minimum As Size, ByVal workingAreas As Rectangle()) As Rectangle
        ' Chooses the usable working area that the saved rectangle overlaps most, sizes the window
        ' and places it there. Example: saved (1800,100,800,600) with areas (0,0,1920,1040) and
        ' (1920,0,1920,1040). The overlaps are 120×600=72000 and 680×600=408000, so the second
        ' area wins. The size stays 800×600, and X is clamped to max(1920, min(1800, 3040))=1920
        ' while Y stays 100. The result is (1920,100,800,600).
        If workingAreas Is Nothing Then Throw New ArgumentNullException(NameOf(workingAreas))
        ' Areas with zero width or height are dropped; if none remain, the method throws.
        Dim visibleAreas = workingAreas.Where(Function(area) area.Width > 0 AndAlso area.Height > 0).ToArray()
        If visibleAreas.Length = 0 Then Throw New ArgumentException("Keine nutzbare Monitorfläche vorhanden.", NameOf(workingAreas))
        ' Without any positive overlap, the first area is used; only a strictly larger overlap
        ' replaces the current best, so ties go to the earlier area.
        Dim target = visibleAreas(0), bestSize As Long = 0, hasSaved = saved.Width > 0 AndAlso saved.Height > 0
        If hasSaved Then
            For Each area In visibleAreas
                ' Computed in Long so that X+Width cannot overflow Integer for extreme
                ' coordinates.
                Dim overlapWidth = Math.Max(0L, Math.Min(CLng(saved.X) + saved.Width, CLng(area.X) + area.Width) - Math.Max(CLng(saved.X), area.X))
                Dim overlapHeight = Math.Max(0L, Math.Min(CLng(saved.Y) + saved.Height, CLng(area.Y) + area.Height) - Math.Max(CLng(saved.Y), area.Y))
                Dim overlap = overlapWidth * overlapHeight
                If overlap > bestSize Then
                    bestSize = overlap
                    target = area
                End If
            Next
        End If
        ' The size is at least the minimum size and at least 1, taken from the saved size or the
        ' default size, and never larger than the target area.
        Dim visibleWidth = Math.Min(target.Width, Math.Max(Math.Max(1, minimum.Width), If(hasSaved, saved.Width, defaultSize.Width)))
        Dim visibleHeight = Math.Min(target.Height, Math.Max(Math.Max(1, minimum.Height), If(hasSaved, saved.Height, defaultSize.Height)))
        ' Centering is the fallback when nothing is saved or the saved rectangle overlaps no area.
        Dim nextX = CLng(target.X) + (target.Width - visibleWidth) \ 2
        Dim nextY = CLng(target.Y) + (target.Height - visibleHeight) \ 2
        ' With an overlap, the saved position is kept but clamped so the whole window lies inside
        ' the target area.
        If hasSaved AndAlso bestSize > 0 Then
            nextX = Math.Max(CLng(target.X), Math.Min(CLng(saved.X), CLng(target.X) + target.Width - visibleWidth))
            nextY = Math.Max(CLng(target.Y), Math.Min(CLng(saved.Y), CLng(target.Y) + target.Height - visibleHeight))
        End If
        ' Both coordinates lie within the target's Integer range, so CInt does not overflow.
        Return New Rectangle(CInt(nextX), CInt(nextY), visibleWidth, visibleHeight)
    End Function

    ' Stellt die zuletzt gesicherte Fenstergröße und -position wieder her.
    Private Sub RestoreWindowPlacement()
        ' Skipped in the designer, where no registry access or screen placement should happen.
        If DesignMode OrElse System.ComponentModel.LicenseManager.UsageMode = System.ComponentModel.LicenseUsageMode.Designtime Then Return
        TopMost = False
        ' The owner's screen, or the primary screen, goes first. It then wins ties and is the
        ' fallback area, and its duplicate in AllScreens cannot displace it because only a
        ' strictly larger overlap counts.
        Dim ownerArea = If(Me.Owner Is Nothing, Screen.PrimaryScreen, Screen.FromControl(Me.Owner)).WorkingArea
        Dim primaryAreas = New Rectangle() {ownerArea}
        Dim visibleAreas = primaryAreas.Concat(Screen.AllScreens.Select(Function(display) display.WorkingArea)).ToArray()
        Dim normalized = NormalizeWindowBounds(_readWindowBounds(), Me.Size, Me.MinimumSize, visibleAreas)
        ' MinimumSize is lowered when the chosen area is smaller than it; otherwise the form would
        ' enlarge the assigned Bounds past the working area.
        MinimumSize = New Size(Math.Min(MinimumSize.Width, normalized.Width), Math.Min(MinimumSize.Height, normalized.Height))
        ' Position und zugeordnete Monitorfläche werden bewusst zusammen berechnet.
        ' Dadurch bleibt das Fenster auch nach einer Maus-/Randverschiebung nutzbar.
        StartPosition = FormStartPosition.Manual
        ' Manual start position and Normal state make the assigned Bounds take effect instead of
        ' being replaced when the form is shown.
        WindowState = FormWindowState.Normal
        Bounds = normalized
    End Sub

    Private Shared Function GetPersistableBounds(ByVal current As Rectangle, ByVal restored As Rectangle, ByVal state As FormWindowState) As Rectangle
        ' A maximized or minimized form stores its RestoreBounds, so the next start reopens at the
        ' normal-state size and position rather than the maximized or minimized geometry.
        Dim value = If(state = FormWindowState.Normal, current, restored)
        If value.Width <= 0 OrElse value.Height <= 0 Then Return Rectangle.Empty
        Return value
    End Function

    Private Sub TranscriptRulesForm_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs) Handles MyBase.FormClosed
        ' Cancels a running model check before anything else, so no late result reaches the closed
        ' form.
        CancelSpeechCheck()
        If _windowWasShown AndAlso Not DesignMode AndAlso System.ComponentModel.LicenseManager.UsageMode <> System.ComponentModel.LicenseUsageMode.Designtime Then
            _windowWasShown = False
            ' Registry write errors are swallowed so that closing can never fail because of
            ' placement.
            Try
                Dim persistBounds = GetPersistableBounds(Me.Bounds, Me.RestoreBounds, Me.WindowState)
                If persistBounds.Width > 0 AndAlso persistBounds.Height > 0 Then _writeWindowBounds(persistBounds)
            Catch ex As Exception
            End Try
        End If
    End Sub

    Private Function CreateHelpStartInfo() As Diagnostics.ProcessStartInfo
        Return CreateHelpStartInfoForDirectory(Application.StartupPath)
    End Function

    Private Shared Function CreateHelpStartInfoForDirectory(ByVal startupDirectory As String) As Diagnostics.ProcessStartInfo
        ' A relative directory is rejected so the help path cannot resolve against the current
        ' directory; OpenHelpButton_Click shows any exception from here as a message.
        If String.IsNullOrWhiteSpace(startupDirectory) OrElse Not IO.Path.IsPathRooted(startupDirectory) Then
            Throw New ArgumentException("Das Programmverzeichnis für die Hilfe muss ein absoluter Pfad sein.", NameOf(startupDirectory))
        End If
        Dim helpFilePath = IO.Path.GetFullPath(IO.Path.Combine(startupDirectory, "TranscriptRulesHelp.html"))
        If Not IO.File.Exists(helpFilePath) Then Throw New IO.FileNotFoundException("Die Hilfedatei wurde nicht gefunden: " & helpFilePath, helpFilePath)
        ' UseShellExecute opens the HTML file with the viewer registered for it.
        Return New Diagnostics.ProcessStartInfo With {.FileName = helpFilePath, .Arguments = String.Empty, .UseShellExecute = True}
    End Function

    Private Sub OpenHelpButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles OpenHelpButton.Click
        Try
            Diagnostics.Process.Start(CreateHelpStartInfo())
        Catch ex As Exception
            MessageBox.Show(Me, "Die Hilfe konnte nicht geöffnet werden." & Environment.NewLine & ex.Message,
                            "Hilfe", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub TranscriptRulesForm_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        ' Placement is restored before the rules load, so the window is positioned even when
        ' loading fails.
        RestoreWindowPlacement()
        Try
            If String.IsNullOrWhiteSpace(_ruleFilePath) Then
                Throw New InvalidOperationException("Der Pfad zur Korrekturdatei wurde nicht ermittelt.")
            End If

            RuleFilePathTextBox.Text = _ruleFilePath
            LoadRules()
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, "Korrekturregeln konnten nicht geladen werden",
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
            ' After a failed load, Save stays disabled, so an incompletely filled grid cannot be
            ' written over the rule file.
            SaveButton.Enabled = False
        End Try
    End Sub

    Private Sub LoadRules()
        ' The Try/Finally resets _loading even when the store throws; _dirty is cleared only after
        ' all rows were added.
        _loading = True
        Try
            RulesGrid.Rows.Clear()
            Dim document = BeltaNor.TranscriptRuleStore.Load(_ruleFilePath)
            For Each rule In document.Rules
                AddRuleRow(rule)
            Next
            _dirty = False
        Finally
            _loading = False
        End Try
    End Sub

    Private Sub AddRuleRow(ByVal rule As BeltaNor.TranscriptRule)
        ' Maps the action enum to its display text, and any action not listed becomes the replace
        ' text. Tolerance is clamped to 0..2 and written with invariant culture, so 5 becomes "2"
        ' and -1 becomes "0".
        Dim index = RulesGrid.Rows.Add(rule.Enabled,
                                       If(rule.Action = BeltaNor.TranscriptRuleAction.SendKeySequence, SendKeySequenceActionText,
                                          If(rule.Action = BeltaNor.TranscriptRuleAction.RunTextBlockScript, RunTextBlockActionText,
                                             If(rule.Action = BeltaNor.TranscriptRuleAction.RunScript, RunScriptActionText,
                                                If(rule.Action = BeltaNor.TranscriptRuleAction.StartProgram, StartProgramActionText, ReplaceActionText)))),
                                       rule.Patterns, rule.Replacement, rule.Arguments, rule.MatchInsideWords,
                                       Math.Max(0, Math.Min(2, rule.Tolerance)).ToString(CultureInfo.InvariantCulture),
                                       If(rule.Description, String.Empty))
        ' Called without defaults, so a loaded text-block rule keeps its saved patterns; the call
        ' also records the action in row.Tag.
        ApplyActionState(RulesGrid.Rows(index), False)
    End Sub

    Private Sub AddRuleButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles AddRuleButton.Click
        ' New rows start enabled as a replace rule with sample pattern and result, matching inside
        ' words and tolerance "0", and editing begins in the pattern cell.
        Dim index = RulesGrid.Rows.Add(True, ReplaceActionText, "Rehabilitant", "Rehabilitand", String.Empty, True, "0")
        RulesGrid.CurrentCell = RulesGrid.Rows(index).Cells(PatternColumn.Index)
        RulesGrid.BeginEdit(True)
        _dirty = True
    End Sub

    Private Sub RemoveRuleButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles RemoveRuleButton.Click
        If RulesGrid.CurrentRow Is Nothing Then Return
        RulesGrid.Rows.Remove(RulesGrid.CurrentRow)
        _dirty = True
    End Sub

    Private Sub BrowseProgramButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BrowseProgramButton.Click
        If RulesGrid.CurrentRow Is Nothing Then Return

        ' Choosing a program turns the current row into a start-program rule, forces tolerance "0"
        ' and inside-word False, and puts the chosen path into the Result column.
        If OpenProgramDialog.ShowDialog(Me) = DialogResult.OK Then
            RulesGrid.CurrentRow.Cells(ActionColumn.Index).Value = StartProgramActionText
            RulesGrid.CurrentRow.Cells(ToleranceColumn.Index).Value = "0"
            RulesGrid.CurrentRow.Cells(InsideWordColumn.Index).Value = False
            RulesGrid.CurrentRow.Cells(ResultColumn.Index).Value = OpenProgramDialog.FileName
            _dirty = True
        End If
    End Sub

    Private Sub RulesGrid_CurrentCellDirtyStateChanged(ByVal sender As Object, ByVal e As EventArgs) _
        Handles RulesGrid.CurrentCellDirtyStateChanged
        ' Commits combo-box and check-box edits immediately, so CellValueChanged, and with it
        ' ApplyActionState, reacts to the choice itself rather than to leaving the cell.
        If RulesGrid.IsCurrentCellDirty Then RulesGrid.CommitEdit(DataGridViewDataErrorContexts.Commit)
    End Sub

    Private Sub BrowseScriptButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BrowseScriptButton.Click
        BrowseScript(False)
    End Sub

    Private Sub BrowseTextBlockScriptButton_Click(sender As Object, e As EventArgs) Handles BrowseTextBlockScriptButton.Click
        BrowseScript(True)
    End Sub

    Private Sub BrowseScript(ByVal selectTextBlock As Boolean)
        Try
            ' Any failure, including resolving the base path, is reported in the test output box
            ' instead of a dialog.
            Dim resolvedMcPath = BeltaNor.IxdelixScriptRunner.ResolveMcPath(_mcPath)
            OpenScriptDialog.InitialDirectory = IO.Path.Combine(resolvedMcPath, "CONFIG", "SCRIPTS")
            OpenScriptDialog.FileName = String.Empty
            If OpenScriptDialog.ShowDialog(Me) = DialogResult.OK Then
                If selectTextBlock Then
                    ConfigureTextBlockScriptRule(OpenScriptDialog.FileName, resolvedMcPath)
                Else
                    ConfigureScriptRule(OpenScriptDialog.FileName, resolvedMcPath)
                End If
            End If
        Catch ex As Exception
            TestOutputTextBox.Text = "Script-Auswahl nicht möglich: " & ex.Message
        End Try
    End Sub

    Private Sub ConfigureScriptRule(ByVal scriptFilePath As String, ByVal resolvedMcPath As String)
        Dim targetRow = RulesGrid.CurrentRow
        ' An existing text-block row stays in text-block mode; every other case becomes a plain
        ' script rule.
        Dim selectTextBlock = targetRow IsNot Nothing AndAlso String.Equals(Convert.ToString(targetRow.Cells(ActionColumn.Index).Value), RunTextBlockActionText, StringComparison.OrdinalIgnoreCase)
        ConfigureScriptRuleCore(scriptFilePath, resolvedMcPath, selectTextBlock)
    End Sub

    Private Sub ConfigureTextBlockScriptRule(ByVal scriptFilePath As String, ByVal resolvedMcPath As String)
        ConfigureScriptRuleCore(scriptFilePath, resolvedMcPath, True)
    End Sub

    Private Sub ConfigureScriptRuleCore(ByVal scriptFilePath As String, ByVal resolvedMcPath As String, ByVal selectTextBlock As Boolean)
        Dim fullScriptPath = IO.Path.GetFullPath(scriptFilePath)
        ' The trailing separator makes the prefix test match whole directory names only, so a
        ' sibling directory whose name merely starts with the same text is not treated as inside
        ' the base path.
        Dim fullMcPath = IO.Path.GetFullPath(resolvedMcPath).TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar) & IO.Path.DirectorySeparatorChar
        Dim targetPath = fullScriptPath
        ' Scripts under the base path are stored relative to it. For example, with base "C:\MC",
        ' the script "C:\MC\CONFIG\SCRIPTS\A.MCFSCR" becomes "{APPPATH}\CONFIG\SCRIPTS\A.MCFSCR".
        ' Scripts elsewhere keep their full path.
        If fullScriptPath.StartsWith(fullMcPath, StringComparison.OrdinalIgnoreCase) Then
            targetPath = "{APPPATH}\" & fullScriptPath.Substring(fullMcPath.Length)
        End If

        Dim targetRow = RulesGrid.CurrentRow
        Dim actionText = If(selectTextBlock, RunTextBlockActionText, RunScriptActionText)
        ' Without a current row, a new enabled row is added. Its trigger is either the text-block
        ' prefixes or the script's file name without extension.
        If targetRow Is Nothing Then
            ' Ein neu angelegter Textbaustein benötigt vollständige Präfixe, weil der Bausteinname
            ' erst nach dem Präfix gesprochen wird.
            Dim defaultTrigger = If(selectTextBlock, "Einfügen Textbaustein;Textbaustein;Insert Textbaustein", IO.Path.GetFileNameWithoutExtension(fullScriptPath))
            targetRow = RulesGrid.Rows(RulesGrid.Rows.Add(True, actionText, defaultTrigger, targetPath, String.Empty, False, "0"))
        End If

        ' The value is written only when the action really changes. Only then does
        ' CellValueChanged run ApplyActionState with defaults, which replaces the patterns when
        ' switching into text-block mode.
        If Not String.Equals(Convert.ToString(targetRow.Cells(ActionColumn.Index).Value), actionText, StringComparison.OrdinalIgnoreCase) Then targetRow.Cells(ActionColumn.Index).Value = actionText
        targetRow.Cells(ResultColumn.Index).Value = targetPath
        ' Applied explicitly as well, so cell locks and cleared arguments hold even when the
        ' action text did not change.
        ApplyActionState(targetRow, False)
        RulesGrid.CurrentCell = targetRow.Cells(PatternColumn.Index)
        _dirty = True
    End Sub

    Private Sub RulesGrid_CellValueChanged(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs) _
        Handles RulesGrid.CellValueChanged
        ' Any user edit marks the form dirty. Action changes reapply the cell state, with
        ' text-block defaults only outside programmatic loading.
        If Not _loading AndAlso e.RowIndex >= 0 Then _dirty = True
        If e.RowIndex >= 0 AndAlso e.ColumnIndex = ActionColumn.Index Then ApplyActionState(RulesGrid.Rows(e.RowIndex), Not _loading)
    End Sub

    Private Sub ApplyActionState(ByVal row As DataGridViewRow, Optional ByVal assignTextBlockDefaults As Boolean = False)
        ' row.Tag holds the action applied last, so defaults are assigned only on a transition
        ' into text-block mode. A replace row switched to text block gets the prefixes; a row
        ' loaded as text block has its Tag set already and keeps its patterns.
        Dim action = Convert.ToString(row.Cells(ActionColumn.Index).Value)
        Dim runsTextBlock = action.Equals(RunTextBlockActionText, StringComparison.OrdinalIgnoreCase)
        If assignTextBlockDefaults AndAlso runsTextBlock AndAlso
            Not String.Equals(TryCast(row.Tag, String), RunTextBlockActionText, StringComparison.OrdinalIgnoreCase) Then
            ' Nur ein frischer Moduswechsel erhält die Beispielpräfixe. Vorhandene
            ' Namen bleiben gespeicherte Auslöser und werden nicht später wieder überschrieben.
            row.Cells(PatternColumn.Index).Value = "Einfügen Textbaustein;Textbaustein;Insert Textbaustein"
        End If
        row.Tag = action
        Dim runsScript = runsTextBlock OrElse action.Equals(RunScriptActionText, StringComparison.OrdinalIgnoreCase)
        Dim sendsKeySequence = action.Equals(SendKeySequenceActionText, StringComparison.OrdinalIgnoreCase)
        ' Command actions are script, text block, key sequence and start program. For these,
        ' tolerance and inside-word matching are locked and reset to "0" and False.
        Dim commandAction = runsScript OrElse sendsKeySequence OrElse action.Equals(StartProgramActionText, StringComparison.OrdinalIgnoreCase)
        row.Cells(ToleranceColumn.Index).ReadOnly = commandAction
        row.Cells(InsideWordColumn.Index).ReadOnly = commandAction
        ' Textbausteine gewinnen Argumente am Auslöserende: "Einfügen Textbaustein xyz".
        row.Cells(ArgumentsColumn.Index).ReadOnly = If(runsScript, True, sendsKeySequence)
        If commandAction Then
            row.Cells(ToleranceColumn.Index).Value = "0"
            row.Cells(InsideWordColumn.Index).Value = False
        End If
        ' Ganz gleich ob per Dropdown gewählt oder aus einer älteren Datei geladen: sobald
        ' absehbar ein Script ausgeführt wird, dürfen keine Argumente zurückbleiben.
        If runsScript OrElse sendsKeySequence Then row.Cells(ArgumentsColumn.Index).Value = String.Empty
    End Sub

    Private Sub RulesGrid_CellDoubleClick(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs) _
        Handles RulesGrid.CellDoubleClick
        OpenRuleEditor(e.RowIndex, e.ColumnIndex)
    End Sub

    Private Sub RulesGrid_EditingControlShowing(ByVal sender As Object, ByVal e As DataGridViewEditingControlShowingEventArgs) _
        Handles RulesGrid.EditingControlShowing
        ' Removing the handler before adding keeps at most one subscription, even when the grid
        ' hands back the same editing control again.
        If _detailEditingControl IsNot Nothing Then RemoveHandler _detailEditingControl.DoubleClick, AddressOf EditingTextBox_DoubleClick
        _detailEditingControl = TryCast(e.Control, DataGridViewTextBoxEditingControl)
        If _detailEditingControl IsNot Nothing Then AddHandler _detailEditingControl.DoubleClick, AddressOf EditingTextBox_DoubleClick
    End Sub

    Private Sub EditingTextBox_DoubleClick(ByVal sender As Object, ByVal e As EventArgs)
        ' Reacts only while the sender is still the grid's active editing control and a current
        ' cell exists.
        If ReferenceEquals(sender, _detailEditingControl) AndAlso ReferenceEquals(sender, RulesGrid.EditingControl) AndAlso
            RulesGrid.CurrentCell IsNot Nothing Then OpenRuleEditor(RulesGrid.CurrentCell.RowIndex, RulesGrid.CurrentCell.ColumnIndex)
    End Sub

    Private Sub OpenRuleEditor(ByVal rowIndex As Integer, ByVal columnIndex As Integer)
        ' Ignored while loading, while another editor or the capture dialog is open, for
        ' out-of-range indexes, and for the grid's new-row placeholder.
        If _loading OrElse _detailEditorOpen OrElse _speechDialogOpen OrElse rowIndex < 0 OrElse columnIndex < 0 OrElse
            rowIndex >= RulesGrid.Rows.Count OrElse columnIndex >= RulesGrid.Columns.Count Then Return
        Dim row = RulesGrid.Rows(rowIndex)
        If row.IsNewRow Then Return
        _detailEditorOpen = True
        Try
            ' The pending cell edit must commit first; otherwise the detail editor would receive
            ' stale or invalid values.
            If Not RulesGrid.EndEdit() Then Throw New IO.InvalidDataException("Die aktuelle Zelle enthält einen ungültigen Wert. Bitte korrigieren Sie zuerst diese Eingabe.")
            Dim parsedTolerance As Integer
            ' A tolerance that cannot be parsed leaves 0, and the result is clamped to 0..2.
            ' Missing Enabled and inside-word values default to False and True, as in
            ' BuildDocument.
            Integer.TryParse(Convert.ToString(row.Cells(ToleranceColumn.Index).Value), parsedTolerance)
            Dim current = New BeltaNor.TranscriptRule With {
                .Enabled = Convert.ToBoolean(If(row.Cells(EnabledColumn.Index).Value, False)),
                .Action = TranscriptRuleEditorSupport.GetAction(Convert.ToString(row.Cells(ActionColumn.Index).Value)),
                .Patterns = Convert.ToString(row.Cells(PatternColumn.Index).Value),
                .Replacement = Convert.ToString(row.Cells(ResultColumn.Index).Value),
                .Arguments = Convert.ToString(row.Cells(ArgumentsColumn.Index).Value),
                .MatchInsideWords = Convert.ToBoolean(If(row.Cells(InsideWordColumn.Index).Value, True)),
                .Tolerance = Math.Max(0, Math.Min(2, parsedTolerance)),
                .Description = Convert.ToString(row.Cells(DescriptionColumn.Index).Value)
            }
            ' The column index tells the editor which field to select first.
            Dim edited = _editRuleDetails.Invoke(current, columnIndex)
            ' A cancelled dialog changes nothing; the Finally block still clears
            ' _detailEditorOpen.
            If edited Is Nothing Then Return
            ' Passing the edit through CreateRule with row number rowIndex+1 normalizes it the
            ' same way BuildDocument does on save.
            edited = TranscriptRuleEditorSupport.CreateRule(edited.Enabled, TranscriptRuleEditorSupport.GetActionText(edited.Action),
                                                           edited.Patterns, edited.Replacement, edited.Arguments, edited.MatchInsideWords,
                                                           edited.Tolerance.ToString(CultureInfo.InvariantCulture), rowIndex + 1, edited.Description)

            Dim previousLoading = _loading
            ' The write-back runs with _loading set, so CellValueChanged neither assigns
            ' text-block defaults over the edited patterns nor marks the form dirty for each cell;
            ' _dirty is set once afterwards.
            _loading = True
            Try
                row.Cells(EnabledColumn.Index).Value = edited.Enabled
                row.Cells(ActionColumn.Index).Value = TranscriptRuleEditorSupport.GetActionText(edited.Action)
                row.Cells(PatternColumn.Index).Value = edited.Patterns
                row.Cells(ResultColumn.Index).Value = edited.Replacement
                row.Cells(ArgumentsColumn.Index).Value = edited.Arguments
                row.Cells(InsideWordColumn.Index).Value = edited.MatchInsideWords
                row.Cells(ToleranceColumn.Index).Value = edited.Tolerance.ToString(CultureInfo.InvariantCulture)
                row.Cells(DescriptionColumn.Index).Value = edited.Description
                ApplyActionState(row)
            Finally
                _loading = previousLoading
            End Try
            _dirty = True
            ' Selecting the cell that was double-clicked returns the user to where they started.
            RulesGrid.CurrentCell = row.Cells(columnIndex)
            RulesGrid.Focus()
        Catch ex As Exception
            ' Failures, including an uncommittable cell, appear in the test output box and leave
            ' the row as it was.
            TestOutputTextBox.Text = "Regel konnte nicht bearbeitet werden: " & ex.Message
        Finally
            _detailEditorOpen = False
        End Try
    End Sub

    Private Function ShowRuleDetails(ByVal rule As BeltaNor.TranscriptRule, ByVal columnIndex As Integer) As BeltaNor.TranscriptRule
        ' The editor gets the same speech context, so it can also capture speech; only OK returns
        ' a rule.
        Using editor As New TranscriptRuleEditorForm(rule, _mcPath)
            editor.ConfigureRecognition(_speechContext)
            editor.SelectField(columnIndex)
            If editor.ShowDialog(Me) = DialogResult.OK Then Return editor.EditedRule
        End Using
        Return Nothing
    End Function

    Public Sub ConfigureRecognition(ByVal context As SpeechRuleRecognitionContext)
        ' Clearing the model keeps SpeakRule disabled until a check succeeds. Shown starts that
        ' check automatically only if a context was set before the form appeared.
        _speechContext = context
        _speechModel = Nothing
        UpdateSpeechControls()
    End Sub

    Private Sub UpdateSpeechControls()
        ' SpeakRule needs a checked model and CheckSpeechModel needs a context. Both are off while
        ' a check runs, while the capture dialog is open or after closing began, and the grid and
        ' edit buttons are locked while the dialog is open.
        SpeakRuleButton.Enabled = _speechModel IsNot Nothing AndAlso Not _speechChecking AndAlso Not _speechDialogOpen AndAlso Not _speechClosing
        CheckSpeechModelButton.Enabled = _speechContext IsNot Nothing AndAlso Not _speechChecking AndAlso Not _speechDialogOpen AndAlso Not _speechClosing
        RulesGrid.Enabled = Not _speechDialogOpen
        AddRuleButton.Enabled = Not _speechDialogOpen
        RemoveRuleButton.Enabled = Not _speechDialogOpen
        BrowseProgramButton.Enabled = Not _speechDialogOpen
        BrowseScriptButton.Enabled = Not _speechDialogOpen
        BrowseTextBlockScriptButton.Enabled = Not _speechDialogOpen
    End Sub

    Private Sub ApplyRecognizedPhrase(ByVal text As String)
        ' Empty or whitespace recognition results are ignored.
        If String.IsNullOrWhiteSpace(text) Then Return
        If Not RulesGrid.EndEdit() Then Throw New IO.InvalidDataException("Bitte die aktuelle Eingabe zuerst korrigieren.")
        ' The phrase is copied into the test input so it can be tried with the Test button at
        ' once.
        TestInputTextBox.Text = text
        Dim row = RulesGrid.CurrentRow
        ' With no current row, or on the placeholder row, a new enabled rule is added with the
        ' trimmed phrase as its pattern. Otherwise the phrase is appended as a variant to the
        ' row's existing patterns.
        If row Is Nothing OrElse row.IsNewRow Then
            AddRuleRow(New BeltaNor.TranscriptRule With {.Enabled = True, .Patterns = text.Trim()})
            row = RulesGrid.Rows.Item(RulesGrid.Rows.Count - 1)
        Else
            row.Cells(PatternColumn.Index).Value = SpeechRuleRecognitionContext.AppendVariant(
                Convert.ToString(row.Cells(PatternColumn.Index).Value), text)
        End If
        RulesGrid.CurrentCell = row.Cells(PatternColumn.Index)
        _dirty = True
        TestOutputTextBox.Text = "Erkannter Text als Variante übernommen. Mit 'Testen' lässt sich die Regel prüfen; 'Speichern' sichert die Änderung."
    End Sub

    ''' <summary>
    ''' Runs both from FormClosed and on Disposed; after it, CheckSpeechModelAsync refuses to start
    ''' and drops any result still pending.
    ''' </summary>
    Private Sub CancelSpeechCheck() Handles Me.Disposed
        _speechClosing = True
        If _speechCheckCancellation IsNot Nothing Then _speechCheckCancellation.Cancel()
    End Sub

    Private Sub RulesGrid_DataError(ByVal sender As Object, ByVal e As DataGridViewDataErrorEventArgs) _
        Handles RulesGrid.DataError
        ' Eingabefehler werden nicht rekursiv erneut geworfen. Sonst kann ein von der
        ' DataGridView-Zelle ausgelöster Dialog sofort wieder denselben Fehler verursachen.
        e.ThrowException = False
    End Sub

    Private Sub TestButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles TestButton.Click
        Try
            ' Tests the current grid contents, including unsaved edits, not the saved file.
            Dim document = BuildDocument()
            Dim engine As New BeltaNor.TranscriptRuleEngine(document.Rules, _mcPath)
            ' A command match takes precedence over text replacement.
            Dim commandMatch = engine.FindCommandMatch(TestInputTextBox.Text)
            If commandMatch IsNot Nothing Then
                Dim rule = commandMatch.Rule
                ' Key sequences are only formatted for display and never sent.
                If rule.Action = BeltaNor.TranscriptRuleAction.SendKeySequence Then
                    TestOutputTextBox.Text = "Sprachbefehl erkannt (Test sendet keine Tasten):" & Environment.NewLine &
                        "Tastenfolge: " & BeltaNor.TranscriptKeySequence.Format(rule.Replacement)
                Else
                    Dim needsPatientId = BeltaNor.TranscriptRuleEngine.RequiresPatientId(rule)
                    Dim patientId = 0
                    ' The patient id is read only in the Ixdelix setup and only when the rule
                    ' needs it; otherwise it stays 0.
                    If _isIxdelix AndAlso needsPatientId Then patientId = BeltaNor.IxdelixScriptRunner.ReadCurrentPatientId(_mcPath, _userName)
                    engine = New BeltaNor.TranscriptRuleEngine(document.Rules, _mcPath, patientId)
                    ' With no valid id, the {PATIENTID} variable is resolved once here, so
                    ' whatever that raises ends up in the catch message.
                    If needsPatientId AndAlso patientId <= 0 Then engine.ResolveStartVariables("{PATIENTID}")
                    If rule.Action = BeltaNor.TranscriptRuleAction.RunScript OrElse rule.Action = BeltaNor.TranscriptRuleAction.RunTextBlockScript Then
                        Dim resolvedMcPath = BeltaNor.IxdelixScriptRunner.ResolveMcPath(_mcPath)
                        ' Script paths are resolved against the resolved base path, which may
                        ' differ from _mcPath.
                        Dim scriptEngine As New BeltaNor.TranscriptRuleEngine(document.Rules, resolvedMcPath, patientId)
                        Dim scriptFilePath = scriptEngine.ResolveScriptPath(rule)
                        ' The MAIN.MCFSCR script under CONFIG\SCRIPTS is rejected as a rule
                        ' target.
                        If scriptFilePath.Equals(IO.Path.Combine(resolvedMcPath, "CONFIG", "SCRIPTS", "MAIN.MCFSCR"),
                            StringComparison.OrdinalIgnoreCase) Then
                            Throw New IO.InvalidDataException("MAIN.MCFSCR dient nur der Initialisierung; bitte ein separates Script zuweisen.")
                        End If
                        TestOutputTextBox.Text = "Sprachbefehl erkannt (Test startet nichts):" & Environment.NewLine &
                            "Script: " & scriptFilePath & Environment.NewLine &
                            "SCRIPT_BAUSTEINNAME: " & commandMatch.BausteinName & Environment.NewLine &
                            "SCRIPT_LAST_WHISPER: " & commandMatch.LastWhisper & Environment.NewLine &
                            "Rückgabe: SCRIPT_RESULT_TEXT nur bei SCRIPT_RESULT=True. SCRIPT_RESULT_ABORT=True beendet ohne weitere Ausgabe."
                    Else
                        ' Only the program's start info is built and shown; nothing is started.
                        Dim startInfo = engine.CreateProgramStartInfo(rule)
                        TestOutputTextBox.Text = "Sprachbefehl erkannt (Test startet nichts):" & Environment.NewLine &
                            "Programm: " & startInfo.FileName & Environment.NewLine &
                            "Argumente: " & startInfo.Arguments
                    End If
                End If
            Else
                ' Als standalone erkannter „Zeilenumbruch“ ist ein Text-Sonderfall, aber kein ausführbarer Befehl.
                Dim returnBreakResult = engine.ResolveStandaloneReturnCommand(TestInputTextBox.Text)
                ' Without a command match, a standalone line-break command is checked first, and
                ' otherwise the rules are applied to the text.
                If returnBreakResult IsNot Nothing Then
                    TestOutputTextBox.Text = returnBreakResult
                Else
                    TestOutputTextBox.Text = engine.ApplyText(TestInputTextBox.Text)
                End If
            End If
        Catch ex As Exception
            TestOutputTextBox.Text = "Regeltest nicht möglich: " & ex.Message
        End Try
    End Sub

    Private Sub SaveButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles SaveButton.Click
        SaveRules(True)
    End Sub

    Private Function SaveRules(ByVal showConfirmation As Boolean) As Boolean
        Try
            ' The EndEdit result is not checked here; an invalid cell value surfaces through
            ' BuildDocument or Save and is reported by the Catch.
            RulesGrid.EndEdit()
            BeltaNor.TranscriptRuleStore.Save(_ruleFilePath, BuildDocument())
            _dirty = False
            If showConfirmation Then
                MessageBox.Show(Me, "Die Korrekturregeln wurden gespeichert und werden beim nächsten Laden von AI-TRANSCRIPT aktiviert.",
                                "Korrekturregeln", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
            Return True
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, "Korrekturregeln konnten nicht gespeichert werden",
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
            ' False lets FormClosing cancel the close when saving fails.
            Return False
        End Try
    End Function

    Private Function BuildDocument() As BeltaNor.TranscriptRuleDocument
        Dim document As New BeltaNor.TranscriptRuleDocument()
        ' Rows are numbered from 1 in grid order, matching the rowIndex+1 passed by
        ' OpenRuleEditor.
        For rowIndex = 0 To RulesGrid.Rows.Count - 1
            Dim row = RulesGrid.Rows(rowIndex)
            document.Rules.Add(TranscriptRuleEditorSupport.CreateRule(
                Convert.ToBoolean(If(row.Cells(EnabledColumn.Index).Value, False)),
                Convert.ToString(row.Cells(ActionColumn.Index).Value),
                Convert.ToString(row.Cells(PatternColumn.Index).Value),
                Convert.ToString(row.Cells(ResultColumn.Index).Value),
                Convert.ToString(row.Cells(ArgumentsColumn.Index).Value),
                Convert.ToBoolean(If(row.Cells(InsideWordColumn.Index).Value, True)),
                Convert.ToString(row.Cells(ToleranceColumn.Index).Value),
                rowIndex + 1,
                Convert.ToString(row.Cells(DescriptionColumn.Index).Value)))
        Next
        Return document
    End Function

    Private Sub CloseButtonControl_Click(ByVal sender As Object, ByVal e As EventArgs) Handles CloseButtonControl.Click
        Me.Close()
    End Sub

    Private Sub TranscriptRulesForm_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) _
        Handles Me.FormClosing
        ' No prompt is shown when nothing changed or the prompt was already answered.
        If _closeWithoutPrompt OrElse Not _dirty Then Return
        Dim response = MessageBox.Show(Me, "Sollen die Änderungen vor dem Schließen gespeichert werden?",
                                       "Korrekturregeln", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question)
        ' Cancel, or Yes followed by a failed save, keeps the form open; No, or Yes with a
        ' successful save, closes without asking again.
        If response = DialogResult.Cancel OrElse (response = DialogResult.Yes AndAlso Not SaveRules(False)) Then
            e.Cancel = True
        Else
            _closeWithoutPrompt = True
        End If
    End Sub

    Private Async Sub TranscriptRulesForm_Shown(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Shown
        ' Set before the await, so the bounds are persisted even if the form closes during the
        ' model check.
        _windowWasShown = True
        If _speechContext IsNot Nothing Then Await CheckSpeechModelAsync()
    End Sub

    ''' <summary>
    ''' Returns False at once without a context, while a check is already running, or after closing
    ''' began. The model stays Nothing while checking, so SpeakRule is disabled until a new result
    ''' arrives.
    ''' </summary>
    Private Async Function CheckSpeechModelAsync() As Task(Of Boolean)
        If _speechContext Is Nothing OrElse _speechChecking OrElse _speechClosing Then Return False
        ' Each check has its own source, so the Finally block always disposes the source this call
        ' created.
        Dim cancellation As New System.Threading.CancellationTokenSource()
        _speechCheckCancellation = cancellation
        _speechChecking = True
        _speechModel = Nothing
        UpdateSpeechControls()
        TestOutputTextBox.Text = "Transkriptionsmodell wird geprüft …"

        Try
            Dim result = Await _speechContext.CheckAsync(cancellation.Token)
            ' Nach Abbruch darf keine späte Nachricht mehr angezeigt werden.
            If _speechClosing OrElse IsDisposed OrElse Disposing Then Return False
            ' A check that completes without a model leaves SpeakRule disabled, and the message
            ' explains why.
            _speechModel = result.Model
            TestOutputTextBox.Text = result.Message
        Catch ex As OperationCanceledException
            If Not _speechClosing AndAlso Not IsDisposed Then TestOutputTextBox.Text = "Modellprüfung abgebrochen."
        Catch ex As Exception
            If Not _speechClosing AndAlso Not IsDisposed Then TestOutputTextBox.Text = "Die Modellprüfung konnte nicht abgeschlossen werden."
        Finally
            ' The state is reset in every outcome; controls are refreshed only while the form
            ' still exists.
            _speechCheckCancellation = Nothing
            _speechChecking = False
            cancellation.Dispose()
            If Not IsDisposed AndAlso Not Disposing Then UpdateSpeechControls()
        End Try
        ' True only when a model was found and the form is not closing; SpeakRule relies on this
        ' before opening the capture dialog.
        Return _speechModel IsNot Nothing AndAlso Not _speechClosing
    End Function

    Private Async Sub CheckSpeechModelButton_Click(sender As Object, e As EventArgs) Handles CheckSpeechModelButton.Click
        Await CheckSpeechModelAsync()
    End Sub

    Private Async Sub SpeakRuleButton_Click(sender As Object, e As EventArgs) Handles SpeakRuleButton.Click
        ' Refuses while another dialog is open, a check is running or the form is closing.
        If _speechDialogOpen OrElse _detailEditorOpen OrElse _speechChecking OrElse _speechClosing Then Return
        ' The flag is set before the await, so grid and buttons stay locked during both the model
        ' check and the capture dialog.
        _speechDialogOpen = True
        UpdateSpeechControls()
        Try
            ' The pending cell edit is committed first, so the appended variant does not clash
            ' with an uncommitted value.
            If Not RulesGrid.EndEdit() Then Throw New IO.InvalidDataException("Bitte die aktuelle Eingabe zuerst korrigieren.")
            ' The model is checked again before each recording; without a model the method ends
            ' quietly after the check's own message.
            If Not Await CheckSpeechModelAsync() Then Return
            Using captureDialog As New SpeechRuleCaptureForm()
                ' The capture dialog gets the checked model together with the context's user
                ' settings and hotkey.
                captureDialog.Configure(_speechModel, _speechContext.UserIni, _speechContext.Hotkey)
                If captureDialog.ShowDialog(Me) = DialogResult.OK Then ApplyRecognizedPhrase(captureDialog.RecognizedText)
            End Using
        Catch ex As Exception
            TestOutputTextBox.Text = "Sprachaufnahme nicht möglich: " & ex.Message
        Finally
            ' The Finally block releases the lock even on errors or an early return; controls are
            ' refreshed only while the form still exists.
            _speechDialogOpen = False
            If Not IsDisposed Then UpdateSpeechControls()
        End Try
    End Sub

End Class
End Namespace
