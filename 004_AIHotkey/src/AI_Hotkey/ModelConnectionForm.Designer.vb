Namespace AI_Hotkey
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class ModelConnectionForm
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing Then
                _closing = True
                If _cancellation IsNot Nothing Then _cancellation.Cancel()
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
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        DetailsTextBox = New TextBox()
        StatusLabel = New Label()
        NoticeLabel = New Label()
        CloseTestButton = New Button()
        SuspendLayout()
        ' 
        ' DetailsTextBox
        ' 
        DetailsTextBox.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        DetailsTextBox.BackColor = Color.FromArgb(CByte(45), CByte(45), CByte(48))
        DetailsTextBox.BorderStyle = BorderStyle.FixedSingle
        DetailsTextBox.ForeColor = Color.Gainsboro
        DetailsTextBox.Location = New Point(16, 16)
        DetailsTextBox.Multiline = True
        DetailsTextBox.Name = "DetailsTextBox"
        DetailsTextBox.ReadOnly = True
        DetailsTextBox.ScrollBars = ScrollBars.Vertical
        DetailsTextBox.Size = New Size(648, 310)
        DetailsTextBox.TabIndex = 0
        ' 
        ' StatusLabel
        ' 
        StatusLabel.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        StatusLabel.ForeColor = Color.PowderBlue
        StatusLabel.Location = New Point(16, 340)
        StatusLabel.Name = "StatusLabel"
        StatusLabel.Size = New Size(648, 84)
        StatusLabel.TabIndex = 1
        StatusLabel.Text = "Verbindung wird geprüft … (maximal 30 Sekunden)"
        ' 
        ' NoticeLabel
        ' 
        NoticeLabel.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        NoticeLabel.ForeColor = Color.Silver
        NoticeLabel.Location = New Point(16, 432)
        NoticeLabel.Name = "NoticeLabel"
        NoticeLabel.Size = New Size(508, 48)
        NoticeLabel.TabIndex = 2
        NoticeLabel.Text = "Echte Testanfrage: Bei externen Anbietern können geringe Nutzungskosten entstehen."
        ' 
        ' CloseTestButton
        ' 
        CloseTestButton.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        CloseTestButton.BackColor = Color.FromArgb(CByte(60), CByte(60), CByte(64))
        CloseTestButton.DialogResult = DialogResult.Cancel
        CloseTestButton.FlatStyle = FlatStyle.Flat
        CloseTestButton.ForeColor = Color.White
        CloseTestButton.Location = New Point(540, 438)
        CloseTestButton.Name = "CloseTestButton"
        CloseTestButton.Size = New Size(124, 34)
        CloseTestButton.TabIndex = 3
        CloseTestButton.Text = "Abbrechen"
        CloseTestButton.UseVisualStyleBackColor = False
        ' 
        ' ModelConnectionForm
        ' 
        AutoScaleDimensions = New SizeF(7F, 17F)
        AutoScaleMode = AutoScaleMode.Font
        BackColor = Color.FromArgb(CByte(37), CByte(37), CByte(38))
        CancelButton = CloseTestButton
        ClientSize = New Size(680, 492)
        Controls.Add(CloseTestButton)
        Controls.Add(NoticeLabel)
        Controls.Add(StatusLabel)
        Controls.Add(DetailsTextBox)
        Font = New Font("Segoe UI", 9.75F)
        ForeColor = Color.Gainsboro
        MinimizeBox = False
        MinimumSize = New Size(580, 440)
        Name = "ModelConnectionForm"
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        Text = "Modellkonfiguration und Verbindungstest"
        ResumeLayout(False)
        PerformLayout()
    End Sub
    Friend WithEvents DetailsTextBox As TextBox
    Friend WithEvents StatusLabel As Label
    Friend WithEvents NoticeLabel As Label
    Friend WithEvents CloseTestButton As Button

End Class
End Namespace
