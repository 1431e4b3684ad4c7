' 008_LMChatter: its services that touch no WPF type, called as MainWindow calls them.
Imports System.Threading
Imports LMChatter.Models
Imports LMChatter.Services

''' <summary>
''' Each test works in its own GUID-named folder from TempFolder and calls the services the way the
''' window does.
''' </summary>
Public Class LMChatterTests

    Private Shared Function TempFolder() As String
        Dim folder = Path.Combine(Path.GetTempPath(), "lmchatter-tests-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    ''' <summary>
    ''' Lines are joined with the platform newline. Repeated calls in one folder overwrite the same
    ''' LMASPI.INI, and ConfigurationWithoutUsableProfilesIsRefused checks each file before writing
    ''' the next.
    ''' </summary>
    Private Shared Function WriteIni(folder As String, ParamArray lines As String()) As String
        Dim iniPath = Path.Combine(folder, "LMASPI.INI")
        File.WriteAllText(iniPath, String.Join(Environment.NewLine, lines))
        Return iniPath
    End Function

    <Fact>
    Public Sub StartReadsTheArgumentsAndListsTheEnabledTextProfiles()
        ' The ";" line is a comment, and "nein" reads as false for SendOnEnter. Whisper sets no
        ' ModelType but is still treated as transcription, going by its endpoint or model name.
        Dim iniPath = WriteIni(TempFolder(),
            "; Kommentar", "[General]", "DefaultModel=LM Studio Qwen", "SendOnEnter=nein",
            "[Model:Lokal]", "DisplayName=LM-Studio Qwen", "Endpoint=http://localhost:1234/v1", "Model=qwen3",
            "[Model:Aus]", "Enabled=False", "Endpoint=http://localhost:1234/v1", "Model=other",
            "[Model:Whisper]", "Endpoint=http://localhost:1234/v1/audio/transcriptions", "Model=whisper-1",
            "[Model:Cloud]", "Endpoint=https://api.openai.com/v1", "Model=gpt-5-mini")

        ' As App and MainWindow.LoadConfiguration do it: argument, resolver, LMSetup check, load.
        Dim requested = ModelConfigurationPathResolver.ReadConfigurationArgument({"/USER=Anna", "/LMASPI=""" & iniPath & """"})
        ' The quotes around the /LMASPI value are removed, and /USER is ignored.
        Assert.Equal(iniPath, requested)
        Dim activePath = LMSetupLauncher.EnsureConfiguration(ModelConfigurationPathResolver.GetConfigurationPath(requested))
        Dim configuration = New ConfigurationService().Load(activePath)

        ' All sections are kept in file order, including the disabled and transcription ones, and
        ' the caller filters them.
        Assert.Equal({"Lokal", "Aus", "Whisper", "Cloud"}, configuration.Models.Select(Function(m) m.SectionName).ToArray())
        Dim activeModels = configuration.Models.Where(Function(m) m.Enabled AndAlso Not m.IsTranscription).ToList()
        Assert.Equal({"Lokal", "Cloud"}, activeModels.Select(Function(m) m.SectionName).ToArray())
        ' Default model and display name are normalized alike, so the default finds its profile.
        Assert.Equal("Local Qwen", configuration.General.DefaultModel)
        Assert.Equal("Local Qwen", activeModels(0).DisplayName)
        Assert.False(configuration.General.SendOnEnter)
        ' The localhost profile gets max_tokens, and the profile on the public API host with a
        ' gpt-5 model gets max_completion_tokens.
        Assert.Equal("max_tokens", activeModels(0).MaxTokensParameter)
        Assert.Equal("max_completion_tokens", activeModels(1).MaxTokensParameter)
    End Sub

    <Fact>
    Public Sub ArgumentErrorsAreArgumentExceptions()
        Assert.Equal("", ModelConfigurationPathResolver.ReadConfigurationArgument({"/USER=Anna"}))
        ' A flag without "=value" throws. Two configuration flags in different spellings conflict
        ' even though each alone is valid.
        Assert.Throws(Of ArgumentException)(Function() ModelConfigurationPathResolver.ReadConfigurationArgument({"/LMASPI"}))
        Assert.Contains("nur eine", Assert.Throws(Of ArgumentException)(Function() ModelConfigurationPathResolver.ReadConfigurationArgument({"/LMASPI=/tmp/a.ini", "--config=/tmp/b.ini"})).Message)
    End Sub

    <Fact>
    Public Sub ConfigurationWithoutUsableProfilesIsRefused()
        Dim service As New ConfigurationService()
        Dim folder = TempFolder()
        ' "Enabled=0" counts as disabled. The only other profile is a transcription one, so no
        ' text profile is left.
        Dim allDisabled = WriteIni(folder, "[General]", "[Model:Aus]", "Enabled=0", "Endpoint=http://localhost:1/v1", "Model=m",
                                   "[Model:Whisper]", "Endpoint=http://localhost:1/v1/audio/transcriptions", "Model=w")
        Assert.Contains("kein aktiviertes Textmodellprofil", Assert.Throws(Of InvalidDataException)(Function() service.Load(allDisabled)).Message)

        Dim noProfiles = WriteIni(folder, "[General]", "DefaultModel=Fehlt")
        Assert.Throws(Of InvalidDataException)(Function() service.Load(noProfiles))

        Dim noModel = WriteIni(folder, "[Model:Halb]", "Endpoint=http://localhost:1/v1")
        Assert.Contains("fehlt Model", Assert.Throws(Of InvalidDataException)(Function() service.Load(noModel)).Message)

        Assert.Throws(Of FileNotFoundException)(Function() service.Load(Path.Combine(folder, "fehlt.ini")))
    End Sub

    <Fact>
    Public Sub ChatHistoryRoundTripListAndDelete()
        Dim service As New ChatHistoryService(TempFolder())
        ' Runs of spaces in the title are collapsed to one when saved.
        Dim document As New ChatHistoryDocument With {.Title = "Erste   Frage", .Source = "LMChatter", .ModelProfile = "Lokal"}
        Dim question As New ChatHistoryMessageData With {.Role = "user", .Content = "Was steht in der Datei?", .ContextContent = "Was steht in notiz.txt?", .IsInContext = True}
        ' The folder part of the attachment name is dropped, and only "notiz.txt" is stored.
        question.Attachments.Add(New ChatHistoryFileData With {.FileName = "Daten/notiz.txt", .MimeType = "text/plain", .Base64Data = Convert.ToBase64String({65, 66})})
        document.Messages.Add(question)
        ' "Assistant" is stored lowercase, and the unknown role "tool" is stored as "system".
        document.Messages.Add(New ChatHistoryMessageData With {.Role = "Assistant", .Content = "AB", .Reasoning = "kurz", .IsInContext = True})
        document.Messages.Add(New ChatHistoryMessageData With {.Role = "tool", .Content = "Hinweis"})

        Dim summary = service.Save(document)
        ' Ids are 32 lowercase hex characters.
        Assert.Matches("^[0-9a-f]{32}$", summary.Id)
        Assert.Equal("Erste Frage", summary.Title)
        ' Preview takes the first user message's Content, not its ContextContent.
        Assert.Equal("Was steht in der Datei?", summary.Preview)
        Assert.Equal(3, summary.MessageCount)
        Assert.Single(service.ListSummaries())

        Dim loaded = service.Load(summary.Id)
        Assert.Equal({"user", "assistant", "system"}, loaded.Messages.Select(Function(m) m.Role).ToArray())
        Assert.Equal("notiz.txt", loaded.Messages(0).Attachments(0).FileName)
        Assert.Equal(New Byte() {65, 66}, Convert.FromBase64String(loaded.Messages(0).Attachments(0).Base64Data))
        Assert.Equal("Was steht in notiz.txt?", loaded.Messages(0).ContextContent)
        Assert.Equal("kurz", loaded.Messages(1).Reasoning)
        Assert.True(loaded.Messages(1).IsInContext)

        ' A later save under the same id replaces the entry.
        loaded.Messages.Add(New ChatHistoryMessageData With {.Role = "user", .Content = "Noch etwas"})
        ' The loaded document keeps its id, so saving again replaces the entry instead of adding
        ' one.
        service.Save(loaded)
        Assert.Equal(4, service.ListSummaries().Single().MessageCount)

        service.Delete(summary.Id)
        Assert.Empty(service.ListSummaries())
        Assert.Throws(Of FileNotFoundException)(Function() service.Load(summary.Id))
        ' An id shaped like a path is refused as invalid data.
        Assert.Throws(Of InvalidDataException)(Function() service.Load("..\..\x"))
    End Sub

    ''' <summary>
    ''' A single fenced block is unwrapped to its code, and its extension comes from the language
    ''' tag or from the code itself, as with the untagged SQL. Prose around a block, or two blocks,
    ''' gives ".md" with the full answer. A leading "#" line followed by Python imports counts as
    ''' Python.
    ''' </summary>
    <Theory>
    <InlineData("```python" & vbLf & "print(1)" & vbLf & "```", ".py", "print(1)")>
    <InlineData("```" & vbLf & "SELECT a FROM t" & vbLf & "```", ".sql", "SELECT a FROM t")>
    <InlineData("# Titel" & vbLf & vbLf & "- eins" & vbLf & "- zwei", ".md", Nothing)>
    <InlineData("Erklärung:" & vbLf & "```vb" & vbLf & "Dim a = 1" & vbLf & "```" & vbLf & "Fertig.", ".md", Nothing)>
    <InlineData("{""a"": [1, 2]}", ".json", Nothing)>
    <InlineData("Imports System" & vbLf & "Module M" & vbLf & "End Module", ".vb", Nothing)>
    <InlineData("Nur ein Satz.", ".txt", Nothing)>
    <InlineData("```vb" & vbLf & "Dim a = 1" & vbLf & "```" & vbLf & "Dann:" & vbLf & "```py" & vbLf & "a = 1" & vbLf & "```", ".md", Nothing)>
    <InlineData("# Pfad setzen" & vbLf & "import os" & vbLf & "print(os.sep)", ".py", Nothing)>
    <InlineData("public class Demo" & vbLf & "{" & vbLf & "}", ".cs", Nothing)>
    Public Sub SaveDetectsCodeAndMarkdownAnswers(answer As String, extension As String, savedContent As String)
        Dim detected = ContentSaveService.DetectResponse(answer)
        Assert.Equal(extension, detected.Extension)
        ' Nothing in savedContent means the saved content must equal the whole answer.
        Assert.Equal(If(savedContent, answer), detected.Content)
        Assert.EndsWith(extension, detected.SuggestedFileName)
        ' Filter is in the file-dialog form "text|*.ext|…", checked through the "|*.ext|" part.
        Assert.Contains("|*" & extension & "|", detected.Filter)
    End Sub

    <Fact>
    Public Sub ContextAnalyzerWarnsNearAndOverTheWindow()
        Dim analyzer As New ContextAnalyzer()
        Dim model As New ModelConfiguration With {.ContextWindow = 1000, .MaxOutputTokens = 800, .ContextWarningPercent = 0.85}
        ' Notices are not context: only user and assistant turns count.
        Dim notice As New ChatTurn(ChatRole.SystemMessage, New String("x"c, 5000))

        Dim small = analyzer.Analyze(model, {notice, New ChatTurn(ChatRole.User, "Hallo")})
        ' The 5000-character notice adds nothing, so only "Hallo" counts.
        Assert.Equal(9, small.PromptTokens)
        Assert.False(small.IsNearLimit OrElse small.IsExceeded)

        Dim near = analyzer.Analyze(model, {New ChatTurn(ChatRole.User, New String("a"c, 200))})
        ' 863 of the 1000-token window is 86.3%, above the 0.85 warning share but still within the
        ' window.
        Assert.Equal(863, near.TotalTokens)
        Assert.True(near.IsNearLimit)
        Assert.False(near.IsExceeded)

        Dim over = analyzer.Analyze(model, {New ChatTurn(ChatRole.User, New String("a"c, 360)), New ChatTurn(ChatRole.Assistant, New String("b"c, 360))})
        Assert.True(over.IsExceeded)
        ' The flags exclude each other: once the window is exceeded, IsNearLimit is False.
        ' ExceededBy 11 means a total of 1011.
        Assert.False(over.IsNearLimit)
        Assert.Equal(11, over.ExceededBy)

        ' Many short words count by words, not by characters.
        Assert.Equal(14, analyzer.EstimateTextTokens("a b c d e f g h i j"))
    End Sub

    <Fact>
    Public Sub OutputTokenPolicyNamesAndStripsTheLimit()
        ' The public API host with an o-series model turns the legacy name max_output_tokens into
        ' max_completion_tokens. gpt-4o with no name gets max_tokens. A localhost endpoint keeps
        ' max_tokens even for gpt-5, and a custom name is kept.
        Assert.Equal("max_completion_tokens", OutputTokenPolicy.ResolveChatParameter("https://api.openai.com/v1/chat/completions", "o3-mini", "max_output_tokens"))
        Assert.Equal("max_tokens", OutputTokenPolicy.ResolveChatParameter("https://api.openai.com/v1", "gpt-4o", ""))
        Assert.Equal("max_tokens", OutputTokenPolicy.ResolveChatParameter("http://localhost:1234/v1", "gpt-5", "max_tokens"))
        Assert.Equal("my_limit", OutputTokenPolicy.ResolveChatParameter("https://api.openai.com/v1", "gpt-5", "my_limit"))

        Dim body As New Dictionary(Of String, Object) From {{"messages", New List(Of Object)}, {"max_tokens", 10}}
        OutputTokenPolicy.AddLimit(body, "max_completion_tokens", 10)
        ' FinalizeBody removes the limit key that does not belong to this endpoint and model,
        ' leaving only max_completion_tokens.
        OutputTokenPolicy.FinalizeBody(body, 10, "https://api.openai.com/v1", "gpt-5", "max_tokens")
        Assert.False(body.ContainsKey("max_tokens"))
        Assert.Equal(10, body("max_completion_tokens"))

        Dim generation As New Dictionary(Of String, Object) From {{"maxOutputTokens", 10}, {"temperature", 1}}
        Dim noLimit As New Dictionary(Of String, Object) From {{"generationConfig", generation}, {"max_tokens", 10}}
        ' A limit of 0 removes every limit, including maxOutputTokens nested in generationConfig,
        ' while other settings such as temperature stay.
        OutputTokenPolicy.FinalizeBody(noLimit, 0, "http://localhost:1234/v1", "m", "max_tokens")
        Assert.False(noLimit.ContainsKey("max_tokens"))
        Assert.Equal({"temperature"}, generation.Keys.ToArray())
    End Sub

    <Fact>
    Public Sub SendFallsBackFromStreamingAndStopsOnCancel()
        ' Only the failure paths run here: a read answer is a ModelResponse, whose file list holds
        ' WPF preview images that Mono cannot load.
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        Dim port = CType(listener.LocalEndpoint, Net.IPEndPoint).Port
        listener.Stop()
        Using server As New ModelServer("127.0.0.1:" & port)
            server.Start()
            Dim client As New ModelClient()
            Dim turns = {New ChatTurn(ChatRole.User, "Hallo")}
            Dim stream As New Progress(Of ModelStreamUpdate)()
            ' The "/fehlt" suffix makes the server answer 404.
            Dim model As New ModelConfiguration With {.DisplayName = "Lokal", .Endpoint = server.BaseAddress & "/fehlt", .Model = "qwen", .ApiKey = "k"}
            ' GetAwaiter().GetResult() rethrows the task's own exception instead of an
            ' AggregateException, so Assert.Throws sees ModelCommunicationException directly.
            Dim send = Sub() client.SendAsync(model, turns, Nothing, Nothing, stream, False, CancellationToken.None).GetAwaiter().GetResult()

            ' Auto: the refused stream is retried as one complete request, whose error is shown.
            Assert.StartsWith("HTTP 404", Assert.Throws(Of ModelCommunicationException)(send).Message)
            ' Two requests reach "/fehlt": the streaming attempt and the single complete retry.
            Assert.Equal(2, server.Requests.Count(Function(line) line.Contains("/fehlt")))
            model.StreamingMode = "Enabled"
            ' With forced streaming there is no retry, and the message names the forced mode.
            Assert.Contains("erzwungene Live-Streaming", Assert.Throws(Of ModelCommunicationException)(send).Message)
            model.ApiKey = ""
            Assert.Contains("kein API-Key", Assert.Throws(Of ModelCommunicationException)(send).Message)

            model.Endpoint = server.BaseAddress
            model.ApiKey = "k"
            Using cancellation As New CancellationTokenSource()
                ' The token is cancelled before the call, so any OperationCanceledException
                ' subtype is accepted.
                cancellation.Cancel()
                Assert.ThrowsAny(Of OperationCanceledException)(Sub() client.SendAsync(model, turns, Nothing, Nothing, stream, False, cancellation.Token).GetAwaiter().GetResult())
            End Using
        End Using
    End Sub

End Class
