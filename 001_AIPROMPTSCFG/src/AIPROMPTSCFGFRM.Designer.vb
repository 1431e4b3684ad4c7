<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class AIPROMPTSCFGFRM
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()>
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
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(AIPROMPTSCFGFRM))
        Me.Button1 = New System.Windows.Forms.Button()
        Me.STDLAB1 = New System.Windows.Forms.Label()
        Me.TextSTDKorr = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.TextVerb = New System.Windows.Forms.TextBox()
        Me.ComboKreativ = New System.Windows.Forms.ComboBox()
        Me.Button2 = New System.Windows.Forms.Button()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.PictureBox2 = New System.Windows.Forms.PictureBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.ComboAnwendung = New System.Windows.Forms.ComboBox()
        Me.PictureBox3 = New System.Windows.Forms.PictureBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.ComboLang = New System.Windows.Forms.ComboBox()
        Me.TextLang = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Button3 = New System.Windows.Forms.Button()
        Me.Button4 = New System.Windows.Forms.Button()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox2, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox3, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Button1
        '
        Me.Button1.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Button1.FlatAppearance.BorderColor = System.Drawing.Color.LightGray
        Me.Button1.FlatAppearance.BorderSize = 0
        Me.Button1.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.Button1.ForeColor = System.Drawing.Color.LightGray
        Me.Button1.Image = Global.AI_PROMPTSCFG.My.Resources.Resources.LeerShadowLabNew20
        Me.Button1.Location = New System.Drawing.Point(1095, 106)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(40, 37)
        Me.Button1.TabIndex = 0
        Me.Button1.UseVisualStyleBackColor = True
        '
        'STDLAB1
        '
        Me.STDLAB1.AutoSize = True
        Me.STDLAB1.ForeColor = System.Drawing.Color.LightGray
        Me.STDLAB1.Location = New System.Drawing.Point(32, 126)
        Me.STDLAB1.Name = "STDLAB1"
        Me.STDLAB1.Size = New System.Drawing.Size(230, 20)
        Me.STDLAB1.TabIndex = 1
        Me.STDLAB1.Text = "Standard Prompts für Korrektur"
        '
        'TextSTDKorr
        '
        Me.TextSTDKorr.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TextSTDKorr.Font = New System.Drawing.Font("Calibri", 11.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TextSTDKorr.Location = New System.Drawing.Point(34, 149)
        Me.TextSTDKorr.Multiline = True
        Me.TextSTDKorr.Name = "TextSTDKorr"
        Me.TextSTDKorr.Size = New System.Drawing.Size(1100, 127)
        Me.TextSTDKorr.TabIndex = 1
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.ForeColor = System.Drawing.Color.LightGray
        Me.Label1.Location = New System.Drawing.Point(32, 371)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(230, 20)
        Me.Label1.TabIndex = 3
        Me.Label1.Text = "Standard Prompts für Korrektur"
        '
        'TextVerb
        '
        Me.TextVerb.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TextVerb.Font = New System.Drawing.Font("Calibri", 11.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TextVerb.Location = New System.Drawing.Point(34, 394)
        Me.TextVerb.Multiline = True
        Me.TextVerb.Name = "TextVerb"
        Me.TextVerb.Size = New System.Drawing.Size(1100, 127)
        Me.TextVerb.TabIndex = 3
        '
        'ComboKreativ
        '
        Me.ComboKreativ.BackColor = System.Drawing.Color.PowderBlue
        Me.ComboKreativ.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboKreativ.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.ComboKreativ.Font = New System.Drawing.Font("Calibri", 11.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ComboKreativ.FormattingEnabled = True
        Me.ComboKreativ.Items.AddRange(New Object() {"Konservativ", "leicht Kreativer", "Kreativ", "Ideenreich und Kreativ", "Erfinderisch"})
        Me.ComboKreativ.Location = New System.Drawing.Point(34, 329)
        Me.ComboKreativ.Name = "ComboKreativ"
        Me.ComboKreativ.Size = New System.Drawing.Size(330, 35)
        Me.ComboKreativ.TabIndex = 2
        '
        'Button2
        '
        Me.Button2.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Button2.FlatAppearance.BorderColor = System.Drawing.Color.LightGray
        Me.Button2.FlatAppearance.BorderSize = 0
        Me.Button2.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.Button2.ForeColor = System.Drawing.Color.LightGray
        Me.Button2.Image = Global.AI_PROMPTSCFG.My.Resources.Resources.LeerShadowLabNew20
        Me.Button2.Location = New System.Drawing.Point(1095, 351)
        Me.Button2.Name = "Button2"
        Me.Button2.Size = New System.Drawing.Size(40, 37)
        Me.Button2.TabIndex = 6
        Me.Button2.UseVisualStyleBackColor = True
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.ForeColor = System.Drawing.Color.LightGray
        Me.Label2.Location = New System.Drawing.Point(32, 306)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(79, 20)
        Me.Label2.TabIndex = 7
        Me.Label2.Text = "Kreativitöt"
        '
        'PictureBox1
        '
        Me.PictureBox1.BackColor = System.Drawing.Color.PowderBlue
        Me.PictureBox1.Location = New System.Drawing.Point(34, 291)
        Me.PictureBox1.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(1100, 3)
        Me.PictureBox1.TabIndex = 8
        Me.PictureBox1.TabStop = False
        '
        'PictureBox2
        '
        Me.PictureBox2.BackColor = System.Drawing.Color.PowderBlue
        Me.PictureBox2.Location = New System.Drawing.Point(34, 103)
        Me.PictureBox2.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.PictureBox2.Name = "PictureBox2"
        Me.PictureBox2.Size = New System.Drawing.Size(1100, 3)
        Me.PictureBox2.TabIndex = 9
        Me.PictureBox2.TabStop = False
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.ForeColor = System.Drawing.Color.LightGray
        Me.Label3.Location = New System.Drawing.Point(32, 25)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(150, 20)
        Me.Label3.TabIndex = 10
        Me.Label3.Text = "Anwendungsbezug:"
        '
        'ComboAnwendung
        '
        Me.ComboAnwendung.BackColor = System.Drawing.Color.PowderBlue
        Me.ComboAnwendung.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboAnwendung.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.ComboAnwendung.Font = New System.Drawing.Font("Calibri", 11.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ComboAnwendung.FormattingEnabled = True
        Me.ComboAnwendung.Items.AddRange(New Object() {"Standard", "Medizin", "", ""})
        Me.ComboAnwendung.Location = New System.Drawing.Point(34, 48)
        Me.ComboAnwendung.Name = "ComboAnwendung"
        Me.ComboAnwendung.Size = New System.Drawing.Size(330, 35)
        Me.ComboAnwendung.TabIndex = 0
        '
        'PictureBox3
        '
        Me.PictureBox3.BackColor = System.Drawing.Color.PowderBlue
        Me.PictureBox3.Location = New System.Drawing.Point(34, 538)
        Me.PictureBox3.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.PictureBox3.Name = "PictureBox3"
        Me.PictureBox3.Size = New System.Drawing.Size(1100, 3)
        Me.PictureBox3.TabIndex = 11
        Me.PictureBox3.TabStop = False
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.ForeColor = System.Drawing.Color.LightGray
        Me.Label4.Location = New System.Drawing.Point(32, 551)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(188, 20)
        Me.Label4.TabIndex = 15
        Me.Label4.Text = "Sprache für Übersetzung"
        '
        'ComboLang
        '
        Me.ComboLang.BackColor = System.Drawing.Color.PowderBlue
        Me.ComboLang.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboLang.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.ComboLang.Font = New System.Drawing.Font("Calibri", 11.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ComboLang.FormattingEnabled = True
        Me.ComboLang.Items.AddRange(New Object() {"Sprache 1", "Sprache 2"})
        Me.ComboLang.Location = New System.Drawing.Point(34, 574)
        Me.ComboLang.Name = "ComboLang"
        Me.ComboLang.Size = New System.Drawing.Size(330, 35)
        Me.ComboLang.TabIndex = 12
        '
        'TextLang
        '
        Me.TextLang.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TextLang.Font = New System.Drawing.Font("Calibri", 11.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TextLang.Location = New System.Drawing.Point(34, 638)
        Me.TextLang.Multiline = True
        Me.TextLang.Name = "TextLang"
        Me.TextLang.Size = New System.Drawing.Size(1100, 127)
        Me.TextLang.TabIndex = 13
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.ForeColor = System.Drawing.Color.LightGray
        Me.Label5.Location = New System.Drawing.Point(32, 615)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(230, 20)
        Me.Label5.TabIndex = 14
        Me.Label5.Text = "Standard Prompts für Korrektur"
        '
        'Button3
        '
        Me.Button3.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Button3.BackColor = System.Drawing.Color.FromArgb(CType(CType(50, Byte), Integer), CType(CType(50, Byte), Integer), CType(CType(54, Byte), Integer))
        Me.Button3.FlatAppearance.BorderSize = 0
        Me.Button3.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.Button3.ForeColor = System.Drawing.Color.LightSkyBlue
        Me.Button3.Location = New System.Drawing.Point(1002, 795)
        Me.Button3.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.Button3.Name = "Button3"
        Me.Button3.Size = New System.Drawing.Size(132, 54)
        Me.Button3.TabIndex = 16
        Me.Button3.Text = "OK"
        Me.Button3.UseVisualStyleBackColor = False
        '
        'Button4
        '
        Me.Button4.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Button4.FlatAppearance.BorderColor = System.Drawing.Color.LightGray
        Me.Button4.FlatAppearance.BorderSize = 0
        Me.Button4.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.Button4.ForeColor = System.Drawing.Color.LightGray
        Me.Button4.Image = Global.AI_PROMPTSCFG.My.Resources.Resources.LeerShadowLabNew20
        Me.Button4.Location = New System.Drawing.Point(1094, 595)
        Me.Button4.Name = "Button4"
        Me.Button4.Size = New System.Drawing.Size(40, 37)
        Me.Button4.TabIndex = 17
        Me.Button4.UseVisualStyleBackColor = True
        '
        'AIPROMPTSCFGFRM
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(9.0!, 20.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(40, Byte), Integer), CType(CType(40, Byte), Integer), CType(CType(43, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(1168, 868)
        Me.Controls.Add(Me.Button4)
        Me.Controls.Add(Me.Button3)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.ComboLang)
        Me.Controls.Add(Me.TextLang)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.PictureBox3)
        Me.Controls.Add(Me.ComboAnwendung)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.PictureBox2)
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Button2)
        Me.Controls.Add(Me.ComboKreativ)
        Me.Controls.Add(Me.TextVerb)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.TextSTDKorr)
        Me.Controls.Add(Me.STDLAB1)
        Me.Controls.Add(Me.Button1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "AIPROMPTSCFGFRM"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "IXDELIX KI Prompts Konfiguration"
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBox2, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBox3, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents Button1 As Button
    Friend WithEvents STDLAB1 As Label
    Friend WithEvents TextSTDKorr As TextBox
    Friend WithEvents Label1 As Label
    Friend WithEvents TextVerb As TextBox
    Friend WithEvents ComboKreativ As ComboBox
    Friend WithEvents Button2 As Button
    Friend WithEvents Label2 As Label
    Friend WithEvents PictureBox1 As PictureBox
    Friend WithEvents PictureBox2 As PictureBox
    Friend WithEvents Label3 As Label
    Friend WithEvents ComboAnwendung As ComboBox
    Friend WithEvents PictureBox3 As PictureBox
    Friend WithEvents Label4 As Label
    Friend WithEvents ComboLang As ComboBox
    Friend WithEvents TextLang As TextBox
    Friend WithEvents Label5 As Label
    Friend WithEvents Button3 As Button
    Friend WithEvents Button4 As Button
End Class
