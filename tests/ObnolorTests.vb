' 007_OBNOLOR: each job group through ExecuteClass, as the script host calls it (German culture:
' dates arrive as "01.03.2024"). Interruptions come from a SQLite file read through the DAO stand-in.
Imports System.Globalization
Imports System.Threading
Imports System.Windows.Forms

Public Class ObnolorTests
    Implements IDisposable

    ''' <summary>
    ''' Field initializers run before the constructor body, so this holds the caller's culture from
    ''' before the switch to de-DE, and Dispose puts it back.
    ''' </summary>
    Private ReadOnly _culture As CultureInfo = CultureInfo.CurrentCulture
    ''' <summary>
    ''' A new GUID-named folder per test-class instance, so tests never see each other's files;
    ''' Dispose deletes it with everything in it.
    ''' </summary>
    Private ReadOnly _dir As String = Path.Combine(Path.GetTempPath(), "obnolor-" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' One plugin instance serves every Run call of a test and the direct SHOW_COLOR_DIALOG calls.
    ''' </summary>
    Private ReadOnly _plugin As New OBNOLOR.FRAMEWORK()

    Public Sub New()
        ' The expected results are written as de-DE dates such as "03.04.2024", so parsing and
        ' formatting in the plugin are made to follow this culture.
        Thread.CurrentThread.CurrentCulture = New CultureInfo("de-DE")
        Directory.CreateDirectory(_dir)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Thread.CurrentThread.CurrentCulture = _culture
        Directory.Delete(_dir, True)
    End Sub

    Private Function Run(ByVal command As String, ParamArray parameters As String()) As String
        ' Each call gets a fresh ScriptVariables object, handed over typed as Object, so no
        ' variable set by one command carries into the next.
        Dim varObj As Object = New ScriptHost.ScriptVariables()
        Return _plugin.ExecuteClass(command, parameters, varObj)
    End Function

    ''' <summary>A SQLite file with unterbrechungen(patientid, datum): patient 7 on 4 and 5 March 2024, patient 8 on 6 March.</summary>
    Private Function MakeDatabase() As String
        ' Patient 7's rows go in out of date order (05 before 04), which lets GETBREAKDAYS show
        ' that it returns them sorted as "04.03.2024, 05.03.2024".
        Return InterruptionDatabase.Create(Path.Combine(_dir, "unterbrechungen.db"),
            Tuple.Create(7, "2024-03-05"), Tuple.Create(7, "2024-03-04"), Tuple.Create(8, "2024-03-06"))
    End Function

    ''' <summary>Clicks the button with this text in the next dialog that opens on this thread (typing into its text box first).</summary>
    Private Sub AnswerWith(ByVal buttonText As String, Optional ByVal typed As String = Nothing)
        ' A Windows Forms timer ticks through the message loop of this thread, which keeps running
        ' inside a modal dialog, so the answer arrives while Run is still blocked; at 300 ms a
        ' tick, 30 ticks give about 9 seconds.
        Dim timer As New System.Windows.Forms.Timer With {.Interval = 300}
        Dim ticks As Integer = 0
        AddHandler timer.Tick,
            Sub()
                ticks += 1
                If ticks > 30 Then ' no such button: close the dialog so the run can't hang
                    timer.Stop()
                    ' Closing a form removes it from OpenForms, so the collection is copied to a
                    ' list before the loop.
                    For Each form As Form In Application.OpenForms.Cast(Of Form)().ToList() : form.Close() : Next
                    Return
                End If
                ' Forms that report InvokeRequired belong to another thread and can't be touched
                ' from here, so only this thread's forms are searched.
                For Each form As Form In Application.OpenForms.Cast(Of Form)().Where(Function(f) Not f.InvokeRequired).ToList()
                    Dim controls As New List(Of Control)
                    ' Breadth-first walk over the whole control tree, since a dialog's buttons and
                    ' text box may sit inside nested panels.
                    Dim pending As New Queue(Of Control)({form})
                    While pending.Count > 0
                        Dim c As Control = pending.Dequeue()
                        controls.Add(c)
                        For Each child As Control In c.Controls : pending.Enqueue(child) : Next
                    End While
                    ' The match is on the exact caption, so callers must pass the dialog's own
                    ' wording, such as "Abbruch" in one dialog and "Abbrechen" in another.
                    Dim button As Button = controls.OfType(Of Button)().FirstOrDefault(Function(b) b.Text = buttonText)
                    ' A form without the button is passed over; if no form has it yet, the next
                    ' tick looks again.
                    If button Is Nothing Then Continue For
                    ' Stopping before the click makes each AnswerWith call answer one dialog only,
                    ' so a later dialog needs its own call.
                    timer.Stop()
                    ' The last RichTextBox found in the walk gets the text; when text is given and
                    ' the dialog has no RichTextBox, Last throws inside the tick handler.
                    If typed IsNot Nothing Then controls.OfType(Of RichTextBox)().Last().Text = typed
                    button.PerformClick()
                    Return
                Next
            End Sub
        ' Must start before the Run that opens the dialog, because Run does not return until the
        ' dialog is closed.
        timer.Start()
    End Sub

    <Fact>
    Public Sub GetDauerLeavesOutHolidaysAndWeekends()
        ' Easter 2024: Karfreitag 29.3., Sa 30.3., Ostersonntag 31.3., Ostermontag 1.4.
        Assert.Equal("9", Run("GETDAUER", "7", "25.03.2024", "02.04.2024", "False", "False", "False", "True", "by", "False", ""))
        ' From 25.03 to 02.04.2024 there are 9 calendar days; leaving out Karfreitag, the weekend
        ' and Ostermontag leaves 25, 26, 27, 28 March and 2 April, which is 5.
        Assert.Equal("5", Run("GETDAUER", "7", "25.03.2024", "02.04.2024", "True", "True", "True", "True", "by", "False", ""))
        ' Setting the fourth flag to False, with the other three still False, moves the count from
        ' 9 to 8.
        Assert.Equal("8", Run("GETDAUER", "7", "25.03.2024", "02.04.2024", "False", "False", "False", "False", "by", "False", ""))
        ' The expected 03.04.2024 fits with 28.03 counting as the first day, and 02.04 and 03.04
        ' as the next two after the Easter days.
        Assert.Equal("03.04.2024", Run("GETENTDATUM", "28.03.2024", "3", "True", "True", "True", "True", "by", "0", ""))
    End Sub

    <Fact>
    Public Sub StateHolidayCountsOnlyInItsState()
        ' Allerheiligen (1.11.2024) in Bayern, not in Berlin; Buß- und Bettag (20.11.2024) only in Sachsen.
        Assert.Equal("0", Run("GETDAUER", "7", "01.11.2024", "01.11.2024", "True", "False", "False", "True", "by", "False", ""))
        ' 1.11.2024 is a Friday and no holiday in Berlin, so the single day counts once.
        Assert.Equal("1", Run("GETDAUER", "7", "01.11.2024", "01.11.2024", "True", "False", "False", "True", "be", "False", ""))
        Assert.Equal("0", Run("GETDAUER", "7", "20.11.2024", "20.11.2024", "True", "False", "False", "True", "sn", "False", ""))
        ' Reformationstag (31.10.2024) in Niedersachsen since 2018, not in Bayern.
        Assert.Equal("0", Run("GETDAUER", "7", "31.10.2024", "31.10.2024", "True", "False", "False", "True", "ni", "False", ""))
        ' Buß- und Bettag is not a holiday in Bayern, so this Wednesday counts.
        Assert.Equal("1", Run("GETDAUER", "7", "20.11.2024", "20.11.2024", "True", "False", "False", "True", "by", "False", ""))
    End Sub

    <Fact>
    Public Sub StayOverTheYearsEnd()
        ' 30.12 and 31.12.2024 and 02.01.2025 count, and Neujahr drops out, which gives 3 across
        ' the change of year.
        Assert.Equal("3", Run("GETDAUER", "7", "30.12.2024", "02.01.2025", "True", "False", "False", "True", "nw", "False", ""))
        ' With the last flag True the days are grouped by ISO week: 27.12.2024 falls in week 52,
        ' while the week from Monday 30.12 holds Thursday 2.1.2025 and so is week 01 of the new
        ' year.
        Dim weeks As String = Run("GETORDERDAYS", "7", "27.12.2024", "02.01.2025", "True", "True", "True", "True", "nw", "", "True")
        ' Groups are joined by CRLF, with a two-digit week number and two spaces after the colon;
        ' 28, 29 December and 1 January are left out.
        Assert.Equal({"KW 52:  27.12.2024", "KW 01:  30.12.2024, 31.12.2024, 02.01.2025"}, weeks.Split({vbCrLf}, StringSplitOptions.None))
        ' The same days as a single comma-separated list without week headings.
        Assert.Equal("27.12.2024, 30.12.2024, 31.12.2024, 02.01.2025",
                     Run("GETAMBORDERDAYSXML", "7", "27.12.2024", "02.01.2025", "True", "True", "True", "True", "nw", "", "False"))
    End Sub

    <Fact>
    Public Sub InterruptionsComeFromTheSqliteFile()
        Dim db As String = MakeDatabase()
        ' The expected 3 equals the 5 working days counted above minus patient 7's two rows,
        ' although both rows lie in early March, outside this range.
        Assert.Equal("3", Run("GETDAUER", "7", "25.03.2024", "02.04.2024", "True", "True", "True", "True", "by", "True", db))
        ' With patient 7 in place of "0", the end moves two working days later than 03.04.2024, to
        ' Friday 05.04.2024.
        Assert.Equal("05.04.2024", Run("GETENTDATUM", "28.03.2024", "3", "True", "True", "True", "True", "by", "7", db))
        ' Here the database path takes the place of the empty string; patient 7's 4 and 5 March
        ' drop out, and so do 2 and 3 March as a weekend.
        Assert.Equal("01.03.2024, 06.03.2024, 07.03.2024, 08.03.2024",
                     Run("GETORDERDAYS", "7", "01.03.2024", "08.03.2024", "True", "True", "True", "True", "by", db, "False"))
        ' Without the week flag, and by the ambulant day list, the interruptions are left out too.
        Assert.Equal("01.03.2024, 06.03.2024, 07.03.2024, 08.03.2024",
                     Run("GETAMBORDERDAYSXML", "7", "01.03.2024", "08.03.2024", "True", "True", "True", "True", "by", db))
        Assert.Equal("04.03.2024, 05.03.2024", Run("GETBREAKDAYS", db, "7", "False"))
        ' Counts are per patient: 2 rows for 7, 1 for 8, and 0 for a patient with no rows.
        Assert.Equal("2", Run("GETBREAKDAYCOUNT", db, "7"))
        Assert.Equal("1", Run("GETBREAKDAYCOUNT", db, "8"))
        Assert.Equal("0", Run("GETBREAKDAYCOUNT", db, "9"))
    End Sub

    <Fact>
    Public Sub DayCountingErrorPaths()
        ' Too few parameters and a date that doesn't exist end in the dispatcher's catch.
        Assert.Null(Run("GETDAUER", "7", "25.03.2024"))
        Assert.Null(Run("GETDAUER", "7", "31.02.2024", "02.04.2024", "True", "True", "True", "True", "by", "False", ""))
        Assert.Null(Run("GETORDERDAYS", "7", "01.03.2024", "kein Datum", "True", "True", "True", "True", "by", "", "False"))
        ' Unlike GETDAUER, GETENTDATUM answers an impossible date, or too few parameters, with an
        ' empty string rather than Nothing.
        Assert.Equal("", Run("GETENTDATUM", "31.02.2024", "3", "True", "True", "True", "True", "by", "0", ""))
        Assert.Equal("", Run("GETENTDATUM", "28.03.2024", "3"))
        Assert.Null(Run("NOSUCH"))
    End Sub

    <Fact>
    Public Sub CompressDbKeepsTheDataAndMakesABackup()
        Dim db As String = MakeDatabase()
        ' With "False" the database is compacted and the answer is an empty string.
        Assert.Equal("", Run("COMPRESSDB", db, "False"))
        ' With "True" the answer is the backup folder, a BCK folder beside the database.
        Dim backupDir As String = Run("COMPRESSDB", db, "True")
        Assert.EndsWith("\BCK\", backupDir)
        ' Exactly one backup file is expected after the single call with "True".
        Assert.Single(Directory.GetFiles(Path.Combine(_dir, "BCK")))
        ' No file named like the database with "1" appended is left behind.
        Assert.False(File.Exists(db & "1"))
        ' Patient 7's two rows are still there after compacting.
        Assert.Equal("2", Run("GETBREAKDAYCOUNT", db, "7"))
        Dim notADatabase As String = Path.Combine(_dir, "text.db")
        File.WriteAllText(notADatabase, "kein SQLite")
        ' A file that isn't SQLite gives an answer starting with "ERROR: " instead of throwing.
        Assert.StartsWith("ERROR: ", Run("COMPRESSDB", notADatabase, "False"))
    End Sub

    <Fact>
    Public Sub FileSaveAppendsAndReadFileReads()
        Dim file As String = Path.Combine(_dir, "a.txt")
        ' The parameters are path, text, append flag and encoding; success is answered with the
        ' text "True".
        Assert.Equal("True", Run("FILESAVE", file, "Grüße", "False", "utf8-bom"))
        Assert.Equal("True", Run("FILESAVE", file, " und mehr", "True", "utf8"))
        ' The text written with a BOM and the text appended without one read back as one string
        ' with no BOM character.
        Assert.Equal("Grüße und mehr", Run("READFILE", file))
        ' A folder that doesn't exist gives an empty answer rather than "False".
        Assert.Equal("", Run("FILESAVE", Path.Combine(_dir, "nix", "b.txt"), "x", "False", ""))
        ' Leaving out the encoding parameter gives Nothing.
        Assert.Null(Run("FILESAVE", file, "x", "False"))
    End Sub

    <Fact>
    Public Sub GetFilesInPathListsRelativeNames()
        Directory.CreateDirectory(Path.Combine(_dir, "sub"))
        File.WriteAllText(Path.Combine(_dir, "a.txt"), "A")
        File.WriteAllText(Path.Combine(_dir, "b.log"), "B")
        File.WriteAllText(Path.Combine(_dir, "sub", "c.txt"), "C")
        ' Without the recursive flag only the top folder is listed, and names come back relative
        ' to it with a leading backslash.
        Dim top As String = Run("GET_FILES_IN_PATH", _dir & Path.DirectorySeparatorChar, ".txt")
        Assert.Equal("\a.txt", top)
        ' The extension also matches without its dot; recursively, a.txt and sub\c.txt come back
        ' joined by ";".
        Assert.Equal(2, Run("GET_FILES_IN_PATH", _dir & Path.DirectorySeparatorChar, "txt", "True").Split(";"c).Length)
        ' A folder that doesn't exist gives an empty list.
        Assert.Equal("", Run("GET_FILES_IN_PATH", Path.Combine(_dir, "nix"), "txt"))
        File.WriteAllText(Path.Combine(_dir, "x;y.txt"), "")
        ' A file name holding ";", the list separator, makes the answer an ERROR text.
        Assert.StartsWith("ERROR:", Run("GET_FILES_IN_PATH", _dir, "txt"))
    End Sub

    <Fact>
    Public Sub WriteOneFileJoinsTheFilesOfAnExtension()
        ' 2.txt is written before 1.txt, yet the joined output starts with "Eins", so the inputs
        ' are taken in name order.
        File.WriteAllText(Path.Combine(_dir, "2.txt"), "Zwei")
        File.WriteAllText(Path.Combine(_dir, "1.txt"), "Eins")
        ' The parameters are folder, extension, output name, append flag and encoding.
        Assert.Equal("True", Run("WRITE_ONE_FILE_FROMEXTENSION", _dir, "txt", "alle.txt", "false", "utf-8"))
        Dim nl As String = Environment.NewLine
        Assert.Equal("Eins" & nl & nl & "Zwei" & nl & nl, File.ReadAllText(Path.Combine(_dir, "alle.txt")))
        ' The output file is left out of its own inputs, also when it is appended to.
        Assert.Equal("True", Run("WRITE_ONE_FILE_FROMEXTENSION", _dir, "txt", "alle.txt", "true", "utf-8"))
        ' Twice the first length: had alle.txt been read as an input, the append would have added
        ' its own content too and tripled it.
        Assert.Equal(("Eins" & nl & nl & "Zwei" & nl & nl).Length * 2, File.ReadAllText(Path.Combine(_dir, "alle.txt")).Length)
        ' No .csv files in the folder gives "False".
        Assert.Equal("False", Run("WRITE_ONE_FILE_FROMEXTENSION", _dir, "csv", "alle.csv"))
    End Sub

    <Fact>
    Public Sub MoveFilesSkipsOrOverwritesExistingTargets()
        Dim target As String = Path.Combine(_dir, "ziel")
        File.WriteAllText(Path.Combine(_dir, "a.txt"), "neu")
        Directory.CreateDirectory(target)
        File.WriteAllText(Path.Combine(target, "a.txt"), "alt")
        ' Without the overwrite flag the existing target is kept, and the call still answers
        ' "True".
        Assert.Equal("True", Run("MOVE_FILES", _dir, "txt", target))
        Assert.Equal("alt", File.ReadAllText(Path.Combine(target, "a.txt")))
        ' With "true" the source replaces the target.
        Assert.Equal("True", Run("MOVE_FILES", _dir, "txt", target, "true"))
        Assert.Equal("neu", File.ReadAllText(Path.Combine(target, "a.txt")))
        ' Once moved, no .txt file is left in the source, and the answer is "False".
        Assert.Equal("False", Run("MOVE_FILES", _dir, "txt", target))
        Assert.Equal("False", Run("MOVE_FILES", Path.Combine(_dir, "nix"), "txt", target))
    End Sub

    <Fact>
    Public Sub Base64RoundTrips()
        Dim encoded As String = Run("BASE64SET", "Hallo Welt")
        ' The standard Base64 of the ASCII bytes of "Hallo Welt".
        Assert.Equal("SGFsbG8gV2VsdA==", encoded)
        Assert.Equal("Hallo Welt", Run("BASE64GET", encoded))
        ' Input that isn't Base64 still gives a non-empty answer.
        Assert.NotEqual("", Run("BASE64GET", "kein base64!"))
    End Sub

    <Fact>
    Public Sub XmlIsValidatedAndFormatted()
        Dim xsd As String = Path.Combine(_dir, "a.xsd")
        ' The schema expects an element a holding one b whose content must be an xs:int.
        File.WriteAllText(xsd, "<xs:schema xmlns:xs=""http://www.w3.org/2001/XMLSchema""><xs:element name=""a""><xs:complexType><xs:sequence>" &
                          "<xs:element name=""b"" type=""xs:int""/></xs:sequence></xs:complexType></xs:element></xs:schema>")
        ' A valid document gives an empty string.
        Assert.Equal("", Run("VALIDATEXML", "<a><b>1</b></a>", xsd, "True"))
        ' A type error in b is reported with its line and column.
        Assert.Contains("(Zeile 1, Spalte", Run("VALIDATEXML", "<a><b>x</b></a>", xsd, "True"))
        ' XML that isn't well-formed is reported with its own heading and "XML-Fehler:".
        Assert.StartsWith("Die XML-Datei ist NICHT valide:" & Environment.NewLine & "XML-Fehler:", Run("VALIDATEXML", "<a><b>1</a>", xsd, "True"))
        ' Formatting indents with a tab and breaks lines with Environment.NewLine.
        Assert.Equal("<a>" & Environment.NewLine & vbTab & "<b>1</b>" & Environment.NewLine & "</a>", Run("FORMATXML", "<a><b>1</b></a>", "True"))
        Assert.StartsWith("FEHLER beim Formatieren: ", Run("FORMATXML", "<a><b>", "True"))
    End Sub

    <Fact>
    Public Sub ClipboardSetAppendGetClear()
        ' "False" replaces the clipboard text, "True" appends to it; both answer with an empty
        ' string.
        Assert.Equal("", Run("CLIPBOARD_SET_TEXT", "Hallo", "False"))
        Assert.Equal("", Run("CLIPBOARD_SET_TEXT", " Welt", "True"))
        Assert.Equal("Hallo Welt", Run("CLIPBOARD_GET_TEXT"))
        Assert.Equal("", Run("CLIPBOARD_CLEAR"))
        ' After clearing, reading gives an empty string, not Nothing.
        Assert.Equal("", Run("CLIPBOARD_GET_TEXT"))
    End Sub

    <Fact>
    Public Sub AddressSplitsStreetAndNumber()
        ' A street of several words and a ranged house number are split apart.
        Assert.Equal("Am Ring", Run("GETSTRASSE", "Am Ring 5-7"))
        Assert.Equal("5-7", Run("GETHAUSNUMMER", "Am Ring 5-7"))
        ' A letter after the number stays with the house number.
        Assert.Equal("12a", Run("GETHAUSNUMMER", "Hauptstraße 12a"))
        ' Without a number, the whole input is the street and the house number is empty.
        Assert.Equal("Marktplatz", Run("GETSTRASSE", "Marktplatz"))
        Assert.Equal("", Run("GETHAUSNUMMER", "Marktplatz"))
    End Sub

    <Fact>
    Public Sub WaitWindowShowsAndCloses()
        ' The plugin's wait windows are told apart from other forms by the assembly their type
        ' comes from.
        Dim waitWindows As Func(Of List(Of Form)) = Function() Application.OpenForms.Cast(Of Form)().Where(Function(f) f.GetType().Assembly Is GetType(OBNOLOR.FRAMEWORK).Assembly).ToList()
        Assert.Equal("", Run("WARTE", "True"))
        Assert.Single(waitWindows())
        ' Still a single window afterwards; TopMost is set, and the "YELLOW" parameter gives it a
        ' yellow background.
        Assert.Equal("", Run("WARTE_MIT_HINWEIS", "True", "1", "Daten werden geladen", "18", "YELLOW", "RED"))
        Dim shown As Form = waitWindows().Single()
        Assert.True(shown.TopMost)
        Assert.Equal(Drawing.Color.Yellow.ToArgb(), shown.BackColor.ToArgb())
        Assert.Equal("", Run("WARTE", "False"))
        ' WARTE with "False" closes the window shown with the hint.
        Assert.Empty(waitWindows())
        ' WARTE without its parameter gives Nothing.
        Assert.Null(Run("WARTE"))
    End Sub

    <Fact>
    Public Sub DialogsReturnTheAnswer()
        ' Each answer is armed before the Run that opens its dialog, as Run blocks until the
        ' dialog closes.
        AnswerWith("OK")
        Assert.Equal("Blau", Run("DIALOG", "Auswahl", "Bitte wählen", "Rot;Grün;Blau", "combo", "True"))
        AnswerWith("OK", "meier")
        ' Text typed as "meier" comes back upper-cased through the "ucase" parameter.
        Assert.Equal("MEIER", Run("DIALOG", "Name", "", "", "text", "", "", "", "", "", "ucase"))
        AnswerWith("Abbruch")
        ' Cancelling gives an empty string.
        Assert.Equal("", Run("DIALOG", "Liste", "", "a;b", "list"))
        AnswerWith("Yes")
        ' DLGMESSAGE answers with the caption of the button clicked.
        Assert.Equal("Yes", Run("DLGMESSAGE", "Weiter?", "frage", "yesno", "Frage"))
        AnswerWith("OK")
        ' With "mc" and OK the answer is "#000000".
        Assert.Equal("#000000", Run("SYSCOLOR", "mc"))
        AnswerWith("Abbrechen")
        ' Cancelling the color dialog gives an empty string.
        Assert.Equal("", _plugin.SHOW_COLOR_DIALOG())
    End Sub

    <Fact>
    Public Sub ColorDialogReturnsTheTileClickedAfterTheMouseCrossedOthers()
        ' The X pointer (xdotool) crosses three tiles of the first row and clicks the third of the second.
        Dim timer As New System.Windows.Forms.Timer With {.Interval = 500}
        Dim ticks As Integer = 0
        AddHandler timer.Tick,
            Sub()
                ticks += 1
                ' The color dialog is told apart from other forms by the FlowLayoutPanel holding
                ' its tiles.
                Dim dialog As Form = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.Visible AndAlso f.Controls.OfType(Of FlowLayoutPanel)().Any())
                ' The pointer is moved on the second tick, about a second in, once the dialog is
                ' shown.
                If ticks = 2 AndAlso dialog IsNot Nothing Then
                    Dim tiles = dialog.Controls.OfType(Of FlowLayoutPanel)().First().Controls
                    ' tiles(10) is the third tile of the second row, which puts eight tiles in a
                    ' row; the point (14, 14) inside each tile is turned into screen coordinates
                    ' for xdotool.
                    Dim moves = {tiles(0), tiles(1), tiles(2), tiles(10)}.Select(Function(tile) tile.PointToScreen(New Drawing.Point(14, 14))).Select(Function(p) $"mousemove {p.X} {p.Y} sleep 0.3")
                    ' A single xdotool call chains every move, with a pause after each, and ends
                    ' in a click.
                    Process.Start("xdotool", String.Join(" ", moves) & " click 1")
                ElseIf ticks > 20 Then ' no answer: close the dialog so the run can't hang
                    timer.Stop()
                    If dialog IsNot Nothing Then dialog.Close()
                End If
            End Sub
        timer.Start()
        ' The answer must be the color of the tile clicked, not of the tiles the pointer crossed
        ' first.
        Assert.Equal("#4A148C", _plugin.SHOW_COLOR_DIALOG())
        ' Stops the timer in case the dialog closed before the timer ran out.
        timer.Stop()
    End Sub

End Class
