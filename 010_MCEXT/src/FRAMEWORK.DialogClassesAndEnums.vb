' Holds the state and event handlers for a checklist dialog and a text-input dialog, a small
' Enter/Escape key handler, and enums for German states, holidays and weekdays. Each dialog class
' receives its form and controls through public fields, and these must be set before any handler
' runs. The handlers then validate what the user picked or typed and write the outcome to _result
' before closing ParentForm. Cancel always leaves _result as an empty string, while OK leaves it
' as the accepted text.
Option Strict Off
Option Explicit On

Imports System.Globalization

Partial Public Class FRAMEWORK

    Partial Friend NotInheritable Class ButtonKeyHandler
        Public CancelButton As Button
        Public EscapeButton As Button

        ''' <summary>
        ''' Enter clicks CancelButton and Escape clicks EscapeButton, so both fields must be
        ''' assigned first or PerformClick throws. SuppressKeyPress stops the key from also reaching
        ''' the focused control.
        ''' </summary>
        Friend Sub HandleKeyDown(sender As Object, e As KeyEventArgs)
            If e.KeyCode = Keys.Enter Then
                CancelButton.PerformClick()
                e.SuppressKeyPress = True
            End If
            If e.KeyCode = Keys.Escape Then
                EscapeButton.PerformClick()
                e.SuppressKeyPress = True
            End If
        End Sub
    End Class

    Friend NotInheritable Class CheckListDialog
        Public ParentForm As Form
        Public _isUpdatingItems As Boolean
        Public _singleSelection As Boolean
        Public _itemList As CheckedListBox
        Public _maxSelections As Integer
        Public _selectAllCheckBox As CheckBox
        Public _result As String
        Public _minSelections As Integer
        Public _okButton As Button
        Public _cancelButton As Button

        ''' <summary>
        ''' Shallow copy: both instances share the same form and control references. Passing Nothing
        ''' leaves every field at its default.
        ''' </summary>
        Public Sub New(other As CheckListDialog)
            If other IsNot Nothing Then
                ParentForm = other.ParentForm
                _isUpdatingItems = other._isUpdatingItems
                _singleSelection = other._singleSelection
                _itemList = other._itemList
                _maxSelections = other._maxSelections
                _selectAllCheckBox = other._selectAllCheckBox
                _result = other._result
                _minSelections = other._minSelections
                _okButton = other._okButton
                _cancelButton = other._cancelButton
            End If
        End Sub

        ''' <summary>
        ''' Sending WM_NCLBUTTONDOWN with HTCAPTION after releasing mouse capture makes Windows
        ''' treat the press as a title-bar drag, which lets the custom title area move ParentForm.
        ''' </summary>
        Friend Sub HandleTitleBarMouseDown(sender As Object, e As MouseEventArgs)
            If e.Button = MouseButtons.Left Then
                ReleaseCapture()
                SendMessage(ParentForm.Handle, WM_NCLBUTTONDOWN, HTCAPTION, 0)
            End If
        End Sub

        ''' <summary>
        ''' ItemCheck fires before the state changes, so CheckedItems.Count does not yet include the
        ''' item being ticked. With _maxSelections = 3 and three items already ticked, ticking a
        ''' fourth gives a count of 3 &gt;= 3, and the tick is vetoed by rewriting NewValue.
        ''' </summary>
        Friend Sub HandleItemCheck(sender As Object, e As ItemCheckEventArgs)
            ' SetItemChecked raises ItemCheck again, so this flag stops the handler from reacting
            ' to its own changes and to the loop in HandleSelectAllChanged.
            If _isUpdatingItems Then Return
            ' In single-selection mode, ticking an item unticks all others. Unticking needs no
            ' action, so zero selected items is possible here.
            If _singleSelection Then
                If e.NewValue = CheckState.Checked Then
                    _isUpdatingItems = True
                    Try
                        For i As Integer = 0 To _itemList.Items.Count - 1
                            If i <> e.Index Then _itemList.SetItemChecked(i, False)
                        Next
                    Finally
                        _isUpdatingItems = False
                    End Try
                End If
            Else
                ' A _maxSelections of zero or less means no upper limit.
                If _maxSelections > 0 AndAlso e.NewValue = CheckState.Checked Then
                    Dim checkedCount As Integer = _itemList.CheckedItems.Count
                    If checkedCount >= _maxSelections Then
                        MessageBox.Show("Sie dürfen maximal " & CStr(_maxSelections) & " Einträge auswählen!", "Hinweis", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        e.NewValue = CheckState.Unchecked
                    End If
                End If
            End If
        End Sub

        Friend Sub HandleSelectAllChanged(sender As Object, e As EventArgs)
            ' The LOCK tag marks the programmatic reset of Checked below, so the CheckedChanged it
            ' raises is ignored instead of re-entering this method.
            If _selectAllCheckBox.Tag IsNot Nothing AndAlso _selectAllCheckBox.Tag.ToString() = "LOCK" Then Return
            ' Select-all is refused outright when the list is larger than the limit. For example,
            ' with a limit of 5 and 8 items, a message is shown and the box is unticked.
            ' Otherwise, every item is set to the box's state, with the per-item limit check
            ' bypassed by _isUpdatingItems.
            If _selectAllCheckBox.Checked AndAlso _maxSelections > 0 AndAlso _itemList.Items.Count > _maxSelections Then
                MessageBox.Show("Sie dürfen maximal " & CStr(_maxSelections) & " Einträge auswählen!", "Hinweis", MessageBoxButtons.OK, MessageBoxIcon.Information)
                _selectAllCheckBox.Tag = "LOCK"
                _selectAllCheckBox.Checked = False
                _selectAllCheckBox.Tag = Nothing
            Else
                _isUpdatingItems = True
                ' BeginUpdate suppresses repainting during the loop. The Finally block restores
                ' painting and the guard flag even if an item update throws.
                _itemList.BeginUpdate()
                Try
                    For i As Integer = 0 To _itemList.Items.Count - 1
                        _itemList.SetItemChecked(i, _selectAllCheckBox.Checked)
                    Next
                Finally
                    _itemList.EndUpdate()
                    _isUpdatingItems = False
                End Try
            End If
        End Sub

        Friend Sub HandleCancel(sender As Object, e As EventArgs)
            _result = ""
            ParentForm.Close()
        End Sub

        ''' <summary>
        ''' The text of each checked item is collected and checked against the min and max limits
        ''' (non-positive disables either). The result is joined with semicolons, so "A" and "B"
        ''' become "A;B". If validation fails, the form stays open and _result is left unchanged.
        ''' </summary>
        Friend Sub HandleOk(sender As Object, e As EventArgs)
            Dim selected As New List(Of String)
            For Each item As Object In _itemList.CheckedItems
                selected.Add(item.ToString())
            Next
            If _minSelections > 0 AndAlso selected.Count < _minSelections Then
                MessageBox.Show("Bitte mindestens " & CStr(_minSelections) & " Einträge auswählen!", "Auswahl unvollständig", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            ElseIf _maxSelections > 0 AndAlso selected.Count > _maxSelections Then
                MessageBox.Show("Es dürfen maximal " & CStr(_maxSelections) & " Einträge ausgewählt werden!", "Zu viele Einträge", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Else
                _result = String.Join(";", selected)
                ParentForm.Close()
            End If
        End Sub

        ''' <summary>
        ''' Enter submits the checklist and Escape cancels it, both by clicking the matching button
        ''' so the same validation path runs.
        ''' </summary>
        Friend Sub HandleKeyDown(sender As Object, e As KeyEventArgs)
            If e.KeyCode = Keys.Enter Then
                _okButton.PerformClick()
                e.SuppressKeyPress = True
            ElseIf e.KeyCode = Keys.Escape Then
                _cancelButton.PerformClick()
                e.SuppressKeyPress = True
            End If
        End Sub

        Friend Sub HandleShown(sender As Object, e As EventArgs)
            _itemList.Focus()
        End Sub
    End Class

    Friend NotInheritable Class DialogState
        Public ParentForm As Form
        ''' <summary>
        ''' _isMultiline changes how Enter behaves in HandleKeyPress and HandleKeyDown.
        ''' </summary>
        Public _isMultiline As Boolean
        ''' <summary>
        ''' Compared against both German and English tokens: "datum"/"date",
        ''' "zahl"/"number"/"numeric", and "mail"/"email". Any other value means free text.
        ''' </summary>
        Public _inputType As String
        ''' <summary>
        ''' Zero or less means no length limit.
        ''' </summary>
        Public _maxLength As Integer
        Public _textBox As RichTextBox
        ''' <summary>
        ''' An empty string means no character restriction. It applies to every type except date.
        ''' </summary>
        Public _allowedChars As String
        ''' <summary>
        ''' Only "lcase" and "ucase" have any effect.
        ''' </summary>
        Public _caseMode As String
        Public _result As String
        Public _cancelButton As Button
        Public _okButton As Button
        Public _owner As FRAMEWORK

        Friend Sub HandleTitleBarMouseDown(sender As Object, e As MouseEventArgs)
            If e.Button = MouseButtons.Left Then
                ReleaseCapture()
                SendMessage(ParentForm.Handle, WM_NCLBUTTONDOWN, HTCAPTION, 0)
            End If
        End Sub

        ''' <summary>
        ''' Marking a key as Handled discards it. Backspace and multiline Enter always pass, so
        ''' deleting still works at the length limit. Date input accepts only digits and dots.
        ''' Number input accepts only digits, dot, comma and minus, and must then also pass
        ''' _allowedChars when that is set.
        ''' </summary>
        Friend Sub HandleKeyPress(sender As Object, e As KeyPressEventArgs)
            If _isMultiline AndAlso e.KeyChar = ControlChars.Cr Then Return
            If e.KeyChar = ControlChars.Back Then Return
            If _inputType = "datum" OrElse _inputType = "date" Then
                If Not (Char.IsDigit(e.KeyChar) OrElse e.KeyChar = "."c) Then
                    e.Handled = True
                    Return
                End If
                ' The length cap is checked on typed characters only. Text that arrives without
                ' KeyPress, such as pasted text, is caught by the length check in HandleOk.
                If _maxLength > 0 AndAlso _textBox.TextLength >= _maxLength Then e.Handled = True
            Else
                If _inputType = "zahl" OrElse _inputType = "number" OrElse _inputType = "numeric" Then
                    If Not "0123456789.,-".Contains(CStr(e.KeyChar)) Then
                        e.Handled = True
                        Return
                    End If
                End If
                If _allowedChars <> "" Then
                    If Not _allowedChars.Contains(CStr(e.KeyChar)) Then
                        e.Handled = True
                        Return
                    End If
                End If
                If _maxLength > 0 AndAlso _textBox.TextLength >= _maxLength Then e.Handled = True
            End If
        End Sub

        Friend Sub HandleTextChanged(sender As Object, e As EventArgs)
            ApplyCaseMode()
        End Sub

        ''' <summary>
        ''' Setting Text raises TextChanged again, but the second pass finds the text already
        ''' converted and stops. The caret is restored and clamped to the new length. For example,
        ''' typing "a" at the end of "ABC" in ucase gives "ABCA" with the caret at 4.
        ''' </summary>
        Friend Sub ApplyCaseMode()
            If _caseMode <> "lcase" AndAlso _caseMode <> "ucase" Then Return
            Dim selStart As Integer = _textBox.SelectionStart
            Dim original As String = _textBox.Text
            Dim converted As String = If(_caseMode = "lcase", original.ToLower(), original.ToUpper())
            If converted <> original Then
                _textBox.Text = converted
                _textBox.SelectionStart = Math.Min(selStart, _textBox.TextLength)
            End If
        End Sub

        Friend Sub HandleCancel(sender As Object, e As EventArgs)
            _result = ""
            ParentForm.Close()
        End Sub

        ''' <summary>
        ''' Checks are applied in order: length, then number parsing, then mail addresses. The first
        ''' failure shows a message, refocuses the box and selects all its text so the user can
        ''' retype. Date input gets no check here beyond length.
        ''' </summary>
        Friend Sub HandleOk(sender As Object, e As EventArgs)
            Dim text As String = _textBox.Text
            If _maxLength > 0 AndAlso text.Length > _maxLength Then
                MessageBox.Show("Maximale Länge: " & CStr(_maxLength) & " Zeichen.", "Eingabe prüfen", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                _textBox.Focus()
                _textBox.SelectAll()
            Else
                If _inputType = "zahl" OrElse _inputType = "number" OrElse _inputType = "numeric" Then
                    Dim parsed As Double
                    ' NumberStyles.Any with the current culture accepts group separators, signs
                    ' and currency symbols. Under a German culture, "1.234,5" parses to 1234.5.
                    If Not Double.TryParse(text, NumberStyles.Any, CultureInfo.CurrentCulture, parsed) Then
                        MessageBox.Show("Bitte eine gültige Zahl eingeben!", "Eingabe prüfen", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                        _textBox.Focus()
                        _textBox.SelectAll()
                        Return
                    End If
                End If
                If _inputType = "mail" OrElse _inputType = "email" Then
                    ' Validation of semicolon-separated addresses is delegated to the owning
                    ' FRAMEWORK instance, which must therefore be set for mail input.
                    If Not _owner.AreValidMails(text) Then
                        MessageBox.Show("Bitte gültige E-Mail-Adresse(n) eingeben." & vbCrLf & "Mehrere Adressen mit ; trennen.", "Eingabe prüfen", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                        _textBox.Focus()
                        _textBox.SelectAll()
                        Return
                    End If
                End If
                _result = text
                ParentForm.Close()
            End If
        End Sub

        ''' <summary>
        ''' In a multiline box, plain Enter is left alone so it inserts a line break. Only
        ''' Ctrl+Enter submits there.
        ''' </summary>
        Friend Sub HandleKeyDown(sender As Object, e As KeyEventArgs)
            If e.KeyCode = Keys.Escape Then
                _cancelButton.PerformClick()
                e.SuppressKeyPress = True
            ElseIf e.KeyCode = Keys.Enter Then
                If Not _isMultiline Then
                    _okButton.PerformClick()
                    e.SuppressKeyPress = True
                ElseIf e.Control Then
                    _okButton.PerformClick()
                    e.SuppressKeyPress = True
                End If
            End If
        End Sub

        ''' <summary>
        ''' The caret is placed after any preset text instead of selecting it, so typing appends
        ''' rather than replaces.
        ''' </summary>
        Friend Sub HandleShown(sender As Object, e As EventArgs)
            _textBox.Focus()
            _textBox.SelectionStart = _textBox.TextLength
        End Sub
    End Class

    ''' <summary>
    ''' Each state is a distinct power of two, so several can be combined with Or into one Integer.
    ''' For example, blBayern Or blBerlin = 6.
    ''' </summary>
    Private Enum Bundeslaender
        blBadenWuerttemberg = 1
        blBayern = 2
        blBerlin = 4
        blBrandenburg = 8
        blBremen = 16
        blHamburg = 32
        blHessen = 64
        blMecklenburgVorpommern = 128
        blNiedersachsen = 256
        blNordrheinWestfalen = 512
        blRheinlandPfalz = 1024
        blSaarland = 2048
        blSachsen = 4096
        blSachsenAnhalt = 8192
        blSchleswigHolstein = 16384
        blThueringen = 32768
    End Enum

    ''' <summary>
    ''' Values run consecutively from 1 (ftErscheinungsfest = 2 through ftWeihnachtsfeiertag2 = 16).
    ''' They are identifiers, not bit flags, so they cannot be combined like Bundeslaender.
    ''' </summary>
    Private Enum feiertage
        NewYearsDay = 1
        ftErscheinungsfest
        ftKarfreitag
        ftOstersonntag
        ftOstermontag
        ftMaifeiertag
        ftChristiHimmelfahrt
        ftPfingstmontag
        ftFronleichnam
        ftMariaeHimmelfahrt
        ftTagDerEinheit
        ftReformationstag
        ftAllerheiligen
        ftBussUndBettag
        ftWeihnachtsfeiertag1
        ftWeihnachtsfeiertag2
    End Enum

    ''' <summary>
    ''' DayOfWeek.Sunday is 0, so this maps Sunday to 1 through Saturday to 7. That matches VB's
    ''' 1-based, Sunday-first weekday numbering, and a DayOfWeek converts to this enum by adding 1.
    ''' </summary>
    Private Enum eWeekDay
        Sunday = DayOfWeek.Sunday + 1
        Monday = DayOfWeek.Monday + 1
        Tuesday = DayOfWeek.Tuesday + 1
        Wednesday = DayOfWeek.Wednesday + 1
        Thursday = DayOfWeek.Thursday + 1
        Friday = DayOfWeek.Friday + 1
        Saturday = DayOfWeek.Saturday + 1
    End Enum

End Class
