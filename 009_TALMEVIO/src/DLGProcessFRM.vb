' Styles a topmost, centered dialog that stays off the taskbar, taking its colors from DLGModule.
' Each paint clips the form to a rounded outline and draws a smoothed border along that outline.
Imports System.Drawing.Drawing2D

Public Class DLGProcessFRM
    Private Sub DLGProcessFRM_Load(sender As Object, e As EventArgs) Handles Me.Load

        Me.ShowInTaskbar = False
        Me.TopMost = True
        Me.StartPosition = FormStartPosition.CenterScreen
        RTFTEXT.BackColor = DLGModule.DLGBackcolor
        RTFTEXT.ForeColor = DLGModule.DLGTExtColor
        TITLE.ForeColor = DLGModule.DLGTitelColor
        TITLE.BackColor = DLGModule.DLGBackcolor

    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        Me.BackColor = DLGModule.DLGBackcolor

        'Angepasste Ecken
        Dim radius As Integer = 30
        ' The rectangle uses the current form size, so the outline follows any resize at the next
        ' paint.
        Dim rect As New Rectangle(0, 0, Me.Width, Me.Height)
        Dim path As New GraphicsPath()
        ' Each arc sits in a 30 by 30 box, so the visible corner radius is 15 pixels.
        path.StartFigure()
        ' Oben Links
        path.AddArc(rect.X, rect.Y, radius, radius, 180, 90)
        ' Oben Rechts
        path.AddArc(rect.Right - radius, rect.Y, radius, radius, 270, 90)
        ' Unten Rechts
        path.AddArc(rect.Right - radius, rect.Bottom - radius, radius, radius, 0, 90)
        ' Unten Links
        path.AddArc(rect.X, rect.Bottom - radius, radius, radius, 90, 90)
        path.CloseFigure()
        ' The Region keeps its own outline, so the path can be disposed below.
        Me.Region = New Region(path)


        'Border
        Dim borderPen As Pen = New Pen(Color:=DLGModule.DLGFrameBackcolor, Width:=4)

        'Glättung aktivieren
        e.Graphics.SmoothingMode = SmoothingMode.AntiAlias

        ' border zeichnen
        e.Graphics.DrawPath(borderPen, path)
        borderPen.Dispose()
        path.Dispose()

    End Sub

End Class
