' Message dialog whose only button closes it with OK.
Namespace AI_Hotkey
Public Class MSGFRM
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub
End Class
End Namespace
