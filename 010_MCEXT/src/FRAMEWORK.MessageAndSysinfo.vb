' Builds two borderless modal dialogs in code and adds string, counter, directory and ISO
' calendar-week helpers. The first dialog is a message box with a configurable button set and an
' optional copy-to-clipboard button. The second is a file browser that lists files by extension
' and shows details read from the PE header and the version resource. Both dialogs can be dragged,
' because left mouse presses are passed on as caption clicks through ReleaseCapture and
' SendMessage, and both block in ShowDialog until closed. Most functions report their outcome as
' status strings such as "OK", "EXIST" or "ERR". CHECK_DIRECTORY hands copying to the recursive
' COPY_DIRECTORY, and GETWEEKNUMBER and GETWEEKDATE both get the Monday that starts a week from
' CALENDARWEEK_START.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Text.RegularExpressions
Imports Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Devices
Imports Microsoft.VisualBasic.Logging

Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Partial Public Class FRAMEWORK

    ''' <summary>
    ''' Shows a modal message dialog and returns the pressed button as an upper-case word ("OK",
    ''' "YES", "NO", "CANCEL", "RETRY", "IGNORE", "ABORT", or "" for anything else). The form, its
    ''' layout, the buttons and the optional theme are all created per call, so no state is kept
    ''' between calls.
    ''' </summary>
    Private Function SHOW_DLGMSG(Titel As String, text As String, iconName As String, buttonName As String, doClipboard As String, useRtf As Boolean,
                                Optional formWidth As Integer = 0,
                                Optional formHeight As Integer = 0,
                                Optional themeIniPath As String = "",
                                Optional themeMode As String = "") As String

        ' Used as the form colour and, in the unthemed branch, as the message box background, so
        ' the text area blends into the window.
        Dim backgroundColor As Color = Color.FromArgb(172, 185, 210)

        ' ==== Fenstergröße auf max. 66% des Arbeitsbereichs begrenzen (falls nicht manuell übergeben) ====
        Dim workingArea = Screen.FromPoint(Cursor.Position).WorkingArea

        ' The 66% caps apply only to the defaults: a working area 700 px wide gives maxWidth 462,
        ' so the default width becomes min(520, 462) = 462. A caller-supplied width or height is
        ' used as given.
        Dim maxWidth As Integer = CInt(workingArea.Width * 0.66)
        Dim maxHeight As Integer = CInt(workingArea.Height * 0.66)

        If formWidth <= 0 Then formWidth = Math.Min(520, maxWidth)
        If formHeight <= 0 Then formHeight = Math.Min(260, maxHeight)

        ' ==== Form ====
        Dim pForm As New Form() With {
        .FormBorderStyle = FormBorderStyle.None,
        .StartPosition = FormStartPosition.CenterScreen,
        .TopMost = True,
        .Width = formWidth,
        .Height = formHeight,
        .KeyPreview = True,
        .BackColor = backgroundColor}

        ' Left presses release the mouse capture and send a non-client button-down on the caption,
        ' so Windows drags the borderless form. The same handler is attached to every panel that
        ' can receive the press.
        Dim dragHandler As New MouseEventHandler(
        Sub(senderFrm As Object, eFrm As MouseEventArgs)
            If eFrm.Button = MouseButtons.Left Then

                ReleaseCapture()
                SendMessage(pForm.Handle, WM_NCLBUTTONDOWN, HTCAPTION, 0)
            End If
        End Sub)
        AddHandler pForm.MouseDown, dragHandler

        ' ==== Root Layout (1 Column, 3 Rows) ====
        Dim paddingSize = 15
        ' Rows are title (auto height), message (takes all remaining space) and button bar (auto
        ' height), so only the message area grows or shrinks with the form size.
        Dim root As New TableLayoutPanel() With {
        .Dock = DockStyle.Fill,
        .Padding = New Padding(paddingSize),
        .ColumnCount = 1,
        .RowCount = 3}

        root.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))

        ' Titel: automatische Höhe
        root.RowStyles.Add(New RowStyle(SizeType.AutoSize))

        ' Textbereich: frisst den gesamten Restraum
        root.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))

        ' Buttonleiste: automatische Höhe
        root.RowStyles.Add(New RowStyle(SizeType.AutoSize))

        pForm.Controls.Add(root)

        ' ==== Titel ====
        Dim lblTitel As Label = Nothing
        ' A Nothing title is treated as empty, which hides the title row below instead of adding
        ' an empty label.
        If Titel Is Nothing Then Titel = ""

        If Titel <> "" Then
            lblTitel = New Label() With {
            .Text = Titel,
            .AutoSize = True,
            .Dock = DockStyle.Top,
            .Tag = "titel"}

            ' explizit fett, unabhängig vom Theme
            lblTitel.Font = New Font(lblTitel.Font, FontStyle.Bold)

            ' The title is placed in row 0 and becomes a drag handle like the panels.
            root.Controls.Add(lblTitel, 0, 0)
            ' Drag-Handle auf Titel
            AddHandler lblTitel.MouseDown, dragHandler
        Else
            ' Wenn kein Titel angegeben: Row 0 vollständig ausblenden
            root.RowStyles(0) = New RowStyle(SizeType.Absolute, 0.0F)
        End If

        ' ==== Layout für Textbereich ====
        Dim layout As New TableLayoutPanel() With {
        .Dock = DockStyle.Fill,
        .ColumnCount = 1,
        .RowCount = 1,
        .Margin = New Padding(0, 6, 0, 6)}
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        layout.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        root.Controls.Add(layout, 0, 1) ' Row 1 frisst den Rest
        ' Verschieben des Fensters durch Maus-Drag auf Layout
        AddHandler layout.MouseDown, dragHandler

        ' ==== RichTextBox ====
        Dim lblMsg As New RichTextBox() With {
        .ReadOnly = True,
        .BorderStyle = BorderStyle.None,
        .Dock = DockStyle.Fill,
        .WordWrap = True,
        .ScrollBars = RichTextBoxScrollBars.Vertical,
        .Tag = "msg"}

        If useRtf Then
            ' If the string is not valid RTF, setting Rtf throws and the raw string is shown as
            ' plain text instead.
            Try
                lblMsg.Rtf = text
            Catch
                lblMsg.Text = text
            End Try
        Else
            lblMsg.Text = text
        End If

        layout.Controls.Add(lblMsg, 0, 0)

        ' Null-Schutz
        If text Is Nothing Then text = ""

        ' RTF/Text ins RichTextBox schreiben
        If useRtf Then
            ' The null guard just above means a Nothing message ends up as an empty box rather
            ' than a failed assignment.
            Try
                lblMsg.Rtf = text
            Catch
                lblMsg.Text = text
            End Try
        Else
            lblMsg.Text = text
        End If

        layout.Controls.Add(lblMsg, 0, 0)

        ' ==== Buttons ====
        Dim btnList As New List(Of Button)
        Dim cOK As New Button() With {
        .Text = "OK",
        .AutoSize = True}
        Dim cClipboard As New Button() With {
        .Text = "Clipboard",
        .AutoSize = True}

        cOK.BackColor = Color.White : cOK.ForeColor = Color.Black
        cClipboard.BackColor = Color.White : cClipboard.ForeColor = Color.Black

        ' Every button from this factory has a DialogResult, so clicking it closes the modal form
        ' with that result, which is then mapped to the return string.
        Dim buttonMaker =
        Function(caption As String, result As DialogResult) As Button
            Dim br As New Button()
            br.Text = caption
            br.DialogResult = result
            br.AutoSize = True
            br.Margin = New Padding(5, 0, 0, 0)
            Return br
        End Function

        ' Matching is case-insensitive, and a Nothing or unknown name falls through to a single OK
        ' button. The captions are German, but the returned words come from the DialogResult, not
        ' from the caption.
        Select Case If(buttonName, "").ToLower()
            Case "ok"
                btnList.Add(buttonMaker.Invoke("OK", DialogResult.OK))
            Case "okcancel"
                btnList.Add(buttonMaker.Invoke("OK", DialogResult.OK))
                btnList.Add(buttonMaker.Invoke("Abbrechen", DialogResult.Cancel))
            Case "yesno"
                btnList.Add(buttonMaker.Invoke("Ja", DialogResult.Yes))
                btnList.Add(buttonMaker.Invoke("Nein", DialogResult.No))
            Case "yesnocancel"
                btnList.Add(buttonMaker.Invoke("Ja", DialogResult.Yes))
                btnList.Add(buttonMaker.Invoke("Nein", DialogResult.No))
                btnList.Add(buttonMaker.Invoke("Abbrechen", DialogResult.Cancel))
            Case "retrycancel"
                btnList.Add(buttonMaker.Invoke("Wiederholen", DialogResult.Retry))
                btnList.Add(buttonMaker.Invoke("Abbrechen", DialogResult.Cancel))
            Case "abortretryignore"
                btnList.Add(buttonMaker.Invoke("Abbruch", DialogResult.Abort))
                btnList.Add(buttonMaker.Invoke("Wiederholen", DialogResult.Retry))
                btnList.Add(buttonMaker.Invoke("Ignorieren", DialogResult.Ignore))
            Case Else
                btnList.Add(buttonMaker.Invoke("OK", DialogResult.OK))
        End Select

        ' Only "1", "true", "ja" and "yes" (in any case) enable the copy button.
        If {"1", "true", "ja", "yes"}.Contains(If(doClipboard, "").ToLower()) Then
            ' The copy button also carries DialogResult.OK, so after the copy and the "Kopiert"
            ' flash shown during Wait(1), the dialog ends and returns "OK".
            Dim btnCopy = buttonMaker.Invoke("Clipboard", DialogResult.OK)
            AddHandler btnCopy.Click,
            Sub(ByVal bCL As System.Object, ByVal bCLEvent As System.EventArgs)
                CopyTextToClipboard(lblMsg.Text)
                Dim previousColor = DirectCast(bCL, Button).ForeColor
                DirectCast(bCL, Button).ForeColor = Color.Orange
                Dim previousText = DirectCast(bCL, Button).Text
                DirectCast(bCL, Button).Text = "Kopiert"
                DirectCast(bCL, Button).Refresh()
                Wait(1)
                DirectCast(bCL, Button).ForeColor = previousColor
                DirectCast(bCL, Button).Text = previousText
                DirectCast(bCL, Button).Refresh()
            End Sub

            ' Inserting at index 0 puts the copy button first, and with the right-to-left flow
            ' below that places it at the far right.
            btnList.Insert(0, btnCopy)
        End If

        ' ==== ButtonPanel (schmale Spalten links/rechts) ====
        Dim lblEmpty As New Label() With {
        .AutoSize = True,
        .Text = ""}

        Dim buttonPanel As New TableLayoutPanel() With {
        .AutoSize = True,
        .AutoSizeMode = AutoSizeMode.GrowAndShrink,
        .Dock = DockStyle.Top,
        .ColumnCount = 2,
        .RowCount = 1,
        .Margin = New Padding(0),
        .Padding = New Padding(0)}

        buttonPanel.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        buttonPanel.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))

        ' RightToLeft flow puts the first button in the list at the far right. For "yesno", "Ja"
        ' is rightmost and "Nein" sits to its left.
        Dim leftPanel As New FlowLayoutPanel() With {
        .AutoSize = True,
        .AutoSizeMode = AutoSizeMode.GrowAndShrink,
        .Dock = DockStyle.Top,
        .FlowDirection = FlowDirection.RightToLeft,
        .WrapContents = False,
        .Margin = New Padding(0)}

        For Each btn In btnList
            btn.BackColor = Color.White
            btn.ForeColor = Color.Black
            btn.FlatStyle = FlatStyle.Flat
            btn.FlatAppearance.BorderSize = 0
            leftPanel.Controls.Add(btn)
        Next

        ' The empty label fills the 100% column, which pushes the auto-sized button column to the
        ' right edge.
        buttonPanel.Controls.Add(lblEmpty, 0, 0)
        buttonPanel.Controls.Add(leftPanel, 1, 0)

        root.Controls.Add(buttonPanel, 0, 2)

        ' Drag-Handle auf Buttonleiste
        AddHandler buttonPanel.MouseDown, dragHandler


        ' ==== Drag-Handle auf Root-Panel (freie Flächen im Fenster) ====
        AddHandler root.MouseDown, dragHandler

        AddHandler pForm.KeyDown,
            Sub(ByVal sf As System.Object, ByVal ef As System.Windows.Forms.KeyEventArgs)
                ' Close without a button result ends the modal dialog with Cancel, so Enter makes
                ' the function return "CANCEL".
                If ef.KeyCode = Keys.Enter Then pForm.Close()
            End Sub

        ' Fokus initial auf RichTextBox setzen (ohne sichtbaren Caret),
        ' damit klar ist, dass der Text gelesen (und kopiert) werden kann.
        AddHandler pForm.Shown,
            Sub(sShown, eShown)
                ' Focusing the message box and collapsing the selection to position 0 lets the
                ' user scroll or select text straight away, with nothing highlighted.
                lblMsg.Focus()
                lblMsg.Select(0, 0)
            End Sub


        ' Optionales Theming via INI, sonst Fallback auf alte Optik mit Theme-Variablen

        If Not String.IsNullOrWhiteSpace(themeIniPath) AndAlso Not String.IsNullOrWhiteSpace(themeMode) Then
            ' A {APPPATH} placeholder in the INI path is replaced with MCAppPath only when that
            ' value is set; otherwise the path is passed on unchanged.
            Dim resolvedIniPath As String = themeIniPath
            If Not String.IsNullOrEmpty(MCAppPath) Then
                resolvedIniPath = resolvedIniPath.Replace("{APPPATH}", MCAppPath)
            End If

            THEME.ApplyTheme(pForm, resolvedIniPath, themeMode)
        Else
            ' Dialoghintergrundfarbe übernehmen
            If Not lblTitel Is Nothing Then lblTitel.Font = New Font(lblTitel.Font.FontFamily, lblTitel.Font.Size + 2, FontStyle.Bold)
            ' Without a theme, the title is enlarged by 2 points and the message box takes the
            ' dialog colour.
            lblMsg.BackColor = backgroundColor
        End If


        ' ==== Ausgabe ====
        Select Case pForm.ShowDialog()
            ' Any other result, such as None, is returned as an empty string.
            Case DialogResult.OK : Return "OK"
            Case DialogResult.Yes : Return "YES"
            Case DialogResult.No : Return "NO"
            Case DialogResult.Cancel : Return "CANCEL"
            Case DialogResult.Retry : Return "RETRY"
            Case DialogResult.Ignore : Return "IGNORE"
            Case DialogResult.Abort : Return "ABORT"
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' Opens a file browser over one or more directories: an extension list on the right filters
    ''' the main list, and selecting a file shows its header and version details. It returns
    ''' "ERR_DIR" when no usable directory is given and "" after the dialog is closed.
    ''' </summary>
    Private Function SHOW_SYSINFO_LIST(verzeichnis As String, extListe As String, titel As String) As String
        Dim bgFarbe = stdBackColor
        Dim vgFarbe = stdForeColor
        Dim basispfad As New List(Of String)

        ' === Eingabe prüfen ===
        If String.IsNullOrWhiteSpace(verzeichnis) Then
            ' An empty argument falls back to the application folder, with any trailing backslash
            ' removed.
            basispfad.Add(Application.StartupPath.TrimEnd("\"c))
        Else
            ' Several directories are separated by ";". Blank entries and entries that do not
            ' exist are skipped, so the list can end up empty and trigger "ERR_DIR".
            For Each p In verzeichnis.Split(";"c)
                Dim path As String = p.Trim()
                If path <> "" AndAlso Directory.Exists(path) Then
                    basispfad.Add(path.TrimEnd("\"c))
                End If
            Next
        End If

        If basispfad.Count = 0 Then Return "ERR_DIR"

        ' === Dateiendungen vorbereiten ===
        Dim gefundeneExt = False
        Dim extListen As New List(Of String)

        extListe = If(extListe, "").Trim().ToLower()

        ' With "*", the extensions are collected from every file under each root, including
        ' subfolders, without duplicates. An exception stops collecting for that root only, and
        ' the loop moves on to the next root.
        If extListe = "*" Then
            gefundeneExt = True
            For Each root In basispfad
                Try
                    For Each datei In Directory.EnumerateFiles(root, "*.*", SearchOption.AllDirectories)
                        Dim ext = Path.GetExtension(datei).ToLower()
                        If ext <> "" AndAlso Not extListen.Contains(ext) Then
                            extListen.Add(ext)
                        End If
                    Next
                Catch
                End Try
            Next
        Else
            ' Normalises a comma list, for example "exe, .DLL,,txt" becomes ".exe", ".dll",
            ' ".txt". Blank items are dropped and a dot is added where it is missing.
            extListen = extListe.Split(","c) _
                 .Select(Function(x) x.Trim()) _
                 .Where(Function(x) x <> "") _
                 .Select(Function(x) If(x.StartsWith("."), x.ToLower(), "." & x.ToLower())) _
                 .ToList()
        End If

        ' If nothing is left, for example "*" over directories with no files, ".exe" is used so
        ' that the first-extension lookup on Shown always has an entry.
        If extListen.Count = 0 Then extListen.Add(".exe")

        ' === Layout-Parameter ===
        Dim leftPadding As Integer = 20
        Dim gap As Integer = 10
        Dim listWidth As Integer = 650
        Dim finderWidth As Integer = 100


        ' With these values the form is 20 + 650 + 10 + 100 + 20 = 800 px wide.
        Dim formWidth As Integer = leftPadding + listWidth + gap + finderWidth + leftPadding


        ' === Formular erstellen ===
        Dim pForm As New Form() With {
            .FormBorderStyle = FormBorderStyle.None,
            .StartPosition = FormStartPosition.CenterScreen,
            .BackColor = bgFarbe,
            .Width = formWidth,
            .Height = 520,
            .TopMost = True
        }

        AddHandler pForm.MouseDown,
            Sub(senderFrm, eFrm)
                If eFrm.Button = MouseButtons.Left Then
                    ReleaseCapture()
                    SendMessage(pForm.Handle, WM_NCLBUTTONDOWN, HTCAPTION, 0)
                End If
            End Sub

        ' Titel
        Dim lblTitel As New Label() With {
            .Text = titel,
            .Font = New Font("Segoe UI", 13, FontStyle.Bold),
            .Left = 20,
            .Top = 20,
            .ForeColor = vgFarbe,
            .AutoSize = True
        }
        pForm.Controls.Add(lblTitel)

        ' Hauptliste
        Dim lstMain As New ListBox() With {
            .Left = 20,
            .Width = 650,
            .Top = lblTitel.Bottom + 20,
            .Height = pForm.Height - 200,
            .BorderStyle = BorderStyle.None,
            .BackColor = System.Drawing.Color.White,
            .ForeColor = System.Drawing.Color.Black,
            .Font = New Font("Segoe UI", 10),
            .IntegralHeight = False,
            .HorizontalScrollbar = True
        }
        lstMain.Left = leftPadding
        lstMain.Width = listWidth
        pForm.Controls.Add(lstMain)

        ' Kontextmenü für Ordner-Liste
        Dim ctxMenu As New ContextMenuStrip()
        ' Opens Explorer on the folder of the selected file. Nothing happens for the empty
        ' placeholder entry or for a folder that no longer exists.
        Dim miOpen As New ToolStripMenuItem("Dateipfad öffnen")
        ctxMenu.Items.Add(miOpen)
        lstMain.ContextMenuStrip = ctxMenu

        AddHandler miOpen.Click,
            Sub(ms, meArgs)
                Dim item = TryCast(lstMain.SelectedItem, String)
                If item Is Nothing Then Exit Sub
                Dim pathOnly = Path.GetDirectoryName(item)
                If Directory.Exists(pathOnly) Then
                    Process.Start("explorer.exe", pathOnly)
                End If
            End Sub

        ' Textbox für Datei-Details
        Dim txtDetails As New TextBox() With {
            .Left = lstMain.Left,
            .Top = lstMain.Bottom + 8,
            .Width = lstMain.Width,
            .Height = 90,
            .Multiline = True,
            .ScrollBars = ScrollBars.Vertical,
            .ReadOnly = True,
            .BorderStyle = BorderStyle.None,
            .BackColor = System.Drawing.Color.White,
            .ForeColor = System.Drawing.Color.Black,
            .Font = New Font("Segoe UI", 9)
        }

        pForm.Controls.Add(txtDetails)


        ' Dateiendungsliste rechts
        Dim lstExt As New ListBox() With {
            .Left = lstMain.Right + 10,
            .Top = lstMain.Top,
            .Width = 120,
            .Height = lstMain.Height,
            .BackColor = System.Drawing.Color.White,
            .ForeColor = System.Drawing.Color.Black,
            .BorderStyle = BorderStyle.None,
            .Font = New Font("Segoe UI", 10),
            .IntegralHeight = False,
            .HorizontalScrollbar = True
        }
        ' These replace the initializer's 10 px gap and 120 px width, so the column follows the
        ' layout parameters: left = 670 + 10 = 680, width 100.
        lstExt.Left = lstMain.Right + gap
        lstExt.Width = finderWidth
        pForm.Controls.Add(lstExt)

        ' The extension list is shown sorted, while extListen keeps its original order for the
        ' initial fill on Shown.
        For Each ext In extListen.OrderBy(Function(s) s)
            lstExt.Items.Add(ext)
        Next

        ' === Events ===
        AddHandler lstExt.SelectedIndexChanged,
            Sub()
                ' Refills the main list with the files of the selected extension from the top
                ' level of every base directory. Subfolders are not searched here, even though the
                ' "*" mode collects extensions recursively.
                Dim selectedExt = TryCast(lstExt.SelectedItem, String)
                If selectedExt Is Nothing Then Exit Sub

                lstMain.BeginUpdate()
                lstMain.Items.Clear()
                Dim found = False

                For Each baseDir In basispfad
                    Try
                        ' The pattern is "*" plus the extension, for example "*.txt". A directory
                        ' that cannot be read is skipped silently.
                        Dim dateien = Directory.GetFiles(baseDir, "*" & selectedExt)
                        If dateien.Length > 0 Then
                            For Each file In dateien
                                lstMain.Items.Add(file)
                            Next
                            found = True
                        End If
                    Catch
                    End Try
                Next

                ' An empty entry stands in for "no files". Selecting it fails the File.Exists
                ' check, so the details stay empty.
                If Not found Then lstMain.Items.Add("")

                lstMain.EndUpdate()
                lstMain.TopIndex = 0
            End Sub

        AddHandler lstMain.SelectedIndexChanged,
            Sub()
                txtDetails.Clear()
                ' Both calls reset the details box before a new file is read, so the previous
                ' file's details are never left showing.
                txtDetails.Lines = {}

                If lstMain.SelectedItem Is Nothing Then Exit Sub
                Dim fullpath = lstMain.SelectedItem.ToString()
                ' Skips the empty placeholder entry and files that have disappeared since the list
                ' was filled.
                If Not File.Exists(fullpath) Then Exit Sub

                Dim result As New System.Text.StringBuilder()

                Try
                    ' === Detaillierte Version (alle Infos) :


                    result.AppendLine(Path.GetFileName(fullpath))
                    result.AppendLine()


                    Using stream = File.OpenRead(fullpath)
                        Using reader = New BinaryReader(stream)
                            ' The PE header starts at the offset that the DOS header ("MZ") keeps at
                            ' 0x3C. Any other file is read from its start.
                            If reader.ReadUInt16() = &H5A4D Then
                                reader.BaseStream.Seek(&H3C, SeekOrigin.Begin)
                                ' The Int32 read at 0x3C is the offset of the PE signature, and
                                ' the second seek moves the reader there.
                                reader.BaseStream.Seek(reader.ReadInt32(), SeekOrigin.Begin)
                            Else
                                reader.BaseStream.Seek(0, SeekOrigin.Begin)
                            End If
                            ' After the 4-byte signature, the COFF header follows: Machine (2
                            ' bytes), section count (2 bytes, skipped) and TimeDateStamp (4
                            ' bytes). For a file without MZ, the same reads take bytes 4–5 and
                            ' 8–11 of the file, and a file too short for them throws into the
                            ' catch below.
                            Dim signature As Integer = reader.ReadInt32()
                            Dim machine = reader.ReadUInt16()
                            reader.BaseStream.Seek(2, SeekOrigin.Current)
                            Dim timeDateStampRaw = reader.ReadInt32()


                            Select Case machine
                                ' 0x14C is the i386 machine type and 0x8664 is x64. Any other
                                ' value falls into the generic label.
                                Case &H14C
                                    result.AppendLine("Prozessdeskriptordatei: 32Bit")
                                Case &H8664
                                    result.AppendLine("Prozessdeskriptordatei: 64Bit")
                                Case Else
                                    result.AppendLine("Prozessdeskriptordatei: selber Typ")
                            End Select

                            ' TimeDateStamp counts seconds since 1970-01-01 UTC, so adding it to
                            ' the epoch gives the build date shown.
                            Dim compileDate = New DateTime(1970, 1, 1).AddSeconds(timeDateStampRaw)
                            result.AppendLine("Erstellungsdatum: " & compileDate.ToString("dd.MM.yyyy"))
                        End Using
                    End Using
                    ' The version fields come from the file's version resource, so a file without
                    ' one shows empty values after the labels.
                    Dim frv = FileVersionInfo.GetVersionInfo(fullpath)
                    result.AppendLine("Version: " & frv.FileVersion)
                    result.AppendLine("Produkt: " & frv.ProductVersion)

                    result.AppendLine()

                    txtDetails.AppendText(result.ToString())


                Catch
                    ' Any read error replaces the details with a bold error text.
                    txtDetails.Font = New Font("Segoe UI", 9,
                    FontStyle.Bold)
                    txtDetails.Text = "Fehler beim Einlesen"
                End Try
            End Sub

        ' Buttonleiste unten
        Dim btnOK As New Button() With {
            .Text = "OK",
            .Width = lstExt.Width,
            .Height = 32,
            .Left = lstExt.Left,
            .Top = pForm.Height - 55,
            .BackColor = System.Drawing.Color.White,
            .ForeColor = System.Drawing.Color.Black,
            .FlatStyle = FlatStyle.Flat
        }
        btnOK.FlatAppearance.BorderSize = 0
        ' Closing here simply ends ShowDialog, because the function ignores the dialog result.
        AddHandler btnOK.Click,
        Sub(clickSender, clickArgs)
            pForm.Close()
        End Sub

        btnOK.Left = lstExt.Left
        pForm.Controls.Add(btnOK)

        ' === Initialauswahl NACH Form.Shown ===
        AddHandler pForm.Shown,
            Sub()
                ' Runs after Shown so the window is visible before the directories are read. It
                ' uses the first extension in extListen order, which in "*" mode is the first one
                ' found and not the first in the sorted list.
                Dim firstExt = extListen(0)

                lstMain.BeginUpdate()
                ' Unlike the selection handler, this fill stops at the first base directory that
                ' has matches, so later directories are only listed once an extension is selected.
                For Each root In basispfad
                    Dim dateien = Directory.GetFiles(root, "*" & firstExt)
                    If dateien.Length > 0 Then
                        For Each f In dateien
                            lstMain.Items.Add(f)
                        Next
                        Exit For
                    End If
                Next
                lstMain.EndUpdate()
                lstMain.TopIndex = 0
            End Sub

        ' === Öffnen ===
        pForm.ShowDialog()
        ' The dialog only displays information, so the result is always empty after it closes.
        Return ""
    End Function

    ''' <summary>
    ''' Advances a counter given as text by one step and returns either the new value or "true" once
    ''' the end value is passed. For example, "9" with end 10 and "+" gives "10", and the next call
    ''' with "10" gives 11 &gt; 10, which returns "true".
    ''' </summary>
    Private Function RUN_AUTOCOUNTER(curValRaw As String, endVal As Integer, mode As String) As String
        Dim c As Integer = 0

        ' Unparseable input starts from 0, so the first call returns "1" or "-1".
        If Not Integer.TryParse(curValRaw, c) Then c = 0
        If mode = "-" Then
            c -= 1
        Else
            c += 1
        End If

        ' Only "+" and "-" can reach "true". Any other mode increments and never reports the end.
        If mode = "+" AndAlso c > endVal Then
            Return "true"
        ElseIf mode = "-" AndAlso c < endVal Then
            Return "true"
        Else
            Return c.ToString()
        End If
    End Function

    ''' <summary>
    ''' Performs a folder action chosen by a numeric code and reports the outcome as a status
    ''' string: 0 checks existence, 1 creates, 2 renames, 3 moves, 4 copies, 5 empties, 6 checks for
    ''' emptiness and 9 deletes. Other numbers return "ERR".
    ''' </summary>
    Private Function CHECK_DIRECTORY(pfad As String, actionCode As String,
                                 Optional opt1 As String = "",
                                 Optional opt2 As String = "") As String

        Try
            If String.IsNullOrWhiteSpace(pfad) Then Return "ERR_INVALID_PATH"

            Dim exists = Directory.Exists(pfad)
            Dim code As Integer = 0

            ' A code that cannot be parsed stays 0, so it falls back to a plain existence check.
            Integer.TryParse(actionCode, code)

            If code = 0 Then
                Return If(exists, "EXIST", "NOT_EXIST")

            ElseIf code = 1 Then
                If exists Then Return "EXIST"
                Directory.CreateDirectory(pfad)
                Return "CREATED"

            ElseIf code = 2 Then
                If Not exists Then Return "ERR_SOURCE_NOT_FOUND"
                If String.IsNullOrWhiteSpace(opt1) Then Return "ERR_INVALID_PATH"
                ' Rename refuses an existing target directory instead of merging into it.
                If Directory.Exists(opt1) Then Return "ERR_TARGET_EXISTS"
                Directory.Move(pfad, opt1)
                Return "RENAMED"

            ElseIf code = 3 Then
                If Not exists Then Return "ERR_SOURCE_NOT_FOUND"
                If String.IsNullOrWhiteSpace(opt1) Then Return "ERR_INVALID_PATH"
                ' "true" in any case or "1" counts as set.
                Dim overwrite = (opt2.ToLower() = "true") Or (opt2 = "1")
                If Directory.Exists(opt1) Then
                    If Not overwrite Then Return "ERR_TARGET_EXISTS"
                End If
                ' Creates the parent of the target first, so moving to a nested new path such as
                ' "D:\a\b\c" works once "D:\a\b" exists.
                Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(opt1)))
                Directory.Move(pfad, opt1)
                Return "MOVED"

            ElseIf code = 4 Then
                If Not exists Then Return "ERR_SOURCE_NOT_FOUND"
                If String.IsNullOrWhiteSpace(opt1) Then Return "ERR_INVALID_PATH"
                Dim overwrite = (opt2.ToLower() = "true") Or (opt2 = "1")

                Try
                    If Directory.Exists(opt1) Then
                    Else
                        Directory.CreateDirectory(opt1)
                    End If

                    ' The flag read as overwrite is passed on as COPY_DIRECTORY's recursive
                    ' argument. With it, subfolders are copied too; without it, only the top-level
                    ' files are copied. Existing target files are replaced in both cases.
                    COPY_DIRECTORY(pfad, opt1, overwrite)
                    Return "COPIED"
                Catch
                    Return "ERR_COPY_FAILED"
                End Try
            ElseIf code = 5 Then
                ' ---- Ordnerteil löschen (Inhalt entfernen) ----
                If Not exists Then Return "ERR_SOURCE_NOT_FOUND"

                ' Subfolders are deleted with their contents, then the top-level files, and the
                ' folder itself is kept.
                For Each dir As String In Directory.GetDirectories(pfad)
                    Directory.Delete(dir, True)
                Next

                For Each datei In Directory.GetFiles(pfad)
                    File.Delete(datei)
                Next

                Return "EMPTY"

            ElseIf code = 6 Then
                ' ---- Ordner auf Leerheit prüfen ----
                If Not exists Then Return "NOT_EXIST"

                ' Any subfolder or file makes the folder count as not empty.
                Return If(Directory.GetDirectories(pfad).Any() OrElse Directory.GetFiles(pfad).Any(), "NOT_EMPTY", "EMPTY")

            ElseIf code = 9 Then
                ' ---- Ordner löschen ----
                If Not exists Then Return "NOT_EXIST"
                Directory.Delete(pfad, True)
                Return "DELETED"

            Else
                Return "ERR"
            End If

        Catch ex As UnauthorizedAccessException

            ' Access denials from any action are reported separately. Every other exception
            ' becomes "ERR".
            Return "ERR_NOACCESS"
        Catch

            Return "ERR"
        End Try
    End Function

    ''' <summary>
    ''' Copies the files of sourceDir into targetDir, which is created if needed, and replaces files
    ''' that already exist. With recursive set, it repeats this for each subfolder under a matching
    ''' name.
    ''' </summary>
    Private Sub COPY_DIRECTORY(sourceDir As String, targetDir As String, recursive As Boolean)
        Dim dir As New DirectoryInfo(sourceDir)
        If Not dir.Exists Then Throw New DirectoryNotFoundException()

        Directory.CreateDirectory(targetDir)

        For Each f As FileInfo In dir.GetFiles()
            Dim target As String = Path.Combine(targetDir, f.Name)
            f.CopyTo(target, True)
        Next

        If recursive Then
            For Each subdir As DirectoryInfo In dir.GetDirectories()
                Dim newTarget As String = Path.Combine(targetDir, subdir.Name)
                COPY_DIRECTORY(subdir.FullName, newTarget, True)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Returns every non-overlapping piece of text between the first and last markers, trimmed and
    ''' joined with ";". For example, "[a] x [ b ]" with "[" and "]" gives "a;b". Any empty argument
    ''' or an error returns "".
    ''' </summary>
    Public Function GETSTRINGBETWEEN(total As String,
                                 first As String,
                                 last As String,
                                 Optional ignoreCase As String = "") As String

        If String.IsNullOrEmpty(total) Then Return ""
        If String.IsNullOrEmpty(first) Then Return ""
        If String.IsNullOrEmpty(last) Then Return ""

        ' "1", "true" and "ja" switch on case-insensitive matching; "yes" does not.
        Dim useIgnoreCase As Boolean =
            {"1", "true", "ja"}.Contains(ignoreCase.ToLower())

        Try
            ' The markers are escaped so they match literally. The lazy group takes the shortest
            ' text up to the next end marker, and because "." does not match a newline, matches
            ' never span lines.
            Dim pattern As String = Regex.Escape(first) & "(.*?)" & Regex.Escape(last)
            Dim opts As RegexOptions = RegexOptions.None
            If useIgnoreCase Then opts = RegexOptions.IgnoreCase

            Dim m As MatchCollection = Regex.Matches(total, pattern, opts)

            Dim l As New List(Of String)

            For Each x As Match In m
                l.Add(x.Groups(1).Value.Trim())
            Next

            Return String.Join(";", l)
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Returns the ISO 8601 week number of a date string parsed with the current culture, or "" if
    ''' the string cannot be parsed.
    ''' </summary>
    Public Function GETWEEKNUMBER(dDateStr As String) As String
        If String.IsNullOrWhiteSpace(dDateStr) Then Return ""
        Dim dDate As DateTime
        If Not DateTime.TryParse(dDateStr, dDate) Then
            Return "" ' Ungültiges Datum
        End If
        Dim w1jahr As DateTime = CALENDARWEEK_START(1, dDate.Year)
        Dim w1folgejahr As DateTime = CALENDARWEEK_START(1, dDate.Year + 1)
        ' Dates from next year's week-1 Monday onwards already belong to week 1 of that year.
        If dDate >= w1folgejahr Then
            Return "1" ' Das angegebene Datum ist in der KW01 des Folgejahres
        ElseIf dDate < w1jahr Then
            ' Dates before this year's week-1 Monday belong to the last week of the previous year,
            ' and 28 December always falls in that week.
            Dim letzter As New DateTime(dDate.Year - 1, 12, 28)
            Return DatePart(DateInterval.WeekOfYear, letzter, FirstDayOfWeek.Monday,
                            FirstWeekOfYear.FirstFourDays).ToString()
        Else
            ' Counts whole weeks since this year's week-1 Monday: a date 10 days later gives 10 \
            ' 7 + 1 = 2.
            Return (dDate.Subtract(w1jahr).Days \ 7 + 1).ToString()
        End If
    End Function

    ''' <summary>
    ''' Returns the Monday that starts ISO week `week` of `year`, based on 4 January, which always
    ''' falls in week 1. Values below 1 step back to earlier Mondays.
    ''' </summary>
    Public Function CALENDARWEEK_START(week As Integer,
                                   year As Integer) As DateTime
        Dim w1 As New DateTime(year, 1, 4) ' Der 4. Januar liegt IMMER in der KW01
        ' Maps DayOfWeek to Monday = 1 … Sunday = 7. If 4 January is a Thursday (4), weekDay is (4
        ' + 6) mod 7 + 1 = 4, so week 1 starts three days earlier, on 1 January, and week n starts
        ' 7·(n−1) days after that.
        Dim weekDay As Integer = (CInt(w1.DayOfWeek) + 6) Mod 7 + 1
        Return w1.AddDays(1 - weekDay).AddDays((week - 1) * 7)
    End Function

    Public Function GETWEEKDATE(kwStr As String, yearStr As String) As String
        Dim kw As Integer
        If Not Integer.TryParse(kwStr, kw) Then Return ""
        Dim jahr As Integer
        If Not Integer.TryParse(yearStr, jahr) Then Return ""
        ' Returns the Monday of the given week as dd.MM.yyyy, or "" if either number cannot be
        ' parsed.
        Return CALENDARWEEK_START(kw, jahr).ToString("dd.MM.yyyy")
    End Function

End Class
