Namespace AI_Hotkey
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SpeechRuleCaptureForm
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing Then
                DisposeCapture()
                If components IsNot Nothing Then
                    components.Dispose()
                End If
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
        Me.MainLayout = New System.Windows.Forms.TableLayoutPanel()
        Me.TitleLabel = New System.Windows.Forms.Label()
        Me.ModelLabel = New System.Windows.Forms.Label()
        Me.InstructionLabel = New System.Windows.Forms.Label()
        Me.StatusLabel = New System.Windows.Forms.Label()
        Me.ResultGroup = New System.Windows.Forms.GroupBox()
        Me.RecognizedTextBox = New System.Windows.Forms.TextBox()
        Me.ButtonLayout = New System.Windows.Forms.FlowLayoutPanel()
        Me.CancelSpeechButton = New System.Windows.Forms.Button()
        Me.AcceptSpeechButton = New System.Windows.Forms.Button()
        Me.RecordAgainButton = New System.Windows.Forms.Button()
        Me.StopRecordingButton = New System.Windows.Forms.Button()
        Me.MainLayout.SuspendLayout()
        Me.ResultGroup.SuspendLayout()
        Me.ButtonLayout.SuspendLayout()
        Me.SuspendLayout()
        '
        'MainLayout
        '
        Me.MainLayout.ColumnCount = 1
        Me.MainLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.MainLayout.Controls.Add(Me.TitleLabel, 0, 0)
        Me.MainLayout.Controls.Add(Me.ModelLabel, 0, 1)
        Me.MainLayout.Controls.Add(Me.InstructionLabel, 0, 2)
        Me.MainLayout.Controls.Add(Me.StatusLabel, 0, 3)
        Me.MainLayout.Controls.Add(Me.ResultGroup, 0, 4)
        Me.MainLayout.Controls.Add(Me.ButtonLayout, 0, 5)
        Me.MainLayout.Dock = System.Windows.Forms.DockStyle.Fill
        Me.MainLayout.Location = New System.Drawing.Point(12, 12)
        Me.MainLayout.Name = "MainLayout"
        Me.MainLayout.RowCount = 6
        Me.MainLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 34.0!))
        Me.MainLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 30.0!))
        Me.MainLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 68.0!))
        Me.MainLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 72.0!))
        Me.MainLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.MainLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 42.0!))
        Me.MainLayout.Size = New System.Drawing.Size(760, 457)
        Me.MainLayout.TabIndex = 0
        '
        'TitleLabel
        '
        Me.TitleLabel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TitleLabel.Font = New System.Drawing.Font("Segoe UI", 13.0!, System.Drawing.FontStyle.Bold)
        Me.TitleLabel.ForeColor = System.Drawing.Color.LightSkyBlue
        Me.TitleLabel.Location = New System.Drawing.Point(3, 0)
        Me.TitleLabel.Name = "TitleLabel"
        Me.TitleLabel.Size = New System.Drawing.Size(754, 34)
        Me.TitleLabel.TabIndex = 0
        Me.TitleLabel.Text = "Sprachbefehl sprechen"
        Me.TitleLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'ModelLabel
        '
        Me.ModelLabel.AutoEllipsis = True
        Me.ModelLabel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ModelLabel.Location = New System.Drawing.Point(3, 34)
        Me.ModelLabel.Name = "ModelLabel"
        Me.ModelLabel.Size = New System.Drawing.Size(754, 30)
        Me.ModelLabel.TabIndex = 1
        Me.ModelLabel.Text = "Transkriptionsmodell: wird aus den Einstellungen übernommen"
        Me.ModelLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'InstructionLabel
        '
        Me.InstructionLabel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.InstructionLabel.Location = New System.Drawing.Point(3, 64)
        Me.InstructionLabel.Name = "InstructionLabel"
        Me.InstructionLabel.Size = New System.Drawing.Size(754, 68)
        Me.InstructionLabel.TabIndex = 2
        Me.InstructionLabel.Text = "Starten und beenden Sie jede Aufnahme mit der zugewiesenen Taste oder den Aufnahme" & _
            "buttons. Erkannte Befehle werden mit ';' gesammelt."
        Me.InstructionLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'StatusLabel
        '
        Me.StatusLabel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.StatusLabel.Location = New System.Drawing.Point(3, 132)
        Me.StatusLabel.Name = "StatusLabel"
        Me.StatusLabel.Size = New System.Drawing.Size(754, 72)
        Me.StatusLabel.TabIndex = 3
        Me.StatusLabel.Text = "Bereit. Starten Sie eine Aufnahme mit der zugewiesenen Taste oder dem Aufnahmebutt" & _
            "on."
        Me.StatusLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'ResultGroup
        '
        Me.ResultGroup.Controls.Add(Me.RecognizedTextBox)
        Me.ResultGroup.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ResultGroup.ForeColor = System.Drawing.Color.Gainsboro
        Me.ResultGroup.Location = New System.Drawing.Point(3, 207)
        Me.ResultGroup.Name = "ResultGroup"
        Me.ResultGroup.Padding = New System.Windows.Forms.Padding(8)
        Me.ResultGroup.Size = New System.Drawing.Size(754, 205)
        Me.ResultGroup.TabIndex = 4
        Me.ResultGroup.TabStop = False
        Me.ResultGroup.Text = "Erkannte Befehle / Varianten (; getrennt, ohne Befehlsausführung)"
        '
        'RecognizedTextBox
        '
        Me.RecognizedTextBox.AccessibleName = "Erkannter Originaltext"
        Me.RecognizedTextBox.BackColor = System.Drawing.Color.FromArgb(CType(CType(45, Byte), Integer), CType(CType(45, Byte), Integer), CType(CType(48, Byte), Integer))
        Me.RecognizedTextBox.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.RecognizedTextBox.Dock = System.Windows.Forms.DockStyle.Fill
        Me.RecognizedTextBox.ForeColor = System.Drawing.Color.Gainsboro
        Me.RecognizedTextBox.Location = New System.Drawing.Point(8, 24)
        Me.RecognizedTextBox.Multiline = True
        Me.RecognizedTextBox.Name = "RecognizedTextBox"
        Me.RecognizedTextBox.ReadOnly = True
        Me.RecognizedTextBox.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.RecognizedTextBox.Size = New System.Drawing.Size(738, 173)
        Me.RecognizedTextBox.TabIndex = 0
        '
        'ButtonLayout
        '
        Me.ButtonLayout.Controls.Add(Me.CancelSpeechButton)
        Me.ButtonLayout.Controls.Add(Me.AcceptSpeechButton)
        Me.ButtonLayout.Controls.Add(Me.RecordAgainButton)
        Me.ButtonLayout.Controls.Add(Me.StopRecordingButton)
        Me.ButtonLayout.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ButtonLayout.FlowDirection = System.Windows.Forms.FlowDirection.RightToLeft
        Me.ButtonLayout.Location = New System.Drawing.Point(3, 418)
        Me.ButtonLayout.Name = "ButtonLayout"
        Me.ButtonLayout.Size = New System.Drawing.Size(754, 36)
        Me.ButtonLayout.TabIndex = 5
        Me.ButtonLayout.WrapContents = False
        '
        'CancelSpeechButton
        '
        Me.CancelSpeechButton.BackColor = System.Drawing.Color.FromArgb(CType(CType(60, Byte), Integer), CType(CType(60, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.CancelSpeechButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CancelSpeechButton.ForeColor = System.Drawing.Color.PowderBlue
        Me.CancelSpeechButton.Location = New System.Drawing.Point(639, 3)
        Me.CancelSpeechButton.Name = "CancelSpeechButton"
        Me.CancelSpeechButton.Size = New System.Drawing.Size(112, 30)
        Me.CancelSpeechButton.TabIndex = 3
        Me.CancelSpeechButton.Text = "Abbrechen"
        Me.CancelSpeechButton.UseVisualStyleBackColor = False
        '
        'AcceptSpeechButton
        '
        Me.AcceptSpeechButton.BackColor = System.Drawing.Color.FromArgb(CType(CType(60, Byte), Integer), CType(CType(60, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.AcceptSpeechButton.Enabled = False
        Me.AcceptSpeechButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.AcceptSpeechButton.ForeColor = System.Drawing.Color.PowderBlue
        Me.AcceptSpeechButton.Location = New System.Drawing.Point(513, 3)
        Me.AcceptSpeechButton.Name = "AcceptSpeechButton"
        Me.AcceptSpeechButton.Size = New System.Drawing.Size(120, 30)
        Me.AcceptSpeechButton.TabIndex = 2
        Me.AcceptSpeechButton.Text = "Übernehmen"
        Me.AcceptSpeechButton.UseVisualStyleBackColor = False
        '
        'RecordAgainButton
        '
        Me.RecordAgainButton.BackColor = System.Drawing.Color.FromArgb(CType(CType(60, Byte), Integer), CType(CType(60, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.RecordAgainButton.Enabled = False
        Me.RecordAgainButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.RecordAgainButton.ForeColor = System.Drawing.Color.PowderBlue
        Me.RecordAgainButton.Location = New System.Drawing.Point(367, 3)
        Me.RecordAgainButton.Name = "RecordAgainButton"
        Me.RecordAgainButton.Size = New System.Drawing.Size(140, 30)
        Me.RecordAgainButton.TabIndex = 1
        Me.RecordAgainButton.Text = "Aufnahme starten"
        Me.RecordAgainButton.UseVisualStyleBackColor = False
        '
        'StopRecordingButton
        '
        Me.StopRecordingButton.BackColor = System.Drawing.Color.FromArgb(CType(CType(60, Byte), Integer), CType(CType(60, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.StopRecordingButton.Enabled = False
        Me.StopRecordingButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.StopRecordingButton.ForeColor = System.Drawing.Color.PowderBlue
        Me.StopRecordingButton.Location = New System.Drawing.Point(191, 3)
        Me.StopRecordingButton.Name = "StopRecordingButton"
        Me.StopRecordingButton.Size = New System.Drawing.Size(170, 30)
        Me.StopRecordingButton.TabIndex = 0
        Me.StopRecordingButton.Text = "Aufnahme beenden"
        Me.StopRecordingButton.UseVisualStyleBackColor = False
        '
        'SpeechRuleCaptureForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(40, Byte), Integer), CType(CType(40, Byte), Integer), CType(CType(43, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(784, 481)
        Me.Controls.Add(Me.MainLayout)
        Me.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ForeColor = System.Drawing.Color.Gainsboro
        Me.MinimumSize = New System.Drawing.Size(720, 430)
        Me.Name = "SpeechRuleCaptureForm"
        Me.Padding = New System.Windows.Forms.Padding(12)
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Sprachbefehl sprechen"
        Me.MainLayout.ResumeLayout(False)
        Me.ResultGroup.ResumeLayout(False)
        Me.ResultGroup.PerformLayout()
        Me.ButtonLayout.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents MainLayout As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents TitleLabel As System.Windows.Forms.Label
    Friend WithEvents ModelLabel As System.Windows.Forms.Label
    Friend WithEvents InstructionLabel As System.Windows.Forms.Label
    Friend WithEvents StatusLabel As System.Windows.Forms.Label
    Friend WithEvents ResultGroup As System.Windows.Forms.GroupBox
    Friend WithEvents RecognizedTextBox As System.Windows.Forms.TextBox
    Friend WithEvents ButtonLayout As System.Windows.Forms.FlowLayoutPanel
    Friend WithEvents CancelSpeechButton As System.Windows.Forms.Button
    Friend WithEvents AcceptSpeechButton As System.Windows.Forms.Button
    Friend WithEvents RecordAgainButton As System.Windows.Forms.Button
    Friend WithEvents StopRecordingButton As System.Windows.Forms.Button
End Class
End Namespace
