Namespace AI_Hotkey
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class TranscriptRuleEditorForm
    Inherits System.Windows.Forms.Form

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

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.EditorLayout = New System.Windows.Forms.TableLayoutPanel()
        Me.TitleLabel = New System.Windows.Forms.Label()
        Me.HeaderPanel = New System.Windows.Forms.Panel()
        Me.EnabledCheckBox = New System.Windows.Forms.CheckBox()
        Me.ActionLabel = New System.Windows.Forms.Label()
        Me.ActionComboBox = New System.Windows.Forms.ComboBox()
        Me.PatternsLabel = New System.Windows.Forms.Label()
        Me.PatternsTextBox = New System.Windows.Forms.TextBox()
        Me.ReplacementHeaderPanel = New System.Windows.Forms.Panel()
        Me.ReplacementLabel = New System.Windows.Forms.Label()
        Me.BrowsePathButton = New System.Windows.Forms.Button()
        Me.ReplacementTextBox = New System.Windows.Forms.TextBox()
        Me.ArgumentsLabel = New System.Windows.Forms.Label()
        Me.ArgumentsTextBox = New System.Windows.Forms.TextBox()
        Me.DescriptionLabel = New System.Windows.Forms.Label()
        Me.DescriptionTextBox = New System.Windows.Forms.TextBox()
        Me.OptionsPanel = New System.Windows.Forms.Panel()
        Me.InsideWordsCheckBox = New System.Windows.Forms.CheckBox()
        Me.ToleranceLabel = New System.Windows.Forms.Label()
        Me.ToleranceNumeric = New System.Windows.Forms.NumericUpDown()
        Me.HintLabel = New System.Windows.Forms.Label()
        Me.ErrorLabel = New System.Windows.Forms.Label()
        Me.ButtonsPanel = New System.Windows.Forms.FlowLayoutPanel()
        Me.CancelRuleButton = New System.Windows.Forms.Button()
        Me.AcceptRuleButton = New System.Windows.Forms.Button()
        Me.SpeakRuleButton = New System.Windows.Forms.Button()
        Me.CheckSpeechModelButton = New System.Windows.Forms.Button()
        Me.OpenPathDialog = New System.Windows.Forms.OpenFileDialog()
        Me.EditorToolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.EditorLayout.SuspendLayout()
        Me.HeaderPanel.SuspendLayout()
        Me.ReplacementHeaderPanel.SuspendLayout()
        Me.OptionsPanel.SuspendLayout()
        CType(Me.ToleranceNumeric, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.ButtonsPanel.SuspendLayout()
        Me.SuspendLayout()
        '
        'EditorLayout
        '
        Me.EditorLayout.ColumnCount = 1
        Me.EditorLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.EditorLayout.Controls.Add(Me.TitleLabel, 0, 0)
        Me.EditorLayout.Controls.Add(Me.HeaderPanel, 0, 1)
        Me.EditorLayout.Controls.Add(Me.PatternsLabel, 0, 2)
        Me.EditorLayout.Controls.Add(Me.PatternsTextBox, 0, 3)
        Me.EditorLayout.Controls.Add(Me.ReplacementHeaderPanel, 0, 4)
        Me.EditorLayout.Controls.Add(Me.ReplacementTextBox, 0, 5)
        Me.EditorLayout.Controls.Add(Me.ArgumentsLabel, 0, 6)
        Me.EditorLayout.Controls.Add(Me.ArgumentsTextBox, 0, 7)
        Me.EditorLayout.Controls.Add(Me.DescriptionLabel, 0, 8)
        Me.EditorLayout.Controls.Add(Me.DescriptionTextBox, 0, 9)
        Me.EditorLayout.Controls.Add(Me.OptionsPanel, 0, 10)
        Me.EditorLayout.Controls.Add(Me.HintLabel, 0, 11)
        Me.EditorLayout.Controls.Add(Me.ErrorLabel, 0, 12)
        Me.EditorLayout.Controls.Add(Me.ButtonsPanel, 0, 13)
        Me.EditorLayout.Dock = System.Windows.Forms.DockStyle.Fill
        Me.EditorLayout.Location = New System.Drawing.Point(0, 0)
        Me.EditorLayout.Name = "EditorLayout"
        Me.EditorLayout.Padding = New System.Windows.Forms.Padding(16)
        Me.EditorLayout.RowCount = 14
        Me.EditorLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 32.0!))
        Me.EditorLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 36.0!))
        Me.EditorLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 22.0!))
        Me.EditorLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.EditorLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 34.0!))
        Me.EditorLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.EditorLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 22.0!))
        Me.EditorLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.EditorLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 22.0!))
        Me.EditorLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.EditorLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 34.0!))
        Me.EditorLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 48.0!))
        Me.EditorLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 36.0!))
        Me.EditorLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 42.0!))
        Me.EditorLayout.Size = New System.Drawing.Size(900, 680)
        Me.EditorLayout.TabIndex = 0
        '
        'TitleLabel
        '
        Me.TitleLabel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TitleLabel.Font = New System.Drawing.Font("Segoe UI", 14.0!, System.Drawing.FontStyle.Bold)
        Me.TitleLabel.ForeColor = System.Drawing.Color.PowderBlue
        Me.TitleLabel.Location = New System.Drawing.Point(19, 16)
        Me.TitleLabel.Name = "TitleLabel"
        Me.TitleLabel.Size = New System.Drawing.Size(862, 32)
        Me.TitleLabel.TabIndex = 0
        Me.TitleLabel.Text = "Sprachregel bearbeiten"
        '
        'HeaderPanel
        '
        Me.HeaderPanel.Controls.Add(Me.EnabledCheckBox)
        Me.HeaderPanel.Controls.Add(Me.ActionLabel)
        Me.HeaderPanel.Controls.Add(Me.ActionComboBox)
        Me.HeaderPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.HeaderPanel.Location = New System.Drawing.Point(19, 51)
        Me.HeaderPanel.Name = "HeaderPanel"
        Me.HeaderPanel.Size = New System.Drawing.Size(862, 30)
        Me.HeaderPanel.TabIndex = 1
        '
        'EnabledCheckBox
        '
        Me.EnabledCheckBox.AutoSize = True
        Me.EnabledCheckBox.Checked = True
        Me.EnabledCheckBox.CheckState = System.Windows.Forms.CheckState.Checked
        Me.EnabledCheckBox.Location = New System.Drawing.Point(0, 6)
        Me.EnabledCheckBox.Name = "EnabledCheckBox"
        Me.EnabledCheckBox.Size = New System.Drawing.Size(83, 19)
        Me.EnabledCheckBox.TabIndex = 0
        Me.EnabledCheckBox.Text = "Regel aktiv"
        Me.EnabledCheckBox.UseVisualStyleBackColor = True
        '
        'ActionLabel
        '
        Me.ActionLabel.AutoSize = True
        Me.ActionLabel.Location = New System.Drawing.Point(132, 7)
        Me.ActionLabel.Name = "ActionLabel"
        Me.ActionLabel.Size = New System.Drawing.Size(42, 15)
        Me.ActionLabel.TabIndex = 1
        Me.ActionLabel.Text = "Aktion"
        '
        'ActionComboBox
        '
        Me.ActionComboBox.AccessibleName = "Aktion"
        Me.ActionComboBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ActionComboBox.BackColor = System.Drawing.Color.FromArgb(55, 55, 59)
        Me.ActionComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ActionComboBox.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.ActionComboBox.ForeColor = System.Drawing.Color.Gainsboro
        Me.ActionComboBox.FormattingEnabled = True
        Me.ActionComboBox.Items.AddRange(New Object() {"Text ersetzen", "Programm starten", "Script ausführen", "Textbaustein-Script", "Tastenfolge senden"})
        Me.ActionComboBox.Location = New System.Drawing.Point(190, 3)
        Me.ActionComboBox.Name = "ActionComboBox"
        Me.ActionComboBox.Size = New System.Drawing.Size(672, 23)
        Me.ActionComboBox.TabIndex = 2
        '
        'PatternsLabel
        '
        Me.PatternsLabel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PatternsLabel.Location = New System.Drawing.Point(19, 84)
        Me.PatternsLabel.Name = "PatternsLabel"
        Me.PatternsLabel.Size = New System.Drawing.Size(862, 22)
        Me.PatternsLabel.TabIndex = 2
        Me.PatternsLabel.Text = "Erkannter Text / Varianten (; oder neue Zeile)"
        Me.PatternsLabel.TextAlign = System.Drawing.ContentAlignment.BottomLeft
        '
        'PatternsTextBox
        '
        Me.PatternsTextBox.AcceptsReturn = True
        Me.PatternsTextBox.AccessibleName = "Erkannter Text oder Sprachbefehl"
        Me.PatternsTextBox.BackColor = System.Drawing.Color.FromArgb(55, 55, 59)
        Me.PatternsTextBox.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.PatternsTextBox.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PatternsTextBox.ForeColor = System.Drawing.Color.Gainsboro
        Me.PatternsTextBox.Location = New System.Drawing.Point(19, 109)
        Me.PatternsTextBox.MaxLength = 0
        Me.PatternsTextBox.Multiline = True
        Me.PatternsTextBox.Name = "PatternsTextBox"
        Me.PatternsTextBox.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.PatternsTextBox.Size = New System.Drawing.Size(862, 74)
        Me.PatternsTextBox.TabIndex = 3
        Me.PatternsTextBox.WordWrap = False
        '
        'ReplacementHeaderPanel
        '
        Me.ReplacementHeaderPanel.Controls.Add(Me.ReplacementLabel)
        Me.ReplacementHeaderPanel.Controls.Add(Me.BrowsePathButton)
        Me.ReplacementHeaderPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ReplacementHeaderPanel.Location = New System.Drawing.Point(19, 189)
        Me.ReplacementHeaderPanel.Name = "ReplacementHeaderPanel"
        Me.ReplacementHeaderPanel.Size = New System.Drawing.Size(862, 28)
        Me.ReplacementHeaderPanel.TabIndex = 4
        '
        'ReplacementLabel
        '
        Me.ReplacementLabel.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ReplacementLabel.Location = New System.Drawing.Point(0, 5)
        Me.ReplacementLabel.Name = "ReplacementLabel"
        Me.ReplacementLabel.Size = New System.Drawing.Size(670, 22)
        Me.ReplacementLabel.TabIndex = 0
        Me.ReplacementLabel.Text = "Ersetzungstext (mehrzeilig)"
        Me.ReplacementLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'BrowsePathButton
        '
        Me.BrowsePathButton.AccessibleName = "Programm- oder Scriptdatei auswählen"
        Me.BrowsePathButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BrowsePathButton.CausesValidation = False
        Me.BrowsePathButton.Enabled = False
        Me.BrowsePathButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.BrowsePathButton.ForeColor = System.Drawing.Color.LightSkyBlue
        Me.BrowsePathButton.Location = New System.Drawing.Point(682, 0)
        Me.BrowsePathButton.Name = "BrowsePathButton"
        Me.BrowsePathButton.Size = New System.Drawing.Size(180, 28)
        Me.BrowsePathButton.TabIndex = 1
        Me.BrowsePathButton.Text = "Programm auswählen …"
        Me.BrowsePathButton.UseVisualStyleBackColor = True
        '
        'ReplacementTextBox
        '
        Me.ReplacementTextBox.AcceptsReturn = True
        Me.ReplacementTextBox.AcceptsTab = True
        Me.ReplacementTextBox.AccessibleName = "Ersetzung, Pfad oder Tastenfolge"
        Me.ReplacementTextBox.BackColor = System.Drawing.Color.FromArgb(55, 55, 59)
        Me.ReplacementTextBox.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.ReplacementTextBox.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ReplacementTextBox.ForeColor = System.Drawing.Color.Gainsboro
        Me.ReplacementTextBox.Location = New System.Drawing.Point(19, 223)
        Me.ReplacementTextBox.MaxLength = 0
        Me.ReplacementTextBox.Multiline = True
        Me.ReplacementTextBox.Name = "ReplacementTextBox"
        Me.ReplacementTextBox.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.ReplacementTextBox.Size = New System.Drawing.Size(862, 74)
        Me.ReplacementTextBox.TabIndex = 5
        Me.ReplacementTextBox.WordWrap = False
        '
        'ArgumentsLabel
        '
        Me.ArgumentsLabel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ArgumentsLabel.Location = New System.Drawing.Point(19, 300)
        Me.ArgumentsLabel.Name = "ArgumentsLabel"
        Me.ArgumentsLabel.Size = New System.Drawing.Size(862, 22)
        Me.ArgumentsLabel.TabIndex = 6
        Me.ArgumentsLabel.Text = "Startparameter (unverändert, einschließlich Anführungszeichen)"
        Me.ArgumentsLabel.TextAlign = System.Drawing.ContentAlignment.BottomLeft
        '
        'ArgumentsTextBox
        '
        Me.ArgumentsTextBox.AcceptsReturn = True
        Me.ArgumentsTextBox.AcceptsTab = True
        Me.ArgumentsTextBox.AccessibleName = "Startparameter"
        Me.ArgumentsTextBox.BackColor = System.Drawing.Color.FromArgb(55, 55, 59)
        Me.ArgumentsTextBox.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.ArgumentsTextBox.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ArgumentsTextBox.ForeColor = System.Drawing.Color.Gainsboro
        Me.ArgumentsTextBox.Location = New System.Drawing.Point(19, 325)
        Me.ArgumentsTextBox.MaxLength = 0
        Me.ArgumentsTextBox.Multiline = True
        Me.ArgumentsTextBox.Name = "ArgumentsTextBox"
        Me.ArgumentsTextBox.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.ArgumentsTextBox.Size = New System.Drawing.Size(862, 74)
        Me.ArgumentsTextBox.TabIndex = 7
        Me.ArgumentsTextBox.WordWrap = False
        '
        'DescriptionLabel
        '
        Me.DescriptionLabel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.DescriptionLabel.Location = New System.Drawing.Point(19, 402)
        Me.DescriptionLabel.Name = "DescriptionLabel"
        Me.DescriptionLabel.Size = New System.Drawing.Size(862, 22)
        Me.DescriptionLabel.TabIndex = 8
        Me.DescriptionLabel.Text = "Erläuterung (für die Befehlsübersicht)"
        Me.DescriptionLabel.TextAlign = System.Drawing.ContentAlignment.BottomLeft
        '
        'DescriptionTextBox
        '
        Me.DescriptionTextBox.AcceptsReturn = True
        Me.DescriptionTextBox.AcceptsTab = True
        Me.DescriptionTextBox.AccessibleName = "Erläuterung für die Befehlsübersicht"
        Me.DescriptionTextBox.BackColor = System.Drawing.Color.FromArgb(55, 55, 59)
        Me.DescriptionTextBox.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.DescriptionTextBox.Dock = System.Windows.Forms.DockStyle.Fill
        Me.DescriptionTextBox.ForeColor = System.Drawing.Color.Gainsboro
        Me.DescriptionTextBox.Location = New System.Drawing.Point(19, 427)
        Me.DescriptionTextBox.MaxLength = 0
        Me.DescriptionTextBox.Multiline = True
        Me.DescriptionTextBox.Name = "DescriptionTextBox"
        Me.DescriptionTextBox.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.DescriptionTextBox.Size = New System.Drawing.Size(862, 74)
        Me.DescriptionTextBox.TabIndex = 9
        Me.DescriptionTextBox.WordWrap = True
        '
        'OptionsPanel
        '
        Me.OptionsPanel.Controls.Add(Me.InsideWordsCheckBox)
        Me.OptionsPanel.Controls.Add(Me.ToleranceLabel)
        Me.OptionsPanel.Controls.Add(Me.ToleranceNumeric)
        Me.OptionsPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.OptionsPanel.Location = New System.Drawing.Point(19, 507)
        Me.OptionsPanel.Name = "OptionsPanel"
        Me.OptionsPanel.Size = New System.Drawing.Size(862, 28)
        Me.OptionsPanel.TabIndex = 10
        '
        'InsideWordsCheckBox
        '
        Me.InsideWordsCheckBox.AutoSize = True
        Me.InsideWordsCheckBox.Checked = True
        Me.InsideWordsCheckBox.CheckState = System.Windows.Forms.CheckState.Checked
        Me.InsideWordsCheckBox.Location = New System.Drawing.Point(0, 5)
        Me.InsideWordsCheckBox.Name = "InsideWordsCheckBox"
        Me.InsideWordsCheckBox.Size = New System.Drawing.Size(180, 19)
        Me.InsideWordsCheckBox.TabIndex = 0
        Me.InsideWordsCheckBox.Text = "Auch innerhalb von Wörtern"
        Me.InsideWordsCheckBox.UseVisualStyleBackColor = True
        '
        'ToleranceLabel
        '
        Me.ToleranceLabel.AutoSize = True
        Me.ToleranceLabel.Location = New System.Drawing.Point(280, 7)
        Me.ToleranceLabel.Name = "ToleranceLabel"
        Me.ToleranceLabel.Size = New System.Drawing.Size(77, 15)
        Me.ToleranceLabel.TabIndex = 1
        Me.ToleranceLabel.Text = "Toleranz (0–2)"
        '
        'ToleranceNumeric
        '
        Me.ToleranceNumeric.AccessibleName = "Toleranz"
        Me.ToleranceNumeric.BackColor = System.Drawing.Color.FromArgb(55, 55, 59)
        Me.ToleranceNumeric.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.ToleranceNumeric.ForeColor = System.Drawing.Color.Gainsboro
        Me.ToleranceNumeric.Location = New System.Drawing.Point(370, 3)
        Me.ToleranceNumeric.Maximum = New Decimal(New Integer() {2, 0, 0, 0})
        Me.ToleranceNumeric.Name = "ToleranceNumeric"
        Me.ToleranceNumeric.Size = New System.Drawing.Size(64, 23)
        Me.ToleranceNumeric.TabIndex = 2
        '
        'HintLabel
        '
        Me.HintLabel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.HintLabel.ForeColor = System.Drawing.Color.Silver
        Me.HintLabel.Location = New System.Drawing.Point(19, 538)
        Me.HintLabel.Name = "HintLabel"
        Me.HintLabel.Size = New System.Drawing.Size(862, 48)
        Me.HintLabel.TabIndex = 11
        Me.HintLabel.Text = "Mehrzeilige Texte und Startparameter direkt bearbeiten. Übernehmen ändert nur die Regel in der Tabelle."
        Me.HintLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'ErrorLabel
        '
        Me.ErrorLabel.AccessibleName = "Validierungsfehler"
        Me.ErrorLabel.AutoEllipsis = True
        Me.ErrorLabel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ErrorLabel.ForeColor = System.Drawing.Color.LightSalmon
        Me.ErrorLabel.Location = New System.Drawing.Point(19, 586)
        Me.ErrorLabel.Name = "ErrorLabel"
        Me.ErrorLabel.Size = New System.Drawing.Size(862, 36)
        Me.ErrorLabel.TabIndex = 12
        Me.ErrorLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'ButtonsPanel
        '
        Me.ButtonsPanel.Controls.Add(Me.CancelRuleButton)
        Me.ButtonsPanel.Controls.Add(Me.AcceptRuleButton)
        Me.ButtonsPanel.Controls.Add(Me.SpeakRuleButton)
        Me.ButtonsPanel.Controls.Add(Me.CheckSpeechModelButton)
        Me.ButtonsPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ButtonsPanel.FlowDirection = System.Windows.Forms.FlowDirection.RightToLeft
        Me.ButtonsPanel.Location = New System.Drawing.Point(19, 625)
        Me.ButtonsPanel.Name = "ButtonsPanel"
        Me.ButtonsPanel.Size = New System.Drawing.Size(862, 36)
        Me.ButtonsPanel.TabIndex = 13
        Me.ButtonsPanel.WrapContents = False
        '
        'CancelRuleButton
        '
        Me.CancelRuleButton.CausesValidation = False
        Me.CancelRuleButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.CancelRuleButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CancelRuleButton.ForeColor = System.Drawing.Color.LightSkyBlue
        Me.CancelRuleButton.Location = New System.Drawing.Point(739, 3)
        Me.CancelRuleButton.Name = "CancelRuleButton"
        Me.CancelRuleButton.Size = New System.Drawing.Size(120, 30)
        Me.CancelRuleButton.TabIndex = 1
        Me.CancelRuleButton.Text = "Abbrechen"
        Me.CancelRuleButton.UseVisualStyleBackColor = True
        '
        'AcceptRuleButton
        '
        Me.AcceptRuleButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.AcceptRuleButton.ForeColor = System.Drawing.Color.LightSkyBlue
        Me.AcceptRuleButton.Location = New System.Drawing.Point(613, 3)
        Me.AcceptRuleButton.Name = "AcceptRuleButton"
        Me.AcceptRuleButton.Size = New System.Drawing.Size(120, 30)
        Me.AcceptRuleButton.TabIndex = 0
        Me.AcceptRuleButton.Text = "Übernehmen"
        Me.AcceptRuleButton.UseVisualStyleBackColor = True
        '
        'OpenPathDialog
        '
        Me.OpenPathDialog.CheckFileExists = True
        Me.OpenPathDialog.RestoreDirectory = True
        '
        'EditorToolTip
        '
        Me.EditorToolTip.SetToolTip(Me.PatternsTextBox, "Varianten mit Semikolon oder neuer Zeile trennen. Textbaustein-Präfixe ohne Namen und ohne Wildcard eingeben.")
        Me.EditorToolTip.SetToolTip(Me.ReplacementTextBox, "Text, Programm-/Scriptpfad oder Tastenfolge abhängig von der Aktion. {APPPATH} = MCPATH. {PATIENTID} gilt in Startpfaden und Programmparametern.")
        Me.EditorToolTip.SetToolTip(Me.ArgumentsTextBox, "Programmparameter bleiben unverändert. Benötigte Anführungszeichen selbst eingeben. {APPPATH} und {PATIENTID} werden erst beim Start aufgelöst.")
        Me.EditorToolTip.SetToolTip(Me.DescriptionTextBox, "Optionale eigene Erläuterung für die Befehlsübersicht. Zeilenumbrüche, Leerzeichen und Platzhalter bleiben unverändert. Dieser Text wird nicht ausgeführt; Textregeln erscheinen nicht in der Befehlsübersicht.")
        Me.EditorToolTip.SetToolTip(Me.BrowsePathButton, "Nur eine Datei auswählen; es wird kein Programm oder Script ausgeführt.")
        '
        'SpeakRuleButton
        '
        Me.SpeakRuleButton.BackColor = System.Drawing.Color.FromArgb(60, 60, 64)
        Me.SpeakRuleButton.Enabled = False
        Me.SpeakRuleButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.SpeakRuleButton.ForeColor = System.Drawing.Color.PowderBlue
        Me.SpeakRuleButton.Location = New System.Drawing.Point(423, 3)
        Me.SpeakRuleButton.Name = "SpeakRuleButton"
        Me.SpeakRuleButton.Size = New System.Drawing.Size(184, 30)
        Me.SpeakRuleButton.TabIndex = 2
        Me.SpeakRuleButton.Text = "Sprachbefehl sprechen …"
        Me.SpeakRuleButton.UseVisualStyleBackColor = False
        '
        'CheckSpeechModelButton
        '
        Me.CheckSpeechModelButton.BackColor = System.Drawing.Color.FromArgb(60, 60, 64)
        Me.CheckSpeechModelButton.Enabled = False
        Me.CheckSpeechModelButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CheckSpeechModelButton.ForeColor = System.Drawing.Color.PowderBlue
        Me.CheckSpeechModelButton.Location = New System.Drawing.Point(297, 3)
        Me.CheckSpeechModelButton.Name = "CheckSpeechModelButton"
        Me.CheckSpeechModelButton.Size = New System.Drawing.Size(120, 30)
        Me.CheckSpeechModelButton.TabIndex = 3
        Me.CheckSpeechModelButton.Text = "Modell prüfen"
        Me.CheckSpeechModelButton.UseVisualStyleBackColor = False
        '
        'TranscriptRuleEditorForm
        '
        Me.AcceptButton = Me.AcceptRuleButton
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(45, 45, 48)
        Me.CancelButton = Me.CancelRuleButton
        Me.ClientSize = New System.Drawing.Size(900, 680)
        Me.Controls.Add(Me.EditorLayout)
        Me.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.ForeColor = System.Drawing.Color.Gainsboro
        Me.MinimumSize = New System.Drawing.Size(780, 580)
        Me.Name = "TranscriptRuleEditorForm"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Sprachregel bearbeiten"
        Me.TopMost = False
        Me.EditorLayout.ResumeLayout(False)
        Me.EditorLayout.PerformLayout()
        Me.HeaderPanel.ResumeLayout(False)
        Me.HeaderPanel.PerformLayout()
        Me.ReplacementHeaderPanel.ResumeLayout(False)
        Me.OptionsPanel.ResumeLayout(False)
        Me.OptionsPanel.PerformLayout()
        CType(Me.ToleranceNumeric, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ButtonsPanel.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents EditorLayout As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents TitleLabel As System.Windows.Forms.Label
    Friend WithEvents HeaderPanel As System.Windows.Forms.Panel
    Friend WithEvents EnabledCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents ActionLabel As System.Windows.Forms.Label
    Friend WithEvents ActionComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents PatternsLabel As System.Windows.Forms.Label
    Friend WithEvents PatternsTextBox As System.Windows.Forms.TextBox
    Friend WithEvents ReplacementHeaderPanel As System.Windows.Forms.Panel
    Friend WithEvents ReplacementLabel As System.Windows.Forms.Label
    Friend WithEvents BrowsePathButton As System.Windows.Forms.Button
    Friend WithEvents ReplacementTextBox As System.Windows.Forms.TextBox
    Friend WithEvents ArgumentsLabel As System.Windows.Forms.Label
    Friend WithEvents ArgumentsTextBox As System.Windows.Forms.TextBox
    Friend WithEvents DescriptionLabel As System.Windows.Forms.Label
    Friend WithEvents DescriptionTextBox As System.Windows.Forms.TextBox
    Friend WithEvents OptionsPanel As System.Windows.Forms.Panel
    Friend WithEvents InsideWordsCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents ToleranceLabel As System.Windows.Forms.Label
    Friend WithEvents ToleranceNumeric As System.Windows.Forms.NumericUpDown
    Friend WithEvents HintLabel As System.Windows.Forms.Label
    Friend WithEvents ErrorLabel As System.Windows.Forms.Label
    Friend WithEvents ButtonsPanel As System.Windows.Forms.FlowLayoutPanel
    Friend WithEvents CancelRuleButton As System.Windows.Forms.Button
    Friend WithEvents AcceptRuleButton As System.Windows.Forms.Button
    Friend WithEvents SpeakRuleButton As System.Windows.Forms.Button
    Friend WithEvents CheckSpeechModelButton As System.Windows.Forms.Button
    Friend WithEvents OpenPathDialog As System.Windows.Forms.OpenFileDialog
    Friend WithEvents EditorToolTip As System.Windows.Forms.ToolTip
End Class
End Namespace
