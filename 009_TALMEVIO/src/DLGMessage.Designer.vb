<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DLGMessage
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
        Me.RTFTEXT = New System.Windows.Forms.RichTextBox()
        Me.TITLE = New System.Windows.Forms.Label()
        Me.BUTTON = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'RTFTEXT
        '
        Me.RTFTEXT.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.RTFTEXT.BackColor = System.Drawing.Color.FromArgb(CType(CType(40, Byte), Integer), CType(CType(40, Byte), Integer), CType(CType(43, Byte), Integer))
        Me.RTFTEXT.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.RTFTEXT.BulletIndent = 40
        Me.RTFTEXT.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.RTFTEXT.ForeColor = System.Drawing.Color.PowderBlue
        Me.RTFTEXT.Location = New System.Drawing.Point(21, 53)
        Me.RTFTEXT.Name = "RTFTEXT"
        Me.RTFTEXT.ReadOnly = True
        Me.RTFTEXT.ScrollBars = System.Windows.Forms.RichTextBoxScrollBars.Horizontal
        Me.RTFTEXT.Size = New System.Drawing.Size(635, 174)
        Me.RTFTEXT.TabIndex = 0
        Me.RTFTEXT.TabStop = False
        Me.RTFTEXT.Text = "This your Message"
        '
        'TITLE
        '
        Me.TITLE.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TITLE.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TITLE.ForeColor = System.Drawing.Color.LightGray
        Me.TITLE.Location = New System.Drawing.Point(21, 9)
        Me.TITLE.Name = "TITLE"
        Me.TITLE.Size = New System.Drawing.Size(635, 26)
        Me.TITLE.TabIndex = 1
        Me.TITLE.Text = "Message"
        Me.TITLE.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'BUTTON
        '
        Me.BUTTON.BackColor = System.Drawing.Color.FromArgb(CType(CType(60, Byte), Integer), CType(CType(60, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.BUTTON.FlatAppearance.BorderSize = 0
        Me.BUTTON.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.BUTTON.ForeColor = System.Drawing.Color.White
        Me.BUTTON.Location = New System.Drawing.Point(285, 250)
        Me.BUTTON.Name = "BUTTON"
        Me.BUTTON.Size = New System.Drawing.Size(108, 35)
        Me.BUTTON.TabIndex = 0
        Me.BUTTON.Text = "OK"
        Me.BUTTON.UseVisualStyleBackColor = False
        '
        'DLGMessage
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(9.0!, 20.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(40, Byte), Integer), CType(CType(40, Byte), Integer), CType(CType(43, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(677, 307)
        Me.Controls.Add(Me.BUTTON)
        Me.Controls.Add(Me.TITLE)
        Me.Controls.Add(Me.RTFTEXT)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "DLGMessage"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Form1"
        Me.TopMost = True
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents RTFTEXT As RichTextBox
    Friend WithEvents TITLE As Label
    Friend WithEvents BUTTON As Button
End Class
