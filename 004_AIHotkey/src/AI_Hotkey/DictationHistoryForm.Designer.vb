Namespace AI_Hotkey
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DictationHistoryForm
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing Then
                CancelPendingReplay()
                If components IsNot Nothing Then components.Dispose()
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(DictationHistoryForm))
        Dim dataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim dataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim dataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.MainLayout = New System.Windows.Forms.TableLayoutPanel()
        Me.NoticeLabel = New System.Windows.Forms.Label()
        Me.CachePathLabel = New System.Windows.Forms.Label()
        Me.ModelLayout = New System.Windows.Forms.TableLayoutPanel()
        Me.TranscriptionModelLabel = New System.Windows.Forms.Label()
        Me.TextModelLabel = New System.Windows.Forms.Label()
        Me.ModeLabel = New System.Windows.Forms.Label()
        Me.TranscriptionModelCombo = New System.Windows.Forms.ComboBox()
        Me.TextModelCombo = New System.Windows.Forms.ComboBox()
        Me.ModeCombo = New System.Windows.Forms.ComboBox()
        Me.LanguageLabel = New System.Windows.Forms.Label()
        Me.ModeHintLabel = New System.Windows.Forms.Label()
        Me.ContentSplit = New System.Windows.Forms.SplitContainer()
        Me.EntriesGrid = New System.Windows.Forms.DataGridView()
        Me.TimeColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.ModeColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DurationColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.StatusColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.TextSplit = New System.Windows.Forms.SplitContainer()
        Me.TranscriptGroup = New System.Windows.Forms.GroupBox()
        Me.TranscriptTextBox = New System.Windows.Forms.TextBox()
        Me.CopyTranscriptButton = New System.Windows.Forms.Button()
        Me.ResultGroup = New System.Windows.Forms.GroupBox()
        Me.ResultTextBox = New System.Windows.Forms.TextBox()
        Me.CopyResultButton = New System.Windows.Forms.Button()
        Me.StatusTextBox = New System.Windows.Forms.TextBox()
        Me.ButtonLayout = New System.Windows.Forms.FlowLayoutPanel()
        Me.CloseHistoryButton = New System.Windows.Forms.Button()
        Me.AbortButton = New System.Windows.Forms.Button()
        Me.ReplayButton = New System.Windows.Forms.Button()
        Me.RefreshButton = New System.Windows.Forms.Button()
        Me.OpenAudioButton = New System.Windows.Forms.Button()
        Me.OpenCacheButton = New System.Windows.Forms.Button()
        Me.HistoryToolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.MainLayout.SuspendLayout
        Me.ModelLayout.SuspendLayout
        CType(Me.ContentSplit,System.ComponentModel.ISupportInitialize).BeginInit
        Me.ContentSplit.Panel1.SuspendLayout
        Me.ContentSplit.Panel2.SuspendLayout
        Me.ContentSplit.SuspendLayout
        CType(Me.EntriesGrid,System.ComponentModel.ISupportInitialize).BeginInit
        CType(Me.TextSplit,System.ComponentModel.ISupportInitialize).BeginInit
        Me.TextSplit.Panel1.SuspendLayout
        Me.TextSplit.Panel2.SuspendLayout
        Me.TextSplit.SuspendLayout
        Me.TranscriptGroup.SuspendLayout
        Me.ResultGroup.SuspendLayout
        Me.ButtonLayout.SuspendLayout
        Me.SuspendLayout
        '
        'MainLayout
        '
        Me.MainLayout.ColumnCount = 1
        Me.MainLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100!))
        Me.MainLayout.Controls.Add(Me.NoticeLabel, 0, 0)
        Me.MainLayout.Controls.Add(Me.CachePathLabel, 0, 1)
        Me.MainLayout.Controls.Add(Me.ModelLayout, 0, 2)
        Me.MainLayout.Controls.Add(Me.ContentSplit, 0, 3)
        Me.MainLayout.Controls.Add(Me.StatusTextBox, 0, 4)
        Me.MainLayout.Controls.Add(Me.ButtonLayout, 0, 5)
        Me.MainLayout.Dock = System.Windows.Forms.DockStyle.Fill
        Me.MainLayout.Location = New System.Drawing.Point(12, 12)
        Me.MainLayout.Name = "MainLayout"
        Me.MainLayout.RowCount = 6
        Me.MainLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 48!))
        Me.MainLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 26!))
        Me.MainLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 110!))
        Me.MainLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100!))
        Me.MainLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 60!))
        Me.MainLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 42!))
        Me.MainLayout.Size = New System.Drawing.Size(860, 577)
        Me.MainLayout.TabIndex = 0
        '
        'NoticeLabel
        '
        Me.NoticeLabel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.NoticeLabel.ForeColor = System.Drawing.Color.LightSkyBlue
        Me.NoticeLabel.Location = New System.Drawing.Point(3, 0)
        Me.NoticeLabel.Name = "NoticeLabel"
        Me.NoticeLabel.Size = New System.Drawing.Size(854, 48)
        Me.NoticeLabel.TabIndex = 0
        Me.NoticeLabel.Text = "Aufnahmen bleiben lokal gespeichert. Erneute Verarbeitung verwendet die ausgewäh"& _ 
    "lten Modelle."
        Me.NoticeLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'CachePathLabel
        '
        Me.CachePathLabel.AutoEllipsis = true
        Me.CachePathLabel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.CachePathLabel.Location = New System.Drawing.Point(3, 48)
        Me.CachePathLabel.Name = "CachePathLabel"
        Me.CachePathLabel.Size = New System.Drawing.Size(854, 26)
        Me.CachePathLabel.TabIndex = 1
        Me.CachePathLabel.Text = "Speicherort: wird beim Öffnen geladen"
        Me.CachePathLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'ModelLayout
        '
        Me.ModelLayout.ColumnCount = 3
        Me.ModelLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 40!))
        Me.ModelLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 35!))
        Me.ModelLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 25!))
        Me.ModelLayout.Controls.Add(Me.TranscriptionModelLabel, 0, 0)
        Me.ModelLayout.Controls.Add(Me.TextModelLabel, 1, 0)
        Me.ModelLayout.Controls.Add(Me.ModeLabel, 2, 0)
        Me.ModelLayout.Controls.Add(Me.TranscriptionModelCombo, 0, 1)
        Me.ModelLayout.Controls.Add(Me.TextModelCombo, 1, 1)
        Me.ModelLayout.Controls.Add(Me.ModeCombo, 2, 1)
        Me.ModelLayout.Controls.Add(Me.LanguageLabel, 0, 2)
        Me.ModelLayout.Controls.Add(Me.ModeHintLabel, 0, 3)
        Me.ModelLayout.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ModelLayout.Location = New System.Drawing.Point(3, 77)
        Me.ModelLayout.Name = "ModelLayout"
        Me.ModelLayout.RowCount = 4
        Me.ModelLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 22!))
        Me.ModelLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 32!))
        Me.ModelLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 24!))
        Me.ModelLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100!))
        Me.ModelLayout.Size = New System.Drawing.Size(854, 104)
        Me.ModelLayout.TabIndex = 0
        '
        'TranscriptionModelLabel
        '
        Me.TranscriptionModelLabel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TranscriptionModelLabel.Location = New System.Drawing.Point(3, 0)
        Me.TranscriptionModelLabel.Name = "TranscriptionModelLabel"
        Me.TranscriptionModelLabel.Size = New System.Drawing.Size(335, 22)
        Me.TranscriptionModelLabel.TabIndex = 0
        Me.TranscriptionModelLabel.Text = "Transkriptionsmodell"
        '
        'TextModelLabel
        '
        Me.TextModelLabel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TextModelLabel.Location = New System.Drawing.Point(344, 0)
        Me.TextModelLabel.Name = "TextModelLabel"
        Me.TextModelLabel.Size = New System.Drawing.Size(292, 22)
        Me.TextModelLabel.TabIndex = 1
        Me.TextModelLabel.Text = "Textmodell (Übersetzung / Frage)"
        '
        'ModeLabel
        '
        Me.ModeLabel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ModeLabel.Location = New System.Drawing.Point(642, 0)
        Me.ModeLabel.Name = "ModeLabel"
        Me.ModeLabel.Size = New System.Drawing.Size(209, 22)
        Me.ModeLabel.TabIndex = 2
        Me.ModeLabel.Text = "Erneute Verarbeitung"
        '
        'TranscriptionModelCombo
        '
        Me.TranscriptionModelCombo.BackColor = System.Drawing.Color.FromArgb(CType(CType(55,Byte),Integer), CType(CType(55,Byte),Integer), CType(CType(59,Byte),Integer))
        Me.TranscriptionModelCombo.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TranscriptionModelCombo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.TranscriptionModelCombo.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.TranscriptionModelCombo.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.TranscriptionModelCombo.Location = New System.Drawing.Point(3, 25)
        Me.TranscriptionModelCombo.Name = "TranscriptionModelCombo"
        Me.TranscriptionModelCombo.Size = New System.Drawing.Size(335, 23)
        Me.TranscriptionModelCombo.TabIndex = 0
        '
        'TextModelCombo
        '
        Me.TextModelCombo.BackColor = System.Drawing.Color.FromArgb(CType(CType(55,Byte),Integer), CType(CType(55,Byte),Integer), CType(CType(59,Byte),Integer))
        Me.TextModelCombo.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TextModelCombo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.TextModelCombo.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.TextModelCombo.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.TextModelCombo.Location = New System.Drawing.Point(344, 25)
        Me.TextModelCombo.Name = "TextModelCombo"
        Me.TextModelCombo.Size = New System.Drawing.Size(292, 23)
        Me.TextModelCombo.TabIndex = 1
        '
        'ModeCombo
        '
        Me.ModeCombo.BackColor = System.Drawing.Color.FromArgb(CType(CType(55,Byte),Integer), CType(CType(55,Byte),Integer), CType(CType(59,Byte),Integer))
        Me.ModeCombo.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ModeCombo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ModeCombo.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.ModeCombo.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.ModeCombo.Items.AddRange(New Object() {"Nur transkribieren", "Übersetzen", "Frage erneut bearbeiten"})
        Me.ModeCombo.Location = New System.Drawing.Point(642, 25)
        Me.ModeCombo.Name = "ModeCombo"
        Me.ModeCombo.Size = New System.Drawing.Size(209, 23)
        Me.ModeCombo.TabIndex = 2
        '
        'LanguageLabel
        '
        Me.LanguageLabel.AutoEllipsis = true
        Me.ModelLayout.SetColumnSpan(Me.LanguageLabel, 3)
        Me.LanguageLabel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LanguageLabel.Location = New System.Drawing.Point(3, 54)
        Me.LanguageLabel.Name = "LanguageLabel"
        Me.LanguageLabel.Size = New System.Drawing.Size(848, 24)
        Me.LanguageLabel.TabIndex = 3
        Me.LanguageLabel.Text = "Sprachen aus der aktuellen Konfiguration"
        '
        'ModeHintLabel
        '
        Me.ModeHintLabel.AutoEllipsis = true
        Me.ModelLayout.SetColumnSpan(Me.ModeHintLabel, 3)
        Me.ModeHintLabel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ModeHintLabel.Location = New System.Drawing.Point(3, 78)
        Me.ModeHintLabel.Name = "ModeHintLabel"
        Me.ModeHintLabel.Size = New System.Drawing.Size(848, 26)
        Me.ModeHintLabel.TabIndex = 4
        Me.ModeHintLabel.Text = "Nur transkribieren: Textkorrekturen ohne LLM. Frage: gespeicherter Textkontext. S"& _ 
    "prachbefehle werden nicht ausgeführt."
        Me.HistoryToolTip.SetToolTip(Me.ModeHintLabel, resources.GetString("ModeHintLabel.ToolTip"))
        '
        'ContentSplit
        '
        Me.ContentSplit.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ContentSplit.Location = New System.Drawing.Point(3, 187)
        Me.ContentSplit.Name = "ContentSplit"
        Me.ContentSplit.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'ContentSplit.Panel1
        '
        Me.ContentSplit.Panel1.Controls.Add(Me.EntriesGrid)
        Me.ContentSplit.Panel1MinSize = 96
        '
        'ContentSplit.Panel2
        '
        Me.ContentSplit.Panel2.Controls.Add(Me.TextSplit)
        Me.ContentSplit.Panel2MinSize = 120
        Me.ContentSplit.Size = New System.Drawing.Size(854, 285)
        Me.ContentSplit.SplitterDistance = 106
        Me.ContentSplit.SplitterWidth = 6
        Me.ContentSplit.TabIndex = 1
        '
        'EntriesGrid
        '
        Me.EntriesGrid.AllowUserToAddRows = false
        Me.EntriesGrid.AllowUserToDeleteRows = false
        Me.EntriesGrid.AllowUserToResizeRows = false
        dataGridViewCellStyle1.BackColor = System.Drawing.Color.FromArgb(CType(CType(50,Byte),Integer), CType(CType(50,Byte),Integer), CType(CType(54,Byte),Integer))
        Me.EntriesGrid.AlternatingRowsDefaultCellStyle = dataGridViewCellStyle1
        Me.EntriesGrid.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill
        Me.EntriesGrid.BackgroundColor = System.Drawing.Color.FromArgb(CType(CType(45,Byte),Integer), CType(CType(45,Byte),Integer), CType(CType(48,Byte),Integer))
        dataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        dataGridViewCellStyle2.BackColor = System.Drawing.Color.FromArgb(CType(CType(65,Byte),Integer), CType(CType(65,Byte),Integer), CType(CType(70,Byte),Integer))
        dataGridViewCellStyle2.Font = New System.Drawing.Font("Segoe UI", 9!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        dataGridViewCellStyle2.ForeColor = System.Drawing.Color.WhiteSmoke
        dataGridViewCellStyle2.SelectionBackColor = System.Drawing.SystemColors.Highlight
        dataGridViewCellStyle2.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        dataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.EntriesGrid.ColumnHeadersDefaultCellStyle = dataGridViewCellStyle2
        Me.EntriesGrid.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.EntriesGrid.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.TimeColumn, Me.ModeColumn, Me.DurationColumn, Me.StatusColumn})
        dataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        dataGridViewCellStyle3.BackColor = System.Drawing.Color.FromArgb(CType(CType(45,Byte),Integer), CType(CType(45,Byte),Integer), CType(CType(48,Byte),Integer))
        dataGridViewCellStyle3.Font = New System.Drawing.Font("Segoe UI", 9!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        dataGridViewCellStyle3.ForeColor = System.Drawing.Color.Gainsboro
        dataGridViewCellStyle3.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(42,Byte),Integer), CType(CType(87,Byte),Integer), CType(CType(120,Byte),Integer))
        dataGridViewCellStyle3.SelectionForeColor = System.Drawing.Color.White
        dataGridViewCellStyle3.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.EntriesGrid.DefaultCellStyle = dataGridViewCellStyle3
        Me.EntriesGrid.Dock = System.Windows.Forms.DockStyle.Fill
        Me.EntriesGrid.EnableHeadersVisualStyles = false
        Me.EntriesGrid.GridColor = System.Drawing.Color.FromArgb(CType(CType(75,Byte),Integer), CType(CType(75,Byte),Integer), CType(CType(80,Byte),Integer))
        Me.EntriesGrid.Location = New System.Drawing.Point(0, 0)
        Me.EntriesGrid.MultiSelect = false
        Me.EntriesGrid.Name = "EntriesGrid"
        Me.EntriesGrid.ReadOnly = true
        Me.EntriesGrid.RowHeadersVisible = false
        Me.EntriesGrid.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.EntriesGrid.Size = New System.Drawing.Size(854, 106)
        Me.EntriesGrid.TabIndex = 0
        '
        'TimeColumn
        '
        Me.TimeColumn.FillWeight = 30!
        Me.TimeColumn.HeaderText = "Aufgenommen"
        Me.TimeColumn.Name = "TimeColumn"
        Me.TimeColumn.ReadOnly = true
        Me.TimeColumn.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        '
        'ModeColumn
        '
        Me.ModeColumn.FillWeight = 23!
        Me.ModeColumn.HeaderText = "Modus"
        Me.ModeColumn.Name = "ModeColumn"
        Me.ModeColumn.ReadOnly = true
        Me.ModeColumn.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        '
        'DurationColumn
        '
        Me.DurationColumn.FillWeight = 14!
        Me.DurationColumn.HeaderText = "Dauer"
        Me.DurationColumn.Name = "DurationColumn"
        Me.DurationColumn.ReadOnly = true
        Me.DurationColumn.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        '
        'StatusColumn
        '
        Me.StatusColumn.FillWeight = 33!
        Me.StatusColumn.HeaderText = "Status"
        Me.StatusColumn.Name = "StatusColumn"
        Me.StatusColumn.ReadOnly = true
        Me.StatusColumn.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        '
        'TextSplit
        '
        Me.TextSplit.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TextSplit.Location = New System.Drawing.Point(0, 0)
        Me.TextSplit.Name = "TextSplit"
        '
        'TextSplit.Panel1
        '
        Me.TextSplit.Panel1.Controls.Add(Me.TranscriptGroup)
        Me.TextSplit.Panel1MinSize = 220
        '
        'TextSplit.Panel2
        '
        Me.TextSplit.Panel2.Controls.Add(Me.ResultGroup)
        Me.TextSplit.Panel2MinSize = 220
        Me.TextSplit.Size = New System.Drawing.Size(854, 173)
        Me.TextSplit.SplitterDistance = 424
        Me.TextSplit.SplitterWidth = 6
        Me.TextSplit.TabIndex = 0
        '
        'TranscriptGroup
        '
        Me.TranscriptGroup.Controls.Add(Me.TranscriptTextBox)
        Me.TranscriptGroup.Controls.Add(Me.CopyTranscriptButton)
        Me.TranscriptGroup.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TranscriptGroup.ForeColor = System.Drawing.Color.Gainsboro
        Me.TranscriptGroup.Location = New System.Drawing.Point(0, 0)
        Me.TranscriptGroup.Name = "TranscriptGroup"
        Me.TranscriptGroup.Padding = New System.Windows.Forms.Padding(8)
        Me.TranscriptGroup.Size = New System.Drawing.Size(424, 173)
        Me.TranscriptGroup.TabIndex = 0
        Me.TranscriptGroup.TabStop = false
        Me.TranscriptGroup.Text = "Transkript"
        '
        'TranscriptTextBox
        '
        Me.TranscriptTextBox.BackColor = System.Drawing.Color.FromArgb(CType(CType(45,Byte),Integer), CType(CType(45,Byte),Integer), CType(CType(48,Byte),Integer))
        Me.TranscriptTextBox.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.TranscriptTextBox.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TranscriptTextBox.ForeColor = System.Drawing.Color.Gainsboro
        Me.TranscriptTextBox.Location = New System.Drawing.Point(8, 24)
        Me.TranscriptTextBox.Multiline = true
        Me.TranscriptTextBox.Name = "TranscriptTextBox"
        Me.TranscriptTextBox.ReadOnly = true
        Me.TranscriptTextBox.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.TranscriptTextBox.Size = New System.Drawing.Size(408, 109)
        Me.TranscriptTextBox.TabIndex = 0
        '
        'CopyTranscriptButton
        '
        Me.CopyTranscriptButton.BackColor = System.Drawing.Color.FromArgb(CType(CType(60,Byte),Integer), CType(CType(60,Byte),Integer), CType(CType(64,Byte),Integer))
        Me.CopyTranscriptButton.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.CopyTranscriptButton.Enabled = false
        Me.CopyTranscriptButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CopyTranscriptButton.ForeColor = System.Drawing.Color.PowderBlue
        Me.CopyTranscriptButton.Location = New System.Drawing.Point(8, 133)
        Me.CopyTranscriptButton.Name = "CopyTranscriptButton"
        Me.CopyTranscriptButton.Size = New System.Drawing.Size(408, 32)
        Me.CopyTranscriptButton.TabIndex = 1
        Me.CopyTranscriptButton.Text = "Transkript kopieren"
        Me.CopyTranscriptButton.UseVisualStyleBackColor = false
        '
        'ResultGroup
        '
        Me.ResultGroup.Controls.Add(Me.ResultTextBox)
        Me.ResultGroup.Controls.Add(Me.CopyResultButton)
        Me.ResultGroup.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ResultGroup.ForeColor = System.Drawing.Color.Gainsboro
        Me.ResultGroup.Location = New System.Drawing.Point(0, 0)
        Me.ResultGroup.Name = "ResultGroup"
        Me.ResultGroup.Padding = New System.Windows.Forms.Padding(8)
        Me.ResultGroup.Size = New System.Drawing.Size(424, 173)
        Me.ResultGroup.TabIndex = 0
        Me.ResultGroup.TabStop = false
        Me.ResultGroup.Text = "Ergebnis"
        '
        'ResultTextBox
        '
        Me.ResultTextBox.BackColor = System.Drawing.Color.FromArgb(CType(CType(45,Byte),Integer), CType(CType(45,Byte),Integer), CType(CType(48,Byte),Integer))
        Me.ResultTextBox.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.ResultTextBox.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ResultTextBox.ForeColor = System.Drawing.Color.Gainsboro
        Me.ResultTextBox.Location = New System.Drawing.Point(8, 24)
        Me.ResultTextBox.Multiline = true
        Me.ResultTextBox.Name = "ResultTextBox"
        Me.ResultTextBox.ReadOnly = true
        Me.ResultTextBox.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.ResultTextBox.Size = New System.Drawing.Size(408, 109)
        Me.ResultTextBox.TabIndex = 0
        '
        'CopyResultButton
        '
        Me.CopyResultButton.BackColor = System.Drawing.Color.FromArgb(CType(CType(60,Byte),Integer), CType(CType(60,Byte),Integer), CType(CType(64,Byte),Integer))
        Me.CopyResultButton.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.CopyResultButton.Enabled = false
        Me.CopyResultButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CopyResultButton.ForeColor = System.Drawing.Color.PowderBlue
        Me.CopyResultButton.Location = New System.Drawing.Point(8, 133)
        Me.CopyResultButton.Name = "CopyResultButton"
        Me.CopyResultButton.Size = New System.Drawing.Size(408, 32)
        Me.CopyResultButton.TabIndex = 1
        Me.CopyResultButton.Text = "Ergebnis kopieren"
        Me.CopyResultButton.UseVisualStyleBackColor = false
        '
        'StatusTextBox
        '
        Me.StatusTextBox.BackColor = System.Drawing.Color.FromArgb(CType(CType(40,Byte),Integer), CType(CType(40,Byte),Integer), CType(CType(43,Byte),Integer))
        Me.StatusTextBox.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.StatusTextBox.Dock = System.Windows.Forms.DockStyle.Fill
        Me.StatusTextBox.ForeColor = System.Drawing.Color.Gainsboro
        Me.StatusTextBox.Location = New System.Drawing.Point(3, 483)
        Me.StatusTextBox.Margin = New System.Windows.Forms.Padding(3, 8, 3, 3)
        Me.StatusTextBox.Multiline = true
        Me.StatusTextBox.Name = "StatusTextBox"
        Me.StatusTextBox.ReadOnly = true
        Me.StatusTextBox.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.StatusTextBox.Size = New System.Drawing.Size(854, 49)
        Me.StatusTextBox.TabIndex = 2
        Me.StatusTextBox.Text = "Wählen Sie eine Aufnahme aus."
        '
        'ButtonLayout
        '
        Me.ButtonLayout.Controls.Add(Me.CloseHistoryButton)
        Me.ButtonLayout.Controls.Add(Me.AbortButton)
        Me.ButtonLayout.Controls.Add(Me.ReplayButton)
        Me.ButtonLayout.Controls.Add(Me.RefreshButton)
        Me.ButtonLayout.Controls.Add(Me.OpenAudioButton)
        Me.ButtonLayout.Controls.Add(Me.OpenCacheButton)
        Me.ButtonLayout.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ButtonLayout.FlowDirection = System.Windows.Forms.FlowDirection.RightToLeft
        Me.ButtonLayout.Location = New System.Drawing.Point(3, 538)
        Me.ButtonLayout.Name = "ButtonLayout"
        Me.ButtonLayout.Size = New System.Drawing.Size(854, 36)
        Me.ButtonLayout.TabIndex = 3
        Me.ButtonLayout.WrapContents = false
        '
        'CloseHistoryButton
        '
        Me.CloseHistoryButton.BackColor = System.Drawing.Color.FromArgb(CType(CType(60,Byte),Integer), CType(CType(60,Byte),Integer), CType(CType(64,Byte),Integer))
        Me.CloseHistoryButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CloseHistoryButton.ForeColor = System.Drawing.Color.PowderBlue
        Me.CloseHistoryButton.Location = New System.Drawing.Point(761, 3)
        Me.CloseHistoryButton.Name = "CloseHistoryButton"
        Me.CloseHistoryButton.Size = New System.Drawing.Size(90, 32)
        Me.CloseHistoryButton.TabIndex = 4
        Me.CloseHistoryButton.Text = "Schließen"
        Me.CloseHistoryButton.UseVisualStyleBackColor = false
        '
        'AbortButton
        '
        Me.AbortButton.BackColor = System.Drawing.Color.FromArgb(CType(CType(60,Byte),Integer), CType(CType(60,Byte),Integer), CType(CType(64,Byte),Integer))
        Me.AbortButton.Enabled = false
        Me.AbortButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.AbortButton.ForeColor = System.Drawing.Color.PowderBlue
        Me.AbortButton.Location = New System.Drawing.Point(655, 3)
        Me.AbortButton.Name = "AbortButton"
        Me.AbortButton.Size = New System.Drawing.Size(100, 32)
        Me.AbortButton.TabIndex = 3
        Me.AbortButton.Text = "Abbrechen"
        Me.AbortButton.UseVisualStyleBackColor = false
        '
        'ReplayButton
        '
        Me.ReplayButton.BackColor = System.Drawing.Color.FromArgb(CType(CType(60,Byte),Integer), CType(CType(60,Byte),Integer), CType(CType(64,Byte),Integer))
        Me.ReplayButton.Enabled = false
        Me.ReplayButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.ReplayButton.ForeColor = System.Drawing.Color.PowderBlue
        Me.ReplayButton.Location = New System.Drawing.Point(475, 3)
        Me.ReplayButton.Name = "ReplayButton"
        Me.ReplayButton.Size = New System.Drawing.Size(174, 32)
        Me.ReplayButton.TabIndex = 2
        Me.ReplayButton.Text = "Neu transkribieren"
        Me.ReplayButton.UseVisualStyleBackColor = false
        '
        'RefreshButton
        '
        Me.RefreshButton.BackColor = System.Drawing.Color.FromArgb(CType(CType(60,Byte),Integer), CType(CType(60,Byte),Integer), CType(CType(64,Byte),Integer))
        Me.RefreshButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.RefreshButton.ForeColor = System.Drawing.Color.PowderBlue
        Me.RefreshButton.Location = New System.Drawing.Point(365, 3)
        Me.RefreshButton.Name = "RefreshButton"
        Me.RefreshButton.Size = New System.Drawing.Size(104, 32)
        Me.RefreshButton.TabIndex = 1
        Me.RefreshButton.Text = "Aktualisieren"
        Me.RefreshButton.UseVisualStyleBackColor = false
        '
        'OpenAudioButton
        '
        Me.OpenAudioButton.BackColor = System.Drawing.Color.FromArgb(CType(CType(60,Byte),Integer), CType(CType(60,Byte),Integer), CType(CType(64,Byte),Integer))
        Me.OpenAudioButton.Enabled = false
        Me.OpenAudioButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.OpenAudioButton.ForeColor = System.Drawing.Color.PowderBlue
        Me.OpenAudioButton.Location = New System.Drawing.Point(215, 3)
        Me.OpenAudioButton.Name = "OpenAudioButton"
        Me.OpenAudioButton.Size = New System.Drawing.Size(144, 32)
        Me.OpenAudioButton.TabIndex = 0
        Me.OpenAudioButton.Text = "Audio öffnen …"
        Me.OpenAudioButton.UseVisualStyleBackColor = false
        '
        'OpenCacheButton
        '
        Me.OpenCacheButton.BackColor = System.Drawing.Color.FromArgb(CType(CType(60,Byte),Integer), CType(CType(60,Byte),Integer), CType(CType(64,Byte),Integer))
        Me.OpenCacheButton.Enabled = false
        Me.OpenCacheButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.OpenCacheButton.ForeColor = System.Drawing.Color.PowderBlue
        Me.OpenCacheButton.Location = New System.Drawing.Point(65, 3)
        Me.OpenCacheButton.Name = "OpenCacheButton"
        Me.OpenCacheButton.Size = New System.Drawing.Size(144, 32)
        Me.OpenCacheButton.TabIndex = 5
        Me.OpenCacheButton.Text = "Cache öffnen …"
        Me.OpenCacheButton.UseVisualStyleBackColor = false
        '
        'HistoryToolTip
        '
        Me.HistoryToolTip.SetToolTip(Me.OpenCacheButton, "Den Cacheordner dieser Benutzerkonfiguration im Explorer öffnen.")
        '
        'DictationHistoryForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96!, 96!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(40,Byte),Integer), CType(CType(40,Byte),Integer), CType(CType(43,Byte),Integer))
        Me.ClientSize = New System.Drawing.Size(884, 601)
        Me.Controls.Add(Me.MainLayout)
        Me.Font = New System.Drawing.Font("Segoe UI", 9!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.ForeColor = System.Drawing.Color.Gainsboro
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.SizableToolWindow
        Me.MinimumSize = New System.Drawing.Size(900, 640)
        Me.Name = "DictationHistoryForm"
        Me.Padding = New System.Windows.Forms.Padding(12)
        Me.ShowIcon = false
        Me.ShowInTaskbar = false
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Diktatverlauf"
        Me.MainLayout.ResumeLayout(false)
        Me.MainLayout.PerformLayout
        Me.ModelLayout.ResumeLayout(false)
        Me.ContentSplit.Panel1.ResumeLayout(false)
        Me.ContentSplit.Panel2.ResumeLayout(false)
        CType(Me.ContentSplit,System.ComponentModel.ISupportInitialize).EndInit
        Me.ContentSplit.ResumeLayout(false)
        CType(Me.EntriesGrid,System.ComponentModel.ISupportInitialize).EndInit
        Me.TextSplit.Panel1.ResumeLayout(false)
        Me.TextSplit.Panel2.ResumeLayout(false)
        CType(Me.TextSplit,System.ComponentModel.ISupportInitialize).EndInit
        Me.TextSplit.ResumeLayout(false)
        Me.TranscriptGroup.ResumeLayout(false)
        Me.TranscriptGroup.PerformLayout
        Me.ResultGroup.ResumeLayout(false)
        Me.ResultGroup.PerformLayout
        Me.ButtonLayout.ResumeLayout(false)
        Me.ResumeLayout(false)

End Sub

    Friend WithEvents MainLayout As TableLayoutPanel
    Friend WithEvents NoticeLabel As Label
    Friend WithEvents CachePathLabel As Label
    Friend WithEvents ModelLayout As TableLayoutPanel
    Friend WithEvents TranscriptionModelLabel As Label
    Friend WithEvents TextModelLabel As Label
    Friend WithEvents ModeLabel As Label
    Friend WithEvents TranscriptionModelCombo As ComboBox
    Friend WithEvents TextModelCombo As ComboBox
    Friend WithEvents ModeCombo As ComboBox
    Friend WithEvents LanguageLabel As Label
    Friend WithEvents ModeHintLabel As Label
    Friend WithEvents ContentSplit As SplitContainer
    Friend WithEvents EntriesGrid As DataGridView
    Friend WithEvents TextSplit As SplitContainer
    Friend WithEvents TranscriptGroup As GroupBox
    Friend WithEvents TranscriptTextBox As TextBox
    Friend WithEvents CopyTranscriptButton As Button
    Friend WithEvents ResultGroup As GroupBox
    Friend WithEvents ResultTextBox As TextBox
    Friend WithEvents CopyResultButton As Button
    Friend WithEvents StatusTextBox As TextBox
    Friend WithEvents ButtonLayout As FlowLayoutPanel
    Friend WithEvents CloseHistoryButton As Button
    Friend WithEvents AbortButton As Button
    Friend WithEvents ReplayButton As Button
    Friend WithEvents RefreshButton As Button
    Friend WithEvents OpenAudioButton As Button
    Friend WithEvents OpenCacheButton As Button
    Friend WithEvents TimeColumn As DataGridViewTextBoxColumn
    Friend WithEvents ModeColumn As DataGridViewTextBoxColumn
    Friend WithEvents DurationColumn As DataGridViewTextBoxColumn
    Friend WithEvents StatusColumn As DataGridViewTextBoxColumn
    Friend WithEvents HistoryToolTip As ToolTip
End Class
End Namespace
