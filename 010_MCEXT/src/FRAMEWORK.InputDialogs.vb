' Builds borderless modal WinForms dialogs in code, shows them with ShowDialog, and returns the
' user's choice as a string, or an empty string when nothing is accepted. SHOW_DIALOG covers free
' text, a combo box or a checked list; SHOW_COLOR_DIALOG offers a grid of color swatches;
' SHOW_DATETIME_DIALOG picks a single date. Each dialog keeps its result in a local variable that
' its event handlers write and the method returns once ShowDialog ends. ParseColor turns the
' caller's color strings into colors, and RundeEcken clips the borderless forms to rounded
' corners, both before and again after they appear.
Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices
Imports System.Runtime.CompilerServices
Imports System.IO
Imports System.Security.Cryptography
Imports System.Drawing.Printing
Imports System.ComponentModel
Partial Public Class FRAMEWORK

    ''' <summary>
    ''' typ must be "text", "combo" or "list", since these are the only branches that assign
    ''' MY_control, which is dereferenced after them. Button positions are computed from formHeight
    ''' and not from the running y offset, so formHeight must leave room for the inputs above the
    ''' buttons.
    ''' </summary>
    Public Function SHOW_DIALOG(Titel As String, Beschreibung As String, arr As String(), typ As String,
                                 sorted As Boolean, controlHeight As Integer, fontsize As Single,
                                 formWidth As Integer, formHeight As Integer, formatCase As String,
                                 formatType As String, allowedChars As String, maxLen As Integer, listMin As Integer, listMax As Integer,
                                 multiline As Boolean, backColorParam As String, foreColorParam As String, rtfText As Boolean) As String

        ' Written only by the OK handler after its checks pass, so Abbruch, or closing the form
        ' any other way, leaves this at "" for the return.
        Dim selection As String = ""

        ' An empty, unknown or malformed color string falls back to these light-blue and dark-blue
        ' defaults.
        Dim backColor As Color = ParseColor(backColorParam, Color.FromArgb(230, 243, 255))
        Dim foreColor As Color = ParseColor(foreColorParam, Color.FromArgb(80, 96, 143))

        ' === FORM ===
        Dim MY_form As New Form() With {
            .BackColor = backColor,
            .FormBorderStyle = FormBorderStyle.None,
            .StartPosition = FormStartPosition.CenterScreen,
            .TopMost = True,
            .Width = formWidth,
            .Height = formHeight
        }

        AddHandler MY_form.MouseDown, AddressOf Form_MouseDown

        ' Running top offset: each optional block adds its own height plus a gap, so later
        ' controls stack beneath whichever blocks were actually created.
        Dim y As Integer = 15

        ' === TITEL ===
        If Titel <> "" Then
            Dim headerLabel As New Label() With {
                .Text = Titel,
                .Font = New Font("Segoe UI", fontsize + 2, FontStyle.Bold),
                .ForeColor = foreColor,
                .Left = 15,
                .Top = y,
                .AutoSize = True
            }
            MY_form.Controls.Add(headerLabel)
            ' The label is AutoSize, so its Height already fits the title font, which is two
            ' points larger than fontsize.
            y += headerLabel.Height + 6
        End If

        ' === BESCHREIBUNG ===
        If Beschreibung <> "" Then
            Dim descriptionBox As New RichTextBox() With {
                .Font = New Font("Segoe UI", fontsize),
                .ReadOnly = True,
                .Left = 15,
                .Top = y,
                .Width = MY_form.ClientSize.Width - 30,
                .BackColor = backColor,
                .ForeColor = foreColor,
                .BorderStyle = BorderStyle.None,
                .ScrollBars = RichTextBoxScrollBars.Vertical
            }

            ' With rtfText the description is loaded as RTF markup, so formatting comes through;
            ' otherwise it is shown as plain text.
            If rtfText Then
                descriptionBox.Rtf = Beschreibung
            Else
                descriptionBox.Text = Beschreibung
            End If

            Dim lineHeight As Integer = descriptionBox.Font.Height + 4
            Dim minHeight As Integer = lineHeight * 3
            Dim maxHeight As Integer = lineHeight * 3
            Dim contentHeight As Integer = descriptionBox.PreferredHeight

            ' minHeight and maxHeight are both three lines, so the box is always three lines tall
            ' whatever the content; for example, a font height of 16 gives (16 + 4) * 3 = 60
            ' pixels, and longer text scrolls.
            descriptionBox.Height = Math.Max(minHeight, Math.Min(maxHeight, contentHeight))
            MY_form.Controls.Add(descriptionBox)

            y += descriptionBox.Height + 6
        End If

        Dim MY_control As Control = Nothing

        ' === TEXT-INPUT ===
        If typ = "text" Then
            ' Height is fontsize * 2 + 12, so a fontsize of 10 gives 32 pixels; multiline mode
            ' below may replace it with controlHeight.
            Dim inputBox As New RichTextBox() With {
                .Left = 15,
                .Top = y,
                .Width = MY_form.ClientSize.Width - 30,
                .Height = fontsize * 2 + 12,
                .Font = New Font("Segoe UI", fontsize),
                .BorderStyle = BorderStyle.None,
                .BackColor = Color.White,
                .ForeColor = Color.Black
            }

            MY_control = inputBox

            ' An explicit allowedChars always wins; the number and date presets below only fill in
            ' an empty list, and any other formatType leaves all characters allowed.
            Dim validChars As String = allowedChars

            If formatType = "zahl" Or formatType = "number" Or formatType = "numeric" Then
                If validChars = "" Then
                    validChars = "0123456789.,-"
                End If
            End If

            If formatType = "datum" Or formatType = "date" Then
                If validChars = "" Then
                    validChars = "0123456789."
                End If
            End If

            ' Filters keys as they are typed. Control characters such as Backspace always pass, so
            ' the user can still delete at the length limit.
            AddHandler inputBox.KeyPress, Sub(s, e)
                                              If Char.IsControl(e.KeyChar) Then Exit Sub

                                              ' When maxLen is 0 or less there is no limit;
                                              ' otherwise a new printable key is swallowed once
                                              ' the text already holds maxLen characters.
                                              If maxLen > 0 AndAlso CType(s, RichTextBox).TextLength >= maxLen Then
                                                  e.Handled = True
                                                  Exit Sub
                                              End If

                                              If validChars <> "" AndAlso validChars.IndexOf(e.KeyChar) < 0 Then
                                                  e.Handled = True
                                                  Exit Sub
                                              End If
                                          End Sub

            ' Catches text that does not pass through KeyPress, such as pasted text, by rebuilding
            ' it from allowed characters only; pasting "12a" into a date field leaves "12".
            ' Assigning Text raises this handler again, but the second pass finds nothing to strip
            ' and stops.
            AddHandler inputBox.TextChanged, Sub(s, e)
                                                 Dim txt As String = CType(s, System.Windows.Forms.RichTextBox).Text
                                                 Dim sb As New System.Text.StringBuilder()

                                                 Dim carret As Integer = CType(s, RichTextBox).SelectionStart

                                                 For Each c As Char In txt
                                                     If validChars = "" OrElse validChars.IndexOf(c) >= 0 Then
                                                         sb.Append(c)
                                                     End If
                                                 Next

                                                 Dim updated As String = sb.ToString()

                                                 If updated <> txt Then
                                                     Dim cursorPos As Integer = CType(s, RichTextBox).SelectionStart
                                                     CType(s, RichTextBox).Text = updated
                                                     CType(s, RichTextBox).SelectionStart = cursorPos - 1
                                                 End If
                                             End Sub

            ' Only in multiline mode does controlHeight take effect for the text box; a
            ' single-line box keeps the font-based height.
            If multiline Then
                inputBox.Multiline = True
                inputBox.ScrollBars = RichTextBoxScrollBars.Vertical
                If controlHeight > 0 Then inputBox.Height = controlHeight
            End If
        End If

        ' === COMBO ===
        If typ = "combo" Then
            Dim comboBox As New ComboBox() With {
                .Left = 15,
                .Top = y,
                .Width = MY_form.ClientSize.Width - 30,
                .Font = New Font("Segoe UI", fontsize),
                .DropDownStyle = ComboBoxStyle.DropDownList,
                .FlatStyle = FlatStyle.Flat
            }
            If sorted Then comboBox.Sorted = True
            ' With sorted set, the items are added already in sorted order, so index 0 below picks
            ' the alphabetically first entry rather than arr(0).
            comboBox.Items.AddRange(arr)
            ' Preselecting the first item means a non-empty combo always has a value when OK is
            ' pressed.
            If comboBox.Items.Count > 0 Then comboBox.SelectedIndex = 0
            MY_control = comboBox
        End If

        ' === LISTBOX ===
        If typ = "list" Then
            Dim listBox As New CheckedListBox() With {
                .Left = 15,
                .Top = y,
                .Width = MY_form.ClientSize.Width - 30,
                .Font = New Font("Segoe UI", fontsize),
                .CheckOnClick = True,
                .BorderStyle = BorderStyle.None
            }
            If sorted Then listBox.Sorted = True
            For Each item As String In arr
                listBox.Items.Add(item)
            Next
            ' controlHeight of 0 or less falls back to six font lines of height.
            listBox.Height = If(controlHeight > 0, controlHeight, listBox.Font.Height * 6)

            ' === genau 1 Pflichtauswahl ==> Radiobutton-Verhalten
            If listMin = 1 AndAlso listMax = 1 Then
                ' Shared by the nested ItemCheck calls that SetItemChecked raises while this
                ' handler is running, letting the uncheck of the other items through.
                Dim switching As Boolean = False
                ' Radio behaviour: checking one item unchecks every other item. Both ItemCheck
                ' handlers run for each change, in the order they were added, so this one runs
                ' before the maximum check below.
                AddHandler listBox.ItemCheck, Sub(s, e)
                                                  If e.NewValue = CheckState.Checked Then
                                                      ' The unchecks below raise this handler too;
                                                      ' switching lets them through.
                                                      switching = True
                                                      For i As Integer = 0 To listBox.Items.Count - 1
                                                          If i <> e.Index Then listBox.SetItemChecked(i, False)
                                                      Next
                                                      switching = False
                                                  ElseIf Not switching Then
                                                      ' The user unchecking the only checked item is
                                                      ' turned back into Checked, so exactly one item
                                                      ' stays selected once any is chosen.
                                                      e.NewValue = CheckState.Checked
                                                  End If
                                              End Sub
            End If

            ' === Höchstzahl an Auswahlen ==> Abbruch wenn mehr gewählt wird
            If listMax > 0 Then
                ' CheckedItems still reflects the state before this change while ItemCheck runs,
                ' so with listMax = 3 and three items checked, a fourth click shows the message
                ' and the item stays unchecked.
                AddHandler listBox.ItemCheck, Sub(s, e)
                                                  ' Only a transition from unchecked to checked is
                                                  ' counted; unchecking, or re-checking an item that
                                                  ' is already checked, is never blocked.
                                                  If e.NewValue = CheckState.Checked AndAlso e.CurrentValue <> CheckState.Checked Then
                                                      If listBox.CheckedItems.Count >= listMax Then
                                                          MessageBox.Show("Maximal " & listMax & " Auswahlen möglich.", "Nur begrenzte Auswahl möglich", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                                                          e.NewValue = CheckState.Unchecked
                                                      End If
                                                  End If
                                              End Sub
            End If

            listBox.HorizontalScrollbar = True

            ' The widest item text plus 30 pixels of room for the check box sets the horizontal
            ' scroll extent, so long entries can be scrolled to instead of being clipped.
            Dim maxWidth As Integer = 0
            Using g As Graphics = listBox.CreateGraphics()
                For Each item In listBox.Items
                    Dim width As Integer = TextRenderer.MeasureText(g, item.ToString(), listBox.Font).Width + 30
                    If width > maxWidth Then maxWidth = width
                Next
            End Using
            listBox.HorizontalExtent = maxWidth

            MY_control = listBox
        End If

        MY_form.Controls.Add(MY_control)
        ' The 8-pixel gap places the optional check-all box just below the input control.
        y += MY_control.Height + 8

        ' === TOGGLE CHECKBOX ===
        If TypeOf MY_control Is CheckedListBox Then
            ' The caption shows the total item count. Toggling it goes through SetItemChecked, so
            ' the ItemCheck handlers above apply to each item in turn.
            Dim checkAll As New CheckBox() With {
                .Text = "Alle markieren / demarkieren (Gesamt: " & CType(MY_control, CheckedListBox).Items.Count & ")",
                .Left = 15,
                .Top = y,
                .AutoSize = True,
                .Font = New Font("Segoe UI", fontsize),
                .ForeColor = foreColor
            }
            MY_form.Controls.Add(checkAll)
            y += checkAll.Height + 12

            AddHandler checkAll.CheckedChanged, Sub(s, e)
                                                    Dim shouldCheck = CType(s, CheckBox).Checked
                                                    For i As Integer = 0 To CType(MY_control, CheckedListBox).Items.Count - 1
                                                        CType(MY_control, CheckedListBox).SetItemChecked(i, shouldCheck)
                                                    Next
                                                End Sub
        End If

        ' === BUTTONS ===
        Dim buttonHeight As Integer = fontsize * 2.6
        ' Buttons scale with the font: fontsize 10 gives 75 by 26 pixels, since buttonHeight above
        ' is fontsize * 2.6.
        Dim buttonWidth As Integer = fontsize * 7.5

        Dim okButton As New Button() With {
            .Text = "OK",
            .Width = buttonWidth,
            .Height = buttonHeight,
            .BackColor = Color.White,
            .FlatStyle = FlatStyle.Flat,
            .Font = New Font("Segoe UI", fontsize)
        }
        okButton.FlatAppearance.BorderSize = 0

        Dim cancelButton As New Button() With {
            .Text = "Abbruch",
            .Width = buttonWidth,
            .Height = buttonHeight,
            .BackColor = Color.White,
            .FlatStyle = FlatStyle.Flat,
            .Font = New Font("Segoe UI", fontsize)
        }
        cancelButton.FlatAppearance.BorderSize = 0

        Dim buttonBottomPadding As Integer = 20
        Dim buttonSpacing As Integer = 10

        ' Buttons positionieren
        okButton.Top = MY_form.ClientSize.Height - okButton.Height - buttonBottomPadding
        ' Both buttons are anchored to the bottom-right of the client area. With no border, a 400
        ' by 300 form and fontsize 10 put OK at left 400 - 75 - 20 = 305 and top 300 - 26 - 20 =
        ' 254, with Abbruch at 305 - 75 - 10 = 220.
        cancelButton.Top = okButton.Top

        okButton.Left = MY_form.ClientSize.Width - okButton.Width - buttonBottomPadding
        cancelButton.Left = okButton.Left - cancelButton.Width - buttonSpacing

        ' Buttons hinzufügen
        MY_form.Controls.Add(okButton)
        MY_form.Controls.Add(cancelButton)

        ' Eventhandler verbinden
        AddHandler cancelButton.Click, Sub() MY_form.Close()
        ' Validation failures Return without closing, so the dialog stays open for correction;
        ' only a passing value is stored in selection before the form closes.
        AddHandler okButton.Click, Sub()
                                       Dim choice As String = ""
                                       If TypeOf MY_control Is CheckedListBox Then
                                           Dim checkedList = CType(MY_control, CheckedListBox)
                                           ' listMin is checked before the empty check, so a list
                                           ' with too few checked items gets the specific minimum
                                           ' message.
                                           If checkedList.CheckedItems.Count < listMin Then
                                               MessageBox.Show("Bitte mindestens " & listMin & " Auswahl treffen.", "Fehlende Auswahl", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                                               Return
                                           End If

                                           ' Each checked item is followed by character code 253,
                                           ' including the last one; for items A and B the text is
                                           ' A, separator, B, separator. Trim only removes
                                           ' whitespace, so the trailing separator stays in the
                                           ' result.
                                           For Each item In checkedList.CheckedItems
                                               choice &= item.ToString() & Chr(253)
                                           Next
                                       ElseIf TypeOf MY_control Is ComboBox Then
                                           choice = CType(MY_control, ComboBox).SelectedItem
                                       ElseIf TypeOf MY_control Is RichTextBox Then
                                           choice = CType(MY_control, RichTextBox).Text
                                       End If

                                       Dim val = choice
                                       ' Catches an empty text box, a list with nothing checked
                                       ' (when listMin is 0) and an empty combo selection alike.
                                       If String.IsNullOrWhiteSpace(val) Then
                                           MessageBox.Show("Bitte geben Sie einen Wert ein.", "Fehlender Wert", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                                           Return
                                       End If

                                       ' formatCase "max" turns the result to upper case and "min"
                                       ' to lower case; any other value keeps the case as entered.
                                       If formatCase = "max" Then val = val.ToUpper()
                                       If formatCase = "min" Then val = val.ToLower()

                                       selection = val.Trim()
                                       MY_form.Close()
                                   End Sub

        ' Applies the rounded region again once the form is on screen, using its size at that
        ' point; the call below sets it before the first paint.
        AddHandler MY_form.Shown, Sub()
                                      RundeEcken(MY_form, 10)
                                  End Sub

        Call RundeEcken(MY_form, 10)
        ' Blocks until one of the handlers closes the form; the handlers have set selection by
        ' then.
        MY_form.ShowDialog()
        MY_form.Dispose()

        Return selection
    End Function
    ''' <summary>
    ''' Clips the form to a rounded rectangle. Each arc is drawn inside a radius-by-radius square,
    ''' so radius is the width of the corner curve; for a 400-pixel-wide form and radius 10, the
    ''' top-right square starts at x = 389.
    ''' </summary>
    Private Sub RundeEcken(f As Form, radius As Integer)
        Dim path As New GraphicsPath()
        path.StartFigure()
        path.AddArc(New Rectangle(0, 0, radius, radius), 180, 90)
        path.AddArc(New Rectangle(f.Width - radius - 1, 0, radius, radius), 270, 90)
        path.AddArc(New Rectangle(f.Width - radius - 1, f.Height - radius - 1, radius, radius), 0, 90)
        path.AddArc(New Rectangle(0, f.Height - radius - 1, radius, radius), 90, 90)
        path.CloseFigure()
        ' Pixels outside the path are neither drawn nor hit-tested, which is why the dialogs set
        ' FormBorderStyle to None before calling this.
        f.Region = New Region(path)
    End Sub
    ''' <summary>
    ''' Accepts a fixed set of English color names or a hex string, ignoring case and surrounding
    ''' spaces; any other input returns defaultColor instead of throwing.
    ''' </summary>
    Private Function ParseColor(value As String, defaultColor As Color) As Color
        If String.IsNullOrWhiteSpace(value) Then Return defaultColor

        Dim val = value.Trim().ToLower()

        Select Case val
            Case "black" : Return Color.Black
            Case "white" : Return Color.White
            Case "grey", "gray" : Return Color.Gray
            Case "darkgrey", "darkgray" : Return Color.DarkGray
            Case "lightgrey", "lightgray" : Return Color.LightGray
            Case "blue" : Return Color.Blue
            Case "lightblue" : Return Color.LightBlue
            Case "darkblue" : Return Color.DarkBlue
            Case "navy" : Return Color.Navy
            Case "red" : Return Color.Red
            Case "darkred" : Return Color.DarkRed
            ' One of the few names without a built-in Color value; it is mapped to a fixed RGB
            ' value.
            Case "lightred" : Return Color.FromArgb(255, 150, 150)
            Case "green" : Return Color.Green
            Case "darkgreen" : Return Color.DarkGreen
            Case "lightgreen" : Return Color.LightGreen
            Case "yellow" : Return Color.Yellow
            Case "gold" : Return Color.Gold
            Case "orange" : Return Color.Orange
            Case "purple" : Return Color.Purple
            Case "violet" : Return Color.Violet
            Case "pink" : Return Color.Pink
            Case "brown" : Return Color.Brown
            Case "beige" : Return Color.Beige

            Case Else
                If val.StartsWith("#") Then
                    Try
                        ' Seven characters are read as #RRGGBB; "#ff8000" gives red 255, green
                        ' 128, blue 0 with full opacity.
                        If val.Length = 7 Then
                            Dim r = Convert.ToInt32(val.Substring(1, 2), 16)
                            Dim g = Convert.ToInt32(val.Substring(3, 2), 16)
                            Dim b = Convert.ToInt32(val.Substring(5, 2), 16)
                            Return Color.FromArgb(r, g, b)
                        ElseIf val.Length = 9 Then
                            Dim a = Convert.ToInt32(val.Substring(1, 2), 16)
                            Dim r = Convert.ToInt32(val.Substring(3, 2), 16)
                            Dim g = Convert.ToInt32(val.Substring(5, 2), 16)
                            Dim b = Convert.ToInt32(val.Substring(7, 2), 16)
                            Return Color.FromArgb(a, r, g, b)
                        End If
                    Catch
                        ' Non-hex digits make Convert.ToInt32 throw, and that is turned into the
                        ' default color.
                        Return defaultColor
                    End Try
                End If

                ' Also reached by a "#" string of any other length, such as "#fff", which is not
                ' expanded.
                Return defaultColor
        End Select
    End Function
    ''' <summary>
    ''' Returns the hex string of the clicked swatch exactly as listed, or "" if the dialog is
    ''' closed by Escape, Abbrechen or the window's close button.
    ''' </summary>
    Public Function SHOW_COLOR_DIALOG() As String
        ' Seventy swatches, ten per line, appear in list order; the FlowLayoutPanel wraps them
        ' into rows to fit its width rather than keeping these lines.
        Dim colorHexList As String() = {
            "#7F0000", "#B71C1C", "#C62828", "#D32F2F", "#E57373", "#EF9A9A", "#FFCDD2", "#FFEBEE", "#FF8A80", "#FF5252",
            "#4A148C", "#6A1B9A", "#8E24AA", "#9C27B0", "#AB47BC", "#BA68C8", "#CE93D8", "#E1BEE7", "#F3E5F5", "#EA80FC",
            "#0D47A1", "#1565C0", "#1976D2", "#1E88E5", "#42A5F5", "#64B5F6", "#90CAF9", "#BBDEFB", "#E3F2FD", "#82B1FF",
            "#004D40", "#00695C", "#00796B", "#00897B", "#009688", "#26A69A", "#4DB6AC", "#80CBC4", "#B2DFDB", "#E0F2F1",
            "#1B5E20", "#2E7D32", "#388E3C", "#43A047", "#4CAF50", "#66BB6A", "#81C784", "#A5D6A7", "#C8E6C9", "#E8F5E9",
            "#F57F17", "#F9A825", "#FBC02D", "#FDD835", "#FFEB3B", "#FFF176", "#FFF59D", "#FFF9C4", "#FFFDE7", "#FFF8E1",
            "#212121", "#424242", "#616161", "#757575", "#9E9E9E", "#BDBDBD", "#D7CCC8", "#F5F5F5", "#000000", "#FFFFFF"}

        Dim myColor As String = ""
        Dim dialog As New Form() With {
            .Width = 330,
            .Height = 420,
            .FormBorderStyle = FormBorderStyle.FixedSingle,
            .StartPosition = FormStartPosition.CenterScreen,
            .BackColor = Color.White,
            .TopMost = True
        }

        ' KeyPreview lets the form see Escape even while a child control has focus.
        dialog.KeyPreview = True
        AddHandler dialog.KeyDown, Sub(s, ke)
                                       If ke.KeyCode = Keys.Escape Then
                                           dialog.Close()
                                       End If
                                   End Sub

        ' AutoScroll makes the panel scroll when the swatches need more than its 330-pixel height.
        Dim panel As New FlowLayoutPanel() With {
            .Left = 10,
            .Top = 10,
            .Width = 300,
            .Height = 330,
            .Padding = New Padding(5),
            .AutoScroll = True
        }
        dialog.Controls.Add(panel)

        For Each hex As String In colorHexList
            Dim panelColor As New Panel() With {
                .Width = 28,
                .Height = 28,
                .BackColor = ColorTranslator.FromHtml(hex),
                .Margin = New Padding(4),
                .Cursor = Cursors.Hand
            }
            AddHandler panelColor.MouseEnter, Sub(sender, e)
                                             End Sub

            AddHandler panelColor.MouseLeave, Sub(sender, e)
                                             End Sub

            ' VB gives each For Each pass its own hex variable, so each swatch's click returns its
            ' own color.
            AddHandler panelColor.Click, Sub(sender, e)
                                             myColor = hex
                                             dialog.Close()
                                         End Sub

            panel.Controls.Add(panelColor)
        Next

        ' Centred horizontally by integer division of the spare width and placed 45 pixels above
        ' the bottom of the client area.
        Dim cancel As New Button() With {
            .Text = "Abbrechen",
            .Width = 120,
            .Height = 32,
            .Left = (dialog.ClientSize.Width - 120) \ 2,
            .Top = dialog.ClientSize.Height - 45
        }
        AddHandler cancel.Click, Sub() dialog.Close()
        dialog.Controls.Add(cancel)
        dialog.ShowDialog()

        Return myColor
    End Function
    ''' <summary>
    ''' Converts hex strings to OLE color integers, which store red in the low byte: "#102030"
    ''' becomes &amp;H302010.
    ''' </summary>
    Private Function ConvertHexColorsToOle(colors As String()) As Integer()
        Dim oleColors As New List(Of Integer)

        For Each hex As String In colors
            ' An entry that FromHtml cannot parse is silently skipped, so the returned array can
            ' be shorter than the input and its indexes may not match.
            Try
                Dim clr As Color = ColorTranslator.FromHtml(hex)
                oleColors.Add(ColorTranslator.ToOle(clr))
            Catch
            End Try
        Next

        Return oleColors.ToArray()
    End Function
    ''' <summary>
    ''' Returns the chosen date as "dd.MM.yyyy", or "" when Abbruch closes the form. Escape with the
    ''' calendar closed accepts the current value instead of cancelling.
    ''' </summary>
    Private Function SHOW_DATETIME_DIALOG(titel As String, startDatum As String, minDatum As String, maxDatum As String,
                                            keinSamstag As Boolean, keinSonntag As Boolean, fontisze As Single,
                                            backColorParam As String, foreColorParam As String) As String
        Dim backColor As Color = ParseColor(backColorParam, Color.FromArgb(230, 243, 255))
        Dim foreColor As Color = ParseColor(foreColorParam, Color.FromArgb(80, 96, 143))

        ' A font size of 0 or less falls back to 10 points, and the title is drawn two points
        ' larger.
        Dim fontSize As Single = If(fontisze > 0, fontisze, 10)
        Dim titleFontSize As Single = fontSize + 2

        ' Standarddatum ermitteln
        Dim parsedDate As Date
        ' A startDatum that Date.TryParse cannot read falls back to today.
        Dim startDateValue As Date = Date.Today
        If Date.TryParse(startDatum, parsedDate) Then startDateValue = parsedDate

        ' Min/Maxdatum parsen
        Dim minDateValue As Date = DateTimePicker.MinimumDateTime
        Dim maxDateValue As Date = DateTimePicker.MaximumDateTime

        ' TryParse overwrites these variables even on failure, so the valid flags, not the values,
        ' decide whether MinDate and MaxDate are applied below.
        Dim minDateValid As Boolean = Date.TryParse(minDatum, minDateValue)
        Dim maxDateValid As Boolean = Date.TryParse(maxDatum, maxDateValue)

        ' === Formular aufbauen ===
        Dim MY_FORM As New Form() With {
            .FormBorderStyle = FormBorderStyle.None,
            .StartPosition = FormStartPosition.CenterScreen,
            .TopMost = True,
            .BackColor = backColor,
            .ControlBox = False,
            .KeyPreview = True
        }

        AddHandler MY_FORM.MouseDown, AddressOf Form_MouseDown

        ' === Label ===
        Dim label As New Label() With {
            .Text = titel,
            .AutoSize = True,
            .Font = New Font("Segoe UI", titleFontSize),
            .ForeColor = foreColor
        }
        MY_FORM.Controls.Add(label)

        ' === Datumsauswahl ===
        Dim dateTimePickerDatum As New DateTimePicker() With {
            .Font = New Font("Segoe UI", fontSize),
            .Format = DateTimePickerFormat.Short
        }
        ' Value is set before the limits; a range given by minDatum and maxDatum then applies on
        ' top of the starting date.
        dateTimePickerDatum.Value = startDateValue
        If minDateValid Then dateTimePickerDatum.MinDate = minDateValue
        If maxDateValid Then dateTimePickerDatum.MaxDate = maxDateValue

        MY_FORM.Controls.Add(dateTimePickerDatum)

        ' === Zustandsflags ===
        Dim isDropdownOpen As Boolean = False
        ' isDropdownOpen tracks whether the calendar is showing, and selectionCompleted whether a
        ' date was picked in it; the Escape handler reads both to choose between closing the
        ' calendar and accepting the date.
        Dim selectionCompleted As Boolean = False

        ' === Dropdown-Überwachung ===
        AddHandler dateTimePickerDatum.DropDown, Sub()
                                                     ' Raised when the calendar opens; the KeyPress,
                                                     ' ValueChanged and Escape handlers all depend on
                                                     ' this flag.
                                                     isDropdownOpen = True
                                                 End Sub

        ' === Datum wird per Enter ausgewählt ===
        AddHandler dateTimePickerDatum.KeyPress, Sub(s, e)
                                                     ' Enter only counts while the calendar is open.
                                                     ' Setting DialogResult on a modal form closes it,
                                                     ' and OK makes the method return the date.
                                                     If e.KeyChar = ChrW(13) AndAlso isDropdownOpen Then
                                                         e.Handled = True
                                                         isDropdownOpen = False
                                                         selectionCompleted = True
                                                         MY_FORM.DialogResult = DialogResult.OK
                                                     End If
                                                 End Sub

        ' === Datum geklickt ====
        AddHandler dateTimePickerDatum.ValueChanged, Sub(s, e)
                                                         ' Picking a date in the open calendar marks the
                                                         ' selection done but leaves the form open, so a
                                                         ' following Escape accepts instead of only closing
                                                         ' the calendar.
                                                         If isDropdownOpen Then
                                                             selectionCompleted = True
                                                             isDropdownOpen = False
                                                         End If
                                                     End Sub

        ' === ESC-Taste-Handling ===
        AddHandler MY_FORM.KeyDown, Sub(s, e)
                                        ' Escape has two meanings: with the calendar open and
                                        ' nothing picked it only closes the calendar; in every
                                        ' other case it sets OK, so the current value is returned.
                                        If e.KeyCode = Keys.Escape Then
                                            ' ESC soll NUR Dropdown schließen, Formular bleibt offen
                                            If isDropdownOpen AndAlso Not selectionCompleted Then
                                                e.Handled = True
                                                ' &H100D is the message named in the trailing
                                                ' comment; sent through SendMessage, it closes the
                                                ' month calendar without touching the form.
                                                SendMessage(dateTimePickerDatum.Handle, &H100D, 0, 0) ' DTM_CLOSEMONTHCAL schließt den Kalender
                                                isDropdownOpen = False
                                            Else
                                                ' Wenn kein Dropdown offen oder bereits ein Datum gewählt wurde oder man will 
                                                ' Formular schließen, dann aktuelle Auswahl übernehmen
                                                MY_FORM.DialogResult = DialogResult.OK
                                            End If
                                        End If
                                    End Sub

        ' === Shown-Handler ===
        AddHandler MY_FORM.Shown, Sub(s, e)
                                      RundeEcken(CType(s, Form), 10)
                                  End Sub

        ' === Abbruch-Button ===
        Dim cancel As New Button() With {
            .Text = "Abbruch",
            .Font = New Font("Segoe UI", fontSize),
            .FlatStyle = FlatStyle.Flat,
            .BackColor = Color.White,
            .AutoSize = True
        }
        cancel.FlatAppearance.BorderSize = 0

        MY_FORM.Controls.Add(cancel)
        ' Close on a modal form without a DialogResult yields Cancel, so ShowDialog below returns
        ' "".
        AddHandler cancel.Click, Sub() MY_FORM.Close()

        ' === Layout setzen ===
        Dim marginLeft As Integer = 10
        Dim marginTop As Integer = 10
        Dim spacing As Integer = 8
        Dim bottomPadding As Integer = 15
        Dim rightPadding As Integer = 10

        label.Left = marginLeft
        label.Top = marginTop

        dateTimePickerDatum.Left = marginLeft
        dateTimePickerDatum.Top = label.Bottom + spacing

        cancel.Left = marginLeft
        cancel.Top = dateTimePickerDatum.Bottom + 20

        ' All three controls are measured after layout, and the cancel button is stretched to the
        ' widest, giving a column of equal width.
        Dim maxWidth As Integer = Math.Max(label.Width, dateTimePickerDatum.Width)
        maxWidth = Math.Max(maxWidth, cancel.Width)

        cancel.Width = maxWidth

        ' The form size is derived from its contents: 10 pixels left margin plus the column width
        ' plus 10 on the right, and 15 pixels below the button.
        MY_FORM.Width = marginLeft + maxWidth + rightPadding
        MY_FORM.Height = cancel.Bottom + bottomPadding

        ' === ECKROUNG aufrufen ===
        RundeEcken(MY_FORM, 10)

        ' === Anzeigen ===
        If MY_FORM.ShowDialog() = DialogResult.OK Then
            ' Day and month are zero-padded, so day 5 of month 3 gives 05.03 followed by the
            ' four-digit year, whatever the system's short date format.
            Return dateTimePickerDatum.Value.ToString("dd.MM.yyyy")
        Else
            Return ""
        End If
    End Function

End Class
