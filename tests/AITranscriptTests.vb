' These tests run TranscriptMain inside the test process, set up as if AI-HOTKEY had started it. A
' WAV produced by ModelServer's speech endpoint is named in AI_MICROPHONE_WAV, and the results are
' read from the clipboard, the DictationCacheStore entries, the server's request log and the
' captured MSGFRM texts. TranscriptFixture builds the config tree, rule XML, replacement file and
' marker script, and Run wraps it in AIHotkeyTestKit.RunUi so Pump can run continuations. A test
' calls Start once, then Record for each utterance; Dispose closes the forms and restores the
' process arguments and environment variables.
Imports System.Net.Http
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Windows.Forms
Imports BeltaNor

' AI-TRANSCRIPT (005): the jobs through TranscriptMain, started with AI-HOTKEY's argument
' "INI;User;;LMASPI;RULES". The audio is a WAV spoken by the model-server stand-in (its
' transcription reads it back as the text), the answers come from that server in-process. The
' hotkey stand-in delivers no key: the tests hand the form WM_HOTKEY (3 dictation, 4 prompt) or
' AI-HOTKEY's message 2000; from there on the job runs as written.

''' <summary>TranscriptMain with its WndProc reachable.</summary>
Friend Class TranscriptTestForm
    Inherits AI_TRANSCRIPT.TranscriptMain

    ''' <summary>
    ''' Calls the protected WndProc directly and synchronously; the message result is not returned.
    ''' </summary>
    Public Sub Send(msg As Integer, wParam As Integer)
        WndProc(Message.Create(Handle, msg, New IntPtr(wParam), IntPtr.Zero))
    End Sub
End Class

''' <summary>An IXDELIX-style tree (MC\CONFIG\…) with INIs, rules and replacement file, the model server, and the start.</summary>
Friend NotInheritable Class TranscriptFixture
    Implements IDisposable
    Public Const WM_HOTKEY As Integer = &H312
    Public Const CUSTOM_MESSAGE As Integer = &H401
    ''' <summary>
    ''' Statuses that end a run. Record waits until entry 0, the one the tests read as the latest,
    ''' has one of them.
    ''' </summary>
    Private Shared ReadOnly Finished As String() = {"Erfolgreich", "Aktion verarbeitet", "Fehler", "Aufnahmefehler"}
    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "aitr-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Server As ModelServer
    Public ReadOnly Messages As New List(Of String)
    Private ReadOnly _config As String = Path.Combine(Root, "MC", "CONFIG")
    Private ReadOnly _userIni As String = Path.Combine(_config, "USER", "AI_tester.INI")
    ''' <summary>
    ''' The process's own arguments, saved so Dispose can restore them after Start has replaced
    ''' them.
    ''' </summary>
    Private ReadOnly _arguments As String() = Environment.GetCommandLineArgs()
    ''' <summary>
    ''' Saved before the constructor changes XDG_DATA_HOME, and restored in Dispose, even if the
    ''' saved value is Nothing.
    ''' </summary>
    Private ReadOnly _dataHome As String = Environment.GetEnvironmentVariable("XDG_DATA_HOME")
    Private WithEvents _dialogTimer As New System.Windows.Forms.Timer With {.Interval = 50}

    ''' <summary>Mono's own: sets the arguments that Command() reads, as a start from the command line does.</summary>
    <DllImport("__Internal")>
    Private Shared Function mono_runtime_set_main_args(argc As Integer, argv As String()) As Integer
    End Function

    ''' <summary>
    ''' The fixture is created and disposed on the STA thread, where its timer and the forms live.
    ''' </summary>
    Public Shared Sub Run(body As Action(Of TranscriptFixture))
        AIHotkeyTestKit.RunUi(Sub()
                                  Using fixture As New TranscriptFixture()
                                      body(fixture)
                                  End Using
                              End Sub)
    End Sub

    ''' <summary>
    ''' Unlike AIHotkeyFixture, the endpoints here are the bare server address. tester.INI holds
    ''' PATID=4711, which the StartProgram rule's {PATIENTID} turns into the file "gestartet-4711"
    ''' that a test waits for.
    ''' </summary>
    Private Sub New()
        Directory.CreateDirectory(Path.Combine(_config, "USER"))
        Dim probe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        probe.Start()
        Server = New ModelServer("127.0.0.1:" & CType(probe.LocalEndpoint, Net.IPEndPoint).Port)
        probe.Stop()
        Server.Start()
        File.WriteAllText(Path.Combine(_config, "LMASPI.INI"), String.Join(vbCrLf,
            "[General]", "DefaultModel=Text",
            "[Model:Text]", "Model=chat-a", "ApiKey=k", "Endpoint=" & Server.BaseAddress,
            "[Model:Whisper]", "ModelType=Transcription", "Model=whisper", "Language=de", "ApiKey=k", "Endpoint=" & Server.BaseAddress))
        File.WriteAllText(Path.Combine(_config, "USER", "tester.INI"), "[PATIENT]" & vbCrLf & "PATID=4711")
        Dim rules As New TranscriptRuleDocument()
        ' Tolerance 1 lets the misspoken "Kardiolgie" match, and the dictation test expects it
        ' corrected to "Kardiologie".
        rules.Rules.Add(New TranscriptRule With {.Patterns = "Kardiologie", .Replacement = "Kardiologie", .Tolerance = 1, .MatchInsideWords = False})
        rules.Rules.Add(New TranscriptRule With {.Patterns = "Punkt", .Replacement = ".", .MatchInsideWords = False})
        rules.Rules.Add(New TranscriptRule With {.Action = TranscriptRuleAction.StartProgram, .Patterns = "Öffne den Rechner", .Replacement = "/usr/bin/touch", .Arguments = Path.Combine(Root, "gestartet-{PATIENTID}")})
        rules.Rules.Add(New TranscriptRule With {.Action = TranscriptRuleAction.SendKeySequence, .Patterns = "Speichern", .Replacement = "STRG+S;{WAIT};ENTER"})
        rules.Rules.Add(New TranscriptRule With {.Action = TranscriptRuleAction.RunScript, .Patterns = "Befund holen", .Replacement = "befund.mcfscr"})
        TranscriptRuleStore.Save(Path.Combine(_config, "DIKTATE_REPLACE.XML"), rules)
        Dim marker = Path.Combine(Root, "ausgefuehrt.sh")
        ' The marker script only creates the file "ausgefuehrt"; its existence shows that EXECUTE
        ' ran.
        File.WriteAllText(marker, "#!/bin/sh" & vbLf & "touch " & Path.Combine(Root, "ausgefuehrt") & vbLf)
        Process.Start("chmod", "+x " & marker).WaitForExit()
        ' Covers each kind of line the tests use: a comment, an EXECUTE target, a TRANSLATE switch
        ' and a plain replacement.
        File.WriteAllLines(Path.Combine(_config, "USER", "AI-HOTKEY-REPLACE.TXT"),
            {"// Ersetzungen", "Rechner=EXECUTE{" & marker & "}", "englisch an=TRANSLATE{Englisch}", "Gruss=Mit freundlichen Grüßen"})
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", Path.Combine(Root, "data"))
        _dialogTimer.Start()
    End Sub

    ''' <summary>Starts TranscriptMain with the argument AI-HOTKEY passes.</summary>
    Public Function Start(Optional translate As Boolean = False) As TranscriptTestForm
        ' Rewritten on every Start, so the translate switch (TRANSKRIPTUB) applies to the form
        ' being created.
        File.WriteAllText(_userIni, String.Join(vbCrLf, "[RUN]", "MODEL=Text", "TRANSKRIPTMODEL=Whisper", "KEYTRANSKRIPT=F11",
            "TRANSKRIPTUB=" & If(translate, "1", "0"), "LANGUAGE1=Englisch", "LANGUAGE2=Deutsch"))
        ' Must run before the form is constructed: two arguments, the program path and
        ' "INI;User;;LMASPI;RULES" with an empty third field.
        mono_runtime_set_main_args(2, {_arguments(0), String.Join(";", _userIni, "tester", "", Path.Combine(_config, "LMASPI.INI"), Path.Combine(_config, "DIKTATE_REPLACE.XML"))})
        Dim form As New TranscriptTestForm()
        form.Show()
        ' Set after Show as a known value, so tests can check that a voice command pasted nothing
        ' when the clipboard still reads "vorher".
        Clipboard.SetText("vorher")
        Return form
    End Function

    ''' <summary>Speaks the text into the microphone between the start and the stop message, then waits for the run's end.</summary>
    Public Sub Record(form As TranscriptTestForm, spoken As String, Optional hotkeyId As Integer = 3, Optional selection As String = Nothing, Optional whileRecording As Action = Nothing)
        ' The text inside the JSON is not escaped, so spoken must not contain quotes or
        ' backslashes.
        Dim wave = Path.Combine(Root, Guid.NewGuid().ToString("N") & ".wav")
        Using client As New HttpClient()
            Dim request = New StringContent("{""input"":""" & spoken & """,""response_format"":""wav""}", Text.Encoding.UTF8, "application/json")
            File.WriteAllBytes(wave, client.PostAsync(Server.BaseAddress & "/audio/speech", request).Result.Content.ReadAsByteArrayAsync().Result)
        End Using
        Environment.SetEnvironmentVariable("AI_MICROPHONE_WAV", wave)
        ' The entry count before the start; a new entry appearing shows that recording has begun.
        Dim count = Entries().Count
        form.Send(WM_HOTKEY, hotkeyId)
        ' The application answers the Ctrl+C that the prompt start sends.
        If selection IsNot Nothing Then Clipboard.SetText(selection)
        Pump(Function() Entries().Count > count)
        ' Treats the file length divided by 48000 as its playing time in seconds, plus 0.3 s: a
        ' 144000-byte file waits 3.3 s before the stop.
        Dim spokenUntil = DateTime.Now.AddSeconds(New FileInfo(wave).Length / 48000 + 0.3)
        Pump(Function() DateTime.Now > spokenUntil)
        If whileRecording IsNot Nothing Then whileRecording()
        ' Dictation (3) is stopped by the same hotkey again; a prompt (4) is stopped by
        ' AI-HOTKEY's message 2000.
        If hotkeyId = 4 Then form.Send(CUSTOM_MESSAGE, 2000) Else form.Send(WM_HOTKEY, hotkeyId)
        Pump(Function() Finished.Contains(Entries()(0).Status))
        ' Half a second more so the paste and clipboard writes after the final status are done
        ' before the test asserts.
        Dim settled = DateTime.Now.AddSeconds(0.5)
        Pump(Function() DateTime.Now > settled)
    End Sub

    Public Function Entries() As List(Of DictationCacheEntry)
        ' A new store on the same user INI for every call, so each call returns the entries as
        ' they are now.
        Return New DictationCacheStore(_userIni).GetEntries()
    End Function

    Public Sub Pump(done As Func(Of Boolean))
        AIHotkeyTestKit.Pump(done, 30)
    End Sub

    ''' <summary>Closes the message boxes (MSGFRM) and keeps their text.</summary>
    Private Sub CloseMessages(sender As Object, e As EventArgs) Handles _dialogTimer.Tick
        ' ToList takes a snapshot, since closing a box changes OpenForms.
        For Each box In Application.OpenForms.OfType(Of AI_TRANSCRIPT.AI_Hotkey.MSGFRM)().Where(Function(item) item.Visible).ToList()
            Messages.Add(box.Label1.Text)
            box.Close()
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Forms are closed before the server stops and before the arguments and environment are
        ' restored.
        For Each form In Application.OpenForms.OfType(Of AI_TRANSCRIPT.TranscriptMain)().ToList()
            form.Close()
        Next
        _dialogTimer.Dispose()
        Server.Stop()
        mono_runtime_set_main_args(_arguments.Length, _arguments)
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", _dataHome)
        Environment.SetEnvironmentVariable("AI_MICROPHONE_WAV", Nothing)
        Try
            Directory.Delete(Root, True)
        Catch
        End Try
    End Sub
End Class

<Collection("AITranscript")>
Public Class AITranscriptTests

    <Fact>
    Public Sub Dictation_IsCorrectedPastedAndKeptInTheCache()
        TranscriptFixture.Run(Sub(fx)
                                  fx.Record(fx.Start(), "Befund der Kardiolgie Punkt")
                                  ' The rules turn "Kardiolgie" into "Kardiologie" and "Punkt"
                                  ' into ".", and the space before the period remains. The entry
                                  ' keeps both the raw transcription and the result, plus an audio
                                  ' file longer than 2 seconds.
                                  Assert.Equal("Befund der Kardiologie .", Clipboard.GetText())
                                  Dim entry = fx.Entries().Single()
                                  Assert.Equal({"Diktat", "Erfolgreich", "Befund der Kardiolgie Punkt", "Befund der Kardiologie ."},
                                               {entry.Mode, entry.Status, entry.Transcription, entry.ResultText})
                                  Assert.True(File.Exists(entry.AudioFilePath) AndAlso entry.DurationSeconds > 2)
                              End Sub)
    End Sub

    <Fact>
    Public Sub Prompt_OnTheSelectedText_PastesTheChatAnswer()
        TranscriptFixture.Run(Sub(fx)
                                  ' Started with Shift+hotkey, stopped by AI-HOTKEY's message 2000.
                                  fx.Record(fx.Start(), "Fasse zusammen", 4, "Der markierte Absatz.")
                                  Assert.StartsWith("Antwort von chat-a", Clipboard.GetText())
                                  Assert.EndsWith(": Fasse zusammen" & vbCrLf & vbCrLf & "Markierter Text:" & vbCrLf & "Der markierte Absatz.", Clipboard.GetText())
                                  Dim entry = fx.Entries().Single()
                                  Assert.Equal({"Frage", "Der markierte Absatz."}, {entry.Mode, entry.SelectedText})
                              End Sub)
    End Sub

    <Fact>
    Public Sub TranslatedDictation_GoesIntoLanguage1()
        TranscriptFixture.Run(Sub(fx)
                                  fx.Record(fx.Start(translate:=True), "Guten Morgen")
                                  ' With TRANSKRIPTUB=1 the transcription goes to the chat model
                                  ' with a German-to-English instruction, and the answer is
                                  ' pasted.
                                  Assert.Contains(fx.Server.Requests, Function(line) line.Contains("von Deutsch nach Englisch: Guten Morgen"))
                                  Assert.StartsWith("Antwort von chat-a", Clipboard.GetText())
                                  Assert.Equal("Übersetzung", fx.Entries().Single().Mode)
                              End Sub)
    End Sub

    <Fact>
    Public Sub VoiceCommands_StartAProgramSendKeysAndReachTheScriptHost()
        TranscriptFixture.Run(Sub(fx)
                                  Dim form = fx.Start()
                                  fx.Record(form, "Öffne den Rechner")
                                  fx.Pump(Function() File.Exists(Path.Combine(fx.Root, "gestartet-4711")))
                                  fx.Record(form, "Speichern")
                                  ' A key-sequence command ends as "Aktion verarbeitet" and pastes
                                  ' nothing, so the clipboard keeps "vorher".
                                  Assert.Equal("Aktion verarbeitet", fx.Entries()(0).Status)
                                  Assert.Equal("vorher", Clipboard.GetText())
                                  ' The IXDELIX host program is absent: the run stops at the runner's checks.
                                  fx.Record(form, "Befund holen")
                                  Assert.StartsWith("Fehler bei der Script-Ausführung:" & Environment.NewLine & "IXDELIX-Konfiguration wurde nicht gefunden", fx.Messages.Single())
                              End Sub)
    End Sub

    <Fact>
    Public Sub ReplacementFile_SwitchesTranslationAndExecutesWithoutTranslating()
        TranscriptFixture.Run(Sub(fx)
                                  Dim form = fx.Start()
                                  ' The first utterance switches translation on. "Rechner" then
                                  ' runs the marker script without any chat request. Only the
                                  ' plain replacement "Gruss" goes to translation.
                                  fx.Record(form, "englisch an")
                                  fx.Record(form, "Rechner")
                                  fx.Pump(Function() File.Exists(Path.Combine(fx.Root, "ausgefuehrt")))
                                  Assert.DoesNotContain(fx.Server.Requests, Function(line) line.Contains("/chat/completions"))
                                  Assert.Equal("vorher", Clipboard.GetText())
                                  fx.Record(form, "Gruss")
                                  Assert.Contains(fx.Server.Requests, Function(line) line.Contains("nach Englisch: Mit freundlichen Grüßen"))
                              End Sub)
    End Sub

    <Fact>
    Public Sub ReplacementFile_Rules()
        TranscriptFixture.Run(Sub(fx)
                                  Dim replacements = Path.Combine(fx.Root, "REPLACE.TXT")
                                  File.WriteAllLines(replacements, {"// Kommentar", "", "Hallo;Servus=Guten Tag{CR}", "a=b=c", "eins=1"})
                                  ' A fresh form that was never started: only LoadTranslations and
                                  ' the replacement helpers are exercised.
                                  Dim form As New AI_TRANSCRIPT.TranscriptMain()
                                  form.LoadTranslations(replacements)
                                  fx.Pump(Function() fx.Messages.Count > 0)
                                  ' The invalid line is reported in a box. The comment and the
                                  ' empty line are skipped without a message.
                                  Assert.StartsWith("Ungültiges Zeilenformat bei Zeile: a=b=c", fx.Messages.Single())
                                  ' Both keys of "Hallo;Servus" match regardless of case, and {CR}
                                  ' becomes a CR; in the next line {ret} becomes CRLF and the
                                  ' spaces around it are dropped.
                                  Assert.Equal("Guten Tag" & vbCr & " und Guten Tag" & vbCr, form.ReplaceWords("hallo und SERVUS"))
                                  Assert.Equal("1" & vbCrLf & "zwei", form.ReplaceWords("eins {ret} zwei"))
                                  ' EXECUTE starts only a target the file names; TRANSLATE switches.
                                  Assert.False(form.ExecResult("EXECUTE{/bin/true}"))
                                  Assert.True(form.ExecResult("TRANSLATE{AUS}"))
                                  Assert.False(form.ExecResult("Hallo {Welt}"))
                                  form.Dispose()
                              End Sub)
    End Sub

    <Fact>
    Public Sub Errors_AreReportedByStage()
        Dim failure As New InvalidOperationException("kaputt")
        ' Format opens with a heading per stage. The translation stage names the trimmed text
        ' model (" Text " becomes "Text"), and a Nothing exception gives "Unbekannter Fehler.".
        Assert.Equal("Fehler beim Senden der Tastenfolge:" & Environment.NewLine & "kaputt",
                     AI_TRANSCRIPT.TranscriptErrorMessages.Format(AI_TRANSCRIPT.TranscriptProcessingStage.KeySequence, failure, "Whisper", "Text"))
        Assert.Equal("Fehler bei der Übersetzung (Modell: Text):" & Environment.NewLine & "Unbekannter Fehler.",
                     AI_TRANSCRIPT.TranscriptErrorMessages.Format(AI_TRANSCRIPT.TranscriptProcessingStage.TextTranslation, Nothing, "Whisper", " Text "))
        Dim messages As New AI_TRANSCRIPT.TranscriptProcessingMessages()
        messages.RecordCacheWarning("Cache")
        messages.RecordError("Fehler")
        ' A recorded error outranks a cache warning; a successful script result then clears the
        ' message to "".
        Assert.Equal("Fehler", messages.GetMessage())
        messages.AcceptScriptResult(New IxdelixScriptResult With {.Success = True})
        Assert.Equal("", messages.GetMessage())

        TranscriptFixture.Run(Sub(fx)
                                  Dim form = fx.Start()
                                  ' Stopping the server while recording makes the transcription
                                  ' request fail. The box names the transcription model, and the
                                  ' cache entry's ErrorMessage starts with "Transkription: ".
                                  fx.Record(form, "Test", whileRecording:=AddressOf fx.Server.Stop)
                                  Assert.StartsWith("Fehler bei der Transkription (Modell: Whisper):", fx.Messages.Single())
                                  Assert.StartsWith("Transkription: ", fx.Entries()(0).ErrorMessage)
                              End Sub)
    End Sub
End Class
