' Provides a borderless, rounded dialog with a checked list that caps how many entries can be
' checked and hands the checked positions back as text. The caller fills the list and may set
' MaxChecked before showing the form; activation sets LoadLST, after which a refused check shows a
' message instead of being dropped silently. Pressing BUTTON joins the checked indices into
' DLGModule.ReturnValue and hides the form, so the caller reads that shared field afterwards.
' Colours come from the DLGModule fields.
Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices

Public Class DLGCheckList
    Private suppressItemCheck As Boolean
    Public fillingList As Boolean = False
    Private Const WM_NCLBUTTONDOWN As Integer = &HA1
    Private Const HTCAPTION As Integer = 2
    ''' <summary>
    ''' Upper limit of checked entries; 0 means no limit was set and is replaced by the item count.
    ''' </summary>
    Public MaxChecked As Integer

    ''' <summary>
    ''' False while the caller is still filling the list, so excess checks are refused without a
    ''' message; set True once the form is activated.
    ''' </summary>
    Public LoadLST As Boolean

    Private Sub DLGCheckList_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        BUTTON.BackColor = DLGButtonColor
        BUTTON.ForeColor = DLGTitelColor

        CheckedListBox1.BackColor = DLGBackcolor
        CheckedListBox1.ForeColor = DLGTExtColor

        TITLE.ForeColor = DLGTitelColor
        TITLE.BackColor = DLGBackcolor
        CheckedListBox1.CheckOnClick = True
    End Sub

    Private Sub DLGCheckList_Activated(sender As Object, e As EventArgs) Handles MyBase.Activated

        ' A caller that never set a limit gets one equal to the list length, which allows every
        ' entry to be checked.
        If MaxChecked = 0 Then
            MaxChecked = CheckedListBox1.Items.Count
        End If
        LoadLST = True
    End Sub
    ''' <summary>
    ''' A left press on the borderless form, or on TITLE below, is passed to Windows as a caption
    ''' press so the window can be dragged.
    ''' </summary>
    Private Sub Form1_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseDown
        If e.Button = System.Windows.Forms.MouseButtons.Left Then
            DLGModule.ReleaseCapture()
            DLGModule.SendMessage(Me.Handle, WM_NCLBUTTONDOWN, New IntPtr(HTCAPTION), IntPtr.Zero)
        End If
    End Sub

    Private Sub TITLE_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles TITLE.MouseDown
        If e.Button = System.Windows.Forms.MouseButtons.Left Then
            DLGModule.ReleaseCapture()
            DLGModule.SendMessage(Me.Handle, WM_NCLBUTTONDOWN, New IntPtr(HTCAPTION), IntPtr.Zero)
        End If
    End Sub

    ''' <summary>
    ''' ItemCheck fires before the new state is applied, so CheckedItems.Count still excludes the
    ''' change. Example: MaxChecked 3 with 3 already checked, and checking a fourth gives
    ''' 3+1=4&gt;3, so it is turned back to Unchecked. Unchecking never adds 1 and is always
    ''' allowed.
    ''' </summary>
    Private Sub CheckedListBox1_ItemCheck(sender As Object, e As ItemCheckEventArgs) Handles CheckedListBox1.ItemCheck
        Dim currentlychecked As Integer
        currentlychecked = CheckedListBox1.CheckedItems.Count


        If MaxChecked = 0 AndAlso LoadLST Then MaxChecked = CheckedListBox1.Items.Count

        If e.NewValue = CheckState.Checked Then
            currentlychecked += 1
        End If

        If currentlychecked > MaxChecked And MaxChecked > 0 Then

            ' While loading, the refused check is reverted quietly.
            If LoadLST = False Then
                e.NewValue = CheckState.Unchecked
                Return
            End If
            e.NewValue = CheckState.Unchecked
            MessageBox.Show("Du kannst nur maximal " & MaxChecked.ToString & " Elemente auswählen.")
        End If
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)

        ' Hintergrundfarbe setzen
        Me.BackColor = DLGBackcolor
        Me.CheckedListBox1.BackColor = DLGFrameBackcolor

        ' Ecken abrunden
        Dim tl As Integer = 30 ' Größe der abgerundeten Ecken
        ' Each corner is an arc in a 30×30 box, and the four arcs joined form the rounded outline.
        Dim viewRect As Rectangle = New Rectangle(0, 0, Me.Width, Me.Height)
        Dim path As GraphicsPath = New GraphicsPath()

        path.StartFigure()
        path.AddArc(viewRect.X, viewRect.Y, tl, tl, 180, 90)
        path.AddArc(viewRect.Right - tl, viewRect.Y, tl, tl, 270, 90)
        path.AddArc(viewRect.Right - tl, viewRect.Bottom - tl, tl, tl, 0, 90)
        path.AddArc(viewRect.X, viewRect.Bottom - tl, tl, tl, 90, 90)
        path.CloseFigure()

        Dim oldRegion As Region = Me.Region
        ' Setting the new region first and then disposing the old one means the form never points
        ' at a disposed region.
        Me.Region = New Region(path)
        If oldRegion IsNot Nothing Then oldRegion.Dispose()

        ' Rahmen zeichnen
        Dim borderpen As Pen = New Pen(DLGFrameBackcolor, 4)
        e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
        e.Graphics.DrawPath(borderpen, path)
        borderpen.Dispose()
        path.Dispose()

    End Sub

    ''' <summary>
    ''' CheckedIndices is walked in list order, so checked rows 0, 2 and 5 give "0;2;5"; no checks
    ''' give "".
    ''' </summary>
    Private Function GetSelectedIndicesAsString() As String
        Dim selectedIndices As New List(Of String)()

        For Each index As Integer In CheckedListBox1.CheckedIndices
            selectedIndices.Add(index.ToString()) ' Konvertiere zu String und füge der Liste hinzu
        Next

        ' Wenn keine Einträge ausgewählt sind, wird eine leere Zeichenfolge zurückgegeben
        Return String.Join(";", selectedIndices) ' Füge sie als getrennte Zeichenfolge zusammen
    End Function


    Private Sub BUTTON_Click(sender As Object, e As EventArgs) Handles BUTTON.Click
        Try

            If CheckedListBox1.CheckedItems.Count > 0 Then
                ' Hide keeps the form and its check states alive, so the instance can be shown
                ' again.
                DLGModule.ReturnValue = GetSelectedIndicesAsString()
            Else
                DLGModule.ReturnValue = ""
            End If
            Me.Hide()
        Catch ex As Exception
        End Try
    End Sub
    Private Sub ALLBUTTON_Click(sender As Object, e As EventArgs) Handles ALLBUTTON.Click
        Try
            ' Only the first MaxChecked rows are checked; each SetItemChecked still passes through
            ' the ItemCheck limit.
            If MaxChecked > 0 Then
                For i As Integer = 0 To MaxChecked - 1
                    CheckedListBox1.SetItemChecked(i, True) ' Setze alle Einträge auf "checked"
                Next
            Else
                For i As Integer = 0 To CheckedListBox1.Items.Count - 1
                    CheckedListBox1.SetItemChecked(i, True) ' Setze alle Einträge auf "checked"
                Next
            End If
        Catch ex As Exception
        End Try
    End Sub
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Try
            ' Clears every check, which is always within the limit.
            For i As Integer = 0 To CheckedListBox1.Items.Count - 1
                CheckedListBox1.SetItemChecked(i, False) ' Setze alle Einträge auf "unchecked"
            Next

        Catch ex As Exception
        End Try
    End Sub
End Class
