' Drives the AI-HOTKEY settings dialog, the key-learning dialog, the transcript rules form and the
' dictation history form through their own controls on the UI thread, then checks the values they
' write to the user settings, the registry and the rules file. Dialogs the program opens itself
' are handled by a watch callback, which gets each form and returns False for any form it does not
' handle. Each test builds a fresh fixture, and everything it asserts is read back only after the
' dialog has closed.
Imports System.Drawing
Imports System.Reflection
Imports System.Windows.Forms
Imports AI_Hotkey
Imports NAudio.Wave

' AI-HOTKEY (004): the settings dialog and the forms it opens (helpers in AIHotkeyTests.vb).
<Collection("WinForms")>
Public Class AIHotkeySettingsTests

    ''' <summary>
    ''' Feeds a key to a form without real keyboard input, through the same protected ProcessCmdKey
    ''' path that Windows Forms uses for a command key.
    ''' </summary>
    Private Shared Sub LearnKey(dialog As Form, key As Keys)
        Dim message As New Message()
        ' The empty Message is enough because only the key data is checked here; reflection is
        ' needed because ProcessCmdKey is not public.
        dialog.GetType().GetMethod("ProcessCmdKey", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(dialog, New Object() {message, key})
    End Sub

    <Fact>
    Public Sub SettingsDialog_WritesEachKindOfSettingAndAIHotkeyUsesIt()
        RunUi(Sub()
                  Using fixture As New AIHotkeyFixture(), frame = fixture.StartFrame()
                      ' Any form other than the settings dialog is passed over, so only the
                      ' settings dialog gets these values and the OK click.
                      Using watch As New AIHotkeyDialogWatch(Function(form)
                                                                 Dim dialog = TryCast(form, AIHotkeyCFG)
                                                                 If dialog Is Nothing Then Return False
                                                                 ' FindIndex gives -1 when no model has the section
                                                                 ' "Second", which clears the selection and makes the
                                                                 ' MODEL check below fail.
                                                                 dialog.TextModelCombo.SelectedIndex = dialog.TextModelCombo.Items.Cast(Of BeltaNor.LMModelDefinition).ToList().FindIndex(Function(model) model.SectionName = "Second")
                                                                 dialog.TranscriptModelCombo.SelectedIndex = 1
                                                                 dialog.CreativityCombo.SelectedIndex = 4
                                                                 dialog.Language1Combo.Text = "Spanisch"
                                                                 dialog.Key1TextBox.Text = "Q"
                                                                 dialog.TooltipCheckBox.Checked = True
                                                                 dialog.PopColorButton.BackColor = Color.FromArgb(1, 2, 3)
                                                                 dialog.OK_Button.PerformClick()
                                                                 Return True
                                                             End Function)
                          ' The test relies on the frame opening the settings dialog for this
                          ' message with 3000; the callback above fills the dialog and closes it
                          ' before the checks run.
                          frame.Send(MainFrm.CUSTOM_MESSAGE, 3000)
                      End Using
                      Assert.Equal("Second", fixture.Setting("MODEL"))
                      Assert.Equal("Whisper", fixture.Setting("TRANSKRIPTMODEL"))
                      ' Creativity entry 4 is expected to be stored as the text "1.5D" and read
                      ' back as the decimal 1.5.
                      Assert.Equal("1.5D", fixture.Setting("TEMPERATUR"))
                      Assert.Equal("1", fixture.Setting("TOOLTIP"))
                      Assert.Equal("1;2;3", fixture.Setting("POPCOLOR"))
                      Assert.Equal("Spanisch", AIHotkeyMod.Language1)
                      Assert.Equal(1.5D, AIHotkeyMod.StartTemp)
                      Assert.Equal("Second", AIHotkeyMod.TextModelname)
                      Assert.True(AIHotkeyMod.ShowTooltip)
                      ' The learned key "Q" appears in the tray tooltip as the Ctrl-Shift-Q
                      ' hotkey.
                      Assert.StartsWith("AI-Hotkey (Strg-Shift-Q", frame.NotifyIcon1.Text)

                      ' Read back on the next opening; Cancel writes nothing.
                      Dim shown As AIHotkeyCFG = Nothing
                      ' The second opening must show the values saved by the first, and it changes
                      ' a language only to show that Cancel discards the change.
                      Using watch As New AIHotkeyDialogWatch(Function(form)
                                                                 shown = TryCast(form, AIHotkeyCFG)
                                                                 If shown Is Nothing Then Return False
                                                                 Assert.Equal("Second", DirectCast(shown.TextModelCombo.SelectedItem, BeltaNor.LMModelDefinition).SectionName)
                                                                 Assert.Equal(4, shown.CreativityCombo.SelectedIndex)
                                                                 Assert.Equal("Q", shown.Key1TextBox.Text)
                                                                 Assert.Equal(Color.FromArgb(1, 2, 3).ToArgb(), shown.PopColorButton.BackColor.ToArgb())
                                                                 shown.Language1Combo.Text = "Russisch"
                                                                 shown.Cancel_Button.PerformClick()
                                                                 Return True
                                                             End Function)
                          frame.Send(MainFrm.CUSTOM_MESSAGE, 3000)
                      End Using
                      ' This proves the callback ran at all; without it, the LANGUAGE1 check alone
                      ' would also pass if no dialog had opened.
                      Assert.NotNull(shown)
                      Assert.Equal("Spanisch", fixture.Setting("LANGUAGE1"))
                  End Using
              End Sub)
    End Sub

    <Fact>
    Public Sub SettingsDialog_LearnsTheRecordingKeyAndWritesStartWithWindows()
        RunUi(Sub()
                  ' Only the key-learning dialog is answered, with Ctrl+F9; the settings dialog is
                  ' created directly below, so the watch never sees it.
                  Using fixture As New AIHotkeyFixture(), watch As New AIHotkeyDialogWatch(Function(form)
                                                                                               If Not TypeOf form Is HotkeyLearnDialog Then Return False
                                                                                               LearnKey(form, Keys.Control Or Keys.F9)
                                                                                               Return True
                                                                                           End Function)
                      AIHotkeyMod.ConfigForIXDELIX = False
                      Const runKey As String = "HKEY_CURRENT_USER\SOFTWARE\Microsoft\Windows\CurrentVersion\Run"
                      ' Enabling and then disabling checks both the Run value written with the
                      ' quoted executable path and its later emptying.
                      For Each startWithWindows In {True, False}
                          Using dialog As New AIHotkeyCFG()
                              dialog.Show()
                              dialog.StartWindowsCheckBox.Checked = startWithWindows
                              ' The key is learned only in the first pass, so the KEYTRANSKRIPT
                              ' check after the loop also shows that the second OK keeps it.
                              If startWithWindows Then dialog.LearnHotkeyButton.PerformClick()
                              dialog.OK_Button.PerformClick()
                          End Using
                          Assert.Equal(If(startWithWindows, "1", "0"), fixture.Setting("StartWindows"))
                          Assert.Equal(If(startWithWindows, """" & Application.ExecutablePath & """", ""), Microsoft.Win32.Registry.GetValue(runKey, "AI-Hotkey", Nothing))
                      Next
                      Assert.Equal("CTRL+F9", fixture.Setting("KEYTRANSKRIPT"))
                  End Using
              End Sub)
    End Sub

    <Fact>
    Public Sub RulesForm_SavesAndLoadsTheRules()
        RunUi(Sub()
                  Using fixture As New AIHotkeyFixture(), watch As New AIHotkeyDialogWatch()
                      Dim rules As New BeltaNor.TranscriptRuleDocument()
                      ' With Tolerance 1, the spelling one letter off is still recognised, which
                      ' the test button then shows by replacing it.
                      rules.Rules.Add(New BeltaNor.TranscriptRule With {.Patterns = "Rehabilitant", .Replacement = "Rehabilitand", .Tolerance = 1})
                      BeltaNor.TranscriptRuleStore.Save(AIHotkeyMod.TranscriptRulesFile, rules)
                      Using form As New TranscriptRulesForm(AIHotkeyMod.TranscriptRulesFile, fixture.Root, "tester", True)
                          form.Show()
                          Assert.Equal("Rehabilitant", form.RulesGrid.Rows(0).Cells(form.PatternColumn.Index).Value)
                          form.TestInputTextBox.Text = "Der Rehabilitant kommt."
                          form.TestButton.PerformClick()
                          Assert.Equal("Der Rehabilitand kommt.", form.TestOutputTextBox.Text)
                          ' The cells follow the grid's column order; the key sequence
                          ' "STRG+PLUS+S" is meant to be refused on saving.
                          form.RulesGrid.Rows.Add(True, "Programm starten", "Rechner öffnen", "/usr/bin/xcalc", "-rv", False, "0", "Rechner")
                          form.RulesGrid.Rows.Add(True, "Tastenfolge senden", "Speichern", "STRG+PLUS+S", "", False, "0", "")
                          ' A refused save leaves the rules file as it was and records the error
                          ' caption in the watch.
                          form.SaveButton.PerformClick()
                          Assert.Equal("Korrekturregeln konnten nicht gespeichert werden", watch.Texts.Last())
                          ' After the refused sequence is corrected in the third row, the same
                          ' save succeeds.
                          form.RulesGrid.Rows(2).Cells(form.ResultColumn.Index).Value = "STRG+S;{WAIT};ENTER"
                          form.SaveButton.PerformClick()
                          Assert.Equal("Korrekturregeln", watch.Texts.Last())
                      End Using
                      Dim saved = BeltaNor.TranscriptRuleStore.Load(AIHotkeyMod.TranscriptRulesFile).Rules
                      ' The saved rules must keep the grid order: the loaded rule first, then the
                      ' two added rows.
                      Assert.Equal({BeltaNor.TranscriptRuleAction.TextReplacement, BeltaNor.TranscriptRuleAction.StartProgram, BeltaNor.TranscriptRuleAction.SendKeySequence}, saved.Select(Function(rule) rule.Action).ToArray())
                      Assert.Equal(1, saved(0).Tolerance)
                      Assert.Equal("-rv", saved(1).Arguments)
                      Assert.Equal("STRG+S;{WAIT};ENTER", saved(2).Replacement)
                  End Using
              End Sub)
    End Sub

    <Fact>
    Public Sub DictationHistory_ReplaysARecordingAndForgetsADeletedOne()
        RunUi(Sub()
                  Using fixture As New AIHotkeyFixture()
                      Dim store As New BeltaNor.DictationCacheStore(fixture.UserIni)
                      ' Two cache entries are created: entry 1 gets 16000 samples and entry 2 gets
                      ' 32000, at 16000 Hz.
                      Dim entries = Enumerable.Range(1, 2).Select(Function(index)
                                                                       Dim entry = store.CreateEntry("Diktat", "Whisper", "", "")
                                                                       Using writer As New WaveFileWriter(entry.AudioFilePath, New WaveFormat(16000, 16, 1))
                                                                           ' A sine wave with amplitude 8000 stays inside the
                                                                           ' Short range; index 2 gives 32000 / 16000 = 2.0
                                                                           ' seconds of audio.
                                                                           Dim samples = Enumerable.Range(0, 16000 * index).Select(Function(sample) CShort(Math.Sin(sample / 8.0) * 8000)).ToArray()
                                                                           writer.WriteSamples(samples, 0, samples.Length)
                                                                       End Using
                                                                       entry.Status = "Aufgenommen"
                                                                       store.Save(entry)
                                                                       Return entry
                                                                   End Function).ToList()
                      Using form As New DictationHistoryForm()
                          form.Configure(fixture.UserIni, fixture.ModelIni, AIHotkeyMod.TranscriptRulesFile, fixture.Root, "Deutsch", "Englisch", "Whisper", "Text")
                          form.Show()
                          ' The grid fills asynchronously, so the test pumps messages until both
                          ' rows appear instead of checking at once.
                          Pump(Function() form.EntriesGrid.Rows.Count = 2)
                          form.ReplayButton.PerformClick()
                          Pump(Function() form.ResultTextBox.Text.Length > 0)
                          ' The 2.0-second length and the status of the second entry show that the
                          ' replay used the second recording.
                          Assert.StartsWith("Aufnahme von 2,0 Sekunden", form.ResultTextBox.Text)
                          Assert.Equal("Erfolgreich", store.Load(entries(1).Id).Status)
                          ' Deleting the first entry's folder on disk must remove that entry from
                          ' the list after a refresh.
                          Directory.Delete(Path.GetDirectoryName(entries(0).AudioFilePath), True)
                          form.RefreshButton.PerformClick()
                          Assert.Equal(1, form.EntriesGrid.Rows.Count)
                      End Using
                      ' The cache scope folder lies outside what the test deletes above, so it is
                      ' removed here.
                      Directory.Delete(store.ScopeDirectory, True)
                  End Using
              End Sub)
    End Sub
End Class
