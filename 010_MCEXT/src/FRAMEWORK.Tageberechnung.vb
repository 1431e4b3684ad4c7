' Builds calendar-day lists and end dates that leave out holidays, Saturdays and Sundays, then
' removes a patient's interruption days read through DAO from the unterbrechungen table.
' getDatumVonBis and checkNextDay hold the same day rules: the first filters a date range, the
' second tests one date for getEntDatum's stepping. getOrderDays and getAmbOrderDaysXML run
' getDatumVonBis first and thin its list by the database, while getBreakDays reads the same table
' in date order. The remaining members group date strings by calendar week, drag borderless forms,
' copy to the clipboard, wait without freezing the window and read grid field specs.
Partial Public Class FRAMEWORK

    ' Members the other FRAMEWORK files call and no file held. The day counting below is the one of
    ' the OBNOLOR plug-in, brought in under this class's names (myList.WeekdayLabel,
    ' feiertage.NewYearsDay, GETWEEKNUMBER) and private, so the COM interface stays as it was. The
    ' members after it are written from their callers.

    Private Function getDatumVonBis(ByVal startDatum As Date,
                                    ByVal entDatum As Date,
                                    ByVal ohneFeiertage As Boolean,
                                    ByVal ohneSamstage As Boolean,
                                    ByVal ohneSonntage As Boolean,
                                    ByVal inklLetzterTag As Boolean,
                                    ByVal bundesLand As String) As List(Of myList)
        ' Walks every calendar day from startDatum on and keeps a myList entry for each day no
        ' enabled rule drops; on an exception the message is shown and the function returns
        ' Nothing.
        Try
            Dim chkDatum As String = ""
            Dim strJahr As String = ""
            Dim tmpCounter As Integer = 0
            Dim tmpTag As String = ""
            Dim ignoriertFT As Boolean
            Dim berechnungOhneFeiertag As Boolean
            Dim berechnungOhneSamstag As Boolean
            Dim berechnungOhneSonntag As Boolean
            Dim istFeiertag As Boolean
            Dim noOrderDay As Boolean

            Dim tmpList As New List(Of myList)
            ' DateDiff counts day boundaries, so 01.03 to 05.03 gives 4 days, 01.03 to 04.03;
            ' inklLetzterTag adds one so 05.03 is included too, and an end before the start gives
            ' no days.
            Dim tmpCount As Integer = DateDiff("d", startDatum, entDatum)

            If inklLetzterTag Then tmpCount = tmpCount + 1

            For i As Integer = 1 To tmpCount
                If i = 1 Then
                    ' tmpCounter is always i - 1, the offset from startDatum, so the first pass
                    ' checks the start date itself.
                    tmpCounter = 0
                Else
                    tmpCounter = tmpCounter + 1
                End If
                ' The flags are reset for every day; each is only ever set together with
                ' ignoriertFT, so every entry that reaches the list carries them all False.
                berechnungOhneFeiertag = False
                berechnungOhneSamstag = False
                berechnungOhneSonntag = False
                istFeiertag = False
                noOrderDay = False

                chkDatum = DateAdd("d", tmpCounter, startDatum).ToShortDateString
                ' The year is the last four characters of the short date, e.g. 24.12.2024 gives
                ' 2024, so this expects a culture whose short date ends with a four-digit year.
                strJahr = chkDatum.Substring(chkDatum.Length - 4)

                If ohneFeiertage Then
                    For pTag As feiertage = feiertage.NewYearsDay To feiertage.ftWeihnachtsfeiertag2  ' <---  NewYearsDay wg. enumeration bei 1 beginnend
                        ' A holiday counts when its date in that year matches the day and
                        ' IstFeiertagIn accepts it, first without a state and then with the name
                        ' getBundeslandname returns for bundesLand; the first hit ends the search.
                        If chkDatum = Feiertagsdatum(pTag, strJahr).ToShortDateString Then
                            ' Prüfen ob in diesem Tag ein Feiertag ist
                            If IstFeiertagIn(pTag) Then
                                ' ja, somit nicht weiter prüfen
                                ignoriertFT = True
                                If ohneFeiertage Then
                                    berechnungOhneFeiertag = True
                                    noOrderDay = True
                                End If
                                istFeiertag = True
                                Exit For
                            Else
                                If IstFeiertagIn(pTag, getBundeslandname(bundesLand)) Then
                                    ' ja, somit nicht weiter prüfen
                                    ignoriertFT = True
                                    If ohneFeiertage Then
                                        berechnungOhneFeiertag = True
                                        noOrderDay = True
                                    End If
                                    istFeiertag = True
                                    Exit For
                                End If
                            End If

                        End If
                    Next pTag
                End If

                ' A day already dropped as a holiday skips the weekday tests, so its flags keep
                ' only the holiday reason.
                If ohneSamstage And Not ignoriertFT Then
                    Dim tmpDay As Integer = Weekday(chkDatum, FirstDayOfWeek.Sunday)
                    If tmpDay = eWeekDay.Saturday Then
                        ignoriertFT = True
                        berechnungOhneSamstag = True
                        noOrderDay = True
                    End If
                End If
                If ohneSonntage And Not ignoriertFT Then
                    Dim tmpDay As Integer = Weekday(chkDatum, FirstDayOfWeek.Sunday)
                    If tmpDay = eWeekDay.Sunday Then
                        ignoriertFT = True
                        berechnungOhneSonntag = True
                        noOrderDay = True
                    End If
                End If

                ' With FirstDayOfWeek.Sunday, Weekday numbers Sunday 1 through Saturday 7, and the
                ' result is matched against eWeekDay to get the two-letter German label.
                Dim tmpW As Integer = Weekday(chkDatum, FirstDayOfWeek.Sunday)
                Select Case tmpW
                    Case eWeekDay.Sunday
                        tmpTag = "So"
                    Case eWeekDay.Monday
                        tmpTag = "Mo"
                    Case eWeekDay.Tuesday
                        tmpTag = "Di"
                    Case eWeekDay.Wednesday
                        tmpTag = "Mi"
                    Case eWeekDay.Thursday
                        tmpTag = "Do"
                    Case eWeekDay.Friday
                        tmpTag = "Fr"
                    Case eWeekDay.Saturday
                        tmpTag = "Sa"
                End Select

                If Not ignoriertFT Then
                    tmpList.Add(New myList With {.datum = chkDatum,
                                                 .WeekdayLabel = tmpTag,
                                                 .berechnungOhneFeiertag = berechnungOhneFeiertag,
                                                 .berechnungOhneSamstag = berechnungOhneSamstag,
                                                 .berechnungOhneSonntag = berechnungOhneSonntag,
                                                 .istFeiertag = istFeiertag,
                                                 .noOrderDay = noOrderDay})
                End If
                ' Clearing ignoriertFT after each day is what lets the next day be tested afresh;
                ' the holiday loop never sets it back to False.
                ignoriertFT = False
            Next
            Return tmpList
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function
    Private Function getEntDatum(ByVal aufDatum As Date,
                                 ByVal dauer As Integer,
                                 ByVal ohneFeiertage As Boolean,
                                 ByVal ohneSamstage As Boolean,
                                 ByVal ohneSonntage As Boolean,
                                 ByVal inklLetzterTag As Boolean,
                                 ByVal bundesLand As String,
                                 Optional ByVal ID As Long = 0,
                                 Optional ByVal dbName As String = "") As Date
        ' Returns the date reached after dauer counted days from aufDatum, skipping days
        ' checkNextDay rejects; on an exception it shows the message and returns the default Date.
        Try
            If dbName <> "" Then
                ' Interruption days recorded for ID lengthen the span by their count, so they are
                ' counted as extra days on top of dauer.
                Dim breakDay As Integer = getBreakDayCount(dbName, ID)
                dauer = dauer + breakDay
            End If
            ' The start day counts as the first day and is not checked, so dauer 1 or less leaves
            ' the loop out and returns aufDatum with its time of day.
            dauer = dauer - 1

            aufDatum.Date.AddDays(dauer)

            Dim tmpDate As DateTime = aufDatum
            ' Each step moves at least one day and then past every rejected day: from a Friday
            ' with dauer 3 and weekends excluded, step one passes Saturday and Sunday to Monday,
            ' step two lands on Tuesday.
            For i As Integer = 1 To dauer
                tmpDate = tmpDate.Date.AddDays(1)
                Do Until checkNextDay(tmpDate, bundesLand, ohneFeiertage, ohneSamstage, ohneSonntage) = True
                    tmpDate = tmpDate.Date.AddDays(1)
                Loop
            Next

            Return tmpDate
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function
    Private Function checkNextDay(ByVal chkDate As Date, ByVal bundesLand As String, ByVal ohneFeiertage As Boolean, ByVal ohneSamstage As Boolean, ByVal ohneSonntage As Boolean) As Boolean
        ' True when the day may be counted; any enabled rule that matches returns False at once.
        Try
            If ohneFeiertage Then
                For pTag As feiertage = feiertage.NewYearsDay To feiertage.ftWeihnachtsfeiertag2
                    ' CStr of a Date at midnight gives the short date alone, so it compares
                    ' directly with ToShortDateString.
                    If CStr(chkDate) = Feiertagsdatum(pTag, chkDate.Year).ToShortDateString Then
                        If IstFeiertagIn(pTag) Then
                            Return False
                        Else
                            If IstFeiertagIn(pTag, getBundeslandname(bundesLand)) Then
                                Return False
                            End If
                        End If
                    End If
                Next
            End If
            If ohneSamstage And Weekday(chkDate, FirstDayOfWeek.Sunday) = eWeekDay.Saturday Then
                Return False
            End If
            If ohneSonntage And Weekday(chkDate, FirstDayOfWeek.Sunday) = eWeekDay.Sunday Then
                Return False
            End If
            Return True
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function
    Private Function getOrderDays(ByVal PatientID As Long,
                                  ByVal aufDatum As Date,
                                  ByVal entDatum As Date,
                                  ByVal ohneFeiertage As Boolean,
                                  ByVal ohneSamstage As Boolean,
                                  ByVal ohneSonntage As Boolean,
                                  ByVal inklLetzterTag As Boolean,
                                  ByVal BundeslandDigit As String,
                                  Optional ByVal dbName As String = "") As List(Of myList)
        Dim db As DAO.Database
        Dim rs As DAO.Recordset
        Dim dbe As New DAO.DBEngine
        Dim tmpList As New List(Of myList)
        Try
            ' The list is the one getDatumVonBis builds, so holiday and weekend rules are already
            ' applied before interruptions are removed.
            tmpList = getDatumVonBis(aufDatum, entDatum, ohneFeiertage, ohneSamstage, ohneSonntage, inklLetzterTag, BundeslandDigit)

            ' Exit Function here returns Nothing rather than the empty list, and so does any path
            ' through the Catch.
            If tmpList.Count = 0 Then Exit Function
            If dbName <> "" Then
                ' A missing database file is not an error: the day list is returned without
                ' removing interruptions.
                If Not My.Computer.FileSystem.FileExists(dbName) Then
                    Return tmpList
                End If
                db = dbe.OpenDatabase(dbName)
                rs = db.OpenRecordset("select datum from unterbrechungen where patientid=" & PatientID)
                If rs.EOF Then
                    db.Close()
                    Return tmpList
                End If
                rs.MoveFirst()
                While rs.EOF = False
                    ' Each interruption row removes at most one day; both sides go through CDate,
                    ' so differing text formats of the same date still match.
                    For Each p In tmpList
                        If CDate(rs("datum").Value.ToString) = CDate(p.datum) Then
                            tmpList.Remove(p)
                            ' Leaving the loop right after Remove is required, because a For Each
                            ' over a list that has just been changed throws on its next step.
                            Exit For
                        End If
                    Next
                    rs.MoveNext()
                End While
                db.Close()
                Return tmpList
            End If
            Return tmpList
        Catch ex As Exception
            If db IsNot Nothing Then db.Close()
            MsgBox("GetOrderDays benötigt in jedem Fall ein gültiges Start- und Entdatum. " & ex.Message, MsgBoxStyle.Information)
        End Try
    End Function
    ''' <summary>
    ''' Takes the same inputs as getOrderDays. Its days come from getDatumVonBis, whose copy for this
    ''' function (getDatumVonBisAmbXML in OBNOLOR) holds the same rules.
    ''' </summary>
    Private Function getAmbOrderDaysXML(ByVal PatientID As Long,
                                        ByVal aufDatum As Date,
                                        ByVal entDatum As Date,
                                        ByVal ohneFeiertage As Boolean,
                                        ByVal ohneSamstage As Boolean,
                                        ByVal ohneSonntage As Boolean,
                                        ByVal inklLetzterTag As Boolean,
                                        ByVal BundeslandDigit As String,
                                        Optional ByVal dbName As String = "") As List(Of myList)
        Dim db As DAO.Database
        Dim rs As DAO.Recordset
        Dim dbe As New DAO.DBEngine
        Dim tmpList As New List(Of myList)
        Try
            ' Same steps as getOrderDays, giving the same list for the same inputs.
            tmpList = getDatumVonBis(aufDatum, entDatum, ohneFeiertage, ohneSamstage, ohneSonntage, inklLetzterTag, BundeslandDigit)

            If tmpList.Count = 0 Then Exit Function
            If dbName <> "" Then
                If Not My.Computer.FileSystem.FileExists(dbName) Then
                    Return tmpList
                End If
                db = dbe.OpenDatabase(dbName)
                rs = db.OpenRecordset("select datum from unterbrechungen where patientid=" & PatientID)
                If rs.EOF Then
                    db.Close()
                    Return tmpList
                End If
                rs.MoveFirst()
                While rs.EOF = False
                    For Each p In tmpList
                        If CDate(rs("datum").Value.ToString) = CDate(p.datum) Then
                            tmpList.Remove(p)
                            Exit For
                        End If
                    Next
                    rs.MoveNext()
                End While
                db.Close()
                Return tmpList
            End If
            Return tmpList
        Catch ex As Exception
            If db IsNot Nothing Then db.Close()
            MsgBox("GetOrderDays benötigt in jedem Fall ein gültiges Start- und Entdatum. " & ex.Message, MsgBoxStyle.Information)
        End Try
    End Function
    ''' <summary>
    ''' Joins the dates in Tage with ", " and, when KW is True, starts a new line "KW nn: " wherever
    ''' the calendar week changes; empty Tage returns Nothing.
    ''' </summary>
    Private Function GetListeKW(ByVal Tage As String, ByVal KW As Boolean) As String
        ' Tage = durch Leerzeichen getrennte Datumswerte
        ' KW = True -> mit Kalenderwochenkommentar

        ' [Für jeden Tag] -> prüfen, ob sich die Kalenderwochen unterscheiden -> Kalenderwochentext einfügen
        If Tage & "" <> "" Then
            ' Split without arguments splits on whitespace, so double spaces give empty entries,
            ' which the test below skips.
            Dim dieTage As List(Of String) = Tage.Split().ToList
            Dim tmpKW As Integer   ' gewählte KW 
            Dim tmpResult As String = ""
            Dim tmpPrefix As String = "KW replace: "
            Dim checkKW As Integer  ' temporärer Vergleich mit tmpKW

            Try
                For Each d In dieTage  ' <--- Work on each Date
                    ' Verify next(!) date ==> entweder gleiche KW ansonsten Kommentar einfügen
                    If d & "" <> "" Then
                        If KW = True Then
                            ' Check, ob sich die KW geändert hat.
                            tmpKW = GETWEEKNUMBER(d)
                            ' checkKW starts at 0, so the first date always opens a group; if
                            ' GETWEEKNUMBER gives 1, 1 and 2 for three dates, the result is "KW
                            ' 01: a, b" and "KW 02: c" on two lines.
                            If Not tmpKW = checkKW Then
                                ' The open group's trailing separator is cut before the line break
                                ' so no line ends in ", ".
                                If tmpResult & "" <> "" Then If tmpResult.EndsWith(", ") Then tmpResult = tmpResult.Substring(0, tmpResult.Length - 2)
                                ' Weeks below 10 are padded to two digits here, because
                                ' GETWEEKNUMBER returns an unpadded number.
                                If tmpKW <= 9 Then
                                    tmpResult = tmpResult & vbNewLine & Replace(tmpPrefix, "replace", "0" & tmpKW) & " " & d & ", "
                                Else
                                    tmpResult = tmpResult & vbNewLine & Replace(tmpPrefix, "replace", tmpKW) & " " & d & ", "
                                End If
                            Else
                                tmpResult = tmpResult & d & ", "
                            End If
                            ' checkKW holds the week of the date just written, the value the next
                            ' date is compared with.
                            checkKW = GETWEEKNUMBER(d)
                        Else
                            tmpResult = tmpResult & d & ", "
                        End If

                    End If
                Next
                If tmpResult & "" <> "" Then
                    If tmpResult.EndsWith(", ") Then tmpResult = tmpResult.Substring(0, tmpResult.Length - 2)
                    ' With KW on, the first group begins with vbNewLine, which TrimStart removes
                    ' here.
                    If tmpResult.StartsWith(vbNewLine) Then tmpResult = tmpResult.TrimStart()
                    If tmpResult.EndsWith(vbNewLine) Then tmpResult = tmpResult.TrimEnd()
                End If
            Catch ex As Exception
                MsgBox("GetListeKW: " & ex.Message)
            End Try

            ' Return 
            Return tmpResult
        End If

    End Function
    Private Function getBreakDays(ByVal dbName As String, ByVal ID As Long) As List(Of myList)
        Dim dbe As New DAO.DBEngine
        Dim db As DAO.Database
        Dim rs As DAO.Recordset
        Dim tmpList As New List(Of myList)
        Try
            db = dbe.OpenDatabase(dbName)
            ' ORDER BY Datum returns the interruption days in date order, and getBreakDays keeps
            ' that order.
            rs = db.OpenRecordset("select * from unterbrechungen where patientid=" & ID & " ORDER BY Datum")
            If rs.EOF Then
                db.Close()
                ' With no interruptions Exit Function returns Nothing, not an empty list.
                Exit Function
            Else
                ' Moving to the last record and back makes DAO's RecordCount count every row,
                ' which the For loop relies on to read them all.
                rs.MoveLast(0)
                rs.MoveFirst()
                For i As Integer = 0 To rs.RecordCount - 1
                    ' Each entry carries only datum, stored as a short date string like the dates
                    ' getDatumVonBis produces.
                    tmpList.Add(New myList With {.datum = CDate(rs("datum").Value.ToString).ToShortDateString})
                    rs.MoveNext()
                Next i
            End If
            db.Close()
            Return tmpList
        Catch ex As Exception
            If rs IsNot Nothing Then rs.Close()
            If db IsNot Nothing Then db.Close()
            MsgBox(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Drags a borderless form: the mouse capture is released and the press is resent to the form
    ''' as one on its title bar (WM_NCLBUTTONDOWN with HTCAPTION), so Windows moves the window.
    ''' </summary>
    Private Sub Form_dialog_MouseDown(ByVal frm As Form, ByVal e As MouseEventArgs)
        ' Only a left-button press starts the drag; other buttons leave the form where it is.
        If e.Button = MouseButtons.Left Then
            ReleaseCapture()
            SendMessage(frm.Handle, WM_NCLBUTTONDOWN, HTCAPTION, 0)
        End If
    End Sub

    ''' <summary>MouseDown handler of a borderless form: the form itself is the sender.</summary>
    Private Sub Form_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs)
        ' The sender is cast to Form, so this handler only fits MouseDown events raised by a form
        ' itself.
        Form_dialog_MouseDown(CType(sender, Form), e)
    End Sub

    ''' <summary>MouseDown on the title or another part of the form drags the whole form.</summary>
    Private Sub Titlebar_MouseDown(ByVal frm As Form, ByVal e As MouseEventArgs)
        Form_dialog_MouseDown(frm, e)
    End Sub

    ''' <summary>
    ''' Puts the text on the clipboard; an empty text clears it. A clipboard held by another program
    ''' is ignored.
    ''' </summary>
    Private Sub CopyTextToClipboard(ByVal text As String)
        Try
            If String.IsNullOrEmpty(text) Then
                Clipboard.Clear()
            Else
                Clipboard.SetText(text)
            End If
        Catch
            ' Fehler beim Kopieren ignorieren
        End Try
    End Sub

    ''' <summary>Waits the given seconds while the window keeps painting and answering.</summary>
    Private Sub Wait(ByVal seconds As Integer)
        Dim ende As Date = Now.AddSeconds(seconds)
        ' Application.DoEvents keeps the message queue running between 20 ms sleeps, and seconds
        ' of 0 or less return at once.
        Do While Now < ende
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop
    End Sub

    ''' <summary>
    ''' The return spec of the grid "{fk:Feld1,Feld2}" gives its field names, "Feld1,Feld2", each
    ''' trimmed.
    ''' </summary>
    Private Function RenderFkReturn(ByVal spec As String) As String
        Dim inner As String = spec.Trim()
        ' The prefix is matched without regard to case and is four characters long; a spec without
        ' it is still split and trimmed, so " {fk: A , B} " gives "A,B".
        If inner.StartsWith("{fk:", StringComparison.OrdinalIgnoreCase) Then inner = inner.Substring(4)
        If inner.EndsWith("}") Then inner = inner.Substring(0, inner.Length - 1)
        Return String.Join(",", inner.Split(","c).Select(Function(x) x.Trim()))
    End Function

    ''' <summary>The value of one field of the row as text; "" when the field is missing or empty.</summary>
    Private Function FillFkSingleEmpty(ByVal row As DataRowView, ByVal fieldName As String) As String
        ' The name is trimmed before the column lookup, and a name that is empty after trimming
        ' gives "".
        Dim name As String = fieldName.Trim()
        If name = "" OrElse Not row.DataView.Table.Columns.Contains(name) Then Return ""
        ' DBNull is turned into "" so callers never receive the text of a null value.
        If IsDBNull(row(name)) Then Return ""
        Return row(name).ToString()
    End Function

End Class
