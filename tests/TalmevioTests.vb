' 009_TALMEVIO: the themed dialog commands through ExecuteClass, as the script host calls them. Each
' dialog is answered from a timer on the test's own thread while the command waits for it.
<CollectionDefinition("TALMEVIO dialogs", DisableParallelization:=True)>
Public Class TalmevioDialogs
End Class

' The dialogs run alone: Mono closes an open pop-up menu when another thread's window takes focus.
<Collection("TALMEVIO dialogs")>
Public Class TalmevioTests

    Private ReadOnly plugin As New TALMEVIO.FRAMEWORK()
    Private ReadOnly variables As New ScriptHost.ScriptVariables()
    Private answering As System.Windows.Forms.Timer

    Private Function Run(ByVal command As String, ParamArray parameters As String()) As String
        Dim varObj As Object = variables
        Try
            Return plugin.ExecuteClass(command, parameters, varObj)
        Finally
            If answering IsNot Nothing Then answering.Dispose()
            answering = Nothing
        End Try
    End Function

    ''' <summary>Hands each open dialog of this thread (a form or the pop-up menu) to the answer until
    ''' it returns True; after 10 s the dialog is hidden, so a broken answer cannot hang the run.</summary>
    Private Sub Answer(ByVal reply As Func(Of System.Windows.Forms.Control, Boolean))
        Dim ticks As Integer
        answering = New System.Windows.Forms.Timer With {.Interval = 50}
        AddHandler answering.Tick,
            Sub(sender, e)
                ticks += 1
                For Each dialog As System.Windows.Forms.Control In OpenDialogs()
                    If ticks > 200 Then dialog.Hide()
                    If ticks > 200 OrElse reply(dialog) Then
                        CType(sender, System.Windows.Forms.Timer).Stop()
                        Return
                    End If
                Next
            End Sub
        answering.Start()
    End Sub

    Private Shared Function OpenDialogs() As List(Of System.Windows.Forms.Control)
        Dim found As New List(Of System.Windows.Forms.Control)()
        Try
            found.AddRange(System.Windows.Forms.Application.OpenForms.Cast(Of System.Windows.Forms.Control)())
        Catch ex As InvalidOperationException
            Return found ' another test's thread opened or closed a form: look again at the next tick
        End Try
        ' A pop-up menu is no form: Mono keeps every tool strip in a list of ToolStripManager.
        Dim strips As IList = CType(GetType(System.Windows.Forms.ToolStripManager).GetField("toolstrips",
            Reflection.BindingFlags.Static Or Reflection.BindingFlags.NonPublic).GetValue(Nothing), IList)
        SyncLock strips
            For Each strip As WeakReference In strips
                If TypeOf strip.Target Is System.Windows.Forms.ContextMenuStrip Then found.Add(CType(strip.Target, System.Windows.Forms.Control))
            Next
        End SyncLock
        Return found.Where(Function(dialog) dialog.Visible AndAlso Not dialog.InvokeRequired).ToList()
    End Function

    ''' <summary>Runs a command that is to fail and closes its error box; returns how many boxes of
    ''' Windows Forms' own (not the part's dialogs) came up.</summary>
    Private Function RunFailing(ByVal command As String, ParamArray parameters As String()) As Integer
        Dim boxes As Integer
        Answer(Function(dialog)
                   If dialog.GetType().Assembly Is GetType(System.Windows.Forms.Form).Assembly Then boxes += 1
                   CType(dialog, System.Windows.Forms.Form).Close()
                   Return True
               End Function)
        Run(command, parameters)
        Return boxes
    End Function

    ''' <summary>Clicks a menu entry with the mouse: PerformClick raises no ItemClicked under Mono.</summary>
    Private Shared Sub ClickEntry(ByVal menu As System.Windows.Forms.Control, ByVal index As Integer)
        Dim bounds As System.Drawing.Rectangle = CType(menu, System.Windows.Forms.ContextMenuStrip).Items(index).Bounds
        Dim press As New System.Windows.Forms.MouseEventArgs(System.Windows.Forms.MouseButtons.Left, 1, bounds.X + bounds.Width \ 2, bounds.Y + bounds.Height \ 2, 0)
        For Each handler As String In {"OnMouseMove", "OnMouseDown", "OnMouseUp"}
            GetType(System.Windows.Forms.Control).GetMethod(handler, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(menu, {press})
        Next
    End Sub

    Private Shared Sub ClickOk(ByVal dialog As System.Windows.Forms.Control)
        CType(dialog.Controls("BUTTON"), System.Windows.Forms.Button).PerformClick()
    End Sub

    Private Function Values(ByVal prefix As String, ParamArray names As String()) As String()
        Return names.Select(Function(name) variables.Value(prefix & name)).ToArray()
    End Function

    <Fact>
    Public Sub ColorsStoreTheFiveColoursInTheHostVariables()
        Assert.Null(Run("FORMS_COLORS", "#101010", "#202020", "#303030", "#404040", "Red"))
        Assert.Equal({"#101010", "#202020", "#303030", "#404040", "Red"},
                     Values("MCFORM.", "BACKCOLOR", "FRAMEBACKCOLOR", "TITELCOLOR", "TEXTCOLOR", "BUTTONBACKCOLOR"))
        ' Too few parameters: an error box; the colours up to the gap are stored.
        Assert.Equal(1, RunFailing("FORMS_COLORS", "#A0A0A0", "#B0B0B0"))
        Assert.Equal({"#A0A0A0", "#B0B0B0", "#303030"}, Values("MCFORM.", "BACKCOLOR", "FRAMEBACKCOLOR", "TITELCOLOR"))
    End Sub

    <Fact>
    Public Sub MessageShowsTitleAndCentredTextInTheHostColours()
        Run("FORMS_COLORS", "#102030", "#405060", "#FFFFFF", "#11EE22", "Red")
        Dim seen As String = Nothing
        Answer(Function(dialog)
                   Dim text As System.Windows.Forms.RichTextBox = CType(dialog.Controls("RTFTEXT"), System.Windows.Forms.RichTextBox)
                   text.SelectAll()
                   seen = String.Join("|", dialog.Controls("TITLE").Text, text.Text, text.SelectionAlignment,
                       System.Drawing.ColorTranslator.ToHtml(text.BackColor), System.Drawing.ColorTranslator.ToHtml(text.ForeColor),
                       System.Drawing.ColorTranslator.ToHtml(dialog.Controls("BUTTON").BackColor))
                   ClickOk(dialog)
                   Return True
               End Function)
        Run("FORMS_MESSAGE", "Hinweis", "Befund gespeichert", "1")
        Assert.Equal("Hinweis|Befund gespeichert|Center|#102030|#11EE22|Red", seen)

        ' An unreadable colour and too few parameters end in the error box, and no message is shown.
        variables.Value("MCFORM.TEXTCOLOR") = "keine Farbe"
        Assert.Equal(1, RunFailing("FORMS_MESSAGE", "Hinweis", "Text", "0"))
        variables.Value("MCFORM.TEXTCOLOR") = ""
        Assert.Equal(1, RunFailing("FORMS_MESSAGE", "Hinweis", "Text"))
    End Sub

    <Fact>
    Public Sub MenuShowPutsTheChosenValueInMenuResult()
        Run("FORMS_MENU_ADD", "Öffnen", "OPEN", "15")
        Run("FORMS_MENU_ADD", "-", "SEP", "1")
        Run("FORMS_MENU_ADD", "Liste", "LIST", "20")
        Assert.Equal("3", variables.Value("MCFORM.MENU_COUNT"))
        Dim shown As New List(Of String)()
        Answer(Function(menu)
                   Dim items As System.Windows.Forms.ToolStripItemCollection = CType(menu, System.Windows.Forms.ContextMenuStrip).Items
                   For Each item As System.Windows.Forms.ToolStripItem In items
                       shown.Add(item.GetType().Name & ":" & item.Text & If(item.Image Is Nothing, "", "+image"))
                   Next
                   ClickEntry(menu, 2)
                   Return True
               End Function)
        Run("FORMS_MENU_SHOW", "1")
        Assert.Equal({"ToolStripMenuItem:Öffnen+image", "ToolStripSeparator:", "ToolStripMenuItem:Liste+image"}, shown)
        Assert.Equal("LIST", variables.Value("MCFORM.MENU_RESULT"))
        Assert.Equal("0", variables.Value("MCFORM.MENU_COUNT"))
    End Sub

    <Fact>
    Public Sub MenuRulesForCountIconsAndParameters()
        ' An unset count shows no menu and writes no result.
        Run("FORMS_MENU_SHOW", "1")
        Assert.DoesNotContain("MCFORM.MENU_RESULT", variables.Names)

        ' Too few parameters for an entry: an error box, and the count stays.
        Assert.Equal(1, RunFailing("FORMS_MENU_ADD", "Ohne Bild", "A"))
        Assert.Equal("", variables.Value("MCFORM.MENU_COUNT"))

        Run("FORMS_MENU_ADD", "Ohne Bild", "A", "0")
        Run("FORMS_MENU_ADD", "Außerhalb", "B", "26")
        Run("FORMS_MENU_ADD", "Datei fehlt", "C", Path.Combine(Path.GetTempPath(), "talmevio-none.png"))
        ' SHOW without its position parameter fails silently and keeps the entries.
        Run("FORMS_MENU_SHOW")
        Assert.Equal("3", variables.Value("MCFORM.MENU_COUNT"))
        Assert.DoesNotContain("MCFORM.MENU_RESULT", variables.Names)

        ' Dismissed without a click: the result is empty, the count starts again.
        Dim images As New List(Of Boolean)()
        Answer(Function(menu)
                   Dim strip As System.Windows.Forms.ContextMenuStrip = CType(menu, System.Windows.Forms.ContextMenuStrip)
                   images.AddRange(strip.Items.Cast(Of System.Windows.Forms.ToolStripItem)().Select(Function(item) item.Image IsNot Nothing))
                   strip.Close()
                   Return True
               End Function)
        variables.Value("MCFORM.MENU_RESULT") = "vorher"
        Run("FORMS_MENU_SHOW", "0")
        Assert.Equal({False, True, False}, images)
        Assert.Equal("", variables.Value("MCFORM.MENU_RESULT"))
        Assert.Equal("0", variables.Value("MCFORM.MENU_COUNT"))
    End Sub

    <Fact>
    Public Sub ListShowWritesTheTickedCaptionsAndTheirCount()
        Run("FORMS_LIST_ADD", "Zucker", "Z", "1")
        Run("FORMS_LIST_ADD", "Apfel", "A", "0")
        Run("FORMS_LIST_ADD", "Milch", "M", "")
        Assert.Equal("3", variables.Value("MCFORM.LIST_COUNT"))
        Dim shown As New List(Of String)()
        Answer(Function(dialog)
                   Dim list As System.Windows.Forms.CheckedListBox = CType(dialog.Controls("CheckedListBox1"), System.Windows.Forms.CheckedListBox)
                   shown.Add(dialog.Controls("TITLE").Text)
                   For i As Integer = 0 To list.Items.Count - 1
                       shown.Add(list.Items(i).ToString() & "=" & list.GetItemChecked(i).ToString())
                   Next
                   list.SetItemChecked(0, True)
                   ClickOk(dialog)
                   Return True
               End Function)
        Run("FORMS_LIST_SHOW", "Auswahl", "0", "1")
        ' The dialog lists the entries sorted; the results are the captions of the ticked ones.
        Assert.Equal({"Auswahl", "Apfel=False", "Milch=False", "Zucker=True"}, shown)
        Assert.Equal({"2", "Apfel", "Zucker"}, Values("MCFORM.LIST_RESULT", "_COUNT", "1", "2"))
        Assert.Equal("0", variables.Value("MCFORM.LIST_COUNT"))
    End Sub

    <Fact>
    Public Sub ListAddStoresTheValueAndTheSelection()
        Run("FORMS_LIST_ADD", "Eins", "a=b;c", "True")
        Run("FORMS_LIST_ADD", "Zwei", "b", "-1")
        Run("FORMS_LIST_ADD", "Drei", "c", "False")
        Run("FORMS_LIST_ADD", "Vier", "d", "2")
        Assert.Equal({"abc", "1", "1", "0", "1"}, Values("MCFORM.LIST_", "VALUE1", "SELECTED1", "SELECTED2", "SELECTED3", "SELECTED4"))
        ' Text that is neither a number nor a truth value, or a missing parameter: an error box,
        ' and the count stays.
        Assert.Equal(1, RunFailing("FORMS_LIST_ADD", "Fünf", "e", "ja"))
        Assert.Equal(1, RunFailing("FORMS_LIST_ADD", "Fünf", "e"))
        Assert.Equal("4", variables.Value("MCFORM.LIST_COUNT"))
    End Sub

    <Fact>
    Public Sub ListShowRulesForCountLimitAndParameters()
        ' An unset count ends in the error box and shows no list.
        Assert.Equal(1, RunFailing("FORMS_LIST_SHOW", "Auswahl", "0", "1"))
        Assert.DoesNotContain("MCFORM.LIST_RESULT_COUNT", variables.Names)

        Run("FORMS_LIST_ADD", "C", "3", "")
        Run("FORMS_LIST_ADD", "B", "2", "")
        Run("FORMS_LIST_ADD", "A", "1", "")
        ' Too few parameters: the error box, and the entries stay.
        Assert.Equal(1, RunFailing("FORMS_LIST_SHOW", "Auswahl"))
        Assert.Equal("3", variables.Value("MCFORM.LIST_COUNT"))

        ' With a limit of 2, "all" ticks the first two of the sorted list.
        Answer(Function(dialog)
                   CType(dialog.Controls("ALLBUTTON"), System.Windows.Forms.Button).PerformClick()
                   ClickOk(dialog)
                   Return True
               End Function)
        Run("FORMS_LIST_SHOW", "Auswahl", "2", "1")
        Assert.Equal({"2", "A", "B"}, Values("MCFORM.LIST_RESULT", "_COUNT", "1", "2"))

        ' One ticked entry gives one result; none ticked gives a count of 0.
        Run("FORMS_LIST_ADD", "Y", "y", "1")
        Run("FORMS_LIST_ADD", "X", "x", "0")
        Answer(Function(dialog)
                   ClickOk(dialog)
                   Return True
               End Function)
        Run("FORMS_LIST_SHOW", "Auswahl", "0", "0")
        Assert.Equal({"1", "Y"}, Values("MCFORM.LIST_RESULT", "_COUNT", "1"))
        Answer(Function(dialog)
                   ClickOk(dialog)
                   Return True
               End Function)
        Run("FORMS_LIST_SHOW", "Auswahl", "0", "1")
        Assert.Equal("0", variables.Value("MCFORM.LIST_RESULT_COUNT"))

        ' Without a limit, every entry ticked beforehand stays ticked.
        Run("FORMS_LIST_ADD", "Q", "q", "1")
        Run("FORMS_LIST_ADD", "R", "r", "1")
        Answer(Function(dialog)
                   ClickOk(dialog)
                   Return True
               End Function)
        Run("FORMS_LIST_SHOW", "Auswahl", "0", "1")
        Assert.Equal({"2", "Q", "R"}, Values("MCFORM.LIST_RESULT", "_COUNT", "1", "2"))
    End Sub

    <Fact>
    Public Sub SaveIniWritesOneValue()
        Dim file As String = Path.Combine(Path.GetTempPath(), "talmevio-" & Guid.NewGuid().ToString("N") & ".ini")
        Try
            Assert.True(plugin.SaveIni(file, "Dialog", "Farbe", "#FFFFFF"))
            Assert.True(plugin.SaveIni(file, "Dialog", "Breite", "200"))
            Assert.True(plugin.SaveIni(file, "Dialog", "Farbe", "Rot"))
            Assert.Equal({"[Dialog]", "Farbe=Rot", "Breite=200"}, System.IO.File.ReadAllLines(file))
            ' Nothing as value deletes the key.
            Assert.True(plugin.SaveIni(file, "Dialog", "Farbe", Nothing))
            Assert.Equal({"[Dialog]", "Breite=200"}, System.IO.File.ReadAllLines(file))
        Finally
            System.IO.File.Delete(file)
        End Try
    End Sub

End Class
