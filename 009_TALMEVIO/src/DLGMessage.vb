' Shows a message in a borderless, always-on-top dialog with rounded corners and no taskbar entry,
' using the DLGModule colours. RTFTEXT gets a copy/paste context menu at load, and
' CenterTextInRichTextBox centres the text already in it. The dialog is dragged through a caption
' press sent to Windows. It is disposed rather than hidden when BUTTON is pressed, so the instance
' cannot be shown again.
Imports System.Drawing.Drawing2D

Public Class DLGMessage

    Private Sub MSGFRM_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            Me.ShowInTaskbar = False
            Me.TopMost = True

            BUTTON.BackColor = DLGButtonColor
            BUTTON.ForeColor = DLGTitelColor

            RTFTEXT.BackColor = DLGBackcolor
            RTFTEXT.ForeColor = DLGTExtColor

            TITLE.ForeColor = DLGTitelColor
            TITLE.BackColor = DLGBackcolor

            ' The menu items are wired to CopyText and PasteText through AddressOf instead of
            ' Handles, because they are created at run time.
            Dim mnu As New ContextMenuStrip()
            Dim mnuCopy As New ToolStripMenuItem("Kopieren", Nothing, AddressOf Me.CopyText)
            mnu.Items.Add(mnuCopy)
            Dim mnuPaste As New ToolStripMenuItem("Einfügen", Nothing, AddressOf Me.PasteText)
            mnu.Items.Add(mnuPaste)
            RTFTEXT.ContextMenuStrip = mnu
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The form has no title bar. A left press on the background is sent to Windows as a caption
    ''' press (WM_NCLBUTTONDOWN with HTCAPTION), and Windows then
    ''' drags the window. ReleaseCapture comes first so the form's own mouse capture does not hold
    ''' the drag.
    ''' </summary>
    Private Sub Form1_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseDown
        If e.Button = System.Windows.Forms.MouseButtons.Left Then
            DLGModule.ReleaseCapture()
            DLGModule.SendMessage(Me.Handle, DLGModule.WM_NCLBUTTONDOWN, New IntPtr(DLGModule.HTCAPTION), IntPtr.Zero)
        End If
    End Sub
    Private Sub TITLE_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles TITLE.MouseDown
        If e.Button = System.Windows.Forms.MouseButtons.Left Then
            DLGModule.ReleaseCapture()
            DLGModule.SendMessage(Me.Handle, DLGModule.WM_NCLBUTTONDOWN, New IntPtr(DLGModule.HTCAPTION), IntPtr.Zero)
        End If
    End Sub

    ''' <summary>
    ''' SelectionAlignment applies to the selected paragraphs, so the text is selected in full first
    ''' and deselected afterwards to leave no highlight. It only affects text present when it is
    ''' called.
    ''' </summary>
    Sub CenterTextInRichTextBox()
        ' Wählt den gesamten Text aus
        RTFTEXT.SelectAll()

        ' Setzt die Ausrichtung auf zentriert
        RTFTEXT.SelectionAlignment = HorizontalAlignment.Center

        ' Hebt die Auswahl auf
        RTFTEXT.DeselectAll()
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)

        ' Hintergrundfarbe setzen
        Me.BackColor = DLGBackcolor

        ' Ecken abrunden
        Dim tl As Integer = 30 ' Größe der abgerundeten Ecken
        Dim viewRect As Rectangle = New Rectangle(0, 0, Me.Width, Me.Height)
        Dim path As GraphicsPath = New GraphicsPath()

        path.StartFigure()
        ' The arcs start at the top-left corner and run clockwise, each sweeping 90 degrees in a
        ' 30-pixel box.
        path.AddArc(viewRect.X, viewRect.Y, tl, tl, 180, 90)
        path.AddArc(viewRect.Right - tl, viewRect.Y, tl, tl, 270, 90)
        path.AddArc(viewRect.Right - tl, viewRect.Bottom - tl, tl, tl, 0, 90)
        path.AddArc(viewRect.X, viewRect.Bottom - tl, tl, tl, 90, 90)
        path.CloseFigure()

        Me.Region = New Region(path)

        ' Rahmen zeichnen
        Dim borderpen As Pen = New Pen(DLGFrameBackcolor, 4)
        e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
        e.Graphics.DrawPath(borderpen, path)
        borderpen.Dispose()
        path.Dispose()

    End Sub

    Private Sub BUTTON_Click(sender As Object, e As EventArgs) Handles BUTTON.Click
        Try
            ' Dispose closes the form and releases its handle and controls.
            MyBase.Dispose()
        Catch ex As Exception

        End Try
    End Sub

    Private Sub CopyText(ByVal sender As Object, ByVal e As EventArgs)
        ' An empty selection leaves the clipboard untouched.
        If RTFTEXT.SelectedText <> "" Then
            Clipboard.SetText(RTFTEXT.SelectedText)
        End If
    End Sub

    Private Sub PasteText(ByVal sender As Object, ByVal e As EventArgs)
        If Clipboard.ContainsText() Then
            ' Assigning SelectedText replaces the selection, or inserts at the caret when nothing
            ' is selected.
            RTFTEXT.SelectedText = Clipboard.GetText()
        End If
    End Sub

End Class
