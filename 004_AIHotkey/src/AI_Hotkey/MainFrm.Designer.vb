Namespace AI_Hotkey
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class MainFrm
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(MainFrm))
        Me.NotifyIcon1 = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.AIContextMenu = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.KorrigierenToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.VerbessernToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem1 = New System.Windows.Forms.ToolStripSeparator()
        Me.Language1ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.Language2ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem2 = New System.Windows.Forms.ToolStripSeparator()
        Me.ToolStripMenuItem3 = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.ToolStripEinstellungen = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.SchließenToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.ListBox1 = New System.Windows.Forms.ListBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.AIContextMenu.SuspendLayout()
        Me.SuspendLayout()
        '
        'NotifyIcon1
        '
        Me.NotifyIcon1.ContextMenuStrip = Me.AIContextMenu
        Me.NotifyIcon1.Icon = CType(resources.GetObject("NotifyIcon1.Icon"), System.Drawing.Icon)
        Me.NotifyIcon1.Text = "AI-Hotkey (Strg-Shift-K and STRG-Shift-U)"
        Me.NotifyIcon1.Visible = True
        '
        'AIContextMenu
        '
        Me.AIContextMenu.BackColor = System.Drawing.Color.FromArgb(CType(CType(40, Byte), Integer), CType(CType(40, Byte), Integer), CType(CType(43, Byte), Integer))
        Me.AIContextMenu.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.AIContextMenu.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.KorrigierenToolStripMenuItem, Me.VerbessernToolStripMenuItem, Me.ToolStripMenuItem1, Me.Language1ToolStripMenuItem, Me.Language2ToolStripMenuItem, Me.ToolStripMenuItem2, Me.ToolStripMenuItem3, Me.ToolStripSeparator2, Me.ToolStripEinstellungen, Me.ToolStripSeparator1, Me.SchließenToolStripMenuItem})
        Me.AIContextMenu.Name = "AIContextMenu"
        Me.AIContextMenu.RenderMode = System.Windows.Forms.ToolStripRenderMode.System
        Me.AIContextMenu.Size = New System.Drawing.Size(369, 252)
        '
        'KorrigierenToolStripMenuItem
        '
        Me.KorrigierenToolStripMenuItem.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.KorrigierenToolStripMenuItem.Image = My.Resources.KIMINI2
        Me.KorrigierenToolStripMenuItem.Name = "KorrigierenToolStripMenuItem"
        Me.KorrigierenToolStripMenuItem.Size = New System.Drawing.Size(368, 32)
        Me.KorrigierenToolStripMenuItem.Text = "Korrigieren && Gramatik"
        '
        'VerbessernToolStripMenuItem
        '
        Me.VerbessernToolStripMenuItem.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.VerbessernToolStripMenuItem.Image = My.Resources.KIMINI2
        Me.VerbessernToolStripMenuItem.Name = "VerbessernToolStripMenuItem"
        Me.VerbessernToolStripMenuItem.Size = New System.Drawing.Size(368, 32)
        Me.VerbessernToolStripMenuItem.Text = "Korrigieren, Gramatik && Verbessern"
        '
        'ToolStripMenuItem1
        '
        Me.ToolStripMenuItem1.Name = "ToolStripMenuItem1"
        Me.ToolStripMenuItem1.Size = New System.Drawing.Size(365, 6)
        '
        'Language1ToolStripMenuItem
        '
        Me.Language1ToolStripMenuItem.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.Language1ToolStripMenuItem.Image = My.Resources.KIMINI2
        Me.Language1ToolStripMenuItem.Name = "Language1ToolStripMenuItem"
        Me.Language1ToolStripMenuItem.Size = New System.Drawing.Size(368, 32)
        Me.Language1ToolStripMenuItem.Text = "Übersetzen in Language1"
        '
        'Language2ToolStripMenuItem
        '
        Me.Language2ToolStripMenuItem.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.Language2ToolStripMenuItem.Image = My.Resources.KIMINI2
        Me.Language2ToolStripMenuItem.Name = "Language2ToolStripMenuItem"
        Me.Language2ToolStripMenuItem.Size = New System.Drawing.Size(368, 32)
        Me.Language2ToolStripMenuItem.Text = "Übersetzen in Language2"
        '
        'ToolStripMenuItem2
        '
        Me.ToolStripMenuItem2.Name = "ToolStripMenuItem2"
        Me.ToolStripMenuItem2.Size = New System.Drawing.Size(365, 6)
        '
        'ToolStripMenuItem3
        '
        Me.ToolStripMenuItem3.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.ToolStripMenuItem3.Name = "ToolStripMenuItem3"
        Me.ToolStripMenuItem3.Size = New System.Drawing.Size(368, 32)
        Me.ToolStripMenuItem3.Text = "AI-Chatbox"
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(365, 6)
        '
        'ToolStripEinstellungen
        '
        Me.ToolStripEinstellungen.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.ToolStripEinstellungen.Image = My.Resources.KIMINICFG
        Me.ToolStripEinstellungen.Name = "ToolStripEinstellungen"
        Me.ToolStripEinstellungen.Size = New System.Drawing.Size(368, 32)
        Me.ToolStripEinstellungen.Text = "Einstellungen"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(365, 6)
        '
        'SchließenToolStripMenuItem
        '
        Me.SchließenToolStripMenuItem.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.SchließenToolStripMenuItem.Name = "SchließenToolStripMenuItem"
        Me.SchließenToolStripMenuItem.Size = New System.Drawing.Size(368, 32)
        Me.SchließenToolStripMenuItem.Text = "Schließen"
        '
        'Button1
        '
        Me.Button1.BackColor = System.Drawing.Color.FromArgb(CType(CType(60, Byte), Integer), CType(CType(60, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.Button1.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.Button1.FlatAppearance.BorderSize = 0
        Me.Button1.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.Button1.ForeColor = System.Drawing.Color.White
        Me.Button1.Location = New System.Drawing.Point(1371, 548)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(108, 35)
        Me.Button1.TabIndex = 48
        Me.Button1.Text = "OK"
        Me.Button1.UseVisualStyleBackColor = False
        '
        'ListBox1
        '
        Me.ListBox1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ListBox1.BackColor = System.Drawing.Color.Black
        Me.ListBox1.Font = New System.Drawing.Font("Consolas", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ListBox1.ForeColor = System.Drawing.Color.PowderBlue
        Me.ListBox1.FormattingEnabled = True
        Me.ListBox1.ItemHeight = 22
        Me.ListBox1.Location = New System.Drawing.Point(16, 42)
        Me.ListBox1.Name = "ListBox1"
        Me.ListBox1.Size = New System.Drawing.Size(1462, 444)
        Me.ListBox1.TabIndex = 47
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.Label5.Location = New System.Drawing.Point(15, 15)
        Me.Label5.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(74, 20)
        Me.Label5.TabIndex = 46
        Me.Label5.Text = "Protokoll:"
        '
        'MainFrm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(9.0!, 20.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(60, Byte), Integer), CType(CType(60, Byte), Integer), CType(CType(60, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(1491, 609)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.ListBox1)
        Me.Controls.Add(Me.Label5)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "MainFrm"
        Me.ShowInTaskbar = False
        Me.Text = "AI-Hotkey"
        Me.AIContextMenu.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents NotifyIcon1 As NotifyIcon
    Friend WithEvents AIContextMenu As ContextMenuStrip
    Friend WithEvents KorrigierenToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents VerbessernToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem1 As ToolStripSeparator
    Friend WithEvents Language1ToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents Language2ToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem2 As ToolStripSeparator
    Friend WithEvents SchließenToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ToolStripEinstellungen As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator1 As ToolStripSeparator
    Friend WithEvents Button1 As Button
    Friend WithEvents ListBox1 As ListBox
    Friend WithEvents Label5 As Label
    Friend WithEvents ToolStripMenuItem3 As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator2 As ToolStripSeparator
End Class
End Namespace
