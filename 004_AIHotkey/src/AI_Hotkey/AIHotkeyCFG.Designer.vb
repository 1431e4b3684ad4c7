Namespace AI_Hotkey
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class AIHotkeyCFG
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

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.TextModelLabel = New System.Windows.Forms.Label()
        Me.TextModelCombo = New System.Windows.Forms.ComboBox()
        Me.TestTextModelButton = New System.Windows.Forms.Button()
        Me.TranscriptModelLabel = New System.Windows.Forms.Label()
        Me.TranscriptModelCombo = New System.Windows.Forms.ComboBox()
        Me.TestTranscriptModelButton = New System.Windows.Forms.Button()
        Me.CreativityLabel = New System.Windows.Forms.Label()
        Me.CreativityCombo = New System.Windows.Forms.ComboBox()
        Me.Language1Label = New System.Windows.Forms.Label()
        Me.Language1Combo = New System.Windows.Forms.ComboBox()
        Me.Language2Label = New System.Windows.Forms.Label()
        Me.Language2Combo = New System.Windows.Forms.ComboBox()
        Me.KeysLabel = New System.Windows.Forms.Label()
        Me.Key1Label = New System.Windows.Forms.Label()
        Me.Key1TextBox = New System.Windows.Forms.TextBox()
        Me.Key2Label = New System.Windows.Forms.Label()
        Me.Key2TextBox = New System.Windows.Forms.TextBox()
        Me.Key3Label = New System.Windows.Forms.Label()
        Me.Key3TextBox = New System.Windows.Forms.TextBox()
        Me.Key4Label = New System.Windows.Forms.Label()
        Me.Key4TextBox = New System.Windows.Forms.TextBox()
        Me.Key5Label = New System.Windows.Forms.Label()
        Me.Key5TextBox = New System.Windows.Forms.TextBox()
        Me.Key6Label = New System.Windows.Forms.Label()
        Me.Key6TextBox = New System.Windows.Forms.TextBox()
        Me.KeyTranscriptCaption = New System.Windows.Forms.Label()
        Me.KeyTranscriptLabel = New System.Windows.Forms.Label()
        Me.LearnHotkeyButton = New System.Windows.Forms.Button()
        Me.TooltipCheckBox = New System.Windows.Forms.CheckBox()
        Me.AutoClipboardCheckBox = New System.Windows.Forms.CheckBox()
        Me.DirectToAppCheckBox = New System.Windows.Forms.CheckBox()
        Me.TranslateDictationCheckBox = New System.Windows.Forms.CheckBox()
        Me.ImprovePromptCheckBox = New System.Windows.Forms.CheckBox()
        Me.StartWindowsCheckBox = New System.Windows.Forms.CheckBox()
        Me.ColorsLabel = New System.Windows.Forms.Label()
        Me.PopColorButton = New System.Windows.Forms.Button()
        Me.PopTextColorButton = New System.Windows.Forms.Button()
        Me.PopLineColorButton = New System.Windows.Forms.Button()
        Me.RulesButton = New System.Windows.Forms.Button()
        Me.HistoryButton = New System.Windows.Forms.Button()
        Me.OK_Button = New System.Windows.Forms.Button()
        Me.Cancel_Button = New System.Windows.Forms.Button()
        Me.ColorDialog1 = New System.Windows.Forms.ColorDialog()
        Me.SuspendLayout()
        '
        'TextModelLabel
        '
        Me.TextModelLabel.Location = New System.Drawing.Point(16, 21)
        Me.TextModelLabel.Size = New System.Drawing.Size(180, 22)
        Me.TextModelLabel.Text = "Textmodell"
        Me.TextModelLabel.Name = "TextModelLabel"
        Me.TextModelLabel.TabIndex = 0
        '
        'TextModelCombo
        '
        Me.TextModelCombo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.TextModelCombo.FormattingEnabled = True
        Me.TextModelCombo.Location = New System.Drawing.Point(200, 18)
        Me.TextModelCombo.Size = New System.Drawing.Size(300, 24)
        Me.TextModelCombo.Name = "TextModelCombo"
        Me.TextModelCombo.TabIndex = 1
        '
        'TestTextModelButton
        '
        Me.TestTextModelButton.BackColor = System.Drawing.Color.FromArgb(CType(CType(60, Byte), Integer), CType(CType(60, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.TestTextModelButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.TestTextModelButton.ForeColor = System.Drawing.Color.PowderBlue
        Me.TestTextModelButton.Location = New System.Drawing.Point(512, 15)
        Me.TestTextModelButton.Size = New System.Drawing.Size(120, 30)
        Me.TestTextModelButton.Text = "Testen …"
        Me.TestTextModelButton.UseVisualStyleBackColor = False
        Me.TestTextModelButton.Name = "TestTextModelButton"
        Me.TestTextModelButton.TabIndex = 2
        '
        'TranscriptModelLabel
        '
        Me.TranscriptModelLabel.Location = New System.Drawing.Point(16, 59)
        Me.TranscriptModelLabel.Size = New System.Drawing.Size(180, 22)
        Me.TranscriptModelLabel.Text = "Transkriptionsmodell"
        Me.TranscriptModelLabel.Name = "TranscriptModelLabel"
        Me.TranscriptModelLabel.TabIndex = 3
        '
        'TranscriptModelCombo
        '
        Me.TranscriptModelCombo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.TranscriptModelCombo.FormattingEnabled = True
        Me.TranscriptModelCombo.Location = New System.Drawing.Point(200, 56)
        Me.TranscriptModelCombo.Size = New System.Drawing.Size(300, 24)
        Me.TranscriptModelCombo.Name = "TranscriptModelCombo"
        Me.TranscriptModelCombo.TabIndex = 4
        '
        'TestTranscriptModelButton
        '
        Me.TestTranscriptModelButton.BackColor = System.Drawing.Color.FromArgb(CType(CType(60, Byte), Integer), CType(CType(60, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.TestTranscriptModelButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.TestTranscriptModelButton.ForeColor = System.Drawing.Color.PowderBlue
        Me.TestTranscriptModelButton.Location = New System.Drawing.Point(512, 53)
        Me.TestTranscriptModelButton.Size = New System.Drawing.Size(120, 30)
        Me.TestTranscriptModelButton.Text = "Testen …"
        Me.TestTranscriptModelButton.UseVisualStyleBackColor = False
        Me.TestTranscriptModelButton.Name = "TestTranscriptModelButton"
        Me.TestTranscriptModelButton.TabIndex = 5
        '
        'CreativityLabel
        '
        Me.CreativityLabel.Location = New System.Drawing.Point(16, 97)
        Me.CreativityLabel.Size = New System.Drawing.Size(180, 22)
        Me.CreativityLabel.Text = "Kreativität (Verbessern)"
        Me.CreativityLabel.Name = "CreativityLabel"
        Me.CreativityLabel.TabIndex = 6
        '
        'CreativityCombo
        '
        Me.CreativityCombo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.CreativityCombo.FormattingEnabled = True
        Me.CreativityCombo.Items.AddRange(New Object() {"Konservativ Kreativ", "leicht Kreativ", "kreativ", "ideenreich und kreativ", "erfinderisch"})
        Me.CreativityCombo.Location = New System.Drawing.Point(200, 94)
        Me.CreativityCombo.Size = New System.Drawing.Size(300, 24)
        Me.CreativityCombo.Name = "CreativityCombo"
        Me.CreativityCombo.TabIndex = 7
        '
        'Language1Label
        '
        Me.Language1Label.Location = New System.Drawing.Point(16, 135)
        Me.Language1Label.Size = New System.Drawing.Size(180, 22)
        Me.Language1Label.Text = "Sprache 1"
        Me.Language1Label.Name = "Language1Label"
        Me.Language1Label.TabIndex = 8
        '
        'Language1Combo
        '
        Me.Language1Combo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDown
        Me.Language1Combo.FormattingEnabled = True
        Me.Language1Combo.Location = New System.Drawing.Point(200, 132)
        Me.Language1Combo.Size = New System.Drawing.Size(140, 24)
        Me.Language1Combo.Name = "Language1Combo"
        Me.Language1Combo.TabIndex = 9
        '
        'Language2Label
        '
        Me.Language2Label.Location = New System.Drawing.Point(360, 135)
        Me.Language2Label.Size = New System.Drawing.Size(80, 22)
        Me.Language2Label.Text = "Sprache 2"
        Me.Language2Label.Name = "Language2Label"
        Me.Language2Label.TabIndex = 10
        '
        'Language2Combo
        '
        Me.Language2Combo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDown
        Me.Language2Combo.FormattingEnabled = True
        Me.Language2Combo.Location = New System.Drawing.Point(440, 132)
        Me.Language2Combo.Size = New System.Drawing.Size(140, 24)
        Me.Language2Combo.Name = "Language2Combo"
        Me.Language2Combo.TabIndex = 11
        '
        'KeysLabel
        '
        Me.KeysLabel.Location = New System.Drawing.Point(16, 176)
        Me.KeysLabel.Size = New System.Drawing.Size(300, 22)
        Me.KeysLabel.Text = "Tasten mit Strg+Umschalt:"
        Me.KeysLabel.Name = "KeysLabel"
        Me.KeysLabel.TabIndex = 12
        '
        'Key1Label
        '
        Me.Key1Label.Location = New System.Drawing.Point(16, 207)
        Me.Key1Label.Size = New System.Drawing.Size(110, 22)
        Me.Key1Label.Text = "Korrigieren"
        Me.Key1Label.Name = "Key1Label"
        Me.Key1Label.TabIndex = 13
        '
        'Key1TextBox
        '
        Me.Key1TextBox.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        Me.Key1TextBox.Location = New System.Drawing.Point(136, 204)
        Me.Key1TextBox.MaxLength = 1
        Me.Key1TextBox.Size = New System.Drawing.Size(36, 24)
        Me.Key1TextBox.Name = "Key1TextBox"
        Me.Key1TextBox.TabIndex = 14
        '
        'Key2Label
        '
        Me.Key2Label.Location = New System.Drawing.Point(216, 207)
        Me.Key2Label.Size = New System.Drawing.Size(110, 22)
        Me.Key2Label.Text = "Verbessern"
        Me.Key2Label.Name = "Key2Label"
        Me.Key2Label.TabIndex = 15
        '
        'Key2TextBox
        '
        Me.Key2TextBox.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        Me.Key2TextBox.Location = New System.Drawing.Point(336, 204)
        Me.Key2TextBox.MaxLength = 1
        Me.Key2TextBox.Size = New System.Drawing.Size(36, 24)
        Me.Key2TextBox.Name = "Key2TextBox"
        Me.Key2TextBox.TabIndex = 16
        '
        'Key3Label
        '
        Me.Key3Label.Location = New System.Drawing.Point(416, 207)
        Me.Key3Label.Size = New System.Drawing.Size(110, 22)
        Me.Key3Label.Text = "Sprache 1"
        Me.Key3Label.Name = "Key3Label"
        Me.Key3Label.TabIndex = 17
        '
        'Key3TextBox
        '
        Me.Key3TextBox.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        Me.Key3TextBox.Location = New System.Drawing.Point(536, 204)
        Me.Key3TextBox.MaxLength = 1
        Me.Key3TextBox.Size = New System.Drawing.Size(36, 24)
        Me.Key3TextBox.Name = "Key3TextBox"
        Me.Key3TextBox.TabIndex = 18
        '
        'Key4Label
        '
        Me.Key4Label.Location = New System.Drawing.Point(16, 241)
        Me.Key4Label.Size = New System.Drawing.Size(110, 22)
        Me.Key4Label.Text = "Sprache 2"
        Me.Key4Label.Name = "Key4Label"
        Me.Key4Label.TabIndex = 19
        '
        'Key4TextBox
        '
        Me.Key4TextBox.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        Me.Key4TextBox.Location = New System.Drawing.Point(136, 238)
        Me.Key4TextBox.MaxLength = 1
        Me.Key4TextBox.Size = New System.Drawing.Size(36, 24)
        Me.Key4TextBox.Name = "Key4TextBox"
        Me.Key4TextBox.TabIndex = 20
        '
        'Key5Label
        '
        Me.Key5Label.Location = New System.Drawing.Point(216, 241)
        Me.Key5Label.Size = New System.Drawing.Size(110, 22)
        Me.Key5Label.Text = "Chat"
        Me.Key5Label.Name = "Key5Label"
        Me.Key5Label.TabIndex = 21
        '
        'Key5TextBox
        '
        Me.Key5TextBox.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        Me.Key5TextBox.Location = New System.Drawing.Point(336, 238)
        Me.Key5TextBox.MaxLength = 1
        Me.Key5TextBox.Size = New System.Drawing.Size(36, 24)
        Me.Key5TextBox.Name = "Key5TextBox"
        Me.Key5TextBox.TabIndex = 22
        '
        'Key6Label
        '
        Me.Key6Label.Location = New System.Drawing.Point(416, 241)
        Me.Key6Label.Size = New System.Drawing.Size(110, 22)
        Me.Key6Label.Text = "Sprachbox"
        Me.Key6Label.Name = "Key6Label"
        Me.Key6Label.TabIndex = 23
        '
        'Key6TextBox
        '
        Me.Key6TextBox.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        Me.Key6TextBox.Location = New System.Drawing.Point(536, 238)
        Me.Key6TextBox.MaxLength = 1
        Me.Key6TextBox.Size = New System.Drawing.Size(36, 24)
        Me.Key6TextBox.Name = "Key6TextBox"
        Me.Key6TextBox.TabIndex = 24
        '
        'KeyTranscriptCaption
        '
        Me.KeyTranscriptCaption.Location = New System.Drawing.Point(16, 283)
        Me.KeyTranscriptCaption.Size = New System.Drawing.Size(180, 22)
        Me.KeyTranscriptCaption.Text = "Aufnahmetaste (AI-TRANSCRIPT)"
        Me.KeyTranscriptCaption.Name = "KeyTranscriptCaption"
        Me.KeyTranscriptCaption.TabIndex = 25
        '
        'KeyTranscriptLabel
        '
        Me.KeyTranscriptLabel.Location = New System.Drawing.Point(200, 283)
        Me.KeyTranscriptLabel.Size = New System.Drawing.Size(140, 22)
        Me.KeyTranscriptLabel.Text = "F11"
        Me.KeyTranscriptLabel.ForeColor = System.Drawing.Color.PowderBlue
        Me.KeyTranscriptLabel.Name = "KeyTranscriptLabel"
        Me.KeyTranscriptLabel.TabIndex = 26
        '
        'LearnHotkeyButton
        '
        Me.LearnHotkeyButton.BackColor = System.Drawing.Color.FromArgb(CType(CType(60, Byte), Integer), CType(CType(60, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.LearnHotkeyButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.LearnHotkeyButton.ForeColor = System.Drawing.Color.PowderBlue
        Me.LearnHotkeyButton.Location = New System.Drawing.Point(360, 277)
        Me.LearnHotkeyButton.Size = New System.Drawing.Size(120, 30)
        Me.LearnHotkeyButton.Text = "Lernen …"
        Me.LearnHotkeyButton.UseVisualStyleBackColor = False
        Me.LearnHotkeyButton.Name = "LearnHotkeyButton"
        Me.LearnHotkeyButton.TabIndex = 27
        '
        'TooltipCheckBox
        '
        Me.TooltipCheckBox.Location = New System.Drawing.Point(16, 322)
        Me.TooltipCheckBox.Size = New System.Drawing.Size(300, 24)
        Me.TooltipCheckBox.Text = "Antwort im Fenster anzeigen"
        Me.TooltipCheckBox.UseVisualStyleBackColor = True
        Me.TooltipCheckBox.Name = "TooltipCheckBox"
        Me.TooltipCheckBox.TabIndex = 28
        '
        'AutoClipboardCheckBox
        '
        Me.AutoClipboardCheckBox.Location = New System.Drawing.Point(326, 322)
        Me.AutoClipboardCheckBox.Size = New System.Drawing.Size(300, 24)
        Me.AutoClipboardCheckBox.Text = "Antwort in die Zwischenablage"
        Me.AutoClipboardCheckBox.UseVisualStyleBackColor = True
        Me.AutoClipboardCheckBox.Name = "AutoClipboardCheckBox"
        Me.AutoClipboardCheckBox.TabIndex = 29
        '
        'DirectToAppCheckBox
        '
        Me.DirectToAppCheckBox.Location = New System.Drawing.Point(16, 350)
        Me.DirectToAppCheckBox.Size = New System.Drawing.Size(300, 24)
        Me.DirectToAppCheckBox.Text = "Antwort direkt in die Anwendung einfügen"
        Me.DirectToAppCheckBox.UseVisualStyleBackColor = True
        Me.DirectToAppCheckBox.Name = "DirectToAppCheckBox"
        Me.DirectToAppCheckBox.TabIndex = 30
        '
        'TranslateDictationCheckBox
        '
        Me.TranslateDictationCheckBox.Location = New System.Drawing.Point(326, 350)
        Me.TranslateDictationCheckBox.Size = New System.Drawing.Size(300, 24)
        Me.TranslateDictationCheckBox.Text = "Diktat in Sprache 1 übersetzen"
        Me.TranslateDictationCheckBox.UseVisualStyleBackColor = True
        Me.TranslateDictationCheckBox.Name = "TranslateDictationCheckBox"
        Me.TranslateDictationCheckBox.TabIndex = 31
        '
        'ImprovePromptCheckBox
        '
        Me.ImprovePromptCheckBox.Location = New System.Drawing.Point(16, 378)
        Me.ImprovePromptCheckBox.Size = New System.Drawing.Size(300, 24)
        Me.ImprovePromptCheckBox.Text = "Verbessern-Taste nimmt eine Frage auf"
        Me.ImprovePromptCheckBox.UseVisualStyleBackColor = True
        Me.ImprovePromptCheckBox.Name = "ImprovePromptCheckBox"
        Me.ImprovePromptCheckBox.TabIndex = 32
        '
        'StartWindowsCheckBox
        '
        Me.StartWindowsCheckBox.Location = New System.Drawing.Point(326, 378)
        Me.StartWindowsCheckBox.Size = New System.Drawing.Size(300, 24)
        Me.StartWindowsCheckBox.Text = "Mit Windows starten"
        Me.StartWindowsCheckBox.UseVisualStyleBackColor = True
        Me.StartWindowsCheckBox.Name = "StartWindowsCheckBox"
        Me.StartWindowsCheckBox.TabIndex = 33
        '
        'ColorsLabel
        '
        Me.ColorsLabel.Location = New System.Drawing.Point(16, 417)
        Me.ColorsLabel.Size = New System.Drawing.Size(120, 22)
        Me.ColorsLabel.Text = "Antwortfenster:"
        Me.ColorsLabel.Name = "ColorsLabel"
        Me.ColorsLabel.TabIndex = 34
        '
        'PopColorButton
        '
        Me.PopColorButton.BackColor = System.Drawing.Color.FromArgb(CType(CType(60, Byte), Integer), CType(CType(60, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.PopColorButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.PopColorButton.ForeColor = System.Drawing.Color.PowderBlue
        Me.PopColorButton.Location = New System.Drawing.Point(140, 411)
        Me.PopColorButton.Size = New System.Drawing.Size(120, 30)
        Me.PopColorButton.Text = "Hintergrund"
        Me.PopColorButton.UseVisualStyleBackColor = False
        Me.PopColorButton.Name = "PopColorButton"
        Me.PopColorButton.TabIndex = 35
        '
        'PopTextColorButton
        '
        Me.PopTextColorButton.BackColor = System.Drawing.Color.FromArgb(CType(CType(60, Byte), Integer), CType(CType(60, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.PopTextColorButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.PopTextColorButton.ForeColor = System.Drawing.Color.PowderBlue
        Me.PopTextColorButton.Location = New System.Drawing.Point(270, 411)
        Me.PopTextColorButton.Size = New System.Drawing.Size(120, 30)
        Me.PopTextColorButton.Text = "Text"
        Me.PopTextColorButton.UseVisualStyleBackColor = False
        Me.PopTextColorButton.Name = "PopTextColorButton"
        Me.PopTextColorButton.TabIndex = 36
        '
        'PopLineColorButton
        '
        Me.PopLineColorButton.BackColor = System.Drawing.Color.FromArgb(CType(CType(60, Byte), Integer), CType(CType(60, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.PopLineColorButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.PopLineColorButton.ForeColor = System.Drawing.Color.PowderBlue
        Me.PopLineColorButton.Location = New System.Drawing.Point(400, 411)
        Me.PopLineColorButton.Size = New System.Drawing.Size(120, 30)
        Me.PopLineColorButton.Text = "Rahmen"
        Me.PopLineColorButton.UseVisualStyleBackColor = False
        Me.PopLineColorButton.Name = "PopLineColorButton"
        Me.PopLineColorButton.TabIndex = 37
        '
        'RulesButton
        '
        Me.RulesButton.BackColor = System.Drawing.Color.FromArgb(CType(CType(60, Byte), Integer), CType(CType(60, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.RulesButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.RulesButton.ForeColor = System.Drawing.Color.PowderBlue
        Me.RulesButton.Location = New System.Drawing.Point(16, 462)
        Me.RulesButton.Size = New System.Drawing.Size(200, 30)
        Me.RulesButton.Text = "Transkript-Korrekturen …"
        Me.RulesButton.UseVisualStyleBackColor = False
        Me.RulesButton.Name = "RulesButton"
        Me.RulesButton.TabIndex = 38
        '
        'HistoryButton
        '
        Me.HistoryButton.BackColor = System.Drawing.Color.FromArgb(CType(CType(60, Byte), Integer), CType(CType(60, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.HistoryButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.HistoryButton.ForeColor = System.Drawing.Color.PowderBlue
        Me.HistoryButton.Location = New System.Drawing.Point(226, 462)
        Me.HistoryButton.Size = New System.Drawing.Size(160, 30)
        Me.HistoryButton.Text = "Diktatverlauf …"
        Me.HistoryButton.UseVisualStyleBackColor = False
        Me.HistoryButton.Name = "HistoryButton"
        Me.HistoryButton.TabIndex = 39
        '
        'OK_Button
        '
        Me.OK_Button.BackColor = System.Drawing.Color.FromArgb(CType(CType(60, Byte), Integer), CType(CType(60, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.OK_Button.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.OK_Button.ForeColor = System.Drawing.Color.PowderBlue
        Me.OK_Button.Location = New System.Drawing.Point(440, 462)
        Me.OK_Button.Size = New System.Drawing.Size(80, 30)
        Me.OK_Button.Text = "OK"
        Me.OK_Button.UseVisualStyleBackColor = False
        Me.OK_Button.Name = "OK_Button"
        Me.OK_Button.TabIndex = 40
        '
        'Cancel_Button
        '
        Me.Cancel_Button.BackColor = System.Drawing.Color.FromArgb(CType(CType(60, Byte), Integer), CType(CType(60, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.Cancel_Button.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.Cancel_Button.ForeColor = System.Drawing.Color.PowderBlue
        Me.Cancel_Button.Location = New System.Drawing.Point(530, 462)
        Me.Cancel_Button.Size = New System.Drawing.Size(100, 30)
        Me.Cancel_Button.Text = "Abbrechen"
        Me.Cancel_Button.UseVisualStyleBackColor = False
        Me.Cancel_Button.Name = "Cancel_Button"
        Me.Cancel_Button.TabIndex = 41
        '
        'AIHotkeyCFG
        '
        Me.AcceptButton = Me.OK_Button
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(60, Byte), Integer), CType(CType(60, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.CancelButton = Me.Cancel_Button
        Me.ClientSize = New System.Drawing.Size(650, 508)
        Me.Controls.Add(Me.Cancel_Button)
        Me.Controls.Add(Me.OK_Button)
        Me.Controls.Add(Me.HistoryButton)
        Me.Controls.Add(Me.RulesButton)
        Me.Controls.Add(Me.PopLineColorButton)
        Me.Controls.Add(Me.PopTextColorButton)
        Me.Controls.Add(Me.PopColorButton)
        Me.Controls.Add(Me.ColorsLabel)
        Me.Controls.Add(Me.StartWindowsCheckBox)
        Me.Controls.Add(Me.ImprovePromptCheckBox)
        Me.Controls.Add(Me.TranslateDictationCheckBox)
        Me.Controls.Add(Me.DirectToAppCheckBox)
        Me.Controls.Add(Me.AutoClipboardCheckBox)
        Me.Controls.Add(Me.TooltipCheckBox)
        Me.Controls.Add(Me.LearnHotkeyButton)
        Me.Controls.Add(Me.KeyTranscriptLabel)
        Me.Controls.Add(Me.KeyTranscriptCaption)
        Me.Controls.Add(Me.Key6TextBox)
        Me.Controls.Add(Me.Key6Label)
        Me.Controls.Add(Me.Key5TextBox)
        Me.Controls.Add(Me.Key5Label)
        Me.Controls.Add(Me.Key4TextBox)
        Me.Controls.Add(Me.Key4Label)
        Me.Controls.Add(Me.Key3TextBox)
        Me.Controls.Add(Me.Key3Label)
        Me.Controls.Add(Me.Key2TextBox)
        Me.Controls.Add(Me.Key2Label)
        Me.Controls.Add(Me.Key1TextBox)
        Me.Controls.Add(Me.Key1Label)
        Me.Controls.Add(Me.KeysLabel)
        Me.Controls.Add(Me.Language2Combo)
        Me.Controls.Add(Me.Language2Label)
        Me.Controls.Add(Me.Language1Combo)
        Me.Controls.Add(Me.Language1Label)
        Me.Controls.Add(Me.CreativityCombo)
        Me.Controls.Add(Me.CreativityLabel)
        Me.Controls.Add(Me.TestTranscriptModelButton)
        Me.Controls.Add(Me.TranscriptModelCombo)
        Me.Controls.Add(Me.TranscriptModelLabel)
        Me.Controls.Add(Me.TestTextModelButton)
        Me.Controls.Add(Me.TextModelCombo)
        Me.Controls.Add(Me.TextModelLabel)
        Me.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "AIHotkeyCFG"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "AI-Hotkey Einstellungen"
        Me.TopMost = True
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents TextModelLabel As Label
    Friend WithEvents TextModelCombo As ComboBox
    Friend WithEvents TestTextModelButton As Button
    Friend WithEvents TranscriptModelLabel As Label
    Friend WithEvents TranscriptModelCombo As ComboBox
    Friend WithEvents TestTranscriptModelButton As Button
    Friend WithEvents CreativityLabel As Label
    Friend WithEvents CreativityCombo As ComboBox
    Friend WithEvents Language1Label As Label
    Friend WithEvents Language1Combo As ComboBox
    Friend WithEvents Language2Label As Label
    Friend WithEvents Language2Combo As ComboBox
    Friend WithEvents KeysLabel As Label
    Friend WithEvents Key1Label As Label
    Friend WithEvents Key1TextBox As TextBox
    Friend WithEvents Key2Label As Label
    Friend WithEvents Key2TextBox As TextBox
    Friend WithEvents Key3Label As Label
    Friend WithEvents Key3TextBox As TextBox
    Friend WithEvents Key4Label As Label
    Friend WithEvents Key4TextBox As TextBox
    Friend WithEvents Key5Label As Label
    Friend WithEvents Key5TextBox As TextBox
    Friend WithEvents Key6Label As Label
    Friend WithEvents Key6TextBox As TextBox
    Friend WithEvents KeyTranscriptCaption As Label
    Friend WithEvents KeyTranscriptLabel As Label
    Friend WithEvents LearnHotkeyButton As Button
    Friend WithEvents TooltipCheckBox As CheckBox
    Friend WithEvents AutoClipboardCheckBox As CheckBox
    Friend WithEvents DirectToAppCheckBox As CheckBox
    Friend WithEvents TranslateDictationCheckBox As CheckBox
    Friend WithEvents ImprovePromptCheckBox As CheckBox
    Friend WithEvents StartWindowsCheckBox As CheckBox
    Friend WithEvents ColorsLabel As Label
    Friend WithEvents PopColorButton As Button
    Friend WithEvents PopTextColorButton As Button
    Friend WithEvents PopLineColorButton As Button
    Friend WithEvents RulesButton As Button
    Friend WithEvents HistoryButton As Button
    Friend WithEvents OK_Button As Button
    Friend WithEvents Cancel_Button As Button
    Friend WithEvents ColorDialog1 As ColorDialog
End Class
End Namespace
