<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class DLGProcessFRM
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.TITLE = New System.Windows.Forms.Label()
        Me.RTFTEXT = New System.Windows.Forms.RichTextBox()
        Me.ProgressBar1 = New System.Windows.Forms.ProgressBar()
        Me.SuspendLayout()
        '
        'TITLE
        '
        Me.TITLE.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TITLE.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TITLE.ForeColor = System.Drawing.Color.LightGray
        Me.TITLE.Location = New System.Drawing.Point(12, 9)
        Me.TITLE.Name = "TITLE"
        Me.TITLE.Size = New System.Drawing.Size(759, 29)
        Me.TITLE.TabIndex = 3
        Me.TITLE.Text = "Message"
        Me.TITLE.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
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
        Me.RTFTEXT.Location = New System.Drawing.Point(54, 62)
        Me.RTFTEXT.Name = "RTFTEXT"
        Me.RTFTEXT.ReadOnly = True
        Me.RTFTEXT.ScrollBars = System.Windows.Forms.RichTextBoxScrollBars.Horizontal
        Me.RTFTEXT.Size = New System.Drawing.Size(681, 34)
        Me.RTFTEXT.TabIndex = 2
        Me.RTFTEXT.TabStop = False
        Me.RTFTEXT.Text = "This your Message"
        '
        'ProgressBar1
        '
        Me.ProgressBar1.ForeColor = System.Drawing.Color.SteelBlue
        Me.ProgressBar1.Location = New System.Drawing.Point(54, 102)
        Me.ProgressBar1.Name = "ProgressBar1"
        Me.ProgressBar1.Size = New System.Drawing.Size(681, 27)
        Me.ProgressBar1.TabIndex = 4
        '
        'DLGProcessFRM
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(9.0!, 20.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(40, Byte), Integer), CType(CType(40, Byte), Integer), CType(CType(43, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(783, 192)
        Me.ControlBox = False
        Me.Controls.Add(Me.ProgressBar1)
        Me.Controls.Add(Me.TITLE)
        Me.Controls.Add(Me.RTFTEXT)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "DLGProcessFRM"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "DLGProcessFRM"
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents TITLE As Label
    Friend WithEvents RTFTEXT As RichTextBox
    Friend WithEvents ProgressBar1 As ProgressBar
End Class
