' Shows a borderless modal text-input dialog and returns the typed value, and opens an Outlook
' mail draft through late-bound COM. It also declares small helper classes whose methods are
' shaped as WinForms or schema-validation event handlers and keep their settings in public fields.
' DialogState2 holds the dialog settings and the result. TextInputFilter and CheckedListLimiter
' read those settings through their Context field, so Context must be assigned before their
' handlers fire. The copy constructors copy only the fields each one names and leave the rest at
' defaults when given Nothing.
Imports System.Globalization
Imports System.IO
Imports System.Net.Mail
Imports System.Xml.Schema

Partial Public Class FRAMEWORK

    Public Function SHOW_DLGTEXT(ByVal Titel As String, ByVal Beschreibung As String,
    ByVal startValue As String, ByVal formWidth As Integer, ByVal formHeight As Integer,
    ByVal formatCase As String, ByVal formatType As String, ByVal allowedChars As String,
    ByVal maxLen As Integer, ByVal multiLine As Boolean, ByVal themeIniPath As String,
    ByVal themeMode As String, ByVal btnOKText As String) As String

        ' The state object carries everything the event handlers share. _result starts as an empty
        ' string and is what the function returns once the modal loop ends, so any path that never
        ' assigns it yields "".
        Dim dlgState As New DialogState With {._owner = Me, ._maxLength = maxLen,
            ._isMultiline = multiLine, ._result = ""}

        ' The working area of the screen under the mouse cursor is the fallback size, so the
        ' dialog can fill that monitor minus the taskbar.
        Dim cwa As Rectangle = Screen.FromPoint(Cursor.Position).WorkingArea

        ' Each size of 1 or less falls back on its own. For example, width 0 and height 300 give
        ' the full working-area width and a height of 300; both 0 give the whole working area.
        If formWidth <= 1 AndAlso formHeight <= 1 Then
            formWidth = cwa.Width
            formHeight = cwa.Height

        Else
            If formWidth <= 1 Then formWidth = cwa.Width
            If formHeight <= 1 Then formHeight = cwa.Height
        End If

        Dim backgroundColor As Color = Color.FromArgb(172, 185, 210)
        ' With no border the form has no caption bar, so moving it depends on the shared MouseDown
        ' handler. KeyPreview lets the form's KeyDown handler see keys before the focused control
        ' does.
        dlgState.ParentForm = New Form With {
                    .FormBorderStyle = FormBorderStyle.None,
                    .StartPosition = FormStartPosition.CenterScreen,
                    .TopMost = True,
                    .Width = formWidth,
                    .Height = formHeight,
                    .KeyPreview = True,
                    .BackColor = backgroundColor
                }

        ' One delegate instance is attached to the form, the title and description labels, the
        ' layout table and the button table. A press on any of these surfaces runs the same drag
        ' handler, but a press on the text box or the buttons does not.
        Dim dragHandler As New MouseEventHandler(AddressOf dlgState.HandleTitleBarMouseDown)
        AddHandler dlgState.ParentForm.MouseDown, dragHandler

        ' Padding und gemeinsamer Abstand
        Dim pad As Integer = 15 ' gleicher Abstand rundherum

        ' Layout-Tabelle aus dem Designer imitieren:
        ' Zeile 0: Titel (AutoSize)
        ' Zeile 1: Beschreibung (AutoSize)
        ' Zeile 2: TextBox (Fill)
        ' Zeile 3: Buttons (rechtsbuendig)
        Dim layout As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .Padding = New System.Windows.Forms.Padding(pad),
            .ColumnCount = 1,
            .RowCount = 4
        }

        ' Spaltenbreite auf 100%
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))

        ' Zeilen: Titel, Beschreibung AutoSize; TextBox fill; Buttons AutoSize
        layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        ' Only the text-box row takes a percent share, so it absorbs all height the auto-sized
        ' rows leave over.
        layout.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))

        dlgState.ParentForm.Controls.Add(layout)

        ' --- 1) Titel (Label) ---
        Dim titleLabel As Label = Nothing
        If Not String.IsNullOrWhiteSpace(Titel) Then
            Dim tl As Label = New Label()
            tl.Text = Titel
            tl.AutoSize = True
            tl.Dock = DockStyle.Top
            tl.Margin = New System.Windows.Forms.Padding(0)
            tl.Tag = "titel"

            titleLabel = tl
            ' The bold font is built from the label's current font. Without a theme it is rebuilt
            ' again further down, two points larger.
            titleLabel.Font = New Font(titleLabel.Font, FontStyle.Bold)
            layout.Controls.Add(titleLabel, 0, 0)
            AddHandler titleLabel.MouseDown, dragHandler
        Else
            ' Zeile 0 nicht verwenden, wenn kein Titel
            layout.RowStyles(0) = New RowStyle(SizeType.Absolute, 0.0F)
        End If

        ' --- 2) Beschreibung (Label) ---
        If Not String.IsNullOrWhiteSpace(Beschreibung) Then
            ' The bottom margin of 6 separates the description from the text box. The label joins
            ' the drag surfaces like the title.
            Dim dl As New Label() With {
                .Text = Beschreibung,
                .AutoSize = True,
                .Dock = DockStyle.Top,
                .Margin = New System.Windows.Forms.Padding(0, 0, 0, 6)
            }
            layout.Controls.Add(dl, 0, 1)
            AddHandler dl.MouseDown, dragHandler
        Else
            ' Zeile 1 nicht verwenden, wenn keine Beschreibung
            layout.RowStyles(1) = New RowStyle(SizeType.Absolute, 0.0F)
        End If

        ' --- 3) TextBox (Fill in eigener Zelle) ---
        dlgState._textBox = New RichTextBox() With {
            .BorderStyle = BorderStyle.None,
            .Margin = New System.Windows.Forms.Padding(0, 0, 0, 6),
            .Text = If(startValue, ""),
            .Multiline = True
        }

        ' Single-line mode fixes the height instead of filling the row. Measuring "Hg" covers both
        ' ascender and descender, and the extra 8 pixels leave room around the glyphs.
        If Not dlgState._isMultiline Then
            dlgState._textBox.Multiline = False
            dlgState._textBox.ScrollBars = RichTextBoxScrollBars.None
            Dim h As Integer = TextRenderer.MeasureText("Hg", dlgState._textBox.Font).Height + 8
            dlgState._textBox.Height = h
            dlgState._textBox.Dock = DockStyle.Top
        Else
            dlgState._textBox.Multiline = True
            dlgState._textBox.ScrollBars = RichTextBoxScrollBars.Vertical
            dlgState._textBox.Dock = DockStyle.Fill
        End If

        ' The control is placed in row 2, the percent row, so in multiline mode it stretches with
        ' the form.
        layout.Controls.Add(dlgState._textBox, 0, 2)

        ' --- 4) Buttons (rechtsbuendig) ---
        Dim innerText As String = "OK"
        ' In Visual Basic, Nothing compares equal to "", so a Nothing caption also falls back to
        ' "OK".
        If btnOKText <> "" Then innerText = btnOKText

        dlgState._okButton = New Button() With {.Text = innerText, .AutoSize = True}
        dlgState._cancelButton = New Button() With {.Text = "Abbruch", .AutoSize = True}

        'flachen windowstyle ohne farben wenn skin verwendung
        dlgState._okButton.FlatStyle = FlatStyle.Flat
        ' Flat style with zero border lets a theme recolor the buttons without the system's 3D
        ' frame.
        dlgState._okButton.FlatAppearance.BorderSize = 0   ' kein Rahmen
        dlgState._cancelButton.FlatStyle = FlatStyle.Flat
        dlgState._cancelButton.FlatAppearance.BorderSize = 0   ' kein Rahmen

        Dim btnTable As New TableLayoutPanel() With {
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .Dock = DockStyle.Top,
            .ColumnCount = 2,
            .RowCount = 1,
            .Margin = New System.Windows.Forms.Padding(0),
            .Padding = New System.Windows.Forms.Padding(0)
        }
        ' The first column takes all spare width, and the empty label in it pushes the button row
        ' into the auto-sized second column at the right edge.
        btnTable.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        btnTable.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))

        Dim btnRow As New FlowLayoutPanel() With {
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .Dock = DockStyle.Top,
            .FlowDirection = FlowDirection.LeftToRight,
            .WrapContents = False,
            .Margin = New System.Windows.Forms.Padding(0)
        }
        ' Added in this order, the flow panel shows Cancel on the left and OK on the right.
        btnRow.Controls.Add(dlgState._cancelButton)
        btnRow.Controls.Add(dlgState._okButton)

        btnTable.Controls.Add(New Label() With {.AutoSize = True, .Text = ""}, 0, 0)
        btnTable.Controls.Add(btnRow, 1, 0)

        layout.Controls.Add(btnTable, 0, 3)

        ' ------ Theme anwenden (wenn die theme-parameter gesetzt sind) ------
        If Not String.IsNullOrWhiteSpace(themeIniPath) AndAlso Not String.IsNullOrWhiteSpace(themeMode) Then
            Dim themeIni As String = themeIniPath
            If Not String.IsNullOrEmpty(MCAppPath) Then _
            themeIni = themeIni.Replace("{APPPATH}", MCAppPath)
            THEME.ApplyTheme(dlgState.ParentForm, themeIni, themeMode)
        Else
            If titleLabel IsNot Nothing Then
                ' Only the unthemed dialog gets the larger bold title.
                titleLabel.Font = New Font(titleLabel.Font.FontFamily, titleLabel.Font.Size + 2.0F, FontStyle.Bold)
            End If
        End If
        ' -----------


        ' ---------- Eingabe-Validierung (Format) ----------

        dlgState._caseMode = If(formatCase, "").Trim().ToLower()      ' z. B. lcase / ucase
        ' Format settings are trimmed and lower-cased once here, so the later comparisons against
        ' "zahl", "number", "date" and the other keys can be exact. A Nothing argument becomes "".
        dlgState._inputType = If(formatType, "").Trim().ToLower()      ' z. B. string / zahl / number / datum / date
        dlgState._allowedChars = If(allowedChars, "")                   ' z. B. "0123456789.,-"

        ' Standard-Zeichenvorgaben je Typ, falls nichts spezielles angegeben wurde
        If String.IsNullOrEmpty(dlgState._allowedChars) Then
            ' Defaults apply only when the caller passed no allowed characters. An explicit set
            ' always wins, even for number or date types.
            If dlgState._inputType = "zahl" OrElse dlgState._inputType = "number" OrElse dlgState._inputType = "numeric" Then
                dlgState._allowedChars = "0123456789.,-"
            ElseIf dlgState._inputType = "datum" OrElse dlgState._inputType = "date" Then
                dlgState._allowedChars = "0123456789." ' Punkt erlauben
            End If
        End If

        AddHandler dlgState._textBox.KeyPress, AddressOf dlgState.HandleKeyPress

        AddHandler dlgState._textBox.TextChanged, AddressOf dlgState.HandleTextChanged


        ' --- Events: Button- und Form-Ereignisse

        ' Abbruch-Button
        AddHandler dlgState._cancelButton.Click, AddressOf dlgState.HandleCancel
        ' OK-Button
        AddHandler dlgState._okButton.Click, AddressOf dlgState.HandleOk

        ' Because KeyPreview is on, this handler receives key presses even while the text box has
        ' focus.
        AddHandler dlgState.ParentForm.KeyDown, AddressOf dlgState.HandleKeyDown

        AddHandler dlgState.ParentForm.Shown, AddressOf dlgState.HandleShown

        AddHandler layout.MouseDown, dragHandler
        AddHandler btnTable.MouseDown, dragHandler

        RundeEcken(dlgState.ParentForm, 10)
        ' ShowDialog blocks until the form closes. The Finally clause disposes the form even if a
        ' handler throws, and the result is then read from the state object, not from the disposed
        ' controls.
        Try
            dlgState.ParentForm.ShowDialog()
        Finally
            dlgState.ParentForm.Dispose()
        End Try

        SHOW_DLGTEXT = dlgState._result

    End Function

    Private Function AreValidMails(ByVal input As String) As Boolean

        If String.IsNullOrWhiteSpace(input) Then Return False

        Dim parts() As String = input.Split(";"c)

        For Each raw As String In parts

            Dim s As String = raw.Trim()
            If s = "" Then Continue For

            Try
                Dim m As MailAddress = New MailAddress(s)
            Catch
                Return False  ' Sobald eine ungueltig ist, abbrechen
            End Try
        Next

        Return True

    End Function


    ''' <summary>
    ''' Returns "" on success, or a message starting with ERR_201 when no Outlook instance can be
    ''' obtained or ERR_202 when creating the item fails. The mail is only displayed, never sent
    ''' from here, and both COM references are released in Finally on every path, including the
    ''' early returns.
    ''' </summary>
    Public Function OUTLOOK_MAIL(ByVal toAddr As String, ByVal subject As String,
        ByVal body As String, ByVal attachSpec As String) As String

        Dim outlookApp As Object = Nothing
        Dim mail As Object = Nothing
        Dim outlookAvailable As Boolean = False

        Try
            ' 1) Testen, ob Outlook ueberhaupt "gefunden" wird (ohne neu zu starten)
            Try
                ' GetObject without a path attaches to an already running Outlook. It throws when
                ' none is running, and that is caught and treated as unavailable.
                outlookApp = GetObject(, "Outlook.Application")
                outlookAvailable = (outlookApp IsNot Nothing)
            Catch
                outlookApp = Nothing
                outlookAvailable = False
            End Try


            If outlookAvailable = False Then
                MsgBox(
                  "Hinweis: Outlook ist nicht geöffnet." & vbCrLf & vbCrLf &
                  "Die E-Mail wird im Entwurfs- bzw. Postausgang gespeichert." & vbCrLf &
                  "Sie wird erst versendet, wenn Outlook gestartet und online ist.",
                  MsgBoxStyle.Exclamation,
                   "Outlook Hinweis")
            End If

            ' 2) Outlook-Application holen bzw. offen lassen, wenn verfuegbar
            If outlookApp Is Nothing Then
                Try
                    ' CreateObject starts a new Outlook instance. It is reached only when
                    ' attaching failed, after the user has already seen the notice above.
                    outlookApp = CreateObject("Outlook.Application")
                Catch ex As Exception
                    Return "ERR_201: Outlook konnte nicht gestartet werden. Bitte prüfen, ob Outlook installiert ist. (Technik: " & ex.Message & ")"
                End Try
            End If

            If outlookApp Is Nothing Then
                Return "ERR_201: Outlook konnte nicht gestartet werden."
            End If

            ' 3) MailItem anlegen
            If toAddr Is Nothing Then toAddr = ""
            If subject Is Nothing Then subject = ""
            If body Is Nothing Then body = ""
            If attachSpec Is Nothing Then attachSpec = ""

            mail = outlookApp.CreateItem(0)  ' 0 = olMailItem

            ' Blank recipient and subject are left unset rather than assigned. The body is set
            ' whenever it is non-empty, even if it is only whitespace.
            If toAddr.Trim() <> "" Then mail.To = toAddr
            If subject.Trim() <> "" Then mail.Subject = subject
            If body <> "" Then mail.Body = body

            ' 4) Anhaenge (optional)
            If attachSpec.Trim() <> "" Then
                ' Each semicolon-separated path is trimmed. Paths that do not exist are skipped
                ' silently, and an Add that throws is swallowed, so one bad attachment never fails
                ' the whole mail.
                Dim files() As String = attachSpec.Split(";"c)
                Dim f As String
                For Each f In files
                    Dim p As String = f.Trim()
                    If p <> "" Then
                        If System.IO.File.Exists(p) Then
                            Try
                                mail.Attachments.Add(p)
                            Catch
                                ' Einzelne Anhaenge ignorieren
                            End Try
                        End If
                    End If
                Next
            End If

            ' 5) Anzeigen (MUSS sein, sonst geht es nicht zuverlaessig in den Entwurf)
            ' Danach ohne weitere Aktion -> bleibt unversendet im Postausgang/Entwurf
            mail.Display()

            ' Assigning to the function name sets the return value. The Finally block still runs
            ' afterwards.
            OUTLOOK_MAIL = ""

        Catch ex As Exception
            OUTLOOK_MAIL = "ERR_202: Outlook-Mail konnte nicht erstellt werden. (Technik: " & ex.Message & ")"

        Finally
            ' 6) COM-Objekte freigeben

            If mail IsNot Nothing Then
                Try
                    ' FinalReleaseComObject drops the runtime wrapper's reference count to zero.
                    ' Each release sits in its own Try, so a failure on the mail item does not
                    ' stop the release of the application object.
                    System.Runtime.InteropServices.Marshal.FinalReleaseComObject(mail)
                Catch
                End Try
            End If

            If outlookApp IsNot Nothing Then
                Try
                    System.Runtime.InteropServices.Marshal.FinalReleaseComObject(outlookApp)
                Catch
                End Try
            End If

        End Try

    End Function

    ''' <summary>
    ''' Plain field holder with two strings and six Boolean flags and no methods.
    ''' </summary>
    Private Class myList
        Public datum As String
        Public WeekdayLabel As String
        Public berechnungOhneFeiertag As Boolean
        Public berechnungOhneSamstag As Boolean
        Public berechnungOhneSonntag As Boolean
        Public berechneTag As Boolean
        Public istFeiertag As Boolean
        Public noOrderDay As Boolean
    End Class

    ''' <summary>
    ''' Gathers schema-validation messages into a shared list. The copy constructor copies only the
    ''' Errors reference, so both instances add to the same list, and Owner has to be assigned
    ''' separately before the handler runs.
    ''' </summary>
    Friend NotInheritable Class ValidationContext
        Public Errors As List(Of String)
        Public Owner As FRAMEWORK

        Public Sub New(ByVal other As ValidationContext)
            If other IsNot Nothing Then
                Errors = other.Errors
            End If
        End Sub

        ''' <summary>
        ''' Matches the ValidationEventHandler signature. The line and column suffix is appended
        ''' only when the event carries an XmlSchemaException, and the message text is passed
        ''' through the owner's SimplifyErrorMessage first.
        ''' </summary>
        Friend Sub CollectValidationError(ByVal sender As Object, ByVal e As ValidationEventArgs)
            Dim schemaError As XmlSchemaException = e.Exception
            Dim position As String = ""
            If schemaError IsNot Nothing Then
                position = String.Format(" (Zeile {0}, Spalte {1})", schemaError.LineNumber, schemaError.LinePosition)
            End If
            Errors.Add(Owner.SimplifyErrorMessage(e.Message) & position)
        End Sub
    End Class

    Friend NotInheritable Class ExtensionFilter
        Public AllowedExtensions As HashSet(Of String)

        Public Sub New(ByVal other As ExtensionFilter)
            If other IsNot Nothing Then
                AllowedExtensions = other.AllowedExtensions
            End If
        End Sub

        ''' <summary>
        ''' Path.GetExtension includes the leading dot, so "report.txt" yields ".txt" and set
        ''' entries must carry the dot. Whether case matters depends on the comparer the HashSet was
        ''' built with.
        ''' </summary>
        Friend Function IsAllowedExtension(ByVal f As String) As Boolean
            Return AllowedExtensions.Contains(Path.GetExtension(f))
        End Function
    End Class

    Friend NotInheritable Class OutputFileContext
        Public ExcludedPath As String

        Public Sub New(ByVal other As OutputFileContext)
            If other IsNot Nothing Then
                ExcludedPath = other.ExcludedPath
            End If
        End Sub

        Friend Function IsNotExcludedPath(ByVal f As String) As Boolean
            ' Only the candidate path is expanded with GetFullPath, so a match requires
            ' ExcludedPath to be stored already in full form. The comparison ignores case.
            Return Not String.Equals(Path.GetFullPath(f), ExcludedPath, StringComparison.OrdinalIgnoreCase)
        End Function
    End Class

    ''' <summary>
    ''' Holds the settings and result of a choice or input dialog. Its handlers validate according
    ''' to the runtime type of InputControl and close ParentForm only when validation passes.
    ''' </summary>
    Friend NotInheritable Class DialogState2
        Public ParentForm As Form
        Public ValueKind As String
        Public MaxLength As Integer
        Public CaseMode As String
        Public MaxSelected As Integer
        Public Result As String
        Public InputControl As Control
        Public MinSelected As Integer

        Public Sub New(ByVal other As DialogState2)
            If other IsNot Nothing Then
                ParentForm = other.ParentForm
                ValueKind = other.ValueKind
                MaxLength = other.MaxLength
                CaseMode = other.CaseMode
                MaxSelected = other.MaxSelected
                Result = other.Result
                InputControl = other.InputControl
                MinSelected = other.MinSelected
            End If
        End Sub

        ''' <summary>
        ''' Passes a left-button press to Windows as a non-client caption click, which lets the
        ''' borderless form be dragged like a normal title bar.
        ''' </summary>
        Friend Sub DragWindow(ByVal sender2 As Object, ByVal e2 As MouseEventArgs)
            If e2.Button = MouseButtons.Left Then
                ReleaseCapture()
                SendMessage(ParentForm.Handle, WM_NCLBUTTONDOWN, HTCAPTION, 0)
            End If
        End Sub

        Friend Sub OnCancelClick(ByVal sender As Object, ByVal e As EventArgs)
            CancelAndClose()
        End Sub

        ''' <summary>
        ''' Clears Result before closing, so a cancelled dialog reports an empty string.
        ''' </summary>
        Friend Sub CancelAndClose()
            Result = ""
            ParentForm.Close()
        End Sub

        Friend Sub OnOkClick(ByVal sender As Object, ByVal e As EventArgs)
            ConfirmAndClose()
        End Sub

        Friend Sub ConfirmAndClose()
            ' Text is trimmed and case-converted before validation. A failed number or date check
            ' shows a message, selects the text and returns without closing or touching Result.
            If TypeOf InputControl Is RichTextBox Then
                Dim rtb As RichTextBox = CType(InputControl, RichTextBox)
                Dim text As String = rtb.Text.Trim()
                If CaseMode = "lcase" Then text = text.ToLower()
                If CaseMode = "ucase" Then text = text.ToUpper()

                Select Case ValueKind
                    Case "zahl", "number", "numeric"
                        Dim number As Double
                        ' NumberStyles.Any with the current culture accepts group separators,
                        ' signs and currency symbols. For example, "1.234,5" parses under a German
                        ' culture.
                        If Not Double.TryParse(text, NumberStyles.Any, CultureInfo.CurrentCulture, number) Then
                            MessageBox.Show("Bitte eine gültige Zahl eingeben!", "Fehler", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                            rtb.Focus()
                            rtb.SelectAll()
                            Return
                        End If
                    Case "datum", "date"
                        Dim dateValue As DateTime
                        ' Only these day-first patterns are accepted, so "010125" matches ddMMyy
                        ' and "1.1.2025" matches d.M.yyyy, while "2025-01-01" is rejected.
                        Dim formats() As String = {"dd.MM.yyyy", "d.M.yyyy", "dd.MM.yy", "d.M.yy", "ddMMyyyy", "ddMMyy"}
                        If Not DateTime.TryParseExact(text, formats, CultureInfo.CurrentCulture, DateTimeStyles.None, dateValue) Then
                            MessageBox.Show("Bitte ein gültiges Datum eingeben (z.B. 01.01.2025)!", "Eingabe prüfen", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                            rtb.Focus()
                            rtb.SelectAll()
                            Return
                        End If
                    ' Any other ValueKind, including these listed ones, skips validation and takes
                    ' the text as it is.
                    Case "string", "", "egal"
                End Select

                Result = text
            End If

            If TypeOf InputControl Is ComboBox Then
                Dim combo As ComboBox = CType(InputControl, ComboBox)
                ' With nothing selected, Result keeps whatever value it already had.
                If combo.SelectedItem IsNot Nothing Then Result = combo.SelectedItem.ToString()
            End If

            If TypeOf InputControl Is CheckedListBox Then
                Dim list As CheckedListBox = CType(InputControl, CheckedListBox)
                Dim selected As New List(Of String)
                For Each item As Object In list.CheckedItems
                    selected.Add(item.ToString())
                Next

                ' A limit of 0 disables that bound. Checked item texts are joined with ";", so
                ' checking A and C gives "A;C".
                If MinSelected > 0 AndAlso selected.Count < MinSelected Then
                    MessageBox.Show(String.Format("Bitte mindestens {0} Einträge auswählen!", MinSelected), "Auswahl unvollständig", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    Return
                End If

                If MaxSelected > 0 AndAlso selected.Count > MaxSelected Then
                    MessageBox.Show(String.Format("Es dürfen maximal {0} Einträge ausgewählt werden!", MaxSelected), "Zu viele Einträge", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    Return
                End If

                Result = String.Join(";", selected)
            End If

            ' This is reached for every control type once validation passes. An unrecognised
            ' control closes the form with Result unchanged.
            ParentForm.Close()
        End Sub

        Friend Sub HandleShownEvent(ByVal sender As Object, ByVal e As EventArgs)
            ClearFocusedControl()
        End Sub

        ''' <summary>
        ''' Clearing ActiveControl right after the form is shown leaves no control focused, so no
        ''' text starts out selected and no button is pre-focused.
        ''' </summary>
        Friend Sub ClearFocusedControl()
            ParentForm.ActiveControl = Nothing
        End Sub
    End Class

    ''' <summary>
    ''' Restricts typing in a RichTextBox and reformats its text as it changes. The copy constructor
    ''' copies AllowedChars and TextBox; Context is set on its own.
    ''' </summary>
    Friend NotInheritable Class TextInputFilter
        Public AllowedChars As String
        Public TextBox As RichTextBox
        Public Context As DialogState2

        Public Sub New(ByVal other As TextInputFilter)
            If other IsNot Nothing Then
                AllowedChars = other.AllowedChars
                TextBox = other.TextBox
            End If
        End Sub

        Friend Sub FilterKeyPress(ByVal s As Object, ByVal e As KeyPressEventArgs)
            ' In date mode only digits, the dot and backspace (character 8) pass, and AllowedChars
            ' and MaxLength are ignored there. Setting Handled to True discards the key.
            If Context.ValueKind = "date" Or Context.ValueKind = "datum" Then
                If e.KeyChar = ChrW(8) Then Return
                If e.KeyChar = "."c Then Return
                If Char.IsDigit(e.KeyChar) Then Return
                e.Handled = True
            Else
                If e.KeyChar = ChrW(8) Then Return
                If AllowedChars <> "" Then
                    If Not AllowedChars.Contains(CStr(e.KeyChar)) Then
                        e.Handled = True
                        Return
                    End If
                End If
                ' The length limit compares the current whole text length, regardless of any
                ' selection. Backspace has already returned above, so deleting is always possible
                ' at the limit.
                If Context.MaxLength > 0 AndAlso TextBox.Text.Length >= Context.MaxLength Then
                    e.Handled = True
                End If
            End If
        End Sub

        Friend Sub HandleTextChanged(ByVal sender As Object, ByVal e As EventArgs)
            FormatTextInput()
        End Sub

        Friend Sub FormatTextInput()
            If Context.ValueKind <> "date" AndAlso Context.ValueKind <> "datum" Then
                If Context.CaseMode = "lcase" Then
                    ' Assigning Text moves the caret, so the caret position is saved first and
                    ' restored afterwards, keeping typing in place.
                    Dim pos As Integer = TextBox.SelectionStart
                    TextBox.Text = TextBox.Text.ToLower()
                    TextBox.SelectionStart = pos
                ElseIf Context.CaseMode = "ucase" Then
                    Dim pos As Integer = TextBox.SelectionStart
                    TextBox.Text = TextBox.Text.ToUpper()
                    TextBox.SelectionStart = pos
                End If
            Else
                Dim raw As String = TextBox.Text
                ' Non-digits are dropped and the rest is regrouped as dd.MM.yyyy, with anything
                ' after eight digits discarded. For example, "0101202" becomes "01.01.202" and
                ' "010120251" becomes "01.01.2025". The caret moves one past its old spot, capped
                ' at the text length, to step over an inserted dot.
                Dim digits As String = New String(raw.Where(Function(c) Char.IsDigit(c)).ToArray())
                Dim formatted As String = ""
                If digits.Length >= 1 Then formatted = digits.Substring(0, Math.Min(2, digits.Length))
                If digits.Length > 2 Then formatted = formatted & "." & digits.Substring(2, Math.Min(2, digits.Length - 2))
                If digits.Length > 4 Then formatted = formatted & "." & digits.Substring(4, Math.Min(4, digits.Length - 4))
                Dim caretPos As Integer = TextBox.SelectionStart
                TextBox.Text = formatted
                TextBox.SelectionStart = Math.Min(caretPos + 1, TextBox.Text.Length)
            End If
        End Sub
    End Class

    Friend NotInheritable Class CheckedListLimiter
        Public CheckedList As CheckedListBox
        Public Context As DialogState2

        Public Sub New(ByVal other As CheckedListLimiter)
            If other IsNot Nothing Then
                CheckedList = other.CheckedList
            End If
        End Sub

        ''' <summary>
        ''' When an item is being checked, every other item is unchecked. Those SetItemChecked calls
        ''' raise ItemCheck again with Unchecked as the new value, which this handler leaves alone.
        ''' </summary>
        Friend Sub EnforceSingleCheck(ByVal sender As Object, ByVal e As ItemCheckEventArgs)
            If e.NewValue = CheckState.Checked Then
                For i As Integer = 0 To CheckedList.Items.Count - 1
                    If i <> e.Index Then CheckedList.SetItemChecked(i, False)
                Next
            End If
        End Sub

        ''' <summary>
        ''' During ItemCheck, CheckedItems does not yet include the pending change. So with
        ''' MaxSelected 3 and three items checked, the fourth attempt is refused and reverted by
        ''' setting NewValue to Unchecked, while unchecking always goes through.
        ''' </summary>
        Friend Sub LimitCheckedItems(ByVal sender As Object, ByVal e As ItemCheckEventArgs)
            Dim checkedCount As Integer = CheckedList.CheckedItems.Count
            If e.NewValue = CheckState.Checked AndAlso checkedCount >= Context.MaxSelected Then
                MessageBox.Show("Sie duerfen maximal " & CStr(Context.MaxSelected) & " Eintraege auswaehlen!", "Hinweis", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
                e.NewValue = CheckState.Unchecked
            End If
        End Sub
    End Class

End Class
