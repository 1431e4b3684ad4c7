' Settings form for the RUN section of the STDINIFILE ini. ReadSettings runs each time the form
' becomes visible: it loads the LMASPI model catalog into the two model combos and loads every
' other setting into its control. OK_Button_Click writes the same keys back. KeyBoxes, Flags and
' ColorButtons map ini keys to controls, so reading and writing use the same names. The test,
' hotkey, rules and history buttons open modal dialogs. Each dialog gets the current, unsaved
' combo and label values.
Imports BeltaNor

Namespace AI_Hotkey
Public Class AIHotkeyCFG
    ''' <summary>
    ''' Stored exactly as written to the ini, and the array index equals the CreativityCombo index.
    ''' Reading matches text exactly, so "0.7D" selects index 2, while "0.7" gives -1 and leaves the
    ''' combo without a selection.
    ''' </summary>
    Private ReadOnly CreativityValues As String() = {"0.0D", "0.5D", "0.7D", "1D", "1.5D"}
    ''' <summary>
    ''' The entries offered in both language combos. They are added only while a combo is still
    ''' empty.
    ''' </summary>
    Private ReadOnly Sprachen As String() = {"Deutsch", "Englisch", "Französisch", "Spanisch", "Italienisch", "Niederländisch", "Polnisch", "Portugiesisch", "Rumänisch", "Bulgarisch", "Griechisch", "Kroatisch", "Serbisch", "Bosnisch", "Albanisch", "Türkisch", "Ukrainisch", "Russisch", "Tschechisch", "Ungarisch", "Arabisch", "Persisch", "Paschtu", "Hindi", "Chinesisch", "Vietnamesisch"}

    ''' <summary>
    ''' Index 0 to 5 maps to the ini keys KEY1 to KEY6. The loops in ReadSettings and
    ''' OK_Button_Click rely on exactly six boxes.
    ''' </summary>
    Private Function KeyBoxes() As TextBox()
        Return {Key1TextBox, Key2TextBox, Key3TextBox, Key4TextBox, Key5TextBox, Key6TextBox}
    End Function

    ''' <summary>
    ''' Ini key to checkbox. Values are read as either True/False or a number, and always written as
    ''' "1" or "0".
    ''' </summary>
    Private Function Flags() As Dictionary(Of String, CheckBox)
        Return New Dictionary(Of String, CheckBox) From {{"TOOLTIP", TooltipCheckBox}, {"AUTOCLIPBOARD", AutoClipboardCheckBox}, {"DIREKTTOAPP", DirectToAppCheckBox},
                                                         {"TRANSKRIPTUB", TranslateDictationCheckBox}, {"CHVERBEXT", ImprovePromptCheckBox}, {"StartWindows", StartWindowsCheckBox}}
    End Function

    ' Ohne Eintrag gelten die Farben, die die Antwortfenster selbst mitbringen.
    Private ReadOnly PopDefaults As New Dictionary(Of String, Color) From {{"POPCOLOR", Color.FromArgb(40, 40, 43)}, {"POPCOLORTXT", Color.PowderBlue}, {"POPCOLORLINE", Color.FromArgb(60, 60, 64)}}

    ''' <summary>
    ''' The keys must match those of PopDefaults, because ReadSettings looks each button key up
    ''' there when the ini value is empty.
    ''' </summary>
    Private Function ColorButtons() As Dictionary(Of String, Button)
        Return New Dictionary(Of String, Button) From {{"POPCOLOR", PopColorButton}, {"POPCOLORTXT", PopTextColorButton}, {"POPCOLORLINE", PopLineColorButton}}
    End Function

    ''' <summary>
    ''' The value is trimmed, so a value of only spaces counts as empty.
    ''' </summary>
    Private Shared Function ReadSetting(key As String) As String
        Return IniFile.ReadIni(AIHotkeyMod.STDINIFILE, "RUN", key).Trim()
    End Function

    Private Shared Sub WriteSetting(key As String, value As String)
        IniFile.SaveIni(AIHotkeyMod.STDINIFILE, "RUN", key, value)
    End Sub

    ' Ein Standardformular wird nach OK/Abbrechen nur verborgen: die Werte bei jedem Anzeigen neu lesen.
    Private Sub AIHotkeyCFG_VisibleChanged(sender As Object, e As EventArgs) Handles Me.VisibleChanged
        ' VisibleChanged also fires on hiding, and this check keeps a hide from reloading the
        ' values.
        If Visible Then ReadSettings()
    End Sub

    Private Sub ReadSettings()
        ' Only catalog loading is guarded. A failure is shown as a message, and the remaining
        ' settings below are still read.
        Try
            Dim catalog = New LMModelConfigurationService().Load(AIHotkeyMod.LMASPIFile)
            TextModelCombo.Items.Clear()
            TextModelCombo.Items.AddRange(catalog.EnabledTextModels().ToArray())
            ' MODEL holds a section name, as written by OK_Button_Click, and is resolved back to a
            ' catalog entry here.
            TextModelCombo.SelectedItem = catalog.ResolveTextModel(ReadSetting("MODEL"))
            TranscriptModelCombo.Items.Clear()
            ' Index 0 is a plain string, not an LMModelDefinition, so
            ' SelectedTranscriptionReference turns it into "" and the test button ignores it.
            TranscriptModelCombo.Items.Add("(keine Transkription)")
            TranscriptModelCombo.Items.AddRange(catalog.SelectableTranscriptionModels(False).ToArray())
            Dim transcriptionModel = catalog.ResolveTranscriptionModel(ReadSetting("TRANSKRIPTMODEL"), False)
            ' A model that resolves to Nothing selects the placeholder. A resolved model missing
            ' from the list gives IndexOf -1, which means no selection.
            TranscriptModelCombo.SelectedIndex = If(transcriptionModel Is Nothing, 0, TranscriptModelCombo.Items.IndexOf(transcriptionModel))
        Catch ex As Exception
            AIHotkeyMod.ShowMessageBox("Die Modelle der LMASPI.INI konnten nicht gelesen werden:" & Environment.NewLine & ex.Message)
        End Try

        CreativityCombo.SelectedIndex = Array.IndexOf(CreativityValues, ReadSetting("TEMPERATUR"))
        For Each combo In {Language1Combo, Language2Combo}
            If combo.Items.Count = 0 Then combo.Items.AddRange(Sprachen)
        Next
        Language1Combo.Text = ReadSetting("LANGUAGE1")
        Language2Combo.Text = ReadSetting("LANGUAGE2")
        For index = 0 To 5
            KeyBoxes()(index).Text = ReadSetting("KEY" & (index + 1).ToString())
        Next
        KeyTranscriptLabel.Text = ReadSetting("KEYTRANSKRIPT")
        For Each flag In Flags()
            Dim parsed As Boolean
            ' "True" parses directly. "1" fails TryParse, and Val gives 1, so the box is checked.
            ' "" gives Val 0, so it is unchecked.
            flag.Value.Checked = If(Boolean.TryParse(ReadSetting(flag.Key), parsed), parsed, Val(ReadSetting(flag.Key)) <> 0)
        Next
        ' When disabled, OK skips registering or unregistering the app, but the flag loop still
        ' writes the StartWindows value.
        StartWindowsCheckBox.Enabled = Not AIHotkeyMod.ConfigForIXDELIX
        For Each colorButton In ColorButtons()
            ' An empty key falls back to PopDefaults. OK writes the value back as "R;G;B".
            colorButton.Value.BackColor = If(ReadSetting(colorButton.Key) = "", PopDefaults(colorButton.Key), TranslateColorString(ReadSetting(colorButton.Key)))
        Next
    End Sub

    Private Sub OK_Button_Click(sender As Object, e As EventArgs) Handles OK_Button.Click
        Dim textModel = TryCast(TextModelCombo.SelectedItem, LMModelDefinition)
        ' Without a text model nothing is written and the form stays open.
        If textModel Is Nothing Then
            AIHotkeyMod.ShowMessageBox("Bitte ein freigegebenes Textmodell auswählen.")
            Return
        End If
        WriteSetting("MODEL", textModel.SectionName)
        WriteSetting("TRANSKRIPTMODEL", SelectedTranscriptionReference())
        ' With no selection the stored TEMPERATUR stays untouched, which also keeps a value that
        ' did not match CreativityValues.
        If CreativityCombo.SelectedIndex >= 0 Then WriteSetting("TEMPERATUR", CreativityValues(CreativityCombo.SelectedIndex))
        WriteSetting("LANGUAGE1", Language1Combo.Text.Trim())
        WriteSetting("LANGUAGE2", Language2Combo.Text.Trim())
        For index = 0 To 5
            WriteSetting("KEY" & (index + 1).ToString(), KeyBoxes()(index).Text.Trim())
        Next
        WriteSetting("KEYTRANSKRIPT", KeyTranscriptLabel.Text)
        ' This compares with the stored value before the flag loop below overwrites it, so
        ' registration changes only when the checkbox differs from the saved state.
        If StartWindowsCheckBox.Enabled AndAlso StartWindowsCheckBox.Checked <> (Val(ReadSetting("StartWindows")) <> 0) Then
            If StartWindowsCheckBox.Checked Then AIHotkeyMod.RegisterApp() Else AIHotkeyMod.UnRegisterApp()
        End If
        For Each flag In Flags()
            WriteSetting(flag.Key, If(flag.Value.Checked, "1", "0"))
        Next
        For Each colorButton In ColorButtons()
            ' For example, the default background RGB(40,40,43) is written as "40;40;43". Alpha is
            ' not saved.
            WriteSetting(colorButton.Key, colorButton.Value.BackColor.R & ";" & colorButton.Value.BackColor.G & ";" & colorButton.Value.BackColor.B)
        Next
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(sender As Object, e As EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

    ''' <summary>
    ''' Gives "" for the placeholder or when nothing is selected. Otherwise it gives the section
    ''' name, the same form stored under TRANSKRIPTMODEL.
    ''' </summary>
    Private Function SelectedTranscriptionReference() As String
        Dim model = TryCast(TranscriptModelCombo.SelectedItem, LMModelDefinition)
        Return If(model Is Nothing, String.Empty, model.SectionName)
    End Function

    Private Sub ColorButton_Click(sender As Object, e As EventArgs) Handles PopColorButton.Click, PopTextColorButton.Click, PopLineColorButton.Click
        ' The button's BackColor holds the chosen colour until OK saves it.
        Dim colorButton = DirectCast(sender, Button)
        ColorDialog1.Color = colorButton.BackColor
        If ColorDialog1.ShowDialog(Me) = DialogResult.OK Then colorButton.BackColor = ColorDialog1.Color
    End Sub

    Private Sub ColorButton_BackColorChanged(sender As Object, e As EventArgs) Handles PopColorButton.BackColorChanged, PopTextColorButton.BackColorChanged, PopLineColorButton.BackColorChanged
        Dim colorButton = DirectCast(sender, Button)
        ' GetBrightness is HSL lightness from 0 to 1. The default RGB(40,40,43) gives about 0.16
        ' and so gets PowderBlue text, while a light colour gets black.
        colorButton.ForeColor = If(colorButton.BackColor.GetBrightness() > 0.5F, Color.Black, Color.PowderBlue)
    End Sub

    Private Sub TestTextModelButton_Click(sender As Object, e As EventArgs) Handles TestTextModelButton.Click
        Dim model = TryCast(TextModelCombo.SelectedItem, LMModelDefinition)
        If model Is Nothing Then Return
        Using test As New ModelConnectionForm(model, AIHotkeyMod.LMASPIFile, ModelConnectionForm.CreativityTemperature(CreativityCombo.SelectedIndex), CreativityCombo.Text)
            test.ShowDialog(Me)
        End Using
    End Sub

    Private Sub TestTranscriptModelButton_Click(sender As Object, e As EventArgs) Handles TestTranscriptModelButton.Click
        Dim model = TryCast(TranscriptModelCombo.SelectedItem, LMModelDefinition)
        If model Is Nothing Then Return
        ' A transcription test has no temperature, so it passes Nothing and an empty label.
        Using test As New ModelConnectionForm(model, AIHotkeyMod.LMASPIFile, Nothing, String.Empty)
            test.ShowDialog(Me)
        End Using
    End Sub

    Private Sub LearnHotkeyButton_Click(sender As Object, e As EventArgs) Handles LearnHotkeyButton.Click
        Using learn As New HotkeyLearnDialog(KeyTranscriptLabel.Text)
            ' Only OK updates the label. The ini changes only when this form's OK is pressed.
            If learn.ShowDialog(Me) = DialogResult.OK Then KeyTranscriptLabel.Text = learn.SelectedHotkey.DisplayText
        End Using
    End Sub

    Private Sub RulesButton_Click(sender As Object, e As EventArgs) Handles RulesButton.Click
        Using rules As New TranscriptRulesForm(AIHotkeyMod.TranscriptRulesFile, AIHotkeyMod.MCPATH, AIHotkeyMod.UserName, AIHotkeyMod.ConfigForIXDELIX)
            ' The callback creates a new LMModelClient for each connection test.
            rules.ConfigureRecognition(New SpeechRuleRecognitionContext(AIHotkeyMod.STDINIFILE, AIHotkeyMod.LMASPIFile, SelectedTranscriptionReference(), KeyTranscriptLabel.Text,
                                                                        Function(model, cancellation) New LMModelClient().TestConnectionAsync(model, cancellation)))
            rules.ShowDialog(Me)
        End Using
    End Sub

    Private Sub HistoryButton_Click(sender As Object, e As EventArgs) Handles HistoryButton.Click
        ' With no text model selected, "" is passed as the text profile.
        Dim textModel = TryCast(TextModelCombo.SelectedItem, LMModelDefinition)
        Using history As New DictationHistoryForm()
            history.Configure(AIHotkeyMod.STDINIFILE, AIHotkeyMod.LMASPIFile, AIHotkeyMod.TranscriptRulesFile, AIHotkeyMod.MCPATH,
                              Language2Combo.Text.Trim(), Language1Combo.Text.Trim(), SelectedTranscriptionReference(), If(textModel Is Nothing, String.Empty, textModel.SectionName))
            history.ShowDialog(Me)
        End Using
    End Sub
End Class
End Namespace
