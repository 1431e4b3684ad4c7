' Shows a small dark popup that stays on top and out of the taskbar, and is sized around its
' picture. On every paint it clips the window to a rounded rectangle and draws an outline along
' that edge. Clicking the picture closes it.
Imports System.Drawing.Drawing2D

Namespace AI_Hotkey
Public Class MINIMSG
    Private Sub MINIMSG_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        TopMost = True
        ' Leaves 40 pixels beside the picture, e.g. a 200-pixel picture gives a 240-pixel wide
        ' popup.
        Width = PictureBox1.Width + 40
        ShowInTaskbar = False
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)

        BackColor = Color.FromArgb(40, 40, 43)

        Dim radiusSize As Integer = 20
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
        ' The window is clipped to the rounded path. The previous region is disposed once
        ' replaced, so repeated paints don't pile up regions.
        Region = New Region(path)
        If oldRegion IsNot Nothing Then oldRegion.Dispose()
        Dim p As Pen = New Pen(Color.FromArgb(50, 50, 54), 4)
        e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
        e.Graphics.DrawPath(p, path)
        p.Dispose()
        path.Dispose()
    End Sub

    Private Sub PictureBox1_Click(sender As Object, e As EventArgs) Handles PictureBox1.Click
        Try
            ' Disposing the form closes it, and any exception is swallowed.
            Me.Dispose()
        Catch ex As Exception

        End Try
    End Sub
End Class
End Namespace
