<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class AIBarFrm
    Inherits System.Windows.Forms.Form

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

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        SuspendLayout()
        ' 
        ' AIBarFrm
        ' 
        AutoScaleDimensions = New SizeF(9F, 20F)
        AutoScaleMode = AutoScaleMode.Font
        BackColor = Color.FromArgb(CByte(40), CByte(40), CByte(43))
        ClientSize = New Size(356, 56)
        FormBorderStyle = FormBorderStyle.None
        Name = "AIBARFRM"
        ShowInTaskbar = False
        Text = "AI-BAR"
        TopMost = True
        ResumeLayout(False)

    End Sub
End Class
