' Edits the prompt texts kept in one configuration file: a correction role for each creativity
' level, a standard correction role and two translation prompts. On load the file path is taken
' from the command line and checked, then the boxes are filled from the file. Switching a combo
' reloads its box from the file, while the buttons fill boxes with built-in German templates.
' Typing or a template fill sets the shared Changed flag, and SaveChanged writes all three boxes
' back when a box loses focus, on the close button and when the form closes. Every save is gated
' on _configurationLoaded, so nothing is written unless loading completed.
Imports System.ComponentModel
Imports System.IO
Imports AI_PROMPTSCFG.ReadINIAndRegMod

Public Class AIPROMPTSCFGFRM
    ''' <summary>
    ''' Full path resolved in Load; every read and write in this form goes through it.
    ''' </summary>
    Private CFGFile As String = String.Empty

    ''' <summary>
    ''' Key name inside section HOTKEY_ID_VERB for the current creativity label. It is recomputed
    ''' from the combo text both here and in SaveChanged, so saving does not depend on the combo
    ''' event having run.
    ''' </summary>
    Dim AKTKRBLOCK As String
    ''' <summary>
    ''' One flag for all three editable boxes, so any edit makes the next save write all of them. It
    ''' is set by KeyUp and the template buttons, and cleared only at the end of Load or after a
    ''' fully successful save.
    ''' </summary>
    Dim Changed As Boolean
    ''' <summary>
    ''' Stays False until Load has filled every box, and turns False again on failure. SaveChanged
    ''' and the Closing handler check it, so a failed load never writes to the file.
    ''' </summary>
    Private _configurationLoaded As Boolean

    Private Sub AIPROMPTSCFGFRM_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            _configurationLoaded = False
            ' Throws on bad arguments or a missing file, which sends control to the Catch below.
            CFGFile = ResolveConfigurationFile(My.Application.CommandLineArgs.ToArray(), Application.StartupPath)

            ' Opens and immediately releases the file to prove it can be read. FileShare.ReadWrite
            ' allows the open while another process holds the file.
            Using File.Open(CFGFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            End Using

            Text = "IXDELIX KI Prompts Konfiguration - " & CFGFile
            ComboKreativ.Text = "Konservativ"
            ComboAnwendung.Text = "Medizin"
            ComboLang.Text = "Sprache 1"
            ' TEMP0.0D is the key that the preset label "Konservativ" maps to, so the box matches
            ' the combo shown.
            TextVerb.Text = ReadVBlock("TEMP0.0D")
            TextSTDKorr.Text = ReadIni(CFGFile, "HOTKEY_ID_KORR", "ROLE", "")
            ' Cleared after the boxes are filled, so loading alone never counts as an edit.
            Changed = False
            ' Set last, so a LostFocus raised while the form is still loading cannot trigger a
            ' write.
            _configurationLoaded = True
            LoadWinsizeReg(Me, "AI-PROMPTSCFG")
        Catch ex As Exception
            _configurationLoaded = False
            ' Exit code 1 marks the failed start. Close then raises Closing, which skips saving
            ' because the flag is False.
            Environment.ExitCode = 1
            MessageBox.Show("Die Prompt-Datei konnte nicht geöffnet werden:" & Environment.NewLine & ex.Message, "Prompt-Konfiguration", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Close()
        End Try
    End Sub

    ''' <summary>
    ''' Turns the command line into an existing absolute file path. Example: arguments
    ''' {"/PROMPTS=""sub dir"""} with directory C:\App: the prefix is stripped, the quotes are
    ''' trimmed to give "sub dir", and this becomes C:\App\sub dir. If that is a directory, the
    ''' result is C:\App\sub dir\PROMPTS.CFG, and it throws if that file does not exist.
    ''' </summary>
    Friend Shared Function ResolveConfigurationFile(arguments As String(), applicationDirectory As String) As String
        If String.IsNullOrWhiteSpace(applicationDirectory) Then
            Throw New ArgumentException("Das Anwendungsverzeichnis fehlt.")
        End If

        ' A null array counts as no arguments. More than one is rejected because an unquoted path
        ' with spaces arrives split into several arguments.
        If arguments IsNot Nothing AndAlso arguments.Length > 1 Then
            Throw New ArgumentException("Bitte genau einen Dateipfad übergeben und Pfade mit Leerzeichen in Anführungszeichen setzen.")
        End If

        ' Default when no argument is given. A directory argument instead gets the name
        ' PROMPTS.CFG appended further down.
        Dim configurationFile = Path.Combine(applicationDirectory, "AI-PROMPTS.CFG")

        If arguments IsNot Nothing AndAlso arguments.Length = 1 Then
            Dim configurationArgument = If(arguments(0), String.Empty).Trim()
            ' The prefix is matched case-insensitively. Any other argument starting with / or - is
            ' rejected, while a bare path is accepted.
            If configurationArgument.StartsWith("/PROMPTS=", StringComparison.OrdinalIgnoreCase) Then
                configurationArgument = configurationArgument.Substring("/PROMPTS=".Length).Trim()
            ElseIf configurationArgument.StartsWith("/", StringComparison.Ordinal) OrElse configurationArgument.StartsWith("-", StringComparison.Ordinal) Then
                Throw New ArgumentException("Unbekannter Parameter. Erwartet wird /PROMPTS=""Dateipfad"" oder ein einzelner Dateipfad.")
            End If

            ' Quotes are trimmed after the prefix is removed, so both /PROMPTS="x" and "x" reduce
            ' to x. An argument made only of quotes or blanks ends up empty and is rejected.
            configurationArgument = configurationArgument.Trim(""""c).Trim()
            If configurationArgument.Length = 0 Then
                Throw New ArgumentException("Der übergebene Prompt-Pfad ist leer.")
            End If

            ' Relative paths are resolved against the application directory, not the current
            ' working directory.
            configurationFile = If(Path.IsPathRooted(configurationArgument),
                configurationArgument,
                Path.Combine(applicationDirectory, configurationArgument))

            If Directory.Exists(configurationFile) Then
                configurationFile = Path.Combine(configurationFile, "PROMPTS.CFG")
            End If
        End If

        ' Normalised to an absolute path, so the window title and all later reads and writes use
        ' the same full form.
        configurationFile = Path.GetFullPath(configurationFile)
        If Not File.Exists(configurationFile) Then
            Throw New FileNotFoundException("Die Prompt-Datei wurde nicht gefunden: " & configurationFile, configurationFile)
        End If

        Return configurationFile
    End Function

    ''' <summary>
    ''' Fills the standard correction role with a fixed template. It reaches the file only on the
    ''' next save.
    ''' </summary>
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Try
            TextSTDKorr.Text = "Du bist ein Textkorrekturassistent. Korrigiere ausschließlich Rechtschreibung, Grammatik und Zeichensetzung. Verändere weder den Inhalt noch den Stil des Textes. Gib ausschließlich den korrigierten Text aus, ohne Anmerkungen, Erklärungen oder Kommentare."
            Changed = True
        Catch ex As Exception

        End Try
    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        Try
            ' An empty creativity text leaves TextVerb untouched, yet Changed is still set below.
            Select Case ComboKreativ.Text
                Case ""

                Case Else
                    ' Any application text other than STANDARD, compared case-insensitively, gets
                    ' the medical variant. A creativity text matching none of the five labels
                    ' leaves TextVerb unchanged.
                    If ComboAnwendung.Text.ToUpper = "STANDARD" Then
                        Select Case ComboKreativ.Text.ToUpper
                            Case "KONSERVATIV"
                                TextVerb.Text = "Du bist ein Textkorrekturassistent. Korrigiere ausschließlich Rechtschreibung, Grammatik und Zeichensetzung. Ändere den Satzbau nur, wenn es unbedingt erforderlich ist, um sprachliche Fehler zu beheben. Verändere weder den Inhalt noch den Stil des Textes. Füge keine neuen Informationen hinzu. Gib ausschließlich den korrigierten Text aus."
                            Case "LEICHT KREATIVER"
                                TextVerb.Text = "Du bist ein Textkorrekturassistent. Korrigiere Rechtschreibung, Grammatik, Zeichensetzung und leichte sprachliche Unsauberkeiten. Formuliere Sätze nur dann vorsichtig um, wenn dadurch Lesbarkeit, Klarheit oder Satzbau verbessert werden. Der Inhalt und die Aussage müssen vollständig erhalten bleiben. Füge keine neuen Informationen hinzu. Gib ausschließlich den überarbeiteten Text aus."
                            Case "KREATIV"
                                TextVerb.Text = "Du bist ein Textkorrekturassistent mit kreativem Sprachstil. Korrigiere Rechtschreibung, Grammatik und Zeichensetzung und verbessere den Text sprachlich deutlich. Optimiere Formulierungen, Satzbau und Lesefluss, wenn dies der Verständlichkeit und Qualität dient. Der Inhalt muss vollständig erhalten bleiben. Füge keine neuen Informationen oder Erklärungen hinzu. Gib ausschließlich den überarbeiteten Text aus."
                            Case "IDEENREICH UND KREATIV"
                                TextVerb.Text = "Du bist ein Textkorrekturassistent mit ideenreichem und kreativem Sprachgefühl. Korrigiere den Text und verbessere ihn sprachlich umfassend. Formuliere Sätze freier um, optimiere Stil, Lesefluss, Klarheit und sprachliche Eleganz, solange Inhalt und Kernaussage unverändert bleiben. Füge keine neuen Informationen hinzu und erfinde keine Fakten. Gib ausschließlich den überarbeiteten Text aus."
                            Case "ERFINDERISCH"
                                TextVerb.Text = "Du bist ein Textkorrekturassistent mit erfinderischer Sprachkompetenz. Überarbeite den Text umfassend und formuliere ihn sprachlich neu, wenn dadurch Ausdruck, Klarheit, Struktur und Lesefluss deutlich verbessert werden. Nutze kreative und stilistisch starke Formulierungen, ohne den Inhalt oder die Aussage zu verändern. Füge keine neuen Fakten, keine Erklärungen und keine Kommentare hinzu. Gib ausschließlich den überarbeiteten Text aus."
                        End Select
                    Else
                        Select Case ComboKreativ.Text.ToUpper
                            Case "KONSERVATIV"
                                TextVerb.Text = "Du bist ein medizinischer Textkorrekturassistent. Korrigiere ausschließlich Rechtschreibung, Grammatik und Zeichensetzung. Ändere den Satzbau nur, wenn es unbedingt erforderlich ist, um sprachliche Fehler zu beheben. Verändere weder den fachlichen Inhalt noch den Stil des Textes. Füge keine neuen Informationen hinzu. Gib ausschließlich den korrigierten Text aus."
                            Case "LEICHT KREATIVER"
                                TextVerb.Text = "Du bist ein medizinischer Textkorrekturassistent. Korrigiere Rechtschreibung, Grammatik, Zeichensetzung und leichte sprachliche Unsauberkeiten. Formuliere Sätze nur dann vorsichtig um, wenn dadurch Lesbarkeit, Klarheit oder Satzbau verbessert werden. Der fachliche Inhalt und die Aussage müssen vollständig erhalten bleiben. Füge keine neuen Informationen hinzu. Gib ausschließlich den überarbeiteten Text aus."
                            Case "KREATIV"
                                TextVerb.Text = "Du bist ein medizinischer Textkorrekturassistent mit kreativem Sprachstil. Korrigiere Rechtschreibung, Grammatik und Zeichensetzung und verbessere den Text sprachlich deutlich. Optimiere Formulierungen, Satzbau und Lesefluss, wenn dies der Verständlichkeit und Qualität dient. Der fachliche Inhalt muss vollständig erhalten bleiben. Füge keine neuen Informationen oder Erklärungen hinzu. Gib ausschließlich den überarbeiteten Text aus."
                            Case "IDEENREICH UND KREATIV"
                                TextVerb.Text = "Du bist ein medizinischer Textkorrekturassistent mit ideenreichem und kreativem Sprachgefühl. Korrigiere den Text und verbessere ihn sprachlich umfassend. Formuliere Sätze freier um, optimiere Stil, Lesefluss, Klarheit und sprachliche Eleganz, solange der fachliche Inhalt und die Kernaussage unverändert bleiben. Füge keine neuen medizinischen Informationen hinzu und erfinde keine Fakten. Gib ausschließlich den überarbeiteten Text aus."
                            Case "ERFINDERISCH"
                                TextVerb.Text = "Du bist ein medizinischer Textkorrekturassistent mit erfinderischer Sprachkompetenz. Überarbeite den Text umfassend und formuliere ihn sprachlich neu, wenn dadurch Ausdruck, Klarheit, Struktur und Lesefluss deutlich verbessert werden. Nutze kreative und stilistisch starke Formulierungen, ohne den fachlichen Inhalt, die Aussage oder die medizinische Bedeutung zu verändern. Füge keine neuen Fakten, keine Erklärungen und keine Kommentare hinzu. Gib ausschließlich den überarbeiteten Text aus."
                        End Select
                    End If
            End Select
            Changed = True
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Maps the chosen label to its key and reloads TextVerb from the file.
    ''' </summary>
    Private Sub ComboKreativ_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComboKreativ.SelectedIndexChanged
        Try
            Select Case ComboKreativ.Text
                Case ""

                Case Else
                    ' Same label-to-key table as in SaveChanged. An unknown label falls back to
                    ' TEMP0.0D.
                    Select Case ComboKreativ.Text.ToUpper
                        Case "KONSERVATIV"
                            AKTKRBLOCK = "TEMP0.0D"
                        Case "LEICHT KREATIVER"
                            AKTKRBLOCK = "TEMP0.5D"
                        Case "KREATIV"
                            AKTKRBLOCK = "TEMP0.7D"
                        Case "IDEENREICH UND KREATIV"
                            AKTKRBLOCK = "TEMP1D"
                        Case "ERFINDERISCH"
                            AKTKRBLOCK = "TEMP15D"
                        Case Else
                            AKTKRBLOCK = "TEMP0.0D"
                    End Select
                    ' An edit of TextVerb not yet written by a LostFocus save is dropped here. Changed
                    ' stays as it is, so what the other two boxes show is still written on the next
                    ' save.
                    TextVerb.Text = ReadVBlock(AKTKRBLOCK)
            End Select
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Returns False when nothing was loaded or a write failed, and True when there was nothing to
    ''' write or every write succeeded. Callers rely on False to keep the form open.
    ''' </summary>
    Private Function SaveChanged() As Boolean
        If Not _configurationLoaded Then
            Return False
        End If

        Try
            If Changed Then
                ' The verb text and the standard correction role are written only when a
                ' creativity label is set. With an empty combo, neither is saved.
                Select Case ComboKreativ.Text
                    Case ""

                    Case Else
                        Select Case ComboKreativ.Text.ToUpper
                            Case "KONSERVATIV"
                                AKTKRBLOCK = "TEMP0.0D"
                            Case "LEICHT KREATIVER"
                                AKTKRBLOCK = "TEMP0.5D"
                            Case "KREATIV"
                                AKTKRBLOCK = "TEMP0.7D"
                            Case "IDEENREICH UND KREATIV"
                                AKTKRBLOCK = "TEMP1D"
                            Case "ERFINDERISCH"
                                AKTKRBLOCK = "TEMP15D"
                            Case Else
                                AKTKRBLOCK = "TEMP0.0D"
                        End Select

                        ' Stored under the key of the label showing now, so choosing a label and
                        ' then saving writes the box into that level's key.
                        SavePromptValue("HOTKEY_ID_VERB", AKTKRBLOCK, TextVerb.Text)
                        SavePromptValue("HOTKEY_ID_KORR", "ROLE", TextSTDKorr.Text)
                End Select
                ' Only the labels Sprache 1 and Sprache 2 have keys; any other text skips the
                ' language write.
                Select Case ComboLang.Text
                    Case ""

                    Case Else
                        Select Case ComboLang.Text.ToUpper
                            Case "SPRACHE 1"
                                SavePromptValue("HOTKEY_ID_LANG", "HOTKEY_ID_LANG1", TextLang.Text)
                            Case "SPRACHE 2"
                                SavePromptValue("HOTKEY_ID_LANG", "HOTKEY_ID_LANG2", TextLang.Text)
                        End Select
                End Select
                ' Reached only when every write succeeded. After an exception the flag stays True,
                ' so the next save writes all boxes again.
                Changed = False
            End If

            Return True
        Catch ex As Exception
            ' Reports the failure and returns False, which the Closing handler turns into a
            ' cancelled close.
            MessageBox.Show("Die Prompt-Datei konnte nicht gespeichert werden:" & Environment.NewLine & ex.Message, "Prompt-Konfiguration", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Turns a False result from SaveIni into an IOException, so the failure reaches the single
    ''' Catch in SaveChanged.
    ''' </summary>
    Private Sub SavePromptValue(section As String, key As String, value As String)
        If Not SaveIni(CFGFile, section, key, value) Then
            Throw New IOException("Bitte Schreibberechtigung und Verbindung zu dieser Datei prüfen: " & CFGFile)
        End If
    End Sub

    ''' <summary>
    ''' Returns the text stored in section HOTKEY_ID_VERB under the given key, with an empty string
    ''' as the default.
    ''' </summary>
    Public Function ReadVBlock(Creativity As String)
        Return ReadIni(CFGFile, "HOTKEY_ID_VERB", Creativity, "")
    End Function
    Private Sub TextVerb_KeyUp(sender As Object, e As KeyEventArgs) Handles TextVerb.KeyUp
        Changed = True
    End Sub

    Private Sub TextSTDKorr_KeyUp(sender As Object, e As KeyEventArgs) Handles TextSTDKorr.KeyUp
        Changed = True
    End Sub

    ''' <summary>
    ''' The result is ignored here because SaveChanged has already shown any error.
    ''' </summary>
    Private Sub TextVerb_LostFocus(sender As Object, e As EventArgs) Handles TextVerb.LostFocus
        SaveChanged()
    End Sub

    Private Sub TextSTDKorr_LostFocus(sender As Object, e As EventArgs) Handles TextSTDKorr.LostFocus
        SaveChanged()
    End Sub

    ''' <summary>
    ''' If the save fails, the close is cancelled so unsaved text stays on screen. The window size
    ''' is stored only after a successful save.
    ''' </summary>
    Private Sub AIPROMPTSCFGFRM_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        If _configurationLoaded Then
            If Not SaveChanged() Then
                e.Cancel = True
                Return
            End If
            SaveWinsizeReg(Me, "AI-PROMPTSCFG")
        End If
    End Sub

    Private Sub AIPROMPTSCFGFRM_SizeChanged(sender As Object, e As EventArgs) Handles Me.SizeChanged
        ' Pins the height to 603 on every resize, while the width stays free.
        Height = 603
    End Sub

    ''' <summary>
    ''' Saves first and stays open on failure. Close then raises Closing, which calls SaveChanged
    ''' again; because Changed is already False, that call returns True without writing.
    ''' </summary>
    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click
        Try
            If Not SaveChanged() Then
                Return
            End If
            Close()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Fills TextLang with the template for the chosen language slot. The placeholders {LANGUAGE1}
    ''' and {LANGUAGE2} are stored as literal text.
    ''' </summary>
    Private Sub Button4_Click(sender As Object, e As EventArgs) Handles Button4.Click
        Select Case ComboLang.Text
            Case ""

            Case Else
                Select Case ComboLang.Text.ToUpper
                    Case "SPRACHE 1"
                        ' As with Button2, any application other than STANDARD gets the medical
                        ' wording.
                        If ComboAnwendung.Text.ToUpper = "STANDARD" Then
                            TextLang.Text = "Du bist ein Übersetzungsassistent. Übersetze den folgenden Text in {LANGUAGE1}. Gib ausschließlich die übersetzte Fassung aus. Füge keine zusätzlichen Anmerkungen, Erklärungen oder Kommentare hinzu."
                        Else
                            TextLang.Text = "Du bist ein medizinischer Übersetzungsassistent. Übersetze den folgenden Text in {LANGUAGE1}. Achte auf eine fachlich korrekte und präzise Übersetzung medizinischer Begriffe und erhalte den Inhalt vollständig unverändert. Gib ausschließlich die Übersetzung aus, ohne Anmerkungen, Erklärungen oder Kommentare."
                        End If
                    Case "SPRACHE 2"
                        If ComboAnwendung.Text.ToUpper = "STANDARD" Then
                            TextLang.Text = "Du bist ein Übersetzungsassistent. Übersetze den folgenden Text in {LANGUAGE2}. Gib ausschließlich die übersetzte Fassung aus. Füge keine zusätzlichen Anmerkungen, Erklärungen oder Kommentare hinzu."
                        Else
                            TextLang.Text = "Du bist ein medizinischer Übersetzungsassistent. Übersetze den folgenden Text in {LANGUAGE2}. Achte auf eine fachlich korrekte und präzise Übersetzung medizinischer Begriffe und erhalte den Inhalt vollständig unverändert. Gib ausschließlich die Übersetzung aus, ohne Anmerkungen, Erklärungen oder Kommentare."
                        End If
                End Select
                ' Set for any non-empty language text, even one that matched neither label.
                Changed = True
        End Select
    End Sub

    ''' <summary>
    ''' Loads the stored prompt for the chosen language slot. Texts other than the two labels leave
    ''' TextLang as it was.
    ''' </summary>
    Private Sub ComboLang_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComboLang.SelectedIndexChanged
        Select Case ComboLang.Text
            Case ""

            Case Else
                Select Case ComboLang.Text.ToUpper
                    Case "SPRACHE 1"
                        TextLang.Text = ReadIni(CFGFile, "HOTKEY_ID_LANG", "HOTKEY_ID_LANG1", "")
                    Case "SPRACHE 2"
                        TextLang.Text = ReadIni(CFGFile, "HOTKEY_ID_LANG", "HOTKEY_ID_LANG2", "")
                End Select
                ' Like the creativity combo, switching language reloads TextLang from the file and
                ' drops its unsaved edit, while Changed keeps the other boxes' text for the next save.
        End Select
    End Sub

    ''' <summary>
    ''' Saves all boxes when TextLang loses focus, the same as the other two boxes do.
    ''' </summary>
    Private Sub TextLang_LostFocus(sender As Object, e As EventArgs) Handles TextLang.LostFocus
        SaveChanged()
    End Sub

    Private Sub TextLang_KeyUp(sender As Object, e As KeyEventArgs) Handles TextLang.KeyUp
        Changed = True
    End Sub
End Class
