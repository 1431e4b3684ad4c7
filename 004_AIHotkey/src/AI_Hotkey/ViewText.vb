' Pop-up text window placed near the bottom right of the screen's working area, coloured from the
' POPCOLOR keys; its button disposes it.
Namespace AI_Hotkey
Public Class ViewText
    Private Sub ViewText_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            ' For example, with a working-area width of 1920 and a form width of 400, Left is
            ' 1470.
            Me.Left = My.Computer.Screen.WorkingArea.Width - 50 - Me.Width
            Me.Top = (My.Computer.Screen.WorkingArea.Height - 80) - Me.Height
            ' The text colours are applied only when POPCOLOR itself is set.
            If IniFile.ReadIni(STDINIFILE, "RUN", "POPCOLOR") <> "" Then
                BackColor = TranslateColorString(IniFile.ReadIni(STDINIFILE, "RUN", "POPCOLOR"))
                RTF1.BackColor = BackColor
                RTF1.ForeColor = TranslateColorString(IniFile.ReadIni(STDINIFILE, "RUN", "POPCOLORTXT"))
                Label1.ForeColor = RTF1.ForeColor
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Try
            Me.Dispose()
        Catch ex As Exception

        End Try
    End Sub
End Class
End Namespace
