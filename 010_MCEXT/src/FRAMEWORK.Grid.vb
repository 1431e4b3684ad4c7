' Provides a calendar-week listing helper and a modal, borderless selection dialog. The dialog
' loads rows from an OLE DB query, shows chosen columns in a grid and returns the selected rows'
' values as text. SHOW_GRID reads its specs through GetSpecValue and gets its data from
' LoadDataTableFromRetSQL. It restores column widths from a per-title ini file before showing and
' writes them back on OK and on closing; GridIniPath, SafeFileName, LoadGridColumnsFromIni and
' SaveGridColumnsToIni share that ini format. The selection is held as a set of grid row indices,
' which the SelectionChanged handler refreshes and the OK handler reads to build the result. Setup
' problems come back as "ERR_..." strings rather than exceptions.
Imports MCEXT.FRAMEWORK
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Data.OleDb
Imports System.IO

Partial Public Class FRAMEWORK

#Region "GETWEEKLIST (187)"
    ''' <summary>
    ''' Walks every calendar day from start to end inclusive, asks GETWEEKNUMBER for each day's week
    ''' (passing the day as "dd.MM.yyyy") and joins the entries with ";". The format picks the
    ''' shape: 0 gives distinct "KW&lt;n&gt;", 1 gives one "KW&lt;n&gt;|date" per day, 2 gives
    ''' distinct "KW&lt;n&gt;|year", 5 gives plain dates and 6 gives "KW&lt;n&gt;|dayCount". Any
    ''' other number matches no case and yields "".
    ''' </summary>
    Public Function GETWEEKLIST(startStr As String, endStr As String, Optional formatStr As String = "0") As String
        ' Blank, unparsable or reversed bounds all return "" instead of throwing.
        If String.IsNullOrWhiteSpace(startStr) Then Return ""
        If String.IsNullOrWhiteSpace(endStr) Then Return ""

        Dim startDate As DateTime
        Dim endDate As DateTime

        ' TryParse follows the current culture, so the day/month order expected in the input
        ' depends on the machine's settings.
        If Not DateTime.TryParse(startStr, startDate) Then Return ""
        If Not DateTime.TryParse(endStr, endDate) Then Return ""
        If endDate < startDate Then Return ""

        Dim fmt As Integer = 0
        ' A non-numeric format leaves fmt at 0, so the call falls back to the distinct week list.
        Int32.TryParse(formatStr, fmt)

        Dim res As New List(Of String)
        Dim kwCounter As New Dictionary(Of String, Integer)

        Dim d As DateTime = startDate
        ' Example with a start on a Monday and an end on the Wednesday of the same week: format 0
        ' gives one "KW<n>", format 1 and format 5 give three entries each, and format 6 gives
        ' "KW<n>|3".
        While d <= endDate
            Dim kw As String = GETWEEKNUMBER(d.ToString("dd.MM.yyyy"))
            Dim y As Integer = d.Year

            Select Case fmt
                Case 0
                    Dim item0 As String = "KW" & kw
                    ' Keeps first-seen order. The year is not part of the key, so a week number
                    ' that recurs in a later year of a long range is listed only once.
                    If Not res.Contains(item0) Then res.Add(item0)

                Case 1
                    Dim item1 As String = "KW" & kw & "|" & d.ToString("dd.MM.yyyy")
                    res.Add(item1)

                Case 2
                    Dim item2 As String = "KW" & kw & "|" & y.ToString()
                    ' y is the calendar year of the day, not a week-year. A week that straddles a
                    ' year boundary therefore appears twice, once with each year.
                    If Not res.Contains(item2) Then res.Add(item2)

                Case 5
                    res.Add(d.ToString("dd.MM.yyyy"))

                Case 6
                    ' The counting key ignores the year as well, so days that share a week number
                    ' in different years are summed into one entry.
                    Dim key As String = "KW" & kw
                    If kwCounter.ContainsKey(key) Then
                        kwCounter(key) += 1
                    Else
                        kwCounter(key) = 1
                    End If

            End Select

            d = d.AddDays(1)
        End While

        ' Format 6 builds its output from the counter only after the walk ends, replacing whatever
        ' res holds.
        If fmt = 6 Then
            res.Clear()
            For Each pair In kwCounter
                res.Add(pair.Key & "|" & pair.Value.ToString())
            Next
        End If

        Return String.Join(";", res)
    End Function
#End Region

#Region "SHOW_GRID (234)"
    ''' <summary>
    ''' Returns one line per selected row, joined with CRLF, with the return fields of a row joined
    ''' by tabs. Cancel, or a query with no rows, returns "". Bad specs return an "ERR_..." code.
    ''' minSelect and maxSelect are enforced only when OK is pressed. The call blocks until the
    ''' dialog closes.
    ''' </summary>
    Public Function SHOW_GRID(Titel As String, Beschreibung As String, retSQLSpec As String, displayFieldsSpec As String,
                          retFieldsSpec As String, searchFldSpec As String, minSelect As Integer, maxSelect As Integer,
                          formWidth As Integer, formHeight As Integer, themeIniPath As String, themeMode As String) As String

        Dim _Titel As String = Titel
        Dim _Beschreibung As String = Beschreibung
        Dim _minSelect As Integer = minSelect
        Dim _maxSelect As Integer = maxSelect
        Dim _result As String = ""

        Dim displayFields As List(Of String)
        Dim retFields As List(Of String)
        Dim _searchFields As List(Of String)
        Dim _dt As DataTable
        Dim _dv As DataView
        Dim _frm As Form
        Dim _dgv As DataGridView
        Dim _txtSearch As TextBox
        Dim _lblInfo As Label
        Dim _selectedRows As HashSet(Of Integer)
        Dim _isSyncingSelection As Boolean
        Dim _isUpdating As Boolean

        ' Each spec may be written as "KEY=value" or as the bare value; GetSpecValue strips the
        ' prefix when it is present.
        Dim displayFieldsName As String = GetSpecValue(displayFieldsSpec, "DISPLAYFIELDS")
        Dim retFieldsName As String = GetSpecValue(retFieldsSpec, "RETFIELDS")
        Dim searchFldName As String = GetSpecValue(searchFldSpec, "SEARCHFLD")

        _isUpdating = False

        'retSQL laden
        If String.IsNullOrWhiteSpace(retSQLSpec) Then Return "ERR_RETSQL"

        ' LoadDataTableFromRetSQL shows its own message box when an exception occurs, so the user
        ' has already seen that error by the time "ERR_DB" comes back.
        _dt = LoadDataTableFromRetSQL(retSQLSpec)
        If _dt Is Nothing Then Return "ERR_DB"
        If _dt.Columns.Count = 0 Then Return "ERR_DB_NOCOLS"
        ' An empty result is not treated as an error: the user is informed and "" is returned, the
        ' same value a cancel gives.
        If _dt.Rows.Count = 0 Then
            MessageBox.Show("Keine Datensätze gefunden für:" & vbCrLf & _Titel, "Hinweis", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return ""
        End If

        'Display-Felder
        displayFields = New List(Of String)()
        ' Without DISPLAYFIELDS every query column is shown; otherwise the list is split on
        ' commas, trimmed, and blank entries are dropped.
        If String.IsNullOrWhiteSpace(displayFieldsName) Then
            For Each dc As DataColumn In _dt.Columns
                displayFields.Add(dc.ColumnName)
            Next
        Else
            displayFields = displayFieldsName _
                .Split(","c) _
                .Select(Function(s) s.Trim()) _
                .Where(Function(s) s <> "") _
                .ToList()
        End If

        'Ret-Felder
        retFields = New List(Of String)()
        ' Without RETFIELDS every column is returned, so each result line becomes a tab-joined
        ' copy of the whole row.
        If String.IsNullOrWhiteSpace(retFieldsName) Then
            For Each dc As DataColumn In _dt.Columns
                retFields.Add(dc.ColumnName)
            Next
        Else
            retFields = retFieldsName _
                .Split(","c) _
                .Select(Function(s) s.Trim()) _
                .Where(Function(s) s <> "") _
                .ToList()
        End If

        'Search-Felder: hier sind Spalten erlaubt, die im Grid NICHT angezeigt werden
        _searchFields = New List(Of String)()
        ' Search fields have no default; a blank spec leaves the list empty.
        If Not String.IsNullOrWhiteSpace(searchFldName) Then
            _searchFields = searchFldName _
                .Split(","c) _
                .Select(Function(s) s.Trim()) _
                .Where(Function(s) s <> "") _
                .ToList()
        End If


        'DataView für die Anzeige
        _dv = New DataView(_dt)

        'Validierung Display/Ret: bei Fehlern gesamte Methode abbrechen
        For Each f In displayFields
            ' The first missing name aborts before any form is created and returns the code with
            ' that name appended, e.g. "ERR_DISPLAYFIELD:Name".
            If Not _dt.Columns.Contains(f) Then Return "ERR_DISPLAYFIELD:" & f
        Next
        For Each f In retFields
            If Not _dt.Columns.Contains(f) Then Return "ERR_RETFIELD:" & f
        Next
        'SEARCHFLD darf auch Spalten verwenden, die NICHT angezeigt werden
        For Each f In _searchFields
            If Not _dt.Columns.Contains(f) Then Return "ERR_SEARCHFIELD:" & f
        Next

        'Bildschirmgröße (Arbeitsbereich)
        Dim workArea As Rectangle = Screen.FromPoint(Cursor.Position).WorkingArea

        'Startverhalten festlegen
        If formWidth <= 1 AndAlso formHeight <= 1 Then
            ' Either dimension at 1 or below falls back to the work area of the screen under the
            ' cursor, so passing 0,0 opens the dialog over the whole work area.
            formWidth = workArea.Width
            formHeight = workArea.Height
        End If
        If formWidth <= 1 Then formWidth = workArea.Width
        If formHeight <= 1 Then formHeight = workArea.Height

        'Grid erstellen
        _frm = New Form() With {
            .FormBorderStyle = FormBorderStyle.None,
            .StartPosition = FormStartPosition.CenterScreen,
            .TopMost = True,
            .Width = formWidth,
            .Height = formHeight,
            .KeyPreview = True,
            .BackColor = Color.FromArgb(234, 237, 244)
        }

        'common padding for collapsed (title only) view
        Dim paddingValue As Integer = 15

        'Titlebar aktivieren
        Dim titlebarMouseDown As MouseEventHandler =
            Sub(s, e)
                ' The form has no border and so no system title bar. This handler is also attached
                ' to the layout, the title label and the description, so a mouse-down on any of
                ' those surfaces reaches Titlebar_MouseDown.
                Titlebar_MouseDown(_frm, e)
            End Sub
        AddHandler _frm.MouseDown, titlebarMouseDown

        'TableLayoutPanel
        'column = 0 / row = 0 : titleLabel
        'column = 0 / row = 1 : DescriptionTextbox
        'column = 0 / row = 2 : Datagrid
        'column = 0 / row = 3 : SearchInput
        'column = 0 / row = 4 : OK / Cancel Buttons

        Dim layout As New TableLayoutPanel() With {
                .Dock = DockStyle.Fill,
                .Padding = New Padding(paddingValue),
                .ColumnCount = 1,
                .RowCount = 5
            }
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))

        layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        ' Only the grid row is sized by percent; the other rows autosize, so the grid absorbs
        ' every change in window height.
        layout.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        _frm.Controls.Add(layout)

        Dim lblTitle As Label = Nothing
        Dim titleFont As Font = Nothing
        ' The title and description rows stay empty when their text is empty, and an empty
        ' autosized row takes no height.
        If _Titel <> "" Then
            Dim l As New Label()
            l.Text = _Titel
            l.AutoSize = True
            l.Tag = "titel"
            l.Dock = DockStyle.Top
            lblTitle = l

            'Label-Text fett setzen (zentral)
            titleFont = New Font(lblTitle.Font, FontStyle.Bold)
            ' The bold font is kept in titleFont so it can be disposed once the dialog has closed.
            lblTitle.Font = titleFont

            layout.Controls.Add(lblTitle, 0, 0)

        End If

        Dim _lblDescription As RichTextBox = Nothing
        If _Beschreibung <> "" Then
            _lblDescription = New RichTextBox() With {
                    .ReadOnly = True,
                    .BorderStyle = BorderStyle.None,
                    .ScrollBars = RichTextBoxScrollBars.Vertical,
                    .Text = _Beschreibung,
                    .Dock = DockStyle.Top,
                    .Margin = New System.Windows.Forms.Padding(0, 0, 0, 6),
                    .BackColor = Color.FromArgb(234, 237, 244)
                }
            layout.Controls.Add(_lblDescription, 0, 1)
        End If

        'Datagrid
        _dgv = New DataGridView() With {
                .Dock = DockStyle.Fill,
                .Margin = New System.Windows.Forms.Padding(0, 0, 0, 6),
                .AllowUserToAddRows = False,
                .AllowUserToDeleteRows = False,
                .AllowUserToResizeRows = False,
                .RowHeadersVisible = False,
                .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
                .MultiSelect = True,
                .ReadOnly = True,
                .BorderStyle = BorderStyle.None,
                .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None,
                .AutoGenerateColumns = False,
                .BackgroundColor = Color.White
            }
        layout.Controls.Add(_dgv, 0, 2)

        'SearchInput
        _txtSearch = New TextBox() With {
                .BorderStyle = BorderStyle.None,
                .Text = "Suche...",
                .Dock = DockStyle.Top,
                .Margin = New System.Windows.Forms.Padding(0, 0, 0, 6),
                .Multiline = True,
                .WordWrap = False,
                .ScrollBars = ScrollBars.None,
                .AcceptsReturn = False
            }
        layout.Controls.Add(_txtSearch, 0, 3)


        'OK/Cancel-Buttons
        '----------------------------------------------------------
        _lblInfo = New Label() With {.AutoSize = True, .Text = "0"}
        Dim btnOK As New Button() With {.Text = "OK"}
        btnOK.BackColor = System.Drawing.Color.White
        btnOK.ForeColor = System.Drawing.Color.Black
        Dim btnCancel As New Button() With {.Text = "Abbruch"}
        btnCancel.BackColor = System.Drawing.Color.White
        btnCancel.ForeColor = System.Drawing.Color.Black

        'gleiche Breite (basierend auf dem breiteren Text)
        btnOK.AutoSize = True
        btnCancel.AutoSize = True
        ' Both buttons autosize, and OK is given Cancel's preferred width so the two match;
        ' "Abbruch" is the longer text.
        btnOK.Width = btnCancel.PreferredSize.Width

        btnOK.FlatStyle = FlatStyle.Flat
        btnCancel.FlatStyle = FlatStyle.Flat
        btnOK.FlatAppearance.BorderSize = 0
        btnCancel.FlatAppearance.BorderSize = 0
        btnOK.UseVisualStyleBackColor = False
        btnCancel.UseVisualStyleBackColor = False

        'Linke / rechte Seite (100% links, AutoSize rechts)

        Dim buttonRow As New TableLayoutPanel() With {
                .AutoSize = True,
                .AutoSizeMode = AutoSizeMode.GrowAndShrink,
                .Dock = DockStyle.Top,
                .ColumnCount = 2,
                .RowCount = 1,
                .Margin = New System.Windows.Forms.Padding(0),
                .Padding = New System.Windows.Forms.Padding(0)
            }

        ' The percent column pushes the info label to the left, while the autosized column holds
        ' the buttons at the right edge.
        buttonRow.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        buttonRow.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))

        'Info
        _lblInfo.AutoSize = True
        _lblInfo.Dock = DockStyle.Left
        _lblInfo.Margin = New System.Windows.Forms.Padding(0, 6, 0, 0)
        buttonRow.Controls.Add(_lblInfo, 0, 0)

        'Buttons
        Dim buttonPanel As New FlowLayoutPanel() With {
                .AutoSize = True,
                .AutoSizeMode = AutoSizeMode.GrowAndShrink,
                .Dock = DockStyle.Top,
                .FlowDirection = FlowDirection.LeftToRight,
                .WrapContents = False,
                .Margin = New System.Windows.Forms.Padding(0)
            }

        buttonPanel.Controls.Add(btnCancel)
        buttonPanel.Controls.Add(btnOK)

        buttonRow.Controls.Add(buttonPanel, 1, 0)
        layout.Controls.Add(buttonRow, 0, 4)


        'Grid befüllen
        _dgv.Dock = DockStyle.Fill
        layout.RowStyles(2) = New RowStyle(SizeType.Percent, 100)
        'Beim Start nicht sichtbar
        _dgv.Visible = False
        'Flackern unterdrücken
        _dgv.SuspendLayout()

        'Doppelpufferung gg. Flackern aktivieren
        EnableDoubleBuffering(_dgv)

        ' AutoGenerateColumns is False, so only the columns built here appear. DataPropertyName
        ' binds each one to the DataView column of the same name.
        _dgv.Columns.Clear()

        'Columns aufbauen
        For Each fieldName In displayFields
            Dim col As New DataGridViewTextBoxColumn() With {
                .HeaderText = fieldName,
                .DataPropertyName = fieldName,
                .ReadOnly = True,
                .SortMode = DataGridViewColumnSortMode.Automatic
            }
            _dgv.Columns.Add(col)
        Next

        'Datenquelle
        _dgv.DataSource = _dv

        'Spaltenbreiten aus Ini laden
        '----------------------------------------------------------
        LoadGridColumnsFromIni(_dgv, _Titel)

        'Grid wieder einblenden
        _dgv.ResumeLayout()
        ' Widths are restored right after binding and are matched by header text, which equals the
        ' field name.
        _dgv.Visible = True

        'Theme anwenden (Form + Grid)
        If Not String.IsNullOrWhiteSpace(themeIniPath) AndAlso
           Not String.IsNullOrWhiteSpace(themeMode) Then

            Dim themePath As String = themeIniPath
            'IMPORTANT
            'Platzhalter expandieren
            'Wird die Theme-Ini im APPPATH abgelegt, kann mit {APPPATH}\Config\Theme.ini
            'eine gültige Ini abgerufen werden
            'Der Eintrag wird zur Laufzeit übersetzt
            If Not String.IsNullOrEmpty(MCAppPath) Then themePath = themePath.Replace("{APPPATH}", MCAppPath)
            ' The theme is applied only when both the path and the mode are given; a "{APPPATH}"
            ' token in the path is replaced with MCAppPath when that is set.
            THEME.ApplyTheme(_frm, themePath, themeMode)

        End If

        'Feste Textbox-Höhe berechnen
        If _lblDescription IsNot Nothing Then
            ' The description box is fixed at three lines of font height plus 4 px each; a 13 px
            ' font gives (13+4)*3 = 51 px, and longer text scrolls.
            Dim lineHeight As Integer = _lblDescription.Font.Height + 4
            _lblDescription.Height = lineHeight * 3
        End If

        'Sortiersymbole zurücksetzen
        '----------------------------------------------------------
        Dim resetSortGlyphs = New Action(
            Sub()

                For Each col As DataGridViewColumn In _dgv.Columns
                    col.HeaderCell.SortGlyphDirection = SortOrder.None
                Next

            End Sub
        )
        ' Clears every header's sort arrow once, right after the theme and layout are set up.
        resetSortGlyphs()


        'Textbox-Höhe direkt nach Erzeugung festlegen
        Dim searchFontHeight As Integer = TextRenderer.MeasureText("Hg", _txtSearch.Font).Height + 4
        ' The multiline search box does not size itself to its font. Its height is the measured
        ' height of "Hg", which has both an ascender and a descender, plus 4 px, with 20 px as the
        ' minimum.
        If searchFontHeight < 20 Then searchFontHeight = 20
        _txtSearch.Height = searchFontHeight

        Dim normalColor As Color = _txtSearch.ForeColor
        Dim promptColor As Color = Color.Gray

        ' The placeholder is recognised by its gray colour, not by its text, so the focus handler
        ' clears the box only while the colour is still gray.
        _txtSearch.ForeColor = promptColor 'Initial: Platzhalter

        'Focus: Platzhalter entfernen
        AddHandler _txtSearch.GotFocus,
        Sub(sender, e)
            If _txtSearch.ForeColor = promptColor Then
                'Anzeigetext leeren
                _txtSearch.Clear()
                'Normale Textfarbe wiederherstellen
                _txtSearch.ForeColor = normalColor
                Exit Sub
            End If
        End Sub

        'LostFocus: Platzhalter wiederherstellen, falls leer
        AddHandler _txtSearch.LostFocus,
        Sub(sender, e)
            ' Leaving the box empty or whitespace-only restores the placeholder text and the gray
            ' colour.
            Dim t As String = _txtSearch.Text.Trim()
            If t = "" Then
                _txtSearch.Text = "Suche..."
                _txtSearch.ForeColor = promptColor
            End If
        End Sub

        'Leerzeichen blockieren in der Suchbar
        AddHandler _txtSearch.KeyPress,
        Sub(sender, e)
            ' Space keystrokes are swallowed, so the search text cannot contain typed spaces.
            If e.KeyChar = " "c Then
                e.Handled = True
            End If
        End Sub

        ' _selectedRows holds grid row indices; because the grid is bound to _dv, the OK handler
        ' uses them directly as DataView positions.
        _selectedRows = New HashSet(Of Integer)()
        _isSyncingSelection = False

        'Mehrfachselektion absichern
        AddHandler _dgv.SelectionChanged,
        Sub(sender, e)
            If _isSyncingSelection Then Exit Sub

            ' The set is rebuilt from scratch on every change, so it mirrors the grid's current
            ' selection rather than adding to it.
            _selectedRows.Clear()

            'Anzeige-Index in _dv speichern
            For Each r As DataGridViewRow In _dgv.SelectedRows
                _selectedRows.Add(r.Index)
            Next

            'Min/Max nur Anzeige
            Dim selVisible As Integer = _selectedRows.Count
            Dim maxVisible As Integer = _dgv.RowCount
            ' Example text: "min: 1   max: 3   selected: 2/40", i.e. two of forty rows selected.
            _lblInfo.Text = $"min: {_minSelect}   max: {_maxSelect}   selected: {selVisible}/{maxVisible}"
        End Sub

        'Pfeiltasten-Übergeben für durchscrollen der Voriges/Nächstes Datensatz
        AddHandler _txtSearch.KeyDown,
        Sub(s, e)
            If e.KeyCode = Keys.Down OrElse e.KeyCode = Keys.Up Then
                ' Up and Down typed in the search box move a single-row selection by one row and
                ' put the current cell in the first column; a move past either end does nothing.
                Dim cur As Integer = _dgv.CurrentCell.RowIndex + If(e.KeyCode = Keys.Down, +1, -1)
                If cur < 0 OrElse cur > _dgv.RowCount - 1 Then Exit Sub
                Dim newCol = _dgv.Columns(0).Index
                _dgv.ClearSelection()
                _dgv.Rows(cur).Selected = True
                _dgv.CurrentCell = _dgv.Rows(cur).Cells(newCol)
                e.SuppressKeyPress = True
            End If
        End Sub


        'Pfeiltasten-Übergeben für Datagrid
        AddHandler _frm.KeyDown,
        Sub(s, e)
            ' With KeyPreview on, the form sees Up and Down from every child control and moves the
            ' current cell one row while keeping its column.
            If e.KeyCode = Keys.Down OrElse e.KeyCode = Keys.Up Then
                Select Case e.KeyCode
                    Case Keys.Down
                        'next_id
                        Dim cur As Integer = _dgv.CurrentCell.RowIndex + 1
                        'letzter datensatz abgefragt
                        If cur > _dgv.RowCount - 1 Then Exit Sub
                        'wechsel
                        Dim currentColIndex As Integer = _dgv.CurrentCell.ColumnIndex
                        _dgv.CurrentCell = _dgv.Rows(cur).Cells(currentColIndex)
                    Case Keys.Up
                        'prev_id
                        Dim cur As Integer = _dgv.CurrentCell.RowIndex - 1
                        'erster datensatz abgefragt
                        If cur < 0 Then Exit Sub
                        'wechsel
                        Dim currentColIndex As Integer = _dgv.CurrentCell.ColumnIndex
                        _dgv.CurrentCell = _dgv.Rows(cur).Cells(currentColIndex)
                End Select
                e.SuppressKeyPress = True
            End If
        End Sub

        'Button-Handler
        AddHandler btnCancel.Click,
        Sub(s2, e2)
            ' Cancel leaves the result empty; the FormClosing handler still saves the column
            ' widths.
            _result = ""
            _frm.Close()
        End Sub


        'Validierung + Rückgabe bauen
        AddHandler btnOK.Click,
        Sub(s3, e3)
            ' Widths are saved before the count check, so they persist even when the dialog stays
            ' open for a correction.
            SaveGridColumnsToIni(_dgv, _Titel)
            ' With min 1 and max 1, selecting zero rows or two rows shows the warning and keeps
            ' the dialog open.
            If _selectedRows.Count < _minSelect OrElse _selectedRows.Count > _maxSelect Then
                MessageBox.Show($"Bitte mindestens {_minSelect}, maximal {_maxSelect} Datensätze auswählen.", "Hinweis", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Exit Sub
            End If

            Dim selectedValues As New List(Of String)()

            'Prüfen, ob FK-Display verwendet wird
            '----------------------------------------------------------
            Dim useFk As Boolean = retFields.Count = 1 AndAlso
                               retFields(0).StartsWith("{fk:")

            Dim fkRet As String = Nothing

            If useFk Then
                'nur einmal parsen
                fkRet = RenderFkReturn(retFields(0))
            End If

            For Each idx In _selectedRows

                Dim dvRow As DataRowView = _dv(idx)
                Dim values As New List(Of String)()

                'FK oder Standardfelder
                '----------------------------------------------------------
                If useFk Then

                    Dim fkNames As String() = fkRet.Split(","c)
                    Const FK_SEP As String = "{§}"

                    ' Each name after the first gets a "{§}" prefix before the tab join below, so
                    ' three names give "a<TAB>{§}b<TAB>{§}c".
                    For k As Integer = 0 To fkNames.Length - 1
                        Dim outt As String = FillFkSingleEmpty(dvRow, fkNames(k))
                        If k > 0 Then
                            values.Add(FK_SEP & outt) 'Hier wird ein Trennzeichen vor der neuen Wertspalte eingefügt
                        Else
                            values.Add(outt) 'Der erste Wert OHNE Trennzeichen vor der Spalte-1
                        End If
                    Next

                Else

                    For Each ret In retFields
                        ' ToString turns DBNull into "", so empty database values come back as
                        ' empty fields.
                        values.Add(dvRow(ret).ToString())
                    Next

                End If

                'Einzelwert (1 n) oder Tabelle (n n)
                If values.Count = 1 Then
                    selectedValues.Add(values(0))
                Else
                    selectedValues.Add(String.Join(vbTab, values))
                End If
            Next
            _result = String.Join(vbCrLf, selectedValues)

            _frm.Close()
        End Sub


        'Fenster-Handling
        AddHandler _frm.FormClosing,
        Sub(s5, e5)
            ' Runs on every close, including Cancel and the Close at the end of the OK path, so
            ' the widths are written on each way out.
            SaveGridColumnsToIni(_dgv, _Titel)
        End Sub


        'Anzahl aktualisieren
        AddHandler _dgv.DataBindingComplete,
        Sub(s7, e7)
            ' Refreshes the counter once binding completes, before any selection event has filled
            ' the set.
            _lblInfo.Text = $"min: {_minSelect}   max: {_maxSelect}   selected: {_selectedRows.Count}/{_dgv.RowCount}"
        End Sub

        AddHandler _frm.Shown,
        Sub(sender, e)
        End Sub


        'title-label panel
        If lblTitle IsNot Nothing Then
            AddHandler lblTitle.MouseDown, titlebarMouseDown
        End If

        'description panel
        If _lblDescription IsNot Nothing Then
            AddHandler _lblDescription.MouseDown, titlebarMouseDown
        End If

        'common layout panel
        AddHandler layout.MouseDown, titlebarMouseDown

        'round window
        RundeEcken(_frm, 10)

        Try
            ' ShowDialog blocks until a button handler closes the form. Finally disposes the form
            ' and the bold font even when an exception escapes.
            _frm.ShowDialog()
        Finally
            _frm.Dispose()
            If titleFont IsNot Nothing Then titleFont.Dispose()
        End Try

        Return _result

    End Function

#End Region

#Region "LoadDataTableFromRetSQL (402)"
    ''' <summary>
    ''' Expects "DBTYPE#CONNECTION#SQL", optionally prefixed with "RETSQL=". The split keeps at most
    ''' three parts, so a "#" inside the SQL stays intact. A malformed spec returns Nothing;
    ''' exceptions are shown in a message box and also return Nothing.
    ''' </summary>
    Private Function LoadDataTableFromRetSQL(retSQLSpec As String) As DataTable
        Try
            'Eingabe trimmen
            Dim s As String = If(retSQLSpec, "").Trim()

            If s = "" Then Return Nothing

            'optional: "RETSQL=....." → Wert extrahieren
            Dim retSQLName As String = GetSpecValue(s, "RETSQL")
            ' GetSpecValue returns the trimmed input when no prefix is present, so s changes only
            ' when "RETSQL=" was actually there.
            If Not String.IsNullOrWhiteSpace(retSQLName) Then
                s = retSQLName.Trim()
            End If

            'zerlegen: <DBTYPE>#<CONN>#<SQL>
            Dim parts = s.Split({"#"}, 3, StringSplitOptions.None)

            If parts.Length < 3 Then Return Nothing

            Dim dbType As String = parts(0).Trim()
            Dim connStr As String = parts(1).Trim()
            Dim sql As String = parts(2).Trim()

            If String.IsNullOrWhiteSpace(sql) Then Return Nothing
            ' A blank DBTYPE defaults to "SQL", which takes the generic OLE DB path below.
            If String.IsNullOrWhiteSpace(dbType) Then dbType = "SQL"

            'MDB/OLE
            If dbType.Equals("MDB", StringComparison.OrdinalIgnoreCase) OrElse dbType.Equals("MD B", StringComparison.OrdinalIgnoreCase) Then

                ' Both "MDB" and "MD B" select this branch, compared case-insensitively.
                If String.IsNullOrWhiteSpace(connStr) Then Return Nothing

                Dim oleConn As String
                ' A connection string that contains "Provider=" is used verbatim. Otherwise the
                ' text is treated as a file path, "{APPPATH}" is expanded, and the path is wrapped
                ' in a Jet 4.0 provider string.
                If connStr.IndexOf("Provider=", StringComparison.OrdinalIgnoreCase) >= 0 Then
                    oleConn = connStr
                Else
                    'IMPORTANT
                    'About filepath params
                    'Replace the leading part of the database path with {APPPATH} in your path string.
                    'When the database is opened, the {APPPATH} placeholder is replaced with the installation path.

                    Dim realPath As String = connStr

                    'Prüfen ob es überhaupt ausgeführt werden kann
                    If Not String.IsNullOrEmpty(MCAppPath) Then realPath = realPath.Replace("{APPPATH}", MCAppPath)
                    oleConn = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & realPath
                End If

                Dim udt As New DataTable()
                Using cn As New OleDbConnection(oleConn)
                    Using da As New OleDbDataAdapter(sql, cn)
                        ' Fill opens and closes the connection itself, and the Using blocks
                        ' dispose the adapter and the connection.
                        da.Fill(udt)
                    End Using
                End Using
                Return udt

            End If

            'SQL/OLE
            If String.IsNullOrWhiteSpace(connStr) Then Return Nothing

            Dim dt As New DataTable()
            ' Every DBTYPE other than MDB treats the middle part as a complete OLE DB connection
            ' string.
            Using cn As New OleDbConnection(connStr)
                Using da As New OleDbDataAdapter(sql, cn)
                    da.Fill(dt)
                End Using
            End Using

            Return dt

        Catch ex As Exception
            MessageBox.Show("Datenbankfehler:" & vbCrLf & ex.Message, "Fehler", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return Nothing
        End Try
    End Function
#End Region

#Region "other (530)"
    ''' <summary>
    ''' DoubleBuffered is a protected property of Control, so it is set through reflection. Any
    ''' failure is swallowed and the grid then works without double buffering.
    ''' </summary>
    Private Sub EnableDoubleBuffering(dgv As DataGridView)
        Try
            'DataGridView.DoubleBuffered ist protected Instance → Reflection nötig
            Dim pi = GetType(Control).GetProperty("DoubleBuffered",
                Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
            pi.SetValue(dgv, True, Nothing)
        Catch
            ' Fehler ignorieren, falls Umgebung dies blockiert
        End Try
    End Sub
    ''' <summary>
    ''' Matches the "KEY=" prefix case-insensitively. ("retfields=ID, Name", "RETFIELDS") gives "ID,
    ''' Name", ("ID", "RETFIELDS") gives "ID", and a blank spec gives "".
    ''' </summary>
    Private Function GetSpecValue(spec As String, key As String) As String
        If String.IsNullOrWhiteSpace(spec) Then Return ""
        Dim v As String = spec.Trim()
        Dim kp As String = key.Trim().ToUpper() & "="
        If v.ToUpper().StartsWith(kp) Then
            Return v.Substring(kp.Length).Trim()
        Else
            Return v.Trim()
        End If
    End Function
    ''' <summary>
    ''' Every invalid file-name character becomes "_", e.g. "Kunden/Liste" becomes "Kunden_Liste";
    ''' Nothing gives "".
    ''' </summary>
    Private Function SafeFileName(s As String) As String
        If s Is Nothing Then Return ""
        For Each c In Path.GetInvalidFileNameChars()
            s = s.Replace(c, "_"c)
        Next
        Return s.Trim()
    End Function

    ''' <summary>
    ''' Builds one ini per title under "CONFIG\User\GRIDS" in the application base directory,
    ''' creating the folder on demand. A title that sanitizes to "" maps to "GRID.ini", so all
    ''' untitled grids share that one file.
    ''' </summary>
    Private Function GridIniPath(titel As String) As String
        Dim dir As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CONFIG\User\GRIDS")
        If Not Directory.Exists(dir) Then Directory.CreateDirectory(dir)

        Dim fn As String = SafeFileName(titel)
        If fn = "" Then fn = "GRID"

        Return Path.Combine(dir, fn & ".ini")
    End Function

    Private Sub LoadGridColumnsFromIni(dgv As DataGridView, titel As String)
        Try
            Dim iniPath As String = GridIniPath(titel)
            If Not File.Exists(iniPath) Then Exit Sub

            ' Reads with Encoding.Default, the same encoding SaveGridColumnsToIni writes, so
            ' non-ASCII header names round-trip.
            Dim lines() As String = File.ReadAllLines(iniPath, System.Text.Encoding.Default)

            Dim inBlock As Boolean = False

            For Each lineRaw In lines
                Dim line As String = lineRaw.Trim()
                If line = "" Then Continue For

                'Top-Level-Sektion prüfen (nur [LISTPROPS])
                If line.StartsWith("[") AndAlso line.EndsWith("]") Then
                    ' Only entries inside [LISTPROPS] are read; any other section header turns
                    ' reading off until the next [LISTPROPS].
                    inBlock = (line.ToUpper() = "[LISTPROPS]")
                    Continue For
                End If

                If Not inBlock Then Continue For

                Dim kv() As String = line.Split({"="c}, 2)
                ' Lines without "=" are skipped; the split limit of 2 keeps any further "=" in the
                ' value, which then fails the number parse.
                If kv.Length <> 2 Then Continue For

                Dim colName As String = kv(0).Trim()
                Dim widthStr As String = kv(1).Trim()

                Dim w As Integer
                ' Non-integer widths and widths below 20 are skipped, so a column saved nearly
                ' collapsed reopens at its default width.
                If Not Integer.TryParse(widthStr, w) Then Continue For

                'Setzt keine Spaltenbreite die kleiner als 20 ist
                If w < 20 Then Continue For

                'Spaltenbreite setzen
                For Each col As DataGridViewColumn In dgv.Columns
                    ' Header matching is case-insensitive, and the first column that matches gets
                    ' the width.
                    If String.Equals(col.HeaderText, colName, System.StringComparison.OrdinalIgnoreCase) Then
                        col.Width = w
                        Exit For
                    End If
                Next
            Next

        Catch
            ' Fehler ignorieren
        End Try
    End Sub

    ''' <summary>
    ''' Rewrites the whole file with a single [LISTPROPS] section, so any other content in the ini
    ''' is replaced. Errors are ignored so that closing the dialog never fails.
    ''' </summary>
    Private Sub SaveGridColumnsToIni(dgv As DataGridView, titel As String)
        Try
            Dim iniPath As String = GridIniPath(titel)

            Dim sb As New System.Text.StringBuilder()
            sb.AppendLine("[LISTPROPS]")

            For Each col As DataGridViewColumn In dgv.Columns
                'Checkbox-Spalte (index 0 + leerer Header) ignorieren
                If col.Index = 0 AndAlso (col.HeaderText Is Nothing OrElse col.HeaderText = "") Then
                    Continue For
                End If

                Dim headerText As String = col.HeaderText
                If String.IsNullOrWhiteSpace(headerText) Then
                    'Fallback: Spalte Nummer
                    headerText = "COL" & col.Index.ToString()
                End If

                sb.AppendLine(headerText & "=" & col.Width.ToString())
            Next

            ' Writes with Encoding.Default to match the encoding LoadGridColumnsFromIni reads.
            File.WriteAllText(iniPath, sb.ToString(), System.Text.Encoding.Default)

        Catch
            ' Fehler ignorieren
        End Try
    End Sub
#End Region

End Class
