Namespace AI_Hotkey
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class TranscriptRulesForm
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(TranscriptRulesForm))
        Me.TitleLabel = New System.Windows.Forms.Label()
        Me.OpenHelpButton = New System.Windows.Forms.Button()
        Me.DescriptionLabel = New System.Windows.Forms.Label()
        Me.RuleFileLabel = New System.Windows.Forms.Label()
        Me.RuleFilePathTextBox = New System.Windows.Forms.TextBox()
        Me.RulesGrid = New System.Windows.Forms.DataGridView()
        Me.EnabledColumn = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.ActionColumn = New System.Windows.Forms.DataGridViewComboBoxColumn()
        Me.PatternColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.ResultColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.ArgumentsColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.InsideWordColumn = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.ToleranceColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DescriptionColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.AddRuleButton = New System.Windows.Forms.Button()
        Me.RemoveRuleButton = New System.Windows.Forms.Button()
        Me.BrowseProgramButton = New System.Windows.Forms.Button()
        Me.BrowseScriptButton = New System.Windows.Forms.Button()
        Me.BrowseTextBlockScriptButton = New System.Windows.Forms.Button()
        Me.TestLabel = New System.Windows.Forms.Label()
        Me.TestInputTextBox = New System.Windows.Forms.TextBox()
        Me.TestButton = New System.Windows.Forms.Button()
        Me.TestOutputTextBox = New System.Windows.Forms.TextBox()
        Me.SaveButton = New System.Windows.Forms.Button()
        Me.CloseButtonControl = New System.Windows.Forms.Button()
        Me.SpeakRuleButton = New System.Windows.Forms.Button()
        Me.CheckSpeechModelButton = New System.Windows.Forms.Button()
        Me.OpenProgramDialog = New System.Windows.Forms.OpenFileDialog()
        Me.OpenScriptDialog = New System.Windows.Forms.OpenFileDialog()
        CType(Me.RulesGrid, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'TitleLabel
        '
        Me.TitleLabel.AutoSize = True
        Me.TitleLabel.Font = New System.Drawing.Font("Segoe UI", 14.0!, System.Drawing.FontStyle.Bold)
        Me.TitleLabel.ForeColor = System.Drawing.Color.PowderBlue
        Me.TitleLabel.Location = New System.Drawing.Point(16, 12)
        Me.TitleLabel.Name = "TitleLabel"
        Me.TitleLabel.Size = New System.Drawing.Size(331, 25)
        Me.TitleLabel.TabIndex = 0
        Me.TitleLabel.Text = "Transkript-Korrekturen und Befehle"
        '
        'OpenHelpButton
        '
        Me.OpenHelpButton.AccessibleName = "Hilfe"
        Me.OpenHelpButton.AccessibleDescription = "HTML-Hilfe für Transkript-Korrekturen und Befehle öffnen"
        Me.OpenHelpButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.OpenHelpButton.CausesValidation = False
        Me.OpenHelpButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.OpenHelpButton.Font = New System.Drawing.Font("Segoe UI", 11.0!, System.Drawing.FontStyle.Bold)
        Me.OpenHelpButton.ForeColor = System.Drawing.Color.LightSkyBlue
        Me.OpenHelpButton.Location = New System.Drawing.Point(948, 12)
        Me.OpenHelpButton.Name = "OpenHelpButton"
        Me.OpenHelpButton.Size = New System.Drawing.Size(32, 28)
        Me.OpenHelpButton.TabIndex = 16
        Me.OpenHelpButton.Text = "?"
        Me.OpenHelpButton.UseVisualStyleBackColor = True
        '
        'DescriptionLabel
        '
        Me.DescriptionLabel.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.DescriptionLabel.ForeColor = System.Drawing.Color.Gainsboro
        Me.DescriptionLabel.Location = New System.Drawing.Point(18, 43)
        Me.DescriptionLabel.Name = "DescriptionLabel"
        Me.DescriptionLabel.Size = New System.Drawing.Size(950, 90)
        Me.DescriptionLabel.TabIndex = 1
        Me.DescriptionLabel.Text = resources.GetString("DescriptionLabel.Text")
        '
        'RuleFileLabel
        '
        Me.RuleFileLabel.AutoSize = True
        Me.RuleFileLabel.ForeColor = System.Drawing.Color.Silver
        Me.RuleFileLabel.Location = New System.Drawing.Point(18, 137)
        Me.RuleFileLabel.Name = "RuleFileLabel"
        Me.RuleFileLabel.Size = New System.Drawing.Size(37, 15)
        Me.RuleFileLabel.TabIndex = 2
        Me.RuleFileLabel.Text = "Datei:"
        '
        'RuleFilePathTextBox
        '
        Me.RuleFilePathTextBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.RuleFilePathTextBox.BackColor = System.Drawing.Color.FromArgb(CType(CType(55, Byte), Integer), CType(CType(55, Byte), Integer), CType(CType(59, Byte), Integer))
        Me.RuleFilePathTextBox.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.RuleFilePathTextBox.ForeColor = System.Drawing.Color.LightGray
        Me.RuleFilePathTextBox.Location = New System.Drawing.Point(62, 134)
        Me.RuleFilePathTextBox.Name = "RuleFilePathTextBox"
        Me.RuleFilePathTextBox.ReadOnly = True
        Me.RuleFilePathTextBox.Size = New System.Drawing.Size(906, 23)
        Me.RuleFilePathTextBox.TabIndex = 3
        '
        'RulesGrid
        '
        Me.RulesGrid.AllowUserToAddRows = False
        Me.RulesGrid.AllowUserToDeleteRows = False
        Me.RulesGrid.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.RulesGrid.BackgroundColor = System.Drawing.Color.FromArgb(CType(CType(40, Byte), Integer), CType(CType(40, Byte), Integer), CType(CType(43, Byte), Integer))
        Me.RulesGrid.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.RulesGrid.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.RulesGrid.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.EnabledColumn, Me.ActionColumn, Me.PatternColumn, Me.ResultColumn, Me.ArgumentsColumn, Me.InsideWordColumn, Me.ToleranceColumn, Me.DescriptionColumn})
        Me.RulesGrid.GridColor = System.Drawing.Color.DimGray
        Me.RulesGrid.Location = New System.Drawing.Point(18, 166)
        Me.RulesGrid.MultiSelect = False
        Me.RulesGrid.Name = "RulesGrid"
        Me.RulesGrid.RowHeadersVisible = False
        Me.RulesGrid.RowHeadersWidth = 62
        Me.RulesGrid.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.RulesGrid.Size = New System.Drawing.Size(950, 267)
        Me.RulesGrid.TabIndex = 4
        '
        'EnabledColumn
        '
        Me.EnabledColumn.HeaderText = "Aktiv"
        Me.EnabledColumn.MinimumWidth = 8
        Me.EnabledColumn.Name = "EnabledColumn"
        Me.EnabledColumn.Width = 48
        '
        'ActionColumn
        '
        Me.ActionColumn.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.ActionColumn.HeaderText = "Aktion"
        Me.ActionColumn.Items.AddRange(New Object() {"Text ersetzen", "Programm starten", "Script ausführen", "Textbaustein-Script", "Tastenfolge senden"})
        Me.ActionColumn.MinimumWidth = 8
        Me.ActionColumn.Name = "ActionColumn"
        Me.ActionColumn.Width = 150
        '
        'PatternColumn
        '
        Me.PatternColumn.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.PatternColumn.FillWeight = 36.0!
        Me.PatternColumn.HeaderText = "Erkannt / Varianten (; getrennt)"
        Me.PatternColumn.MinimumWidth = 8
        Me.PatternColumn.Name = "PatternColumn"
        Me.PatternColumn.ToolTipText = "Doppelklick öffnet den großen Detail-Editor für diese Regel. Textbaustein-Script:" &
    " konfigurierbare Präfixe ohne Namen/Wildcard, z. B. Einfügen Textbaustein;Textba" &
    "ustein;Insert Textbaustein. Der gesprochene Name folgt dem Präfix. Varianten mit" &
    " Semikolon; Wortteile optional; Toleranz 0–2."
        '
        'ResultColumn
        '
        Me.ResultColumn.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.ResultColumn.FillWeight = 30.0!
        Me.ResultColumn.HeaderText = "Ersetzung / Ziel / Tastenfolge"
        Me.ResultColumn.MinimumWidth = 8
        Me.ResultColumn.Name = "ResultColumn"
        Me.ResultColumn.ToolTipText = "Doppelklick öffnet den großen Detail-Editor für diese Regel. {APPPATH} wird beim " &
    "Anwenden durch MCPATH ersetzt; der Platzhalter bleibt gespeichert. Nur bei Texte" &
    "rsetzungen: {RET}/{RETURN}/{ENTER}/{CRLF}/{NEWLINE} = Zeilenumbruch (CRLF); {TAB}" &
    " = Tabulator, {CR}/{LF} = einzelne Steuerzeichen, {SPACE} = Leerzeichen. Groß-/K" &
    "leinschreibung ist egal; gespeichert bleiben die Platzhalter. Allein gesprochene" &
    ", reine Formatierungsbefehle mit Umbruch: echte Enter-Taste. Gemischte Texte ble" &
    "iben Zwischenablage-Text; {TAB} ist Text, kein Fokuswechsel. {PATIENTID} wird nu" &
    "r in Programm-/Scriptpfaden durch die aktuelle IXDELIX-PATID ersetzt. Tastenfolge " &
    "senden: ; trennt Tastenkombinationen, + verbindet Modifikatoren und Taste. Beisp" &
    "iel: CTRL+SHIFT+UP; CTRL+SHIFT+DOWN (auch STRG+UMSCHALT+OBEN; STRG+UMSCHALT+UNTE" &
    "N). Wirkt auf die aktive Zielanwendung; die Vorschau sendet keine Tasten. {WAIT}" &
    " pausiert 100 ms; auch direkt nach einer Tastenkombination möglich."
        '
        'ArgumentsColumn
        '
        Me.ArgumentsColumn.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.ArgumentsColumn.FillWeight = 20.0!
        Me.ArgumentsColumn.HeaderText = "Argumente"
        Me.ArgumentsColumn.MinimumWidth = 8
        Me.ArgumentsColumn.Name = "ArgumentsColumn"
        Me.ArgumentsColumn.ToolTipText = "Doppelklick öffnet den großen Detail-Editor für diese Regel. {APPPATH} wird durch" &
    " MCPATH ersetzt. Pfade mit Leerzeichen bei Bedarf in Anführungszeichen setzen. {" &
    "PATIENTID} = aktuelle IXDELIX-PATID, bei jedem Test frisch gelesen. Scripts und Ta" &
    "stenfolgen erhalten keine Argumente; Platzhalter bleiben gespeichert."
        '
        'InsideWordColumn
        '
        Me.InsideWordColumn.HeaderText = "In Wortteilen"
        Me.InsideWordColumn.MinimumWidth = 8
        Me.InsideWordColumn.Name = "InsideWordColumn"
        Me.InsideWordColumn.ToolTipText = "Ersetzt den erkannten Text auch innerhalb zusammengesetzter Wörter."
        Me.InsideWordColumn.Width = 82
        '
        'ToleranceColumn
        '
        Me.ToleranceColumn.HeaderText = "Toleranz"
        Me.ToleranceColumn.MinimumWidth = 8
        Me.ToleranceColumn.Name = "ToleranceColumn"
        Me.ToleranceColumn.ToolTipText = "0 = exakt; 1–2 = ähnliche Einzelwörter oder Wortteile"
        Me.ToleranceColumn.Width = 67
        '
        'DescriptionColumn
        '
        Me.DescriptionColumn.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.DescriptionColumn.DisplayIndex = 3
        Me.DescriptionColumn.FillWeight = 26.0!
        Me.DescriptionColumn.HeaderText = "Erläuterung"
        Me.DescriptionColumn.MinimumWidth = 140
        Me.DescriptionColumn.Name = "DescriptionColumn"
        Me.DescriptionColumn.ToolTipText = "Eigene Beschreibung für die Sprachbefehlsliste am rechten Info-Hotspot der AI-BAR" &
    ". Doppelklick öffnet das große Eingabefeld. Wird nicht als Befehl oder Ersetzung " &
    "ausgeführt."
        '
        'AddRuleButton
        '
        Me.AddRuleButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.AddRuleButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.AddRuleButton.ForeColor = System.Drawing.Color.LightGray
        Me.AddRuleButton.Location = New System.Drawing.Point(18, 442)
        Me.AddRuleButton.Name = "AddRuleButton"
        Me.AddRuleButton.Size = New System.Drawing.Size(122, 31)
        Me.AddRuleButton.TabIndex = 5
        Me.AddRuleButton.Text = "Regel hinzufügen"
        Me.AddRuleButton.UseVisualStyleBackColor = True
        '
        'RemoveRuleButton
        '
        Me.RemoveRuleButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.RemoveRuleButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.RemoveRuleButton.ForeColor = System.Drawing.Color.LightGray
        Me.RemoveRuleButton.Location = New System.Drawing.Point(146, 442)
        Me.RemoveRuleButton.Name = "RemoveRuleButton"
        Me.RemoveRuleButton.Size = New System.Drawing.Size(118, 31)
        Me.RemoveRuleButton.TabIndex = 6
        Me.RemoveRuleButton.Text = "Regel löschen"
        Me.RemoveRuleButton.UseVisualStyleBackColor = True
        '
        'BrowseProgramButton
        '
        Me.BrowseProgramButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.BrowseProgramButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.BrowseProgramButton.ForeColor = System.Drawing.Color.LightGray
        Me.BrowseProgramButton.Location = New System.Drawing.Point(270, 442)
        Me.BrowseProgramButton.Name = "BrowseProgramButton"
        Me.BrowseProgramButton.Size = New System.Drawing.Size(151, 31)
        Me.BrowseProgramButton.TabIndex = 7
        Me.BrowseProgramButton.Text = "Programm auswählen …"
        Me.BrowseProgramButton.UseVisualStyleBackColor = True
        '
        'BrowseScriptButton
        '
        Me.BrowseScriptButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.BrowseScriptButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.BrowseScriptButton.ForeColor = System.Drawing.Color.LightGray
        Me.BrowseScriptButton.Location = New System.Drawing.Point(427, 442)
        Me.BrowseScriptButton.Name = "BrowseScriptButton"
        Me.BrowseScriptButton.Size = New System.Drawing.Size(140, 31)
        Me.BrowseScriptButton.TabIndex = 8
        Me.BrowseScriptButton.Text = "Script Ausführen"
        Me.BrowseScriptButton.UseVisualStyleBackColor = True
        '
        'BrowseTextBlockScriptButton
        '
        Me.BrowseTextBlockScriptButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.BrowseTextBlockScriptButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.BrowseTextBlockScriptButton.ForeColor = System.Drawing.Color.LightGray
        Me.BrowseTextBlockScriptButton.Location = New System.Drawing.Point(573, 442)
        Me.BrowseTextBlockScriptButton.Name = "BrowseTextBlockScriptButton"
        Me.BrowseTextBlockScriptButton.Size = New System.Drawing.Size(181, 31)
        Me.BrowseTextBlockScriptButton.TabIndex = 9
        Me.BrowseTextBlockScriptButton.Text = "Textbaustein-Script …"
        Me.BrowseTextBlockScriptButton.UseVisualStyleBackColor = True
        '
        'TestLabel
        '
        Me.TestLabel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.TestLabel.AutoSize = True
        Me.TestLabel.ForeColor = System.Drawing.Color.PowderBlue
        Me.TestLabel.Location = New System.Drawing.Point(18, 486)
        Me.TestLabel.Name = "TestLabel"
        Me.TestLabel.Size = New System.Drawing.Size(281, 15)
        Me.TestLabel.TabIndex = 10
        Me.TestLabel.Text = "Regeln testen (keine Ausführung / Tasteneingaben):"
        '
        'TestInputTextBox
        '
        Me.TestInputTextBox.AcceptsReturn = True
        Me.TestInputTextBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TestInputTextBox.BackColor = System.Drawing.Color.LightGray
        Me.TestInputTextBox.Location = New System.Drawing.Point(18, 506)
        Me.TestInputTextBox.Multiline = True
        Me.TestInputTextBox.Name = "TestInputTextBox"
        Me.TestInputTextBox.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.TestInputTextBox.Size = New System.Drawing.Size(390, 76)
        Me.TestInputTextBox.TabIndex = 11
        '
        'TestButton
        '
        Me.TestButton.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.TestButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.TestButton.ForeColor = System.Drawing.Color.LightSkyBlue
        Me.TestButton.Location = New System.Drawing.Point(419, 528)
        Me.TestButton.Name = "TestButton"
        Me.TestButton.Size = New System.Drawing.Size(91, 32)
        Me.TestButton.TabIndex = 12
        Me.TestButton.Text = "Testen →"
        Me.TestButton.UseVisualStyleBackColor = True
        '
        'TestOutputTextBox
        '
        Me.TestOutputTextBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TestOutputTextBox.BackColor = System.Drawing.Color.LightGray
        Me.TestOutputTextBox.Location = New System.Drawing.Point(521, 506)
        Me.TestOutputTextBox.Multiline = True
        Me.TestOutputTextBox.Name = "TestOutputTextBox"
        Me.TestOutputTextBox.ReadOnly = True
        Me.TestOutputTextBox.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.TestOutputTextBox.Size = New System.Drawing.Size(447, 76)
        Me.TestOutputTextBox.TabIndex = 13
        '
        'SaveButton
        '
        Me.SaveButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.SaveButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.SaveButton.ForeColor = System.Drawing.Color.LightSkyBlue
        Me.SaveButton.Location = New System.Drawing.Point(758, 600)
        Me.SaveButton.Name = "SaveButton"
        Me.SaveButton.Size = New System.Drawing.Size(101, 34)
        Me.SaveButton.TabIndex = 14
        Me.SaveButton.Text = "Speichern"
        Me.SaveButton.UseVisualStyleBackColor = True
        '
        'CloseButtonControl
        '
        Me.CloseButtonControl.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CloseButtonControl.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.CloseButtonControl.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CloseButtonControl.ForeColor = System.Drawing.Color.LightSkyBlue
        Me.CloseButtonControl.Location = New System.Drawing.Point(867, 600)
        Me.CloseButtonControl.Name = "CloseButtonControl"
        Me.CloseButtonControl.Size = New System.Drawing.Size(101, 34)
        Me.CloseButtonControl.TabIndex = 15
        Me.CloseButtonControl.Text = "Schließen"
        Me.CloseButtonControl.UseVisualStyleBackColor = True
        '
        'OpenProgramDialog
        '
        Me.OpenProgramDialog.Filter = "Programme (*.exe)|*.exe|Alle Dateien (*.*)|*.*"
        Me.OpenProgramDialog.Title = "Programm für Sprachbefehl auswählen"
        '
        'OpenScriptDialog
        '
        Me.OpenScriptDialog.Filter = "IXDELIX-Scripts (*.MCFSCR)|*.MCFSCR|Alle Dateien (*.*)|*.*"
        Me.OpenScriptDialog.Title = "Script für Sprachbefehl auswählen (keine Ausführung)"
        '
        'SpeakRuleButton
        '
        Me.SpeakRuleButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.SpeakRuleButton.BackColor = System.Drawing.Color.FromArgb(CType(CType(60, Byte), Integer), CType(CType(60, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.SpeakRuleButton.Enabled = False
        Me.SpeakRuleButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.SpeakRuleButton.ForeColor = System.Drawing.Color.PowderBlue
        Me.SpeakRuleButton.Location = New System.Drawing.Point(18, 600)
        Me.SpeakRuleButton.Name = "SpeakRuleButton"
        Me.SpeakRuleButton.Size = New System.Drawing.Size(184, 34)
        Me.SpeakRuleButton.TabIndex = 16
        Me.SpeakRuleButton.Text = "Sprachbefehl sprechen …"
        Me.SpeakRuleButton.UseVisualStyleBackColor = False
        '
        'CheckSpeechModelButton
        '
        Me.CheckSpeechModelButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.CheckSpeechModelButton.BackColor = System.Drawing.Color.FromArgb(CType(CType(60, Byte), Integer), CType(CType(60, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.CheckSpeechModelButton.Enabled = False
        Me.CheckSpeechModelButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CheckSpeechModelButton.ForeColor = System.Drawing.Color.PowderBlue
        Me.CheckSpeechModelButton.Location = New System.Drawing.Point(208, 600)
        Me.CheckSpeechModelButton.Name = "CheckSpeechModelButton"
        Me.CheckSpeechModelButton.Size = New System.Drawing.Size(120, 34)
        Me.CheckSpeechModelButton.TabIndex = 17
        Me.CheckSpeechModelButton.Text = "Modell prüfen"
        Me.CheckSpeechModelButton.UseVisualStyleBackColor = False
        '
        'TranscriptRulesForm
        '
        Me.AcceptButton = Me.SaveButton
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(45, Byte), Integer), CType(CType(45, Byte), Integer), CType(CType(48, Byte), Integer))
        Me.CancelButton = Me.CloseButtonControl
        Me.ClientSize = New System.Drawing.Size(986, 650)
        Me.Controls.Add(Me.OpenHelpButton)
        Me.Controls.Add(Me.SpeakRuleButton)
        Me.Controls.Add(Me.CheckSpeechModelButton)
        Me.Controls.Add(Me.CloseButtonControl)
        Me.Controls.Add(Me.SaveButton)
        Me.Controls.Add(Me.TestOutputTextBox)
        Me.Controls.Add(Me.TestButton)
        Me.Controls.Add(Me.TestInputTextBox)
        Me.Controls.Add(Me.TestLabel)
        Me.Controls.Add(Me.BrowseProgramButton)
        Me.Controls.Add(Me.BrowseScriptButton)
        Me.Controls.Add(Me.BrowseTextBlockScriptButton)
        Me.Controls.Add(Me.RemoveRuleButton)
        Me.Controls.Add(Me.AddRuleButton)
        Me.Controls.Add(Me.RulesGrid)
        Me.Controls.Add(Me.RuleFilePathTextBox)
        Me.Controls.Add(Me.RuleFileLabel)
        Me.Controls.Add(Me.DescriptionLabel)
        Me.Controls.Add(Me.TitleLabel)
        Me.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.ForeColor = System.Drawing.Color.Black
        Me.MinimumSize = New System.Drawing.Size(850, 560)
        Me.Name = "TranscriptRulesForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.TopMost = False
        Me.Text = "Transkript-Korrekturen"
        CType(Me.RulesGrid, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents TitleLabel As Label
    Friend WithEvents OpenHelpButton As Button
    Friend WithEvents SpeakRuleButton As Button
    Friend WithEvents CheckSpeechModelButton As Button
    Friend WithEvents DescriptionLabel As Label
    Friend WithEvents RuleFileLabel As Label
    Friend WithEvents RuleFilePathTextBox As TextBox
    Friend WithEvents RulesGrid As DataGridView
    Friend WithEvents EnabledColumn As DataGridViewCheckBoxColumn
    Friend WithEvents ActionColumn As DataGridViewComboBoxColumn
    Friend WithEvents PatternColumn As DataGridViewTextBoxColumn
    Friend WithEvents ResultColumn As DataGridViewTextBoxColumn
    Friend WithEvents ArgumentsColumn As DataGridViewTextBoxColumn
    Friend WithEvents InsideWordColumn As DataGridViewCheckBoxColumn
    Friend WithEvents ToleranceColumn As DataGridViewTextBoxColumn
    Friend WithEvents DescriptionColumn As DataGridViewTextBoxColumn
    Friend WithEvents AddRuleButton As Button
    Friend WithEvents RemoveRuleButton As Button
    Friend WithEvents BrowseProgramButton As Button
    Friend WithEvents BrowseScriptButton As Button
    Friend WithEvents BrowseTextBlockScriptButton As Button
    Friend WithEvents TestLabel As Label
    Friend WithEvents TestInputTextBox As TextBox
    Friend WithEvents TestButton As Button
    Friend WithEvents TestOutputTextBox As TextBox
    Friend WithEvents SaveButton As Button
    Friend WithEvents CloseButtonControl As Button
    Friend WithEvents OpenProgramDialog As OpenFileDialog
    Friend WithEvents OpenScriptDialog As OpenFileDialog
End Class
End Namespace
