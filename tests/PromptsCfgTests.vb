' 001_AIPROMPTSCFG: the prompt editor's jobs through its own form, started as AI-BAR starts it
' (/PROMPTS="file"), and the INI rules its ReadINIAndRegMod functions rest on.
Imports System.Collections.ObjectModel
Imports System.Drawing
Imports System.Reflection
Imports System.Text
Imports System.Windows.Forms
Imports Microsoft.VisualBasic.ApplicationServices
Imports AI_PROMPTSCFG

Public Class PromptsCfgTests
    Implements IDisposable

    Private Shared ReadOnly Ansi As Encoding = Encoding.GetEncoding(1252)
    ''' <summary>
    ''' Reflection into the editor's assembly reaches its non-public types and members.
    ''' </summary>
    Private Shared ReadOnly Part As Assembly = GetType(AIPROMPTSCFGFRM).Assembly
    Private ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "promptscfg-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(Dir)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' ExitCode is process-wide and one test sets it to 1, so it is put back for the tests that
        ' follow.
        Environment.ExitCode = 0
        Directory.Delete(Dir, True)
    End Sub

    Private Function PromptFile(ParamArray lines As String()) As String
        ' Always the same file name in the test folder, so a later call overwrites the file in
        ' place.
        Dim file As String = Path.Combine(Dir, "AI-PROMPTS.CFG")
        System.IO.File.WriteAllLines(file, lines, Ansi)
        Return file
    End Function

    ''' <summary>Shows the form with /PROMPTS="file" as its command line.</summary>
    Private Shared Function Start(file As String) As AIPROMPTSCFGFRM
        ' My.Application of the editor's assembly is fetched by reflection, and its
        ' InternalCommandLine is set before the form is created and shown.
        Dim app As Object = Part.GetType("AI_PROMPTSCFG.My.MyProject").GetProperty("Application", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing)
        GetType(ConsoleApplicationBase).GetProperty("InternalCommandLine", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(app, New ReadOnlyCollection(Of String)({"/PROMPTS=""" & file & """"}))
        Dim form As New AIPROMPTSCFGFRM()
        form.Show()
        Return form
    End Function

    Private Shared Sub Click(form As Form, button As String)
        ' Only top-level controls are looked up by name; the cast throws if the control isn't a
        ' Button.
        CType(form.Controls(button), Button).PerformClick()
    End Sub

    ''' <summary>Sets the text as typing does, key release included.</summary>
    Private Shared Sub TypeInto(box As Control, text As String)
        box.Text = text
        ' Setting Text raises no key events, so the protected OnKeyUp is called to run the box's
        ' KeyUp handling.
        GetType(Control).GetMethod("OnKeyUp", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(box, {New KeyEventArgs(Keys.A)})
    End Sub

    ''' <summary>Closes each message box the form opens, as its user does.</summary>
    Private Shared Function AnswerMessages() As Timer
        ' Every 100 ms, each open form other than the editor is closed; the caller's Using
        ' disposes the timer, which stops it.
        Dim timer As New Timer With {.Interval = 100}
        AddHandler timer.Tick, Sub()
                                   For Each open As Form In Application.OpenForms.Cast(Of Form)().ToList()
                                       If TypeOf open IsNot AIPROMPTSCFGFRM Then open.Close()
                                   Next
                               End Sub
        timer.Start()
        Return timer
    End Function

    Private Shared Function ReadIni(file As String, section As String, key As String) As String
        Return Part.GetType("AI_PROMPTSCFG.ReadINIAndRegMod").GetMethod("ReadIni").Invoke(Nothing, {file, section, key, ""})
    End Function

    Private Shared Function SaveIni(file As String, section As String, key As String, value As String) As Boolean
        ' The Boolean result comes back as Object from Invoke and is converted on return.
        Return Part.GetType("AI_PROMPTSCFG.ReadINIAndRegMod").GetMethod("SaveIni").Invoke(Nothing, {file, section, key, value})
    End Function

    <Fact>
    Public Sub CorrectionPromptIsLoadedEditedAndSavedOnOk()
        ' The section is lower-case and the key has spaces around "=", yet the text is loaded into
        ' the box.
        Dim file As String = PromptFile("[hotkey_id_korr]", "role = Korrigiere.")
        Dim form As AIPROMPTSCFGFRM = Start(file)
        Assert.Equal("Korrigiere.", form.Controls("TextSTDKorr").Text)
        TypeInto(form.Controls("TextSTDKorr"), "Korrigiere knapp.")
        Click(form, "Button3")
        ' Button3 saves and then closes the form.
        Assert.True(form.IsDisposed)
        Assert.Equal("Korrigiere knapp.", ReadIni(file, "HOTKEY_ID_KORR", "ROLE"))
        Assert.Equal(0, Environment.ExitCode)
    End Sub

    <Fact>
    Public Sub ImprovementPromptFollowsTheLevelAndTakesThePresetOfTheField()
        Dim file As String = PromptFile("[HOTKEY_ID_VERB]", "TEMP0.0D=konservativ", "TEMP0.7D=kreativ")
        Dim form As AIPROMPTSCFGFRM = Start(file)
        Dim verb As Control = form.Controls("TextVerb")
        ' At start the box shows the TEMP0.0D text.
        Assert.Equal("konservativ", verb.Text)
        form.Controls("ComboKreativ").Text = "Kreativ"
        ' Choosing "Kreativ" shows the TEMP0.7D text.
        Assert.Equal("kreativ", verb.Text)
        form.Controls("ComboAnwendung").Text = "Standard"
        Click(form, "Button2")
        Dim preset As String = verb.Text
        Assert.StartsWith("Du bist ein Textkorrekturassistent mit kreativem", preset)
        Click(form, "Button3")
        ' The preset is saved under the key of the current level, and TEMP0.0D is left as it was.
        Assert.Equal(preset, ReadIni(file, "HOTKEY_ID_VERB", "TEMP0.7D"))
        Assert.Equal("konservativ", ReadIni(file, "HOTKEY_ID_VERB", "TEMP0.0D"))
    End Sub

    <Fact>
    Public Sub TranslationPromptsFollowTheLanguageAndTakeTheirPreset()
        Dim file As String = PromptFile("[HOTKEY_ID_LANG]", "HOTKEY_ID_LANG1=eins", "HOTKEY_ID_LANG2=zwei")
        Dim form As AIPROMPTSCFGFRM = Start(file)
        Dim lang As Control = form.Controls("TextLang")
        Assert.Equal("eins", lang.Text)
        ' Choosing "Sprache 2" shows the HOTKEY_ID_LANG2 text.
        form.Controls("ComboLang").Text = "Sprache 2"
        Assert.Equal("zwei", lang.Text)
        Click(form, "Button4")
        Dim preset As String = lang.Text
        Assert.StartsWith("Du bist ein medizinischer Übersetzungsassistent", preset)
        ' The preset holds the placeholder for the second language.
        Assert.Contains("{LANGUAGE2}", preset)
        Click(form, "Button3")
        Assert.Equal(preset, ReadIni(file, "HOTKEY_ID_LANG", "HOTKEY_ID_LANG2"))
        Assert.Equal("eins", ReadIni(file, "HOTKEY_ID_LANG", "HOTKEY_ID_LANG1"))
    End Sub

    <Fact>
    Public Sub PresetsShownInTheOtherBoxesAreSavedAfterSwitchingLevelOrLanguage()
        Dim file As String = PromptFile("[HOTKEY_ID_KORR]", "ROLE=alt", "[HOTKEY_ID_VERB]", "TEMP0.0D=konservativ", "TEMP0.7D=kreativ")
        Dim form As AIPROMPTSCFGFRM = Start(file)
        Click(form, "Button1")
        form.Controls("ComboKreativ").Text = "Kreativ"
        Dim correction As String = form.Controls("TextSTDKorr").Text
        Click(form, "Button2")
        form.Controls("ComboLang").Text = "Sprache 2"
        Dim improvement As String = form.Controls("TextVerb").Text
        ' The form is closed without Button3, yet both presets end up in the file.
        form.Close()
        Assert.StartsWith("Du bist ein Textkorrekturassistent. Korrigiere ausschließlich", correction)
        Assert.Equal(correction, ReadIni(file, "HOTKEY_ID_KORR", "ROLE"))
        Assert.Equal(improvement, ReadIni(file, "HOTKEY_ID_VERB", "TEMP0.7D"))
    End Sub

    <Fact>
    Public Sub WindowBoundsAreKeptInTheRegistryBetweenStarts()
        Dim file As String = PromptFile("[HOTKEY_ID_KORR]", "ROLE=x")
        Dim first As AIPROMPTSCFGFRM = Start(file)
        ' The window is moved and resized before OK saves.
        first.SetBounds(33, 44, 1000, 700)
        Click(first, "Button3")
        ' Where the window stands once shown (Mono places a form by its StartPosition after Load).
        Dim second As AIPROMPTSCFGFRM = Start(file)
        ' Lets the pending placement of the form happen before its bounds are read.
        Application.DoEvents()
        Dim restored As Rectangle = second.Bounds
        second.Close()
        ' Position and width come back as set; the height comes back as 603 rather than 700.
        Assert.Equal(New Rectangle(33, 44, 1000, 603), restored)
    End Sub

    <Fact>
    Public Sub MissingPromptFileEndsWithExitCode1()
        Dim form As AIPROMPTSCFGFRM
        ' The editor answers a missing file with a message box; it is closed here so that the
        ' start doesn't wait on it.
        Using AnswerMessages()
            form = Start(Path.Combine(Dir, "fehlt.cfg"))
        End Using
        Assert.False(form.Visible)
        Assert.Equal(1, Environment.ExitCode)
    End Sub

    <Fact>
    Public Sub FailedSaveKeepsTheWindowOpenAndTheNextOkRetries()
        Dim file As String = PromptFile("[HOTKEY_ID_KORR]", "ROLE=alt")
        Dim form As AIPROMPTSCFGFRM = Start(file)
        TypeInto(form.Controls("TextSTDKorr"), "neu")
        System.IO.File.Delete(file)
        ' A folder now stands where the file was, so the save cannot write it.
        Directory.CreateDirectory(file)
        Using AnswerMessages()
            Click(form, "Button3")
        End Using
        ' After the failed save the form stays open with the typed text.
        Assert.False(form.IsDisposed)
        Directory.Delete(file)
        PromptFile("[HOTKEY_ID_KORR]", "ROLE=alt")
        ' The second OK writes "neu" into the file that was made again.
        Click(form, "Button3")
        Assert.True(form.IsDisposed)
        Assert.Equal("neu", ReadIni(file, "HOTKEY_ID_KORR", "ROLE"))
    End Sub

    <Fact>
    Public Sub PromptPathResolvesAgainstTheProgramFolder()
        Dim resolve As MethodInfo = GetType(AIPROMPTSCFGFRM).GetMethod("ResolveConfigurationFile", BindingFlags.NonPublic Or BindingFlags.Static)
        Directory.CreateDirectory(Path.Combine(Dir, "cfg"))
        System.IO.File.WriteAllText(Path.Combine(Dir, "cfg", "PROMPTS.CFG"), "")
        ' The switch matches in lower case, and a relative "cfg" resolves under the given folder
        ' to cfg\PROMPTS.CFG.
        Assert.Equal(Path.Combine(Dir, "cfg", "PROMPTS.CFG"), resolve.Invoke(Nothing, {New String() {"/prompts=""cfg"""}, Dir}))
        Dim ex As TargetInvocationException = Assert.Throws(Of TargetInvocationException)(Function() resolve.Invoke(Nothing, {New String() {"/X=cfg"}, Dir}))
        ' An unknown switch throws ArgumentException, which reflection wraps in
        ' TargetInvocationException.
        Assert.IsType(Of ArgumentException)(ex.InnerException)
    End Sub

    <Fact>
    Public Sub IniReadsInAnyCaseAndGivesTheDefaultForWhatIsMissing()
        Dim file As String = PromptFile("[Hotkey_Id_Verb]", "Temp1D = hoch ")
        ' Section and key match in any case, and the spaces around the value are trimmed.
        Assert.Equal("hoch", ReadIni(file, "HOTKEY_ID_VERB", "temp1d"))
        Assert.Equal("", ReadIni(file, "HOTKEY_ID_VERB", "TEMP15D"))
        ' A missing key and a missing file both give the empty default.
        Assert.Equal("", ReadIni(Path.Combine(Dir, "fehlt.cfg"), "HOTKEY_ID_VERB", "TEMP1D"))
        ' ReadIni always passes "" as the default; the stand-in hands back any other one.
        Dim buffer As New StringBuilder(100)
        ' A direct call with "vorgabe" as its default fills the buffer with that default for the
        ' missing key.
        Part.GetType("AI_PROMPTSCFG.Kernel32").GetMethod("GetPrivateProfileString", BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, {"HOTKEY_ID_VERB", "TEMP15D", "vorgabe", buffer, 100, file})
        Assert.Equal("vorgabe", buffer.ToString())
    End Sub

    <Fact>
    Public Sub IniWritesIntoTheSectionInAnyCaseOrANewOneInCodePage1252()
        Dim file As String = PromptFile("[hotkey_id_korr]", "role=alt", "", "[HOTKEY_ID_LANG]", "HOTKEY_ID_LANG1=eins")
        Assert.True(SaveIni(file, "HOTKEY_ID_KORR", "ROLE", "neu"))
        Assert.True(SaveIni(file, "HOTKEY_ID_VERB", "TEMP1D", "Grüße"))
        ' The lower-case section is updated in place and the new one added, which gives three
        ' section headers.
        Assert.Equal(3, System.IO.File.ReadAllLines(file, Ansi).Count(Function(line) line.StartsWith("[")))
        Assert.Equal("neu", ReadIni(file, "hotkey_id_korr", "role"))
        Assert.Equal("Grüße", ReadIni(file, "HOTKEY_ID_VERB", "TEMP1D"))
        ' ü is stored as the single code page 1252 byte 0xFC.
        Assert.Contains(CByte(&HFC), System.IO.File.ReadAllBytes(file))
        Dim fresh As String = Path.Combine(Dir, "neu.cfg")
        ' Saving to a file that doesn't exist creates it.
        Assert.True(SaveIni(fresh, "HOTKEY_ID_KORR", "ROLE", "x"))
        Assert.Equal("x", ReadIni(fresh, "HOTKEY_ID_KORR", "ROLE"))
    End Sub

End Class
