' 003_LMSetup: its jobs through the services the App class and the settings window call (no WPF
' type): first-run creation, profiles saved and loaded, export and backup, connection test.
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports LMSetup.Models
Imports LMSetup.Services

Public Class LMSetupTests

    Private Shared Function NewIniPath() As String
        Return Path.Combine(Path.GetTempPath(), "lmsetup-" & Guid.NewGuid().ToString("N"), "LMASPI.INI")
    End Function

    Private Shared Function CreateConfiguration(iniPath As String) As ConfigurationService
        Dim service As New ConfigurationService(iniPath)
        Assert.True(service.PrepareForStartup(Function(path) True))
        Return service
    End Function

    <Fact>
    Public Sub FirstRunCreatesTheFileFromTheTemplateOnlyAfterConfirmation()
        Dim iniPath = NewIniPath()
        Dim service As New ConfigurationService(iniPath)
        Assert.False(service.PrepareForStartup(Function(path) False))
        Assert.False(File.Exists(iniPath))

        Assert.True(service.PrepareForStartup(Function(path) True))
        Dim configuration = service.Load(iniPath)
        Assert.Contains(configuration.Models, Function(m) m.SectionName = "Local" AndAlso m.Model = "openai/gpt-oss-20b")
        Assert.Contains(configuration.Models, Function(m) m.IsTranscription)
        Assert.All(configuration.Models, Sub(m) Assert.False(m.Enabled))
        Assert.Equal("", configuration.General.DefaultModel)
    End Sub

    <Fact>
    Public Sub RenamedProfileRoundTripsAndMissingCatalogProfilesReturnAtStart()
        Dim iniPath = NewIniPath()
        Dim service = CreateConfiguration(iniPath)
        Dim configuration = service.Load(iniPath)
        Dim local = configuration.Models.Single(Function(m) m.SectionName = "Local")
        local.PreviousSectionNames.Add(local.SectionName)
        local.SectionName = "Mein Modell"
        local.Enabled = True
        local.WeldenorKiKey = "geheim-123"
        configuration.General.DefaultModel = "Mein Modell"
        configuration.Models.RemoveAll(Function(m) m.IsTranscription)
        service.Save(configuration, iniPath)
        Assert.DoesNotContain("geheim-123", File.ReadAllText(iniPath))

        ' The next start imports the deleted catalog profile again, disabled, but not the renamed one.
        Assert.True(service.PrepareForStartup(Function(path) False))
        Dim loaded = service.Load(iniPath)
        Dim renamed = loaded.Models.Single(Function(m) m.SectionName = "Mein Modell")
        Assert.True(renamed.Enabled)
        Assert.Equal({"Local"}, renamed.PreviousSectionNames)
        Assert.Equal("geheim-123", renamed.WeldenorKiKey)
        Assert.Equal("Mein Modell", loaded.General.DefaultModel)
        Assert.DoesNotContain(loaded.Models, Function(m) m.SectionName = "Local")
        Assert.False(loaded.Models.Single(Function(m) m.IsTranscription).Enabled)
    End Sub

    <Fact>
    Public Sub ExportRemovesKeysOnlyWhenAskedAndMovesLocalHostsToLocalhost()
        Dim iniPath = NewIniPath()
        Dim service = CreateConfiguration(iniPath)
        Dim configuration = service.Load(iniPath)
        Dim local = configuration.Models.Single(Function(m) m.SectionName = "Local")
        local.Endpoint = "http://gpu-box:1234/v1/chat/completions"
        local.ApiKey = "sk-plain"
        local.WeldenorKiKey = "geheim-123"
        local.ExtraHeaders("X-Api-Key") = "hdr-secret"
        service.Save(configuration, iniPath)
        Dim storedKey = File.ReadAllLines(iniPath).Single(Function(line) line.StartsWith("WeldenorKiKey=weldenor-suite-v1:"))

        Dim exportPath = Path.Combine(Path.GetDirectoryName(iniPath), "export.ini")
        ConfigurationExportService.ExportFile(iniPath, exportPath, True)
        Dim exported = File.ReadAllLines(exportPath)
        Assert.DoesNotContain(storedKey, exported)
        Assert.Contains("WeldenorKiKey=", exported)
        Assert.DoesNotContain(exported, Function(line) line.Contains("sk-plain") OrElse line.Contains("hdr-secret"))
        Assert.Contains("Endpoint=http://localhost:1234/v1/chat/completions", exported)

        Dim backupPath = Path.Combine(Path.GetDirectoryName(iniPath), "backup.ini")
        ConfigurationExportService.ExportFile(iniPath, backupPath, False)
        Dim backup = service.Load(backupPath).Models.Single(Function(m) m.SectionName = "Local")
        Assert.Equal("geheim-123", backup.WeldenorKiKey)
        Assert.Equal("sk-plain", backup.ApiKey)
        Assert.Equal("http://localhost:1234/v1/chat/completions", backup.Endpoint)

        Assert.Throws(Of IOException)(Sub() ConfigurationExportService.ExportFile(iniPath, iniPath, True))
    End Sub

    Private Shared Function FreeAddress() As String
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Return "127.0.0.1:" & port
    End Function

    <Fact>
    Public Sub ConnectionTestPassesForChatTranscriptionAndSpeechAgainstTheServer()
        Dim iniPath = NewIniPath()
        Dim service = CreateConfiguration(iniPath)
        Dim models = service.Load(iniPath).Models
        Using server As New ModelServer(FreeAddress())
            server.Start()
            Dim speech As New ModelConfiguration With {.SectionName = "TTS", .ModelType = "TextToSpeech", .Model = "tts", .AuthHeader = String.Empty}
            speech.ExtraBody("voice") = "ryan"
            For Each model In {models.Single(Function(m) m.SectionName = "Local"), models.Single(Function(m) m.IsTranscription), speech}
                ' A bare /v1 base is completed to the path of the profile's type.
                model.Endpoint = server.BaseAddress
                Dim client As New ModelClient()
                client.TestConnectionAsync(model, CancellationToken.None).GetAwaiter().GetResult()
            Next
            Assert.Contains(server.Requests, Function(line) line.Contains("/v1/chat/completions"))
            Assert.Contains(server.Requests, Function(line) line.Contains("/v1/audio/transcriptions"))
            Assert.Contains(server.Requests, Function(line) line.Contains("/v1/audio/speech"))
        End Using
    End Sub

    <Fact>
    Public Sub ConnectionTestFailsOnServerErrorsAndMissingSettings()
        Dim iniPath = NewIniPath()
        Dim local = CreateConfiguration(iniPath).Load(iniPath).Models.Single(Function(m) m.SectionName = "Local")
        Dim client As New ModelClient()
        Using server As New ModelServer(FreeAddress())
            server.Start()
            local.Endpoint = server.BaseAddress & "/nothing"
            Dim failure = Assert.Throws(Of ModelCommunicationException)(Sub() client.TestConnectionAsync(local, CancellationToken.None).GetAwaiter().GetResult())
            Assert.StartsWith("HTTP 404", failure.Message)

            ' A profile with an auth header and no key, or a speech profile without a voice, sends nothing.
            local.Endpoint = server.BaseAddress
            local.AuthHeader = "Authorization"
            Assert.Throws(Of ModelCommunicationException)(Sub() client.TestConnectionAsync(local, CancellationToken.None).GetAwaiter().GetResult())
            Dim speech As New ModelConfiguration With {.SectionName = "TTS", .ModelType = "TextToSpeech", .Model = "tts", .AuthHeader = String.Empty, .Endpoint = server.BaseAddress}
            Assert.Contains("Body.voice", Assert.Throws(Of ModelCommunicationException)(Sub() client.TestConnectionAsync(speech, CancellationToken.None).GetAwaiter().GetResult()).Message)
            Assert.Single(server.Requests)
        End Using
    End Sub

End Class
