' BeltaNor (004's shared library): model profiles, the model client against the model-server
' stand-in, transcript rules, key sequences and the dictation cache.
Imports System.Net
Imports System.Net.Http
Imports System.Net.Sockets
Imports BeltaNor
Imports NAudio.Wave

''' <summary>
''' Each test gets a fresh instance from xUnit, so every test has its own temp folder made in the
''' constructor and removed in Dispose. Files written by WriteIni, WriteWave and the cache tests
''' therefore stay within one test.
''' </summary>
Public Class BeltaNorTests
    Implements IDisposable

    ''' <summary>
    ''' The GUID is formatted with "N" (32 hex digits, no dashes), which keeps repeated or parallel
    ''' runs in separate folders.
    ''' </summary>
    Private ReadOnly _dir As String = Path.Combine(Path.GetTempPath(), "beltanor-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(_dir)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The delete is recursive, and any failure, such as a file still held open, is swallowed
        ' so that cleanup cannot fail a test.
        Try
            Directory.Delete(_dir, True)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Binding to port 0 lets the OS pick a free loopback port. The listener is stopped right away
    ''' so that ModelServer can bind the same number.
    ''' </summary>
    Private Shared Function FreePort() As Integer
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Return port
    End Function

    ' A key in the coded form the profiles keep (hex of the key XOR the suite's seed).
    Private Shared Function CodedKey(key As String) As String
        ' Each character's UTF-16 code is XORed with the seed character at the same position
        ' modulo 8, so the seed repeats every eight characters. The result is written as at least
        ' two uppercase hex digits, so the 20-character test key becomes 40 hex characters.
        Return String.Concat(key.Select(Function(c, i) (AscW(c) Xor AscW("SMBQASPI"(i Mod 8))).ToString("X2")))
    End Function

    ''' <summary>
    ''' Writes four profiles that share one endpoint. Korrektur is the default and stores its key in
    ''' coded form under WeldenorKiKey. Alt is disabled. Zweit is later found by its model name.
    ''' Diktat is the only transcription profile. Returns the path for Load.
    ''' </summary>
    Private Function WriteIni(endpoint As String) As String
        Dim path = IO.Path.Combine(_dir, "LMASPI.INI")
        File.WriteAllText(path, String.Join(vbCrLf,
            "[General]", "DefaultModel=Korrektur",
            "[Model:Korrektur]", "DisplayName=Lokale Korrektur", "Endpoint=" & endpoint, "Model=text-1",
            "WeldenorKiKey=" & CodedKey("sk-test-123|:|Praxis"), "Temperature=0.3",
            "[Model:Alt]", "Enabled=False", "Endpoint=" & endpoint, "Model=text-0", "ApiKey=x",
            "[Model:Zweit]", "Endpoint=" & endpoint, "Model=text-2", "ApiKey=y",
            "[Model:Diktat]", "ModelType=Transcription", "Endpoint=" & endpoint, "Model=whisper-1", "Language=de", "ApiKey=z"))
        Return path
    End Function

    ''' <summary>
    ''' Writes a 16 kHz, 16-bit mono WAV holding a 440 Hz sine at amplitude 0.3. The file name is
    ''' fixed, so every call overwrites probe.wav, and tests that need the recording copy it away
    ''' first.
    ''' </summary>
    Private Function WriteWave(seconds As Double) As String
        Dim path = IO.Path.Combine(_dir, "probe.wav")
        Using writer As New WaveFileWriter(path, New WaveFormat(16000, 16, 1))
            ' The loop runs to count − 1, so exactly 16000 × seconds samples are written; 1.5
            ' seconds gives 24000 samples.
            For index = 0 To CInt(16000 * seconds) - 1
                writer.WriteSample(CSng(0.3 * Math.Sin(2 * Math.PI * 440 * index / 16000)))
            Next
        End Using
        Return path
    End Function

    <Fact>
    Public Sub ProfilesComeFromLmaspiIni()
        ' Port 1 is never contacted in this test; only the file contents matter.
        Dim catalog = New LMModelConfigurationService().Load(WriteIni("http://127.0.0.1:1/v1"))
        ' An empty name resolves to DefaultModel from [General].
        Dim defaultModel = catalog.ResolveTextModel("")
        Assert.Equal("Korrektur", defaultModel.SectionName)
        ' The coded key holds "sk-test-123|:|Praxis", and only the part before "|:|" is expected
        ' as the effective key.
        Assert.Equal("sk-test-123", defaultModel.EffectiveApiKey)
        Assert.Equal(0.3, defaultModel.Temperature)
        ' A model name (text-2) selects its profile as well, not only a section name.
        Assert.Equal("Zweit", catalog.ResolveTextModel("text-2").SectionName)
        ' A disabled profile is never offered: asking for it falls back to the default.
        Assert.Equal("Korrektur", catalog.ResolveTextModel("Alt").SectionName)
        Assert.DoesNotContain(catalog.EnabledTextModels(), Function(model) model.SectionName = "Alt")
        Dim dictation = catalog.ResolveTranscriptionModel("Diktat")
        Assert.True(dictation.IsTranscription)
        ' Diktat sets no response path in the INI, so "text" is the value expected when none is
        ' given.
        Assert.Equal("text", dictation.ResponseTextPath)
        ' A text profile asked for as a transcription model gives Nothing rather than a fallback.
        Assert.Null(catalog.ResolveTranscriptionModel("Korrektur"))
    End Sub

    <Fact>
    Public Sub ProfileErrorsAreReported()
        Dim service As New LMModelConfigurationService()
        Assert.Throws(Of FileNotFoundException)(Sub() service.Load(IO.Path.Combine(_dir, "none.ini")))
        Dim path = IO.Path.Combine(_dir, "bad.ini")
        ' A file whose only profile is disabled is refused as invalid data. A profile without
        ' Endpoint is refused too, and its message names the missing key.
        File.WriteAllText(path, "[Model:Nur]" & vbCrLf & "Enabled=False" & vbCrLf & "Endpoint=http://127.0.0.1:1/v1" & vbCrLf & "Model=m")
        Assert.Throws(Of InvalidDataException)(Sub() service.Load(path))
        File.WriteAllText(path, "[Model:Ohne]" & vbCrLf & "Model=m")
        Assert.Contains("Endpoint", Assert.Throws(Of InvalidDataException)(Sub() service.Load(path)).Message)
    End Sub

    <Fact>
    Public Sub ChatAndTranscriptionGoThroughTheServer()
        Using server As New ModelServer("127.0.0.1:" & FreePort())
            server.Start()
            Dim catalog = New LMModelConfigurationService().Load(WriteIni(server.BaseAddress))
            Dim client As New LMModelClient()

            ' The asserts rely on the server's answer echoing both the model name and the user
            ' text, which shows that the request carried both. Result blocks until the task ends.
            Dim answer = client.SendTextAsync(catalog.ResolveTextModel(""), "Bitte korrigieren: Das ist ein Tets.", "Nur Text.").Result
            Assert.Contains("text-1", answer.Text)
            Assert.Contains("Das ist ein Tets.", answer.Text)
            Assert.True(answer.PromptTokens > 0 AndAlso answer.CompletionTokens > 0)

            ' The 1.5-second recording is expected back with its duration written with a decimal
            ' comma, "1,5 Sekunden".
            Dim transcription = client.TranscribeAsync(catalog.ResolveTranscriptionModel("Diktat"), WriteWave(1.5), "de").Result
            Assert.Contains("1,5 Sekunden", transcription.Text)
            Assert.True(client.TestConnectionAsync(catalog.ResolveTextModel("")).Result.Succeeded)

            ' The server's error answer reaches the caller with its status and message.
            Dim notWave = IO.Path.Combine(_dir, "note.wav")
            File.WriteAllText(notWave, "kein Audio")
            ' Wait() wraps the fault in an AggregateException. Its inner HttpRequestException
            ' carries the server's 400 status in its message.
            Dim failure = Assert.Throws(Of AggregateException)(Sub() client.TranscribeAsync(catalog.ResolveTranscriptionModel("Diktat"), notWave, "de").Wait())
            Assert.IsType(Of HttpRequestException)(failure.InnerException)
            Assert.Contains("HTTP 400", failure.InnerException.Message)
            ' Server.Requests logs each request line. The chat completion line is expected to be
            ' marked as sent with a key, so the decoded key reached the server.
            Assert.Contains(server.Requests, Function(line) line.Contains("/v1/chat/completions") AndAlso line.Contains("mit Schlüssel"))
        End Using
    End Sub

    <Fact>
    Public Sub RulesReplaceFuzzyMatchAndFindCommands()
        Dim rulesPath = IO.Path.Combine(_dir, "DIKTATE_REPLACE.XML")
        Dim document As New TranscriptRuleDocument()
        ' MatchInsideWords False keeps "Punkt" from being replaced inside "Punktion".
        document.Rules.Add(New TranscriptRule With {.Patterns = "Punkt", .Replacement = ".", .MatchInsideWords = False})
        ' Tolerance 1 lets a word one edit away match. "Kardiolgie" lacks one "o", so it is
        ' corrected, while "Kardiolgue" is two edits away and stays as it is.
        document.Rules.Add(New TranscriptRule With {.Patterns = "Kardiologie", .Replacement = "Kardiologie", .Tolerance = 1, .MatchInsideWords = False})
        ' The disabled rule leaves "Befund" untouched in the checked output.
        document.Rules.Add(New TranscriptRule With {.Patterns = "Befund", .Replacement = "XXX", .Enabled = False})
        ' The two spoken patterns are separated by ";". {APPPATH} and {PATIENTID} in the path and
        ' arguments are filled when the program is started.
        document.Rules.Add(New TranscriptRule With {.Action = TranscriptRuleAction.StartProgram, .Patterns = "öffne den Rechner;Rechner starten", .Replacement = "{APPPATH}\calc.exe", .Arguments = "/p={PATIENTID}"})
        document.Rules.Add(New TranscriptRule With {.Action = TranscriptRuleAction.RunTextBlockScript, .Patterns = "Textbaustein", .Replacement = "baustein.mcfscr"})
        ' The rules take a round trip through the XML file, so the engine works on what was saved
        ' and loaded back.
        TranscriptRuleStore.Save(rulesPath, document)
        Dim mcPath = IO.Path.Combine(_dir, "mc")
        Dim engine = TranscriptRuleEngine.Load(rulesPath, mcPath)

        Assert.Equal("Die Punktion verlief gut . Befund der Kardiologie .", engine.ApplyText("Die Punktion verlief gut Punkt Befund der Kardiolgie Punkt"))
        ' The replacement follows the casing of the matched word: lowercase input gives
        ' "kardiologie".
        Assert.Equal("kardiologie", engine.ApplyText("kardiolgie"))
        Assert.Equal("Kardiolgue", engine.ApplyText("Kardiolgue"))

        ' Case, leading, trailing and repeated spaces, and the final "!" are ignored. The whole
        ' utterance must still equal a pattern, so the added "bitte" in the next assertion gives
        ' Nothing.
        Dim command = engine.FindCommandMatch("  Öffne den   Rechner! ")
        Assert.Equal(TranscriptRuleAction.StartProgram, command.Rule.Action)
        Assert.Null(engine.FindCommandMatch("Öffne den Rechner bitte"))
        ' An engine built with patient id 4711 fills {PATIENTID}, and {APPPATH} becomes the mc
        ' folder.
        Dim start = New TranscriptRuleEngine({engine.FindCommandMatch("Rechner starten").Rule}, mcPath, 4711).CreateProgramStartInfo(command.Rule)
        Assert.Equal(IO.Path.Combine(mcPath, "calc.exe"), start.FileName)
        Assert.Equal("/p=4711", start.Arguments)
        ' The loaded engine has no patient id, so building a start info that needs {PATIENTID}
        ' throws.
        Assert.Throws(Of InvalidOperationException)(Sub() engine.CreateProgramStartInfo(command.Rule))

        ' For a text block rule, the words after the pattern and its colon become BausteinName.
        Dim block = engine.FindCommandMatch("Textbaustein: Befund")
        Assert.Equal("Befund", block.BausteinName)
        ' Scripts are resolved under CONFIG/SCRIPTS inside APPPATH. Backslashes in the result are
        ' turned into slashes before it is compared with the Path.Combine value.
        Assert.Equal(IO.Path.Combine(mcPath, "CONFIG", "SCRIPTS", "baustein.mcfscr"), engine.ResolveScriptPath(block.Rule).Replace("\", "/"))
        ' A relative APPPATH such as "mc" is refused as soon as a variable is resolved.
        Assert.Throws(Of InvalidDataException)(Function() New TranscriptRuleEngine(document.Rules, "mc").ResolveVariables("{APPPATH}\x"))
    End Sub

    <Fact>
    Public Sub KeySequencesParseFormatAndRefuseBadInput()
        ' German key names (STRG, UMSCHALT, OBEN) are accepted in any case. A {WAIT} written
        ' directly after a key becomes its own step, so this string gives five steps: keystroke,
        ' wait, Ctrl+C, wait, F5.
        Dim steps = TranscriptKeySequence.ParseSteps("STRG+UMSCHALT+OBEN; {WAIT}; ctrl+c{WAIT};F5")
        Assert.Equal(5, steps.Count)
        Assert.Equal(CUInt(Windows.Forms.Keys.Up), steps(0).Hotkey.VirtualKeyCode)
        Assert.Equal(TranscriptionHotkey.ControlModifier Or TranscriptionHotkey.ShiftModifier, steps(0).Hotkey.RegisterModifiers)
        Assert.True(steps(1).IsWait AndAlso steps(3).IsWait)
        ' A {WAIT} without a value waits 100 ms.
        Assert.Equal(100, steps(3).WaitMilliseconds)
        ' Parse keeps only the three key steps and drops the waits.
        Assert.Equal(3, TranscriptKeySequence.Parse("STRG+UMSCHALT+OBEN; {WAIT}; ctrl+c{WAIT};F5").Count)
        ' Format rewrites the keys to uppercase English names and splits the attached {WAIT} into
        ' its own "; "-separated step.
        Assert.Equal("CTRL+SHIFT+UP; {WAIT}; CTRL+C; {WAIT}; F5", TranscriptKeySequence.Format("strg+umschalt+oben; {wait}; ctrl+c{WAIT};f5"))
        ' Refused in order: empty input, a dangling "+", an empty step between ";;", an unknown
        ' brace token, two non-modifier keys in one step, and an unknown key name.
        For Each bad In {"", "STRG+", "CTRL+A;;B", "{PAUSE}", "CTRL+A+B", "ALT+UNBEKANNT"}
            Assert.Throws(Of InvalidDataException)(Function() TranscriptKeySequence.ParseSteps(bad))
        Next
    End Sub

    <Fact>
    Public Sub DictationCacheSavesListsReadsAndForgetsEntries()
        Dim userIni = IO.Path.Combine(_dir, "AI_anna.INI")
        Dim store As New DictationCacheStore(userIni, IO.Path.Combine(_dir, "cache"))
        ' The mode comes back as "Diktat" even though lowercase was passed, and a new entry starts
        ' with status "Aufnahme".
        Dim entry = store.CreateEntry("diktat", "Diktat", "", "markiert")
        Assert.Equal("Diktat", entry.Mode)
        Assert.Equal("Aufnahme", entry.Status)
        ' The entry supplies AudioFilePath inside its own folder, and the test puts the recording
        ' there itself.
        File.Copy(WriteWave(0.5), entry.AudioFilePath)
        entry.DurationSeconds = 0.5
        entry.Transcription = "Befund ohne Auffälligkeiten"
        entry.Status = "Erfolgreich"
        store.Save(entry)
        ' This second entry is never saved, yet it is counted by GetEntries, so CreateEntry alone
        ' makes an entry.
        store.CreateEntry("Frage", "Diktat", "Korrektur", "")

        Dim entries = store.GetEntries()
        Assert.Equal(2, entries.Count)
        Dim loaded = store.Load(entry.Id)
        Assert.Equal("Befund ohne Auffälligkeiten", loaded.Transcription)
        Assert.Equal("markiert", loaded.SelectedText)
        Assert.Equal(0.5, loaded.DurationSeconds)
        Assert.Equal(entry.AudioFilePath, loaded.AudioFilePath)
        ' Save and Load keep every checked field, including the creation time.
        Assert.Equal(entry.CreatedUtc, loaded.CreatedUtc)
        ' Another user's configuration gets its own history.
        Assert.Empty(New DictationCacheStore(IO.Path.Combine(_dir, "AI_ben.INI"), IO.Path.Combine(_dir, "cache")).GetEntries())

        ' Lost metadata beside a kept recording leaves a recoverable entry; a removed entry is gone.
        File.Delete(IO.Path.Combine(IO.Path.GetDirectoryName(entry.AudioFilePath), "entry.xml"))
        ' Without entry.xml but with the recording still present, Load rebuilds the entry with
        ' status "Wiederherstellbar".
        Assert.Equal("Wiederherstellbar", store.Load(entry.Id).Status)
        Directory.Delete(IO.Path.GetDirectoryName(entry.AudioFilePath), True)
        Assert.Single(store.GetEntries())
        Assert.Throws(Of DirectoryNotFoundException)(Function() store.Load(entry.Id))
        ' An id that steps out of the cache folder is refused, and so is a relative user INI path
        ' in the constructor.
        Assert.Throws(Of ArgumentException)(Function() store.Load("..\" & entry.Id))
        Assert.Throws(Of ArgumentException)(Function() New DictationCacheStore("AI_anna.INI", IO.Path.Combine(_dir, "cache")))
    End Sub

    <Fact>
    Public Sub ReplayTranscribesAndAsksTheTextModelAgain()
        Using server As New ModelServer("127.0.0.1:" & FreePort())
            server.Start()
            Dim catalog = New LMModelConfigurationService().Load(WriteIni(server.BaseAddress))
            Dim store As New DictationCacheStore(IO.Path.Combine(_dir, "AI_anna.INI"), IO.Path.Combine(_dir, "cache"))
            Dim entry = store.CreateEntry("Diktat", "Diktat", "", "Markierter Satz")
            File.Copy(WriteWave(1), entry.AudioFilePath)
            ' Replay transcribes the stored audio again and sends the result with the selected
            ' text to the text model. The rules file none.xml does not exist, and the run still
            ' succeeds.
            Dim replayed = New DictationReplayService(store).ReplayAsync(entry, catalog.ResolveTranscriptionModel("Diktat"), catalog.ResolveTextModel(""),
                                                                        "Frage", IO.Path.Combine(_dir, "none.xml"), "", "", "", Nothing).Result
            Assert.Equal("Erfolgreich", replayed.Status)
            Assert.Contains("1,0 Sekunden", replayed.Transcription)
            Assert.Contains("Markierter Satz", replayed.ResultText)
            ' The text profile that was used is written back to the stored entry.
            Assert.Equal("Korrektur", store.Load(entry.Id).TextProfile)
        End Using
    End Sub

End Class
