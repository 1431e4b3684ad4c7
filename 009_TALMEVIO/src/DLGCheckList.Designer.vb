<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DLGCheckList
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
        Me.BUTTON = New System.Windows.Forms.Button()
        Me.CheckedListBox1 = New System.Windows.Forms.CheckedListBox()
        Me.TITLE = New System.Windows.Forms.Label()
        Me.ALLBUTTON = New System.Windows.Forms.Button()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'BUTTON
        '
        Me.BUTTON.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BUTTON.BackColor = System.Drawing.Color.FromArgb(CType(CType(60, Byte), Integer), CType(CType(60, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.BUTTON.FlatAppearance.BorderSize = 0
        Me.BUTTON.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.BUTTON.ForeColor = System.Drawing.Color.White
        Me.BUTTON.Location = New System.Drawing.Point(136, 480)
        Me.BUTTON.Margin = New System.Windows.Forms.Padding(2)
        Me.BUTTON.Name = "BUTTON"
        Me.BUTTON.Size = New System.Drawing.Size(97, 23)
        Me.BUTTON.TabIndex = 1
        Me.BUTTON.Text = "OK"
        Me.BUTTON.UseVisualStyleBackColor = False
        '
        'CheckedListBox1
        '
        Me.CheckedListBox1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CheckedListBox1.BackColor = System.Drawing.Color.FromArgb(CType(CType(40, Byte), Integer), CType(CType(40, Byte), Integer), CType(CType(43, Byte), Integer))
        Me.CheckedListBox1.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.CheckedListBox1.ForeColor = System.Drawing.Color.LightGray
        Me.CheckedListBox1.FormattingEnabled = True
        Me.CheckedListBox1.Location = New System.Drawing.Point(9, 34)
        Me.CheckedListBox1.Margin = New System.Windows.Forms.Padding(2)
        Me.CheckedListBox1.Name = "CheckedListBox1"
        Me.CheckedListBox1.Size = New System.Drawing.Size(350, 390)
        Me.CheckedListBox1.TabIndex = 2
        '
        'TITLE
        '
        Me.TITLE.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TITLE.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TITLE.ForeColor = System.Drawing.Color.LightGray
        Me.TITLE.Location = New System.Drawing.Point(6, 6)
        Me.TITLE.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.TITLE.Name = "TITLE"
        Me.TITLE.Size = New System.Drawing.Size(355, 17)
        Me.TITLE.TabIndex = 3
        Me.TITLE.Text = "Message"
        Me.TITLE.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'ALLBUTTON
        '
        Me.ALLBUTTON.BackColor = System.Drawing.Color.FromArgb(CType(CType(60, Byte), Integer), CType(CType(60, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.ALLBUTTON.FlatAppearance.BorderSize = 0
        Me.ALLBUTTON.FlatAppearance.MouseOverBackColor = System.Drawing.Color.DimGray
        Me.ALLBUTTON.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.ALLBUTTON.ForeColor = System.Drawing.Color.PowderBlue
        Me.ALLBUTTON.Image = My.Resources.Resources.CheckYes
        Me.ALLBUTTON.Location = New System.Drawing.Point(10, 435)
        Me.ALLBUTTON.Margin = New System.Windows.Forms.Padding(2)
        Me.ALLBUTTON.Name = "ALLBUTTON"
        Me.ALLBUTTON.Size = New System.Drawing.Size(23, 23)
        Me.ALLBUTTON.TabIndex = 4
        Me.ALLBUTTON.UseVisualStyleBackColor = False
        '
        'Button1
        '
        Me.Button1.BackColor = System.Drawing.Color.FromArgb(CType(CType(60, Byte), Integer), CType(CType(60, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.Button1.FlatAppearance.BorderSize = 0
        Me.Button1.FlatAppearance.MouseOverBackColor = System.Drawing.Color.DimGray
        Me.Button1.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.Button1.ForeColor = System.Drawing.Color.PowderBlue
        Me.Button1.Image = My.Resources.Resources.CheckNo
        Me.Button1.Location = New System.Drawing.Point(37, 435)
        Me.Button1.Margin = New System.Windows.Forms.Padding(2)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(23, 23)
        Me.Button1.TabIndex = 5
        Me.Button1.UseVisualStyleBackColor = False
        '
        'DLGCheckList
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(40, Byte), Integer), CType(CType(40, Byte), Integer), CType(CType(43, Byte), Integer))
        Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.ClientSize = New System.Drawing.Size(369, 520)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.ALLBUTTON)
        Me.Controls.Add(Me.TITLE)
        Me.Controls.Add(Me.CheckedListBox1)
        Me.Controls.Add(Me.BUTTON)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Margin = New System.Windows.Forms.Padding(2)
        Me.Name = "DLGCheckList"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "Form1"
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents BUTTON As Button
    Friend WithEvents CheckedListBox1 As CheckedListBox
    Friend WithEvents TITLE As Label
    Friend WithEvents ALLBUTTON As Button
    Friend WithEvents Button1 As Button
End Class
