' Shows a top-most popup near the bottom-right of the working area, with buttons to close,
' recenter or reset, and copy the text. On every paint it re-reads colour settings from the RUN
' section of the INI file and applies them to the form, text box and close button. It then clips
' the window to a rounded rectangle and draws an outline. Because colours are read during
' painting, INI changes show up on the next repaint without reopening.
Imports System.Drawing.Drawing2D

Namespace AI_Hotkey
Public Class SpeechBoxFRM
    Private Sub SpeechBoxFRM_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            ' The form sits 50 pixels from the right edge and 80 from the bottom. E.g. on a
            ' 1920x1040 working area a 400x300 form lands at Left 1470, Top 660.
            Me.Left = My.Computer.Screen.WorkingArea.Width - 50 - Me.Width
            Me.Top = (My.Computer.Screen.WorkingArea.Height - 80) - Me.Height
            ShowInTaskbar = False
            TopMost = True

            ToolTip1.SetToolTip(Button1, "Schließt das Fenster")
            ToolTip1.SetToolTip(Button2, "Zentriert die Form wieder in die Mitte des Bildschirms. Ein Rechtsklick bringt sie in die Originalform und zentriert das Fenster.")
            ToolTip1.SetToolTip(Button3, "Kopiert den Inhalt ins Clipboard")

        Catch ex As Exception

        End Try

    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Try
            Me.Dispose()
        Catch ex As Exception

        End Try
    End Sub

    Private Sub Button2_MouseUp(sender As Object, e As MouseEventArgs) Handles Button2.MouseUp
        ' Only a right click restores the 777x338 client size. Any mouse button releasing on it
        ' recenters.
        If e.Button = MouseButtons.Right Then ClientSize = New Size(777, 338)
        CenterToScreen()
    End Sub

    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click
        ' Clipboard.SetText rejects an empty string, so copying is skipped when there is no text.
        If RTF1.Text <> "" Then Clipboard.SetText(RTF1.Text)
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)

        ' An empty POPCOLOR leaves the designer colours in place and switches the outline to a
        ' fixed fallback colour.
        Dim tmp As String = IniFile.ReadIni(STDINIFILE, "RUN", "POPCOLOR")
        If tmp <> "" Then
            ' The text box and close button take the form's background. POPCOLORTXT supplies the
            ' text colour.
            BackColor = TranslateColorString(IniFile.ReadIni(STDINIFILE, "RUN", "POPCOLOR"))
            RTF1.ForeColor = TranslateColorString(IniFile.ReadIni(STDINIFILE, "RUN", "POPCOLORTXT"))
            Button1.BackColor = BackColor
            Button1.ForeColor = RTF1.ForeColor
            RTF1.BackColor = BackColor
        End If

        Dim tmp2 As String
        Dim radiusSize As Integer = 30
        Dim rectf As Rectangle = New Rectangle(0, 0, Width, Height)

        Dim path As GraphicsPath = New GraphicsPath()
        path.StartFigure()
        'top left.
        path.AddArc(rectf.X, rectf.Y, radiusSize, radiusSize, 180, 90)
        'top right.
        path.AddArc(rectf.Right - radiusSize, rectf.Y, radiusSize, radiusSize, 270, 90)
        'bottom right.
        path.AddArc(rectf.Right - radiusSize, rectf.Bottom - radiusSize, radiusSize, radiusSize, 0, 90)
        'bottom left.
        path.AddArc(rectf.X, rectf.Bottom - radiusSize, radiusSize, radiusSize, 90, 90)
        path.CloseFigure()

        Dim oldRegion As Region = Region
        ' This replaces the clip region the same way as the small popup, disposing the old one.
        Region = New Region(path)
        If oldRegion IsNot Nothing Then oldRegion.Dispose()
        ' POPCOLORLINE is only consulted when POPCOLOR is set.
        If tmp <> "" Then
            tmp2 = IniFile.ReadIni(STDINIFILE, "RUN", "POPCOLORLINE")
        Else
            tmp2 = "60;60;64"
        End If
        ' The 4-pixel pen is centred on the region's edge, so the clip hides its outer half and
        ' about 2 pixels show.
        Dim p As Pen = New Pen(TranslateColorString(tmp2), 4)
        e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
        e.Graphics.DrawPath(p, path)
        p.Dispose()
        path.Dispose()
    End Sub

End Class
End Namespace
