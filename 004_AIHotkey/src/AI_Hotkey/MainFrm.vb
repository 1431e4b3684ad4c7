' Runs as a hidden tray application that turns system-wide Ctrl+Shift hotkeys, tray menu clicks
' and custom window messages from companion programs into text requests against a configured
' language model. Startup takes a named mutex, works out the configuration paths from the command
' line and the registry, loads the model catalog and user INI, registers the hotkeys, and launches
' the companion executables. Requests come either from the clipboard through ChatGPTAnfrage or
' from queue files through OpenQueue and ProcessCentralQueueAsync. The shared
' AIHotkeyMod.IsRunning flag allows only one request at a time. The answer goes to the clipboard,
' a text viewer, a simulated paste or a queue answer file.
Imports System.Globalization
Imports System.Runtime.InteropServices
Imports System.IO
Imports NAudio.Wave
Imports BeltaNor

Namespace AI_Hotkey
Public Class MainFrm

    ''' <summary>
    ''' Held in a shared field so the mutex created at startup stays referenced, and therefore
    ''' owned, for the life of the process; a second instance sees it and quits.
    ''' </summary>
    Private Shared mutex As Threading.Mutex ' Try to restrict the application to one instance only.
    Private Const WM_GETTEXT As Integer = 13
    Private Const WM_GETTEXTLENGTH As Integer = 14
    Private Const WM_GETSEL As Integer = &HB0

    ' Modifiers.
    Public Const MOD_ALT As Integer = 1
    Public Const MOD_CONTROL As Integer = 2
    Public Const MOD_SHIFT As Integer = 4

    ' The hotkey message.
    Public Const WM_HOTKEY As Integer = &H312
    Public Const WM_USER As Integer = &H400

    ''' <summary>
    ''' Evaluates to 0x401. Companion programs send this message with a command code in WParam, and
    ''' WndProc dispatches on that code.
    ''' </summary>
    Public Const CUSTOM_MESSAGE = WM_USER + 1


    ' Hotkey ID values.
    Public Const HOTKEY_ID_KORR As Integer = 1
    ''' <summary>
    ''' Each ID is both the RegisterHotKey id and the Type argument of ChatGPTAnfrage, which selects
    ''' the system prompt and the progress animation.
    ''' </summary>
    Public Const HOTKEY_ID_VERB As Integer = 2
    Public Const HOTKEY_ID_LANG As Integer = 3
    Public Const HOTKEY_ID_LANG2 As Integer = 4
    ''' <summary>
    ''' Used only as a Type value for queue-file requests; no RegisterHotKey call in this class uses
    ''' it.
    ''' </summary>
    Public Const HOTKEY_ID_QUEUE As Integer = 5
    Public Const HOTKEY_ID_CHAT As Integer = 6
    Public Const HOTKEY_ID_SPEECHBOX As Integer = 7

    ' Hotkeys lokal aus INI-Datei einlesen
    Public K1, K2, K3, K4, K5 As String, K6 As String

    ''' <summary>
    ''' The progress form of the request currently running in ChatGPTAnfrage, or Nothing when none
    ''' is running; HandleProgress writes status text into it.
    ''' </summary>
    Public AktMSG As MINIMSG

    ' soundplayer und .wav Datei
    Private player As System.Media.SoundPlayer
    ''' <summary>
    ''' Set only once SIGNAL.WAV is found in the program directory; PlayConfirmationSound checks it
    ''' together with player.
    ''' </summary>
    Private IS_Player_Available As Boolean

    ''' <summary>
    ''' Registered once when the type is initialised. Explorer broadcasts this message when it
    ''' (re)creates the taskbar, and WndProc uses it to re-add the tray icon; zero means
    ''' registration failed and the check is skipped.
    ''' </summary>
    Private Shared ReadOnly TaskbarCreatedMessage As UInteger = RegisterWindowMessage("TaskbarCreated")

    Private Const StartupLogFileName As String = "AI-HOTKEY-STARTUP.log"
    ''' <summary>
    ''' Not a window message of its own: it is the WParam code carried by CUSTOM_MESSAGE to ask for
    ''' a settings reload.
    ''' </summary>
    Private Const SettingsChangedMessageCode As Integer = 4000

    ''' <summary>
    ''' True only in the instance that acquired the mutex, so a second instance that quits
    ''' immediately never kills the AI-BAR process belonging to the first.
    ''' </summary>
    Private _ownsCompanionLifecycle As Boolean
    ''' <summary>
    ''' Integer rather than Boolean so Interlocked.Exchange can flip it atomically; FormClosing and
    ''' ProcessExit both call ShutdownAIBar, and only the first call does the cleanup.
    ''' </summary>
    Private _shutdownCleanupStarted As Integer
    ''' <summary>
    ''' Merges a burst of settings-changed messages into one queued reload; cleared when the reload
    ''' finishes or when it could not be posted.
    ''' </summary>
    Private _settingsReloadScheduled As Boolean
    ''' <summary>
    ''' Gates Shown handling and the TaskbarCreated branch of WndProc, so a failed or duplicate
    ''' start never shows a tray icon.
    ''' </summary>
    Private _startupCompleted As Boolean
    ''' <summary>
    ''' Process ID of the last started AI-TRANSCRIPT instance, or 0 if none was started;
    ''' TryStartImprovePrompt passes it on to the prompt recorder.
    ''' </summary>
    Private _transcriptProcessId As Integer
    ''' <summary>
    ''' Read from the RUN section of a legacy queue file in OpenQueue and used later by the queue
    ''' branch of ChatGPTAnfrage to decide whether to paste.
    ''' </summary>
    Private _queueDirektToApp As Boolean

    ''' <summary>
    ''' Any exception during configuration is logged to the startup log and shown. The application
    ''' then exits, because _startupCompleted stays False. A False return without an exception
    ''' (second instance, or setup launched) also ends the application, but silently.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As System.Object,
                           ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            _startupCompleted = InitializeCentralConfiguration()
        Catch ex As Exception
            WriteStartupFailure(ex)
            AIHotkeyMod.ShowMessageBox($"AI-HOTKEY konnte nicht gestartet werden:{Environment.NewLine}{ex.Message}")
        End Try

        ' The tray icon is hidden before exit so no orphaned icon remains in the notification
        ' area.
        If Not _startupCompleted Then
            NotifyIcon1.Visible = False
            Application.Exit()
        End If
    End Sub

    ''' <summary>
    ''' The main form exists only as a message window for hotkeys and companion messages, so it is
    ''' hidden right after the first Shown event whether or not the tray icon could be set up.
    ''' </summary>
    Private Sub MainFrm_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        If Not _startupCompleted Then
            Me.Hide()
            Return
        End If

        Try
            EnsureTrayIconVisible()
        Catch ex As Exception
            WriteStartupFailure(ex)
            AIHotkeyMod.ShowMessageBox($"Das AI-Hotkey-Tray-Icon konnte nicht initialisiert werden:{Environment.NewLine}{ex.Message}")
        Finally
            Me.Hide()
        End Try
    End Sub

    ''' <summary>
    ''' Falls back to the form icon when the designer gave the tray icon none, and throws if neither
    ''' exists, since a NotifyIcon without an icon shows nothing. Called at first show and again
    ''' whenever Explorer announces a new taskbar.
    ''' </summary>
    Private Sub EnsureTrayIconVisible()
        If NotifyIcon1.Icon Is Nothing Then
            NotifyIcon1.Icon = Me.Icon
        End If

        If NotifyIcon1.Icon Is Nothing Then
            Throw New InvalidOperationException("Die Ressource für das AI-Hotkey-Tray-Icon fehlt.")
        End If

        NotifyIcon1.ContextMenuStrip = AIContextMenu
        SetTrayText(NotifyIcon1.Text)
        ' A visibility toggle forces a fresh registration of the icon
        ' in the notification area.
        NotifyIcon1.Visible = False
        ' Turning Visible off and then on makes the NotifyIcon add itself to the notification area
        ' again, which is needed after Explorer restarts.
        NotifyIcon1.Visible = True
    End Sub

    ''' <summary>
    ''' Null or blank input becomes "AI-Hotkey". The text is cut to 63 characters because longer
    ''' tray text is rejected by NotifyIcon.Text. With the default keys the hotkey summary built in
    ''' ReadCentralSettings is exactly 63 characters long.
    ''' </summary>
    Private Sub SetTrayText(value As String)
        Dim trayText As String = If(value, String.Empty).Trim()
        If trayText.Length = 0 Then
            trayText = "AI-Hotkey"
        End If

        If trayText.Length > 63 Then
            trayText = trayText.Substring(0, 63)
        End If

        NotifyIcon1.Text = trayText
        NotifyIcon1.BalloonTipText = trayText
    End Sub

    ''' <summary>
    ''' Appends a timestamped exception dump and a line of 80 dashes to the startup log under the
    ''' local application data folder. Every failure inside, including a missing folder or a locked
    ''' file, is swallowed, so logging can never raise a second error from within a catch block.
    ''' </summary>
    Private Shared Sub WriteStartupFailure(ex As Exception)
        Try
            Dim logDirectory As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "MCAILOG")
            IO.Directory.CreateDirectory(logDirectory)
            Dim logPath As String = IO.Path.Combine(logDirectory, StartupLogFileName)
            Dim logEntry As String = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & Environment.NewLine & ex.ToString() & Environment.NewLine & New String("-"c, 80) & Environment.NewLine
            IO.File.AppendAllText(logPath, logEntry, System.Text.Encoding.UTF8)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Returns False when another instance already holds the mutex or when the model setup was
    ''' launched instead. It throws when required configuration is missing. The order matters: paths
    ''' must be set before migration, the model catalog must be loaded before ReadStandard resolves
    ''' the models, and INITApplikation is set before the companions start.
    ''' </summary>
    Private Function InitializeCentralConfiguration() As Boolean
        ' Moves the still-visible form off screen so it does not flash during startup before Shown
        ' hides it.
        Me.Left = -10000
        ShowInTaskbar = False

        Dim singleInstanceAcquired As Boolean
        ' Passing True asks for initial ownership. singleInstanceAcquired is False when a mutex of
        ' this name already exists, meaning another instance is running.
        mutex = New Threading.Mutex(True, "AI-HOTKEY", singleInstanceAcquired)
        If Not singleInstanceAcquired Then
            mutex.Dispose()
            Return False
        End If

        ' Set only after the mutex was acquired, so only the owning instance registers the exit
        ' cleanup that kills AI-BAR.
        _ownsCompanionLifecycle = True
        AddHandler AppDomain.CurrentDomain.ProcessExit, AddressOf CurrentDomain_ProcessExit
        Dim mcaiDirectory As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "MCAI")
        IO.Directory.CreateDirectory(mcaiDirectory)
        ' The request (ANF) and answer (ANT) queue files always live under the local MCAI folder,
        ' in both configuration modes.
        AIHotkeyMod.QueueFileANF = IO.Path.Combine(mcaiDirectory, "AI.ANF")
        AIHotkeyMod.QueueFileANT = IO.Path.Combine(mcaiDirectory, "AI.ANT")

        ' With no /USERNAME or /USER argument, the computer name becomes the user and all
        ' configuration is local. With one, all paths are derived from the MCPATH found in the
        ' registry.
        Dim requestedUserName As String = GetRequestedUserName()
        If String.IsNullOrWhiteSpace(requestedUserName) Then
            AIHotkeyMod.ConfigForIXDELIX = False
            AIHotkeyMod.UserName = My.Computer.Name
            AIHotkeyMod.STDINIFILE = LMConfigurationPaths.LocalUserConfigurationPath()
            AIHotkeyMod.LMASPIFile = LMConfigurationPaths.LocalModelConfigurationPath()
            AIHotkeyMod.TranscriptRulesFile = LMConfigurationPaths.LocalTranscriptRulesPath()
            ' Copies older local files to the new locations only when the new file does not exist
            ' yet, so existing configuration is never overwritten.
            TryMigrateTranscriptRules(AIHotkeyMod.TranscriptRulesFile, LMConfigurationPaths.LegacyLocalTranscriptRulesPath())
            MigrateLocalUserConfiguration(AIHotkeyMod.STDINIFILE)
        Else
            AIHotkeyMod.ConfigForIXDELIX = True
            AIHotkeyMod.UserName = requestedUserName
            ' Throws when none of the registry values holds a path, because without MCPATH no
            ' central configuration file can be located.
            AIHotkeyMod.MCPATH = GetMcPathFromRegistry()
            If String.IsNullOrWhiteSpace(AIHotkeyMod.MCPATH) Then
                Throw New InvalidDataException("Für /USERNAME wurde kein MCPATH im WELDENOR-Registryzweig gefunden.")
            End If

            AIHotkeyMod.STDINIFILE = LMConfigurationPaths.McUserConfigurationPath(AIHotkeyMod.MCPATH, AIHotkeyMod.UserName)
            AIHotkeyMod.LMASPIFile = LMConfigurationPaths.McModelConfigurationPath(AIHotkeyMod.MCPATH)
            AIHotkeyMod.TranscriptRulesFile = LMConfigurationPaths.McTranscriptRulesPath(AIHotkeyMod.MCPATH)
            TryMigrateTranscriptRules(AIHotkeyMod.TranscriptRulesFile, LMConfigurationPaths.LegacyMcTranscriptRulesPath(AIHotkeyMod.MCPATH, AIHotkeyMod.UserName))
            ' Creates the central user INI from the legacy per-user file or from built-in defaults
            ' when it is missing, so the existence check below passes.
            EnsureMcUserConfiguration(AIHotkeyMod.STDINIFILE, LMConfigurationPaths.LegacyMcUserConfigurationPath(AIHotkeyMod.MCPATH, AIHotkeyMod.UserName))
        End If

        ' Keeps a second copy of the chosen user INI path under a separate name; both hold the
        ' same value after startup.
        AIHotkeyMod.STDINIFILEREG = AIHotkeyMod.STDINIFILE

        ' In local mode, a missing LMASPI.INI opens LMSetup.exe instead of starting; the user is
        ' told to restart afterwards.
        If StartLocalModelSetupIfRequired() Then Return False

        If Not IO.File.Exists(AIHotkeyMod.STDINIFILE) Then
            Throw New FileNotFoundException("Die Benutzerkonfiguration wurde nicht gefunden.", AIHotkeyMod.STDINIFILE)
        End If

        ' The catalog must be loaded before ReadStandard, which resolves the text and
        ' transcription models from it.
        AIHotkeyMod.CentralModelCatalog = New LMModelConfigurationService().Load(AIHotkeyMod.LMASPIFile)
        ReadStandard()
        AIHotkeyMod.INITApplikation = True
        StartCompanionApplications()
        Return True
    End Function

    ''' <summary>
    ''' Returns True only after the setup process was actually started, which tells the caller to
    ''' abort startup. It throws when Process.Start returns Nothing. The process handle is disposed
    ''' at once, and nothing waits for the setup to finish.
    ''' </summary>
    Private Function StartLocalModelSetupIfRequired() As Boolean
        Dim startInfo As ProcessStartInfo = CreateLocalModelSetupStartInfo(AIHotkeyMod.ConfigForIXDELIX, AIHotkeyMod.LMASPIFile, Application.StartupPath)
        If startInfo Is Nothing Then Return False

        AIHotkeyMod.ShowMessageBox(
            $"Die lokale LMASPI.INI wurde nicht gefunden:{Environment.NewLine}{AIHotkeyMod.LMASPIFile}{Environment.NewLine}{Environment.NewLine}LM-Setup wird jetzt zur Einrichtung geöffnet. Bitte konfigurieren und speichern Sie dort die Modelle und starten Sie AI-HOTKEY anschließend erneut.")

        Using setupProcess = Diagnostics.Process.Start(startInfo)
            If setupProcess Is Nothing Then
                Throw New InvalidOperationException("LM-Setup konnte nicht gestartet werden: " & startInfo.FileName)
            End If
        End Using

        ' Reached only when a setup process was started.
        Return True
    End Function

    ''' <summary>
    ''' Returns Nothing, meaning no setup is needed, in central mode or whenever the model
    ''' configuration file already exists.
    ''' </summary>
    Private Shared Function CreateLocalModelSetupStartInfo(isIxdelixMode As Boolean, modelConfigurationPath As String, applicationDirectory As String) As ProcessStartInfo
        If isIxdelixMode OrElse IO.File.Exists(modelConfigurationPath) Then Return Nothing
        Return CreateModelSetupStartInfo(modelConfigurationPath, applicationDirectory)
    End Function

    ''' <summary>
    ''' Resolves LMSetup.exe in the program directory and passes it the absolute path of the model
    ''' configuration file as one quoted argument. Blank inputs throw ArgumentException, and a
    ''' missing setup executable throws FileNotFoundException naming both paths.
    ''' </summary>
    Friend Shared Function CreateModelSetupStartInfo(modelConfigurationPath As String, applicationDirectory As String) As ProcessStartInfo
        If String.IsNullOrWhiteSpace(modelConfigurationPath) Then Throw New ArgumentException("Der lokale LMASPI.INI-Pfad fehlt.")
        If String.IsNullOrWhiteSpace(applicationDirectory) Then Throw New ArgumentException("Das AI-HOTKEY-Programmverzeichnis fehlt.")
        ' GetFullPath turns a relative startup path into an absolute one, so the working directory
        ' and the executable path agree.
        Dim applicationFullPath As String = IO.Path.GetFullPath(applicationDirectory)
        Dim setupPath As String = IO.Path.Combine(applicationFullPath, "LMSetup.exe")
        If Not IO.File.Exists(setupPath) Then
            Throw New IO.FileNotFoundException($"Die Modellkonfiguration konnte nicht geöffnet werden: {modelConfigurationPath}{Environment.NewLine}Die Einrichtung konnte nicht geöffnet werden, weil LMSetup.exe im AI-HOTKEY-Programmverzeichnis fehlt: {setupPath}", setupPath)
        End If
        Return New ProcessStartInfo With {
            .FileName = setupPath,
            .WorkingDirectory = applicationFullPath,
            .Arguments = QuoteCommandLineArgument(IO.Path.GetFullPath(modelConfigurationPath)),
            .UseShellExecute = True,
            .WindowStyle = ProcessWindowStyle.Normal
        }
    End Function

    ''' <summary>
    ''' Best-effort copy of a legacy transcript rules file. It does nothing if the destination
    ''' already exists or the legacy file is missing. Failures are only logged, so a broken
    ''' migration never stops startup.
    ''' </summary>
    Private Shared Sub TryMigrateTranscriptRules(destinationPath As String, legacyPath As String)
        Try
            ' The destination is checked first, so rules the user has already edited are never
            ' replaced.
            If IO.File.Exists(destinationPath) OrElse Not IO.File.Exists(legacyPath) Then Return
            Dim destinationDirectory As String = IO.Path.GetDirectoryName(destinationPath)
            If String.IsNullOrWhiteSpace(destinationDirectory) Then Return
            IO.Directory.CreateDirectory(destinationDirectory)
            IO.File.Copy(legacyPath, destinationPath, False)
        Catch ex As Exception
            WriteStartupFailure(New IO.IOException($"Die bisherige Transkript-Korrekturdatei konnte nicht nach {destinationPath} übernommen werden.", ex))
        End Try
    End Sub

    ''' <summary>
    ''' Scans the command-line arguments from index 1, because index 0 is the executable. It accepts
    ''' "/USERNAME=name", "/USER=name", or the bare switch followed by the name as the next
    ''' argument, all case-insensitive. The first match wins. Without a match it returns an empty
    ''' string, which selects local mode.
    ''' </summary>
    Private Shared Function GetRequestedUserName() As String
        Dim arguments() As String = Environment.GetCommandLineArgs()
        For i As Integer = 1 To arguments.Length - 1
            Dim argument As String = arguments(i).Trim()
            For Each prefix As String In {"/USERNAME=", "/USER="}
                If argument.StartsWith(prefix, StringComparison.OrdinalIgnoreCase) Then
                    Return ValidateUserName(argument.Substring(prefix.Length))
                End If
            Next
            ' A bare switch as the last argument has no value after it and throws instead of
            ' silently falling back to local mode.
            If argument.Equals("/USERNAME", StringComparison.OrdinalIgnoreCase) OrElse argument.Equals("/USER", StringComparison.OrdinalIgnoreCase) Then
                If i + 1 >= arguments.Length Then Throw New ArgumentException($"Nach {argument} fehlt der Benutzername.")
                Return ValidateUserName(arguments(i + 1))
            End If
        Next
        Return String.Empty
    End Function

    ''' <summary>
    ''' Trims spaces and then surrounding double quotes, so a value such as  "PC01"  becomes PC01.
    ''' An empty result throws, and so does any character that is not allowed in file names, because
    ''' the name becomes part of configuration file paths.
    ''' </summary>
    Private Shared Function ValidateUserName(value As String) As String
        Dim userName As String = If(value, String.Empty).Trim().Trim(""""c)
        If userName.Length = 0 Then Throw New ArgumentException("Der Benutzername ist leer.")
        If userName.IndexOfAny(IO.Path.GetInvalidFileNameChars()) >= 0 Then
            Throw New ArgumentException("Der Benutzername enthält ungültige Zeichen.")
        End If
        Return userName
    End Function

    ''' <summary>
    ''' Tries three registry locations in a fixed order and returns the first non-blank value. A
    ''' missing key or value reads as empty, because Convert.ToString turns Nothing into an empty
    ''' string. Trailing separators are removed, so D:\MC\ becomes D:\MC before paths are combined.
    ''' Returns an empty string when all three are blank.
    ''' </summary>
    Private Shared Function GetMcPathFromRegistry() As String
        For Each candidate In {
            Tuple.Create("HKEY_CURRENT_USER\SOFTWARE\WELDENOR SOFTWARE", "MCPATH"),
            Tuple.Create("HKEY_CURRENT_USER\SOFTWARE\WELDENOR SOFTWARE\LOGIN", "MCPATH"),
            Tuple.Create("HKEY_CURRENT_USER\SOFTWARE\WELDENOR SOFTWARE\LOGIN", "LAST_IXDELIX_DATA_APPPATH")
        }
            Dim value As String = Convert.ToString(My.Computer.Registry.GetValue(candidate.Item1, candidate.Item2, String.Empty)).Trim()
            If value.Length > 0 Then Return value.TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar)
        Next
        Return String.Empty
    End Function

    ''' <summary>
    ''' Local-mode migration: copies AI-Hotkey.ini from the program directory only when the target
    ''' does not exist yet. Copy errors are not caught here and end up in Form1_Load's handler.
    ''' </summary>
    Private Shared Sub MigrateLocalUserConfiguration(targetPath As String)
        If IO.File.Exists(targetPath) Then Return
        Dim legacyPath As String = IO.Path.Combine(Application.StartupPath, "AI-Hotkey.ini")
        If IO.File.Exists(legacyPath) Then
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(targetPath))
            IO.File.Copy(legacyPath, targetPath, False)
        End If
    End Sub

    ''' <summary>
    ''' Guarantees that a central user INI exists. An existing file is left alone; otherwise the
    ''' legacy per-user file is copied if present, or else a default RUN section is written. The
    ''' built-in hotkeys K/O/E/D/C/S match the fallbacks of DefaultSetting. Failures are wrapped in
    ''' an IOException naming the target path.
    ''' </summary>
    Private Shared Sub EnsureMcUserConfiguration(targetPath As String, legacyPath As String)
        If IO.File.Exists(targetPath) Then Return

        Dim targetDirectory As String = IO.Path.GetDirectoryName(targetPath)
        If String.IsNullOrWhiteSpace(targetDirectory) Then
            Throw New InvalidDataException("Für die IXDELIX-Benutzerkonfiguration wurde kein gültiges Verzeichnis ermittelt.")
        End If

        Try
            IO.Directory.CreateDirectory(targetDirectory)

            If Not String.IsNullOrWhiteSpace(legacyPath) AndAlso IO.File.Exists(legacyPath) Then
                Try
                    ' Copy only when no user INI exists; otherwise an existing custom
                    ' configuration would be overwritten with an older fixed layout.
                    IO.File.Copy(legacyPath, targetPath, False)
                Catch ex As IOException When IO.File.Exists(targetPath)
                    ' Another process may have created the INI in the meantime.
                    ' In that case the file now exists and can be used as is.
                End Try
                Return
            End If

            ' Written only when neither the target nor the legacy file exists. Keys left empty
            ' here, such as MODEL, are filled in by ReadCentralSettings once it has resolved the
            ' catalog defaults.
            Dim defaultConfiguration As String() = {
                "[RUN]",
                "MODEL=",
                "TOOLTIP=0",
                "StartWindows=0",
                "AUTOCLIPBOARD=-1",
                "LANGUAGE1=Englisch",
                "LANGUAGE2=Deutsch",
                "TEMPERATUR=0.7D",
                "KEY1=K",
                "KEY2=O",
                "KEY3=E",
                "KEY4=D",
                "KEY5=C",
                "KEY6=S",
                "DIREKTTOAPP=-1",
                "KEYTRANSKRIPT=F11",
                "TRANSKRIPTUB=0",
                "TRANSKRIPTMODEL="
            }
            Try
                ' FileMode.CreateNew fails if the file appeared in the meantime, so a file created
                ' concurrently is never truncated; the filter below accepts that case.
                Using fileStream As New FileStream(targetPath, FileMode.CreateNew, FileAccess.Write, FileShare.Read)
                    Using writer As New StreamWriter(fileStream, System.Text.Encoding.Default)
                        For Each line As String In defaultConfiguration
                            writer.WriteLine(line)
                        Next
                    End Using
                End Using
            Catch ex As IOException When IO.File.Exists(targetPath)
                ' Lost a race with a concurrently created configuration; keep its content.
            End Try

        Catch ex As Exception
            ' The InvalidDataException for a missing directory is thrown before this Try, so it
            ' reaches the caller unwrapped.
            Throw New IOException($"Die IXDELIX-Benutzerkonfiguration konnte nicht angelegt werden: {targetPath}", ex)
        End Try
    End Sub

    ''' <summary>
    ''' In central mode with a usable MCPATH, uses MCPATH\CONFIG\PROMPTS.CFG when that file exists.
    ''' In every other case it returns AI-PROMPTS.CFG in the program directory, whether or not that
    ''' file exists.
    ''' </summary>
    Friend Shared Function ResolvePromptStandardsFile(isIxdelix As Boolean, mcPath As String, applicationDirectory As String) As String
        If isIxdelix AndAlso Not String.IsNullOrWhiteSpace(mcPath) Then
            Dim centralPromptsFile As String = IO.Path.Combine(mcPath.Trim(), "CONFIG", "PROMPTS.CFG")
            If IO.File.Exists(centralPromptsFile) Then Return centralPromptsFile
        End If
        Return IO.Path.Combine(applicationDirectory, "AI-PROMPTS.CFG")
    End Function

    ' PromptStandard Datei
    Public Sub InitPromptsFile()
        ' Writes the default system prompts into AI-PROMPTS.CFG in the program directory.
        ' ReadCentralSettings calls this only when that local file is the resolved prompt file and
        ' is missing. Any write failure is swallowed, and the prompt values then read back as
        ' whatever IniFile.ReadIni returns for absent keys.
        Try
            ' Datei schreiben
            Dim PromptStandardsFile As String = IO.Path.Combine(Application.StartupPath, "AI-PROMPTS.CFG")

            ' Keys under HOTKEY_ID_VERB are named after the temperature they serve; ChatGPTAnfrage
            ' picks one by exact temperature match and uses ELSE for any other value.
            IniFile.SaveIni(PromptStandardsFile, "HOTKEY_ID_KORR", "ROLE", "Du bist ein Textkorrekturassistent. Deine Aufgabe ist es, nur Grammatik- und Rechtschreibfehler zu korrigieren. Gib keine zusätzlichen Anmerkungen oder Erklärungen. Korrigiere nur den Text.")

            ' Normal
            IniFile.SaveIni(PromptStandardsFile, "HOTKEY_ID_VERB", "TEMP0.0D", "Du bist ein Textkorrekturassistent. Deine Aufgabe ist es, nur Grammatik- und Rechtschreibfehler zu korrigieren und zu verbessern. Gib keine zusätzlichen Anmerkungen oder Erklärungen. Korrigiere nur den Text.")

            ' Bisschen kreativ
            IniFile.SaveIni(PromptStandardsFile, "HOTKEY_ID_VERB", "TEMP0.5D", "Du bist ein Textkorrekturassistent mit etwas kreativeren Möglichkeiten. Deine Aufgabe ist es, nur Grammatik- und Rechtschreibfehler zu korrigieren und zu verbessern. Gib keine zusätzlichen Anmerkungen oder Erklärungen. Korrigiere und verbessere nur den Text.")

            ' Bisschen kreativer
            IniFile.SaveIni(PromptStandardsFile, "HOTKEY_ID_VERB", "TEMP0.7D", "Du bist ein Textkorrekturassistent mit etwas deutlich kreativeren Möglichkeiten. Deine Aufgabe ist es, nur Grammatik- und Rechtschreibfehler zu korrigieren und zu verbessern. Gib keine zusätzlichen Anmerkungen oder Erklärungen. Korrigiere und verbessere nur den Text und gestalte Ihn etwas asuführlicher")

            ' Kreativ
            IniFile.SaveIni(PromptStandardsFile, "HOTKEY_ID_VERB", "TEMP1D", "Du bist ein kreativer Verbesserungs Assistent. Deine Aufgabe ist es,  Grammatik- und Rechtschreibfehler zu korrigieren und kreative Gedenkansätze zu bieten. Gib keine zusätzlichen Anmerkungen oder Erklärungen. Gestalte, Verbessere und korrigiere nur den Text")

            ' Sehr Kreativ
            IniFile.SaveIni(PromptStandardsFile, "HOTKEY_ID_VERB", "TEMP15D", "Du bist ein kreativer Verbesserungs Assistent. Deine Aufgabe ist es,  Grammatik- und Rechtschreibfehler zu korrigieren und kreative Gedenkansätze zu bieten. Gib keine zusätzlichen Anmerkungen oder Erklärungen. Gestalte, Verbessere und korrigiere nur den Text")

            ' Else bzw. Standard
            IniFile.SaveIni(PromptStandardsFile, "HOTKEY_ID_VERB", "ELSE", "Du bist ein Textkorrekturassistent. Deine Aufgabe ist es, nur Grammatik- und Rechtschreibfehler zu korrigieren und zu verbessern. Gib keine zusätzlichen Anmerkungen oder Erklärungen. Korrigiere nur den Text.")

            ' The {Language1}/{Language2} placeholders are replaced at read time in
            ' ReadCentralSettings, case-insensitively, with the configured languages.
            IniFile.SaveIni(PromptStandardsFile, "HOTKEY_ID_LANG", "HOTKEY_ID_LANG1", "Übersetze den Text in {Language1} keine weiteren Anmerkungen nur übersetzen")
            IniFile.SaveIni(PromptStandardsFile, "HOTKEY_ID_LANG", "HOTKEY_ID_LANG2", "Übersetze den Text in {Language2} keine weiteren Anmerkungen nur übersetzen")

        Catch ex As Exception
            ' Do Nothing
        End Try
    End Sub

    ' Standard lesen, Tasten zuordnen und HotKeys verbinden
    Public Sub ReadStandard()
        ' Kept as the public entry point for (re)loading settings; callers must unregister the old
        ' hotkeys first, as CFGMENU and ReloadSettingsFromCompanion do.
        ReadCentralSettings()
    End Sub

    ''' <summary>
    ''' Plays asynchronously, only when SIGNAL.WAV was found, and ignores any playback error.
    ''' </summary>
    Private Sub PlayConfirmationSound()
        Try

            If IS_Player_Available AndAlso player IsNot Nothing Then
                player.Play()
            End If

        Catch ex As Exception
            ' Sound is an ergonomic cue; playback must not interrupt the workflow.
        End Try
    End Sub

    ''' <summary>
    ''' Releases every hotkey ID that ReadCentralSettings registers, so new keys can be registered
    ''' after a settings change and the old combinations stop firing.
    ''' </summary>
    Private Sub UnregisterApplicationHotkeys()
        UnregisterHotKey(Me.Handle, HOTKEY_ID_KORR)
        UnregisterHotKey(Me.Handle, HOTKEY_ID_VERB)
        UnregisterHotKey(Me.Handle, HOTKEY_ID_LANG)
        UnregisterHotKey(Me.Handle, HOTKEY_ID_LANG2)
        UnregisterHotKey(Me.Handle, HOTKEY_ID_CHAT)
        UnregisterHotKey(Me.Handle, HOTKEY_ID_SPEECHBOX)
    End Sub

    ''' <summary>
    ''' Defers the reload with BeginInvoke, so it runs after WndProc has returned from the
    ''' companion's message instead of inside it. It is skipped when a reload is already pending or
    ''' when the window handle is gone, because BeginInvoke needs a live handle.
    ''' </summary>
    Private Sub ScheduleSettingsReload()
        If _settingsReloadScheduled OrElse IsDisposed OrElse Not IsHandleCreated Then Return
        _settingsReloadScheduled = True
        Try
            ' If posting fails the flag is reset, so a later settings message can try again.
            BeginInvoke(New MethodInvoker(AddressOf ReloadSettingsFromCompanion))
        Catch ex As Exception
            _settingsReloadScheduled = False
            WriteStartupFailure(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Same steps as a confirmed settings dialog: drop the old hotkeys, re-read all settings,
    ''' restart the companions. Errors are logged and shown, and the pending flag is always cleared
    ''' in Finally.
    ''' </summary>
    Private Sub ReloadSettingsFromCompanion()
        Try
            UnregisterApplicationHotkeys()
            ReadStandard()
            StartCompanionApplications()
        Catch ex As Exception
            WriteStartupFailure(ex)
            AIHotkeyMod.ShowMessageBox($"Die geänderten Einstellungen konnten nicht neu geladen werden:{Environment.NewLine}{ex.Message}")
        Finally
            _settingsReloadScheduled = False
        End Try
    End Sub


    ''' <summary>
    ''' Loads all runtime settings into AIHotkeyMod, writes normalised values back to the user INI,
    ''' registers the six hotkeys and loads the system prompts. Throws when the catalog has no
    ''' usable text model, which aborts startup or a reload.
    ''' </summary>
    Private Sub ReadCentralSettings()
        If AIHotkeyMod.CentralModelCatalog Is Nothing Then
            AIHotkeyMod.CentralModelCatalog = New LMModelConfigurationService().Load(AIHotkeyMod.LMASPIFile)
        End If

        ' The player is created only when the file exists, so PlayConfirmationSound stays silent
        ' on installations without the sound.
        If IO.File.Exists(IO.Path.Combine(Application.StartupPath, "SIGNAL.WAV")) Then
            IS_Player_Available = True
            player = New System.Media.SoundPlayer(IO.Path.Combine(Application.StartupPath, "SIGNAL.WAV"))
        End If

        ' The stored MODEL name is resolved against the catalog. The section name actually chosen
        ' is written back, so a blank or stale entry is replaced in the INI by the model that is
        ' really used.
        AIHotkeyMod.ActiveTextModel = AIHotkeyMod.CentralModelCatalog.ResolveTextModel(IniFile.ReadIni(AIHotkeyMod.STDINIFILE, "RUN", "MODEL"))
        If AIHotkeyMod.ActiveTextModel Is Nothing Then Throw New InvalidDataException("In der LMASPI.INI ist kein freigegebenes Textmodell vorhanden.")
        AIHotkeyMod.TextModelname = AIHotkeyMod.ActiveTextModel.SectionName
        ' The API key, token limit and section name all come from the resolved model definition,
        ' not from the user INI.
        IniFile.SaveIni(AIHotkeyMod.STDINIFILE, "RUN", "MODEL", AIHotkeyMod.TextModelname)
        AIHotkeyMod.API_PRODUKT_KEY = AIHotkeyMod.ActiveTextModel.EffectiveApiKey
        AIHotkeyMod.MyMaxtokens = AIHotkeyMod.ActiveTextModel.MaxOutputTokens
        ' The transcription model is optional: when none resolves, TranskriptModel stays empty and
        ' StartCompanionApplications does not start AI-TRANSCRIPT.
        AIHotkeyMod.ActiveTranscriptionModel = AIHotkeyMod.CentralModelCatalog.ResolveTranscriptionModel(IniFile.ReadIni(AIHotkeyMod.STDINIFILE, "RUN", "TRANSKRIPTMODEL"), False)
        If AIHotkeyMod.ActiveTranscriptionModel IsNot Nothing Then
            AIHotkeyMod.TranskriptModel = AIHotkeyMod.ActiveTranscriptionModel.SectionName
            IniFile.SaveIni(AIHotkeyMod.STDINIFILE, "RUN", "TRANSKRIPTMODEL", AIHotkeyMod.TranskriptModel)
        Else
            AIHotkeyMod.TranskriptModel = String.Empty
        End If

        AIHotkeyMod.Language1 = IniFile.ReadIni(AIHotkeyMod.STDINIFILE, "RUN", "LANGUAGE1")
        AIHotkeyMod.Language2 = IniFile.ReadIni(AIHotkeyMod.STDINIFILE, "RUN", "LANGUAGE2")

        ' Blank languages fall back to Englisch/Deutsch and are saved, matching the defaults
        ' written by EnsureMcUserConfiguration.
        If String.IsNullOrWhiteSpace(AIHotkeyMod.Language1) Then AIHotkeyMod.Language1 = "Englisch"
        If String.IsNullOrWhiteSpace(AIHotkeyMod.Language2) Then AIHotkeyMod.Language2 = "Deutsch"
        IniFile.SaveIni(AIHotkeyMod.STDINIFILE, "RUN", "LANGUAGE1", AIHotkeyMod.Language1)
        IniFile.SaveIni(AIHotkeyMod.STDINIFILE, "RUN", "LANGUAGE2", AIHotkeyMod.Language2)

        ' Val reads the leading number, so "0" and "" give False while "-1" or "1" give True; the
        ' default INI stores -1 for enabled flags.
        AIHotkeyMod.ShowTooltip = Val(IniFile.ReadIni(AIHotkeyMod.STDINIFILE, "RUN", "TOOLTIP")) <> 0
        AIHotkeyMod.AutoClipboard = Val(IniFile.ReadIni(AIHotkeyMod.STDINIFILE, "RUN", "AUTOCLIPBOARD")) <> 0
        AIHotkeyMod.DirektToApp = Val(IniFile.ReadIni(AIHotkeyMod.STDINIFILE, "RUN", "DIREKTTOAPP")) <> 0
        ' Val returns a Double, so the temperature is converted to Decimal here; ChatGPTAnfrage
        ' compares that Decimal exactly against 0.0, 0.5, 0.7, 1 and 1.5.
        AIHotkeyMod.StartTemp = CDec(Val(IniFile.ReadIni(AIHotkeyMod.STDINIFILE, "RUN", "TEMPERATUR")))
        ' Windows autostart is always off in central mode, whatever StartWindows says.
        AIHotkeyMod.AutoStartWindows = Not AIHotkeyMod.ConfigForIXDELIX AndAlso Val(IniFile.ReadIni(AIHotkeyMod.STDINIFILE, "RUN", "StartWindows")) <> 0
        ' Top-p comes from the model definition, and is 0.2 when the model has none.
        AIHotkeyMod.TopP = If(AIHotkeyMod.ActiveTextModel.TopP.HasValue, CDec(AIHotkeyMod.ActiveTextModel.TopP.Value), 0.2D)
        AIHotkeyMod.AnzahlText = 1

        ' Each key setting falls back to a default letter, which is also saved; the six letters
        ' must be set before the hotkeys below are registered.
        K1 = DefaultSetting("KEY1", "K")
        K2 = DefaultSetting("KEY2", "O")
        K3 = DefaultSetting("KEY3", "E")
        K4 = DefaultSetting("KEY4", "D")
        K5 = DefaultSetting("KEY5", "C")
        K6 = DefaultSetting("KEY6", "S")

        ' Every hotkey is Ctrl+Shift plus the first character of its key setting, converted by
        ' Asc. For an uppercase letter such as K this gives 75, which is also the virtual-key code
        ' of K.
        RegisterHotKey(Me.Handle, HOTKEY_ID_KORR, MOD_CONTROL Or MOD_SHIFT, Asc(K1))
        RegisterHotKey(Me.Handle, HOTKEY_ID_VERB, MOD_CONTROL Or MOD_SHIFT, Asc(K2))
        RegisterHotKey(Me.Handle, HOTKEY_ID_LANG, MOD_CONTROL Or MOD_SHIFT, Asc(K3))
        RegisterHotKey(Me.Handle, HOTKEY_ID_LANG2, MOD_CONTROL Or MOD_SHIFT, Asc(K4))
        RegisterHotKey(Me.Handle, HOTKEY_ID_CHAT, MOD_CONTROL Or MOD_SHIFT, Asc(K5))
        RegisterHotKey(Me.Handle, HOTKEY_ID_SPEECHBOX, MOD_CONTROL Or MOD_SHIFT, Asc(K6))

        ' Shows only the first four hotkeys in the tray tooltip; SetTrayText cuts the result to 63
        ' characters, which the default letters fill exactly.
        SetTrayText("AI-Hotkey (Strg-Shift-" & K1 & " Strg-Shift-" & K2 & " Strg-Shift-" & K3 & " Strg-Shift-" & K4 & ")")

        Dim PromptStandardsFile As String = IO.Path.Combine(Application.StartupPath, "AI-PROMPTS.CFG")
        AIHotkeyMod.PromptStandardsFile = ResolvePromptStandardsFile(AIHotkeyMod.ConfigForIXDELIX, AIHotkeyMod.MCPATH, Application.StartupPath)
        ' The default prompt file is generated only when the local program-directory file is the
        ' one in use and is missing; a central PROMPTS.CFG is never written here.
        If String.Equals(AIHotkeyMod.PromptStandardsFile, PromptStandardsFile, StringComparison.OrdinalIgnoreCase) AndAlso Not IO.File.Exists(PromptStandardsFile) Then InitPromptsFile()

        AIHotkeyMod.ROLE_HOTKEY_ID_KORR = IniFile.ReadIni(AIHotkeyMod.PromptStandardsFile, "HOTKEY_ID_KORR", "ROLE")
        AIHotkeyMod.ROLE_HOTKEY_ID_VERB_TEMP00D = IniFile.ReadIni(AIHotkeyMod.PromptStandardsFile, "HOTKEY_ID_VERB", "TEMP0.0D")
        AIHotkeyMod.ROLE_HOTKEY_ID_VERB_TEMP05D = IniFile.ReadIni(AIHotkeyMod.PromptStandardsFile, "HOTKEY_ID_VERB", "TEMP0.5D")
        AIHotkeyMod.ROLE_HOTKEY_ID_VERB_TEMP07D = IniFile.ReadIni(AIHotkeyMod.PromptStandardsFile, "HOTKEY_ID_VERB", "TEMP0.7D")
        AIHotkeyMod.ROLE_HOTKEY_ID_VERB_TEMP1D = IniFile.ReadIni(AIHotkeyMod.PromptStandardsFile, "HOTKEY_ID_VERB", "TEMP1D")
        AIHotkeyMod.ROLE_HOTKEY_ID_VERB_TEMP15D = IniFile.ReadIni(AIHotkeyMod.PromptStandardsFile, "HOTKEY_ID_VERB", "TEMP15D")
        AIHotkeyMod.ROLE_HOTKEY_ID_VERB_TEMPELSE = IniFile.ReadIni(AIHotkeyMod.PromptStandardsFile, "HOTKEY_ID_VERB", "ELSE")
        ' CompareMethod.Text makes the match case-insensitive, so the {Language1} written by
        ' InitPromptsFile matches "{LANGUAGE1}". With Language1 = Englisch it becomes "Übersetze
        ' den Text in Englisch ...".
        AIHotkeyMod.ROLE_HOTKEY_ID_LANG = Replace(IniFile.ReadIni(AIHotkeyMod.PromptStandardsFile, "HOTKEY_ID_LANG", "HOTKEY_ID_LANG1"), "{LANGUAGE1}", AIHotkeyMod.Language1, 1, -1, CompareMethod.Text)
        AIHotkeyMod.ROLE_HOTKEY_ID_LANG2 = Replace(IniFile.ReadIni(AIHotkeyMod.PromptStandardsFile, "HOTKEY_ID_LANG", "HOTKEY_ID_LANG2"), "{LANGUAGE2}", AIHotkeyMod.Language2, 1, -1, CompareMethod.Text)
    End Sub
    ''' <summary>
    ''' Reads a RUN key from the user INI, trimmed. An empty value is replaced by the fallback,
    ''' which is also saved, so the INI afterwards lists every key actually in use.
    ''' </summary>
    Private Function DefaultSetting(key As String, fallback As String) As String
        Dim value As String = IniFile.ReadIni(AIHotkeyMod.STDINIFILE, "RUN", key).Trim()
        If value.Length = 0 Then
            value = fallback
            IniFile.SaveIni(AIHotkeyMod.STDINIFILE, "RUN", key, value)
        End If
        Return value
    End Function

    ''' <summary>
    ''' Reads an optional flag in a stricter form than Val. Empty gives the fallback; True/False in
    ''' any case, 1/0, ja/nein and yes/no are accepted, so "Ja" gives True. Anything else, such as
    ''' "2", throws InvalidDataException naming the section and key.
    ''' </summary>
    Private Shared Function ReadBooleanSetting(fileName As String, section As String, key As String, fallback As Boolean) As Boolean
        Dim value As String = IniFile.ReadIni(fileName, section, key).Trim()
        If value.Length = 0 Then Return fallback
        Dim parsedValue As Boolean
        If Boolean.TryParse(value, parsedValue) Then Return parsedValue
        If value = "1" OrElse value.Equals("ja", StringComparison.OrdinalIgnoreCase) OrElse value.Equals("yes", StringComparison.OrdinalIgnoreCase) Then Return True
        If value = "0" OrElse value.Equals("nein", StringComparison.OrdinalIgnoreCase) OrElse value.Equals("no", StringComparison.OrdinalIgnoreCase) Then Return False
        Throw New InvalidDataException($"[{section}] {key} muss True oder False sein.")
    End Function


    ''' <summary>
    ''' Gives the form a dark background, clips it to a rounded rectangle and draws a border along
    ''' the same path on every paint.
    ''' </summary>
    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)

        ' Hintergrundfarbe des Formulars ändern
        Me.BackColor = Color.FromArgb(60, 60, 60)

        Dim cornerRadius As Integer = 30

        ' Bereich erstellen, der das abgerundete Rechteck enthält
        Dim formBounds As Rectangle = New Rectangle(0, 0, Me.Width, Me.Height)
        Dim roundedPath As System.Drawing.Drawing2D.GraphicsPath = New System.Drawing.Drawing2D.GraphicsPath()
        roundedPath.StartFigure()
        ' Each corner arc sits in a 30x30 box, drawn clockwise from the top-left; CloseFigure
        ' joins the last arc back to the first.
        roundedPath.AddArc(formBounds.X, formBounds.Y, cornerRadius, cornerRadius, 180, 90)
        roundedPath.AddArc(formBounds.Right - cornerRadius, formBounds.Y, cornerRadius, cornerRadius, 270, 90)
        roundedPath.AddArc(formBounds.Right - cornerRadius, formBounds.Bottom - cornerRadius, cornerRadius, cornerRadius, 0, 90)
        roundedPath.AddArc(formBounds.X, formBounds.Bottom - cornerRadius, cornerRadius, cornerRadius, 90, 90)
        roundedPath.CloseFigure()

        ' Region des Formulars setzen, um die abgerundeten Ecken zu erzeugen
        Dim previousRegion As Region = Me.Region
        Me.Region = New Region(roundedPath)
        ' The previous Region is disposed only after the new one is assigned, because the form
        ' still uses it until the swap.
        If previousRegion IsNot Nothing Then previousRegion.Dispose()

        ' Randfarbe setzen
        Dim borderPen As Pen = New Pen(Color.FromArgb(70, 70, 70), 4)
        e.Graphics.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.AntiAlias
        e.Graphics.DrawPath(borderPen, roundedPath)
        borderPen.Dispose()
        roundedPath.Dispose()

    End Sub

    ''' <summary>
    ''' The tray menu actions send the current clipboard text with the global settings. Unlike the
    ''' hotkey path in WndProc, they do not check IsRunning first.
    ''' </summary>
    Private Sub KorrigierenToolStripMenuItem_Click(ByVal sender As System.Object,
                                                   ByVal e As System.EventArgs) Handles KorrigierenToolStripMenuItem.Click
        ChatGPTAnfrage(Clipboard.GetText(), HOTKEY_ID_KORR, AIHotkeyMod.TextModelname, AIHotkeyMod.API_PRODUKT_KEY, AIHotkeyMod.MyMaxtokens, AIHotkeyMod.Language1, AIHotkeyMod.Language2, "", AIHotkeyMod.StartTemp, AIHotkeyMod.TopP, AIHotkeyMod.AnzahlText, AIHotkeyMod.AutoClipboard, AIHotkeyMod.ShowTooltip)
    End Sub


    Private Sub VerbessernToolStripMenuItem_Click(ByVal sender As System.Object,
                                                  ByVal e As System.EventArgs) Handles VerbessernToolStripMenuItem.Click
        ChatGPTAnfrage(Clipboard.GetText(), HOTKEY_ID_VERB, AIHotkeyMod.TextModelname, AIHotkeyMod.API_PRODUKT_KEY, AIHotkeyMod.MyMaxtokens, AIHotkeyMod.Language1, AIHotkeyMod.Language2, "", AIHotkeyMod.StartTemp, AIHotkeyMod.TopP, AIHotkeyMod.AnzahlText, AIHotkeyMod.AutoClipboard, AIHotkeyMod.ShowTooltip)
    End Sub

    ''' <summary>
    ''' Returns False only when the optional CHVERBEXT flag is off, in which case the caller sends
    ''' the clipboard text as usual. When the flag is on it starts the spoken-prompt recording with
    ''' the improve key and the transcript process ID. It also returns True after a failure, so the
    ''' caller does not fall back to a clipboard request.
    ''' </summary>
    Private Function TryStartImprovePrompt() As Boolean
        Try
            ' ReadBooleanSetting throws on an unreadable value; that lands in the catch below, is
            ' shown as a start failure, and no request is sent.
            If Not ReadBooleanSetting(AIHotkeyMod.STDINIFILE, "RUN", "CHVERBEXT", False) Then Return False
            TranscriptPromptLauncher.StartPromptRecording(Asc(K2), _transcriptProcessId)
            Return True
        Catch ex As Exception
            AIHotkeyMod.ShowMessageBox($"Die Frage-Aufnahme konnte nicht gestartet werden:{Environment.NewLine}{ex.Message}")
            Return True
        End Try
    End Function

    Private Sub Language1ToolStripMenuItem_Click(ByVal sender As System.Object,
                                                 ByVal e As System.EventArgs) Handles Language1ToolStripMenuItem.Click
        ChatGPTAnfrage(Clipboard.GetText(), HOTKEY_ID_LANG, AIHotkeyMod.TextModelname, AIHotkeyMod.API_PRODUKT_KEY, AIHotkeyMod.MyMaxtokens, AIHotkeyMod.Language1, AIHotkeyMod.Language2, "", AIHotkeyMod.StartTemp, AIHotkeyMod.TopP, AIHotkeyMod.AnzahlText, AIHotkeyMod.AutoClipboard, AIHotkeyMod.ShowTooltip)
    End Sub


    Private Sub Language2ToolStripMenuItem_Click(ByVal sender As System.Object,
                                                 ByVal e As System.EventArgs) Handles Language2ToolStripMenuItem.Click
        ChatGPTAnfrage(Clipboard.GetText(), HOTKEY_ID_LANG2, AIHotkeyMod.TextModelname, AIHotkeyMod.API_PRODUKT_KEY, AIHotkeyMod.MyMaxtokens, AIHotkeyMod.Language1, AIHotkeyMod.Language2, "", AIHotkeyMod.StartTemp, AIHotkeyMod.TopP, AIHotkeyMod.AnzahlText, AIHotkeyMod.AutoClipboard, AIHotkeyMod.ShowTooltip)
    End Sub

    ''' <summary>
    ''' Writes progress text into the label of the active progress form, if one exists, and repaints
    ''' it at once; errors from an already-closed form are ignored.
    ''' </summary>
    Private Sub HandleProgress(sender As Object, e As String)
        ' UI-Update im UI-Thread
        Try
            If AktMSG IsNot Nothing Then
                AktMSG.AMSG.Text = e
                AktMSG.AMSG.Refresh()
            End If
        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' Order: stop AI-BAR, hide the tray icon, then release the hotkeys while the window handle
    ''' still exists.
    ''' </summary>
    Private Sub Form1_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ShutdownAIBar()
        NotifyIcon1.Visible = False

        ' Unregister all hotkeys
        UnregisterApplicationHotkeys()
    End Sub

    ''' <summary>
    ''' Covers exits that skip FormClosing; ShutdownAIBar's once-only guard keeps the cleanup from
    ''' running twice.
    ''' </summary>
    Private Sub CurrentDomain_ProcessExit(sender As Object, e As EventArgs)
        ShutdownAIBar()
    End Sub

    ''' <summary>
    ''' Kills running AI-BAR processes at most once per process, and only in the instance that owns
    ''' the mutex. Kill errors are ignored because the application is already closing.
    ''' </summary>
    Private Sub ShutdownAIBar()
        If Not _ownsCompanionLifecycle OrElse Threading.Interlocked.Exchange(_shutdownCleanupStarted, 1) <> 0 Then Return

        Try
            AIHotkeyMod.KillProgWildcard("AI-BAR")
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Looks for other processes with the same name in the same session and, when asked, brings
    ''' each one it finds to the front. Returns True if at least one exists. Processes in other
    ''' sessions, for example other users on the same machine, do not count.
    ''' </summary>
    Public Function AppPrevInstance(Optional ByVal bAppActivate As Boolean = True) As Boolean
        Try

            Dim intThisSessionId As Integer
            Dim intThisProcessId As Integer
            Dim pProcess As Process()
            Dim thisProcess As Process
            Dim blnFoundPreviousInstance As Boolean

            intThisSessionId = Process.GetCurrentProcess.SessionId
            intThisProcessId = Process.GetCurrentProcess.Id

            pProcess = Process.GetProcessesByName(Process.GetCurrentProcess.ProcessName)

            If pProcess.Length > 1 Then

                For Each thisProcess In pProcess

                    ' The session check keeps instances of other logged-on users from counting as
                    ' duplicates.
                    If thisProcess.SessionId = intThisSessionId Then
                        If intThisProcessId <> thisProcess.Id Then
                            If bAppActivate Then
                                AppActivate(thisProcess.Id)
                            End If
                            blnFoundPreviousInstance = True

                        End If
                    End If

                Next

            End If

            Return blnFoundPreviousInstance

        Catch ex As Exception

        End Try

    End Function

    ''' <summary>
    ''' A left click opens the settings dialog; right clicks are left to the ContextMenuStrip
    ''' attached in EnsureTrayIconVisible.
    ''' </summary>
    Private Sub NotifyIcon1_MouseClick(ByVal sender As System.Object,
                                       ByVal e As System.Windows.Forms.MouseEventArgs) Handles NotifyIcon1.MouseClick
        Try
            If e.Button = System.Windows.Forms.MouseButtons.Left Then
                AIHotkeyMod.ShowMain = False
                CFGMENU()
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub ToolStripEinstellungen_Click(ByVal sender As System.Object,
                                             ByVal e As System.EventArgs) Handles ToolStripEinstellungen.Click
        CFGMENU()
    End Sub

    ''' <summary>
    ''' Stops both companion programs, shows the modal settings dialog, and restarts the companions
    ''' in either outcome. Only on OK are the settings re-read and the hotkeys re-registered. Errors
    ''' go to the startup log and a message box.
    ''' </summary>
    Public Sub CFGMENU()
        Try
            Me.Hide()
            Me.Visible = False
            AIHotkeyMod.ShowMain = False
            AIHotkeyMod.KillProgWildcard("AI-TRANSCRIPT")
            AIHotkeyMod.KillProgWildcard("AI-BAR")

            ' The dialog may set AIHotkeyMod.ShowMain to ask for the main form to be shown once
            ' the settings are saved.
            If AIHotkeyCFG.ShowDialog() = Windows.Forms.DialogResult.OK Then
                ' Unregistering first lets ReadStandard register the possibly changed keys.
                UnregisterApplicationHotkeys()
                ReadStandard()
                PlayConfirmationSound()
                StartCompanionApplications()

                If AIHotkeyMod.ShowMain Then
                    TopMost = True
                    ' Places the form near the lower right of the working area. With a width of
                    ' 1920 and a form 300 wide, Left = 1920 - 50 - 300 = 1570.
                    Me.Left = My.Computer.Screen.WorkingArea.Width - 50 - Me.Width
                    Me.Top = My.Computer.Screen.WorkingArea.Height - 80 - Me.Height
                    Me.Visible = True
                    Me.Show()

                    AIHotkeyMod.ShowMain = False
                End If
            Else
                ' Restarted even on Cancel, because the companions were killed before the dialog
                ' opened.
                StartCompanionApplications()
            End If

        Catch ex As Exception
            WriteStartupFailure(ex)
            AIHotkeyMod.ShowMessageBox($"Die geänderten Einstellungen konnten nicht neu geladen werden:{Environment.NewLine}{ex.Message}")
        End Try
    End Sub

    Private Sub SchließenToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SchließenToolStripMenuItem.Click
        Me.Close()
    End Sub

    Private Sub Button1_Click_1(sender As Object, e As EventArgs) Handles Button1.Click
        Try
            Me.Hide()

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Starts the chat program installed alongside; a failure is reported to the user instead of
    ''' stopping the tray application.
    ''' </summary>
    Private Sub ToolStripMenuItem3_Click(sender As Object, e As EventArgs) Handles ToolStripMenuItem3.Click
        Try
            AIHotkeyMod.StartInstalledChat()
        Catch ex As Exception
            AIHotkeyMod.ShowMessageBox($"Chat konnte nicht gestartet werden:{Environment.NewLine}{ex.Message}")
        End Try
    End Sub

    ''' <summary>
    ''' Dispatches three message kinds: the TaskbarCreated broadcast, WM_HOTKEY with the hotkey ID
    ''' in WParam, and CUSTOM_MESSAGE with a command code in WParam. Branches that Return skip
    ''' MyBase.WndProc and keep the m.Result they set. Errors from the base handler are swallowed,
    ''' so a failing handler does not end the message loop.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        ' TaskbarCreated is handled only after a successful start, because before that there is no
        ' tray icon to restore.
        If _startupCompleted AndAlso TaskbarCreatedMessage <> 0UI AndAlso m.Msg = CInt(TaskbarCreatedMessage) Then
            Try
                EnsureTrayIconVisible()
            Catch ex As Exception
                WriteStartupFailure(ex)
            End Try
        Else
            ' Most hotkeys are ignored while a request is running, so a second press cannot start
            ' an overlapping request; the chat hotkey starts the chat without that check.
            If m.Msg = WM_HOTKEY Then
                Select Case m.WParam.ToInt32()
                    Case HOTKEY_ID_KORR
                        If AIHotkeyMod.IsRunning Then Return
                        ChatGPTAnfrage(Clipboard.GetText(), HOTKEY_ID_KORR, AIHotkeyMod.TextModelname, AIHotkeyMod.API_PRODUKT_KEY, AIHotkeyMod.MyMaxtokens, AIHotkeyMod.Language1, AIHotkeyMod.Language2, "", AIHotkeyMod.StartTemp, AIHotkeyMod.TopP, AIHotkeyMod.AnzahlText, AIHotkeyMod.AutoClipboard, AIHotkeyMod.ShowTooltip)
                    Case HOTKEY_ID_VERB
                        ' TryStartImprovePrompt runs only when nothing is running; when it has
                        ' handled the key (recording started or failed), no clipboard request
                        ' follows.
                        If AIHotkeyMod.IsRunning OrElse TryStartImprovePrompt() Then Return
                        ChatGPTAnfrage(Clipboard.GetText(), HOTKEY_ID_VERB, AIHotkeyMod.TextModelname, AIHotkeyMod.API_PRODUKT_KEY, AIHotkeyMod.MyMaxtokens, AIHotkeyMod.Language1, AIHotkeyMod.Language2, "", AIHotkeyMod.StartTemp, AIHotkeyMod.TopP, AIHotkeyMod.AnzahlText, AIHotkeyMod.AutoClipboard, AIHotkeyMod.ShowTooltip)
                        Return
                    Case HOTKEY_ID_LANG
                        If AIHotkeyMod.IsRunning Then Return
                        ChatGPTAnfrage(Clipboard.GetText(), HOTKEY_ID_LANG, AIHotkeyMod.TextModelname, AIHotkeyMod.API_PRODUKT_KEY, AIHotkeyMod.MyMaxtokens, AIHotkeyMod.Language1, AIHotkeyMod.Language2, "", AIHotkeyMod.StartTemp, AIHotkeyMod.TopP, AIHotkeyMod.AnzahlText, AIHotkeyMod.AutoClipboard, AIHotkeyMod.ShowTooltip)
                    Case HOTKEY_ID_LANG2
                        If AIHotkeyMod.IsRunning Then Return
                        ChatGPTAnfrage(Clipboard.GetText(), HOTKEY_ID_LANG2, AIHotkeyMod.TextModelname, AIHotkeyMod.API_PRODUKT_KEY, AIHotkeyMod.MyMaxtokens, AIHotkeyMod.Language1, AIHotkeyMod.Language2, "", AIHotkeyMod.StartTemp, AIHotkeyMod.TopP, AIHotkeyMod.AnzahlText, AIHotkeyMod.AutoClipboard, AIHotkeyMod.ShowTooltip)
                    Case HOTKEY_ID_CHAT
                        ' Starts the installed chat program even while a request is running.
                        AIHotkeyMod.StartInstalledChat()
                    Case HOTKEY_ID_SPEECHBOX
                        If AIHotkeyMod.IsRunning Then Return
                        ' Shows the speech box form, but only when no request is running.
                        SpeechBoxFRM.Show()
                End Select
            ElseIf m.Msg = CUSTOM_MESSAGE Then
                ' WParam carries the command code; LParam is read but not used by any branch here.
                Dim messageCode As Integer = m.WParam.ToInt32()
                Dim messageValue As Integer = m.LParam.ToInt32()
                Select Case messageCode
                    ' Acknowledges with 1 and answers the model-name request on a worker thread;
                    ' the Task is not awaited, so the sender is not blocked.
                    Case 1102
                        m.Result = New IntPtr(1)
                        ProcessModelNameQueueAsync()
                        Return
                    Case 1101
                        m.Result = New IntPtr(1)
                        Return
                    Case 1100
                        ' The central queue answers -1 when busy and 1 when accepted. IsRunning is
                        ' set before the asynchronous work starts, so a message arriving right
                        ' after already sees busy; ProcessCentralQueueAsync clears it in its
                        ' Finally block.
                        If AIHotkeyMod.IsRunning Then
                            m.Result = New IntPtr(-1)
                            Return
                        End If

                        AIHotkeyMod.IsRunning = True
                        m.Result = New IntPtr(1)
                        ProcessCentralQueueAsync(AIHotkeyMod.QueueFileANF)
                        Return

                    Case 1000
                        ' Older queue path: ignored while busy, otherwise the request file is read
                        ' by OpenQueue, which decides between the central and the legacy format.
                        If AIHotkeyMod.IsRunning Then Return
                        OpenQueue(AIHotkeyMod.QueueFileANF)

                    ' Shows the tray menu with all text actions disabled and only the settings
                    ' entry enabled.
                    Case 1200
                        If AIHotkeyMod.IsRunning Then Return
                        Language1ToolStripMenuItem.Text = "Übersetzen nach " & AIHotkeyMod.Language1
                        Language2ToolStripMenuItem.Text = "Übersetzen nach " & AIHotkeyMod.Language2
                        KorrigierenToolStripMenuItem.Enabled = False
                        VerbessernToolStripMenuItem.Enabled = False
                        Language1ToolStripMenuItem.Enabled = False
                        Language2ToolStripMenuItem.Enabled = False
                        ToolStripEinstellungen.Enabled = True
                        AIContextMenu.Show(Cursor.Position.X, Cursor.Position.Y)

                    ' Shows the tray menu at the cursor with all text actions enabled and the
                    ' translation captions updated to the current languages.
                    Case 2000
                        If AIHotkeyMod.IsRunning Then Return
                        KorrigierenToolStripMenuItem.Enabled = True
                        VerbessernToolStripMenuItem.Enabled = True
                        Language1ToolStripMenuItem.Enabled = True
                        Language2ToolStripMenuItem.Enabled = True
                        ToolStripEinstellungen.Enabled = True
                        Language1ToolStripMenuItem.Text = "Übersetzen nach " & AIHotkeyMod.Language1
                        Language2ToolStripMenuItem.Text = "Übersetzen nach " & AIHotkeyMod.Language2
                        AIContextMenu.Show(Cursor.Position.X, Cursor.Position.Y)

                    Case 3000
                        CFGMENU()
                    ' Only queues the reload; the actual reload runs after this message has been
                    ' handled.
                    Case SettingsChangedMessageCode
                        ScheduleSettingsReload()
                End Select
            End If
        End If

        Try

            ' Reached for all messages that were not answered directly above, including handled
            ' hotkeys, so default processing still runs.
            MyBase.WndProc(m)

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Kills any running AI-TRANSCRIPT and AI-BAR before starting them again, so each restart
    ''' leaves one instance of each. The transcript program starts only when a transcription model
    ''' is configured. Errors are shown instead of thrown, so a settings reload still counts as
    ''' done.
    ''' </summary>
    Private Sub StartCompanionApplications()
        ' Cleared first so a stale process ID is never handed on when the transcript program is
        ' not started or fails to start.
        _transcriptProcessId = 0
        Try
            AIHotkeyMod.KillProgWildcard("AI-TRANSCRIPT")
            AIHotkeyMod.KillProgWildcard("AI-BAR")
            If AIHotkeyMod.ActiveTranscriptionModel IsNot Nothing Then StartTranskript()
            StartAIBar()
        Catch ex As Exception
            AIHotkeyMod.ShowMessageBox($"Die Begleitprogramme konnten nicht gestartet werden:{Environment.NewLine}{ex.Message}")
        End Try
    End Sub

    ''' <summary>
    ''' Starts AI-BAR from the program directory. It gets the quoted user INI path, this process's
    ''' ID as /PARENT, the rules file and the prompt file. A missing executable only shows a
    ''' message.
    ''' </summary>
    Private Sub StartAIBar()
        Dim aiBarPath As String = IO.Path.Combine(Application.StartupPath, "AI-BAR.exe")
        If Not IO.File.Exists(aiBarPath) Then AIHotkeyMod.ShowMessageBox("Die Datei 'AI-BAR.exe' wurde im Installationsverzeichnis nicht gefunden!") : Return

        Dim startInfo As New ProcessStartInfo With {
            .FileName = aiBarPath,
            .WorkingDirectory = Application.StartupPath,
            .Arguments = $"{QuoteCommandLineArgument(AIHotkeyMod.STDINIFILE)} /PARENT={Process.GetCurrentProcess().Id.ToString(Globalization.CultureInfo.InvariantCulture)} /RULES={QuoteCommandLineArgument(AIHotkeyMod.TranscriptRulesFile)} /PROMPTS={QuoteCommandLineArgument(AIHotkeyMod.PromptStandardsFile)}",
            .UseShellExecute = True
        }
        Process.Start(startInfo)
    End Sub

    ''' <summary>
    ''' Wraps the value in double quotes after removing any quotes inside it, so a path with spaces
    ''' stays one argument. Nothing becomes "" and a"b becomes "ab".
    ''' </summary>
    Private Shared Function QuoteCommandLineArgument(value As String) As String
        Return Chr(34) & (If(value, String.Empty)).Replace(Chr(34), String.Empty) & Chr(34)
    End Function

    ''' <summary>
    ''' Starts AI-TRANSCRIPT with one quoted, semicolon-separated argument and records its process
    ''' ID on success. A missing file or a start failure shows a message, and _transcriptProcessId
    ''' then stays 0.
    ''' </summary>
    Public Sub StartTranskript()
        _transcriptProcessId = 0
        Try
            Dim DestinationDirectory As String = Application.StartupPath
            Dim ExecutableFile As String = IO.Path.Combine(DestinationDirectory, "AI-TRANSCRIPT.exe")

            If My.Computer.FileSystem.FileExists(ExecutableFile) Then
                Try
                    Dim myProcess As New System.Diagnostics.Process()
                    myProcess.StartInfo.FileName = ExecutableFile
                    myProcess.StartInfo.WorkingDirectory = DestinationDirectory
                    ' Args: INI;User;Tuning;...
                    myProcess.StartInfo.Arguments = Chr(34) & AIHotkeyMod.STDINIFILE & ";" & AIHotkeyMod.UserName & ";;" & AIHotkeyMod.LMASPIFile & ";" & AIHotkeyMod.TranscriptRulesFile & Chr(34)
                    myProcess.StartInfo.UseShellExecute = True
                    myProcess.Start()
                    ' Read right after Start; TryStartImprovePrompt later passes this ID to the
                    ' prompt recorder.
                    _transcriptProcessId = myProcess.Id
                Catch ex As Exception
                    AIHotkeyMod.ShowMessageBox("Die Datei 'AI-TRANSCRIPT.exe' wurde nicht gefunden oder konnte nicht ausgeführt werden!")
                End Try
            Else
                AIHotkeyMod.ShowMessageBox("Die Datei 'AI-TRANSCRIPT.exe' wurde nicht gefunden!")
            End If
        Catch ex As Exception
            ' Fehlerbehandlung für allgemeine Fehler
        End Try
    End Sub

    ''' <summary>
    ''' Handles a request file in one of two formats. A non-empty PROTOCOL key in the AI section
    ''' sends it to the central asynchronous queue handler. Otherwise the legacy keys are read and
    ''' passed to ChatGPTAnfrage as a queue request. Any exception, including a non-numeric
    ''' MAXTOKENS, is swallowed without a message.
    ''' </summary>
    Public Sub OpenQueue(ByVal DateiPfad As String)

        Try

            ' IsRunning is set here because ProcessCentralQueueAsync only clears it, in its
            ' Finally block, and does not set it.
            If Not String.IsNullOrWhiteSpace(IniFile.ReadIni(DateiPfad, "AI", "PROTOCOL")) Then
                AIHotkeyMod.IsRunning = True
                ProcessCentralQueueAsync(DateiPfad)
                Exit Sub
            End If

            If My.Computer.FileSystem.FileExists(DateiPfad) Then

                Dim ROLE As String = IniFile.ReadIni(DateiPfad, "AI", "ROLE")
                ' Single-line INI values encode line breaks as |; the role gets CR+LF and the
                ' request text gets LF, so "a|b" becomes two lines.
                ROLE = Replace(ROLE, "|", vbCrLf)

                Dim MaxTokens As String = IniFile.ReadIni(DateiPfad, "AI", "MAXTOKENS")
                Dim ANFRAGE As String = IniFile.ReadIni(DateiPfad, "AI", "ANFRAGE")
                ANFRAGE = Replace(ANFRAGE, "|", vbLf)

                Dim Model As String = IniFile.ReadIni(DateiPfad, "AI", "MODEL")
                Dim Temperature As Decimal = CDec(Val(IniFile.ReadIni(DateiPfad, "AI", "TEMPERATUR")))
                Dim Clipboard As Boolean = Val(IniFile.ReadIni(DateiPfad, "AI", "CLIPBOARD")) <> 0
                Dim ShowTooltip As Boolean = Val(IniFile.ReadIni(DateiPfad, "AI", "SHOWTOOLTIP")) <> 0
                Dim TopPValue As Decimal = CDec(Val(IniFile.ReadIni(DateiPfad, "AI", "TOP-P")))
                Dim ANZText As Integer = CInt(Val(IniFile.ReadIni(DateiPfad, "AI", "N-ANZTEXT")))
                ' Remembered in a field because the legacy request decides about pasting only
                ' after the answer arrives in ChatGPTAnfrage.
                _queueDirektToApp = Val(IniFile.ReadIni(DateiPfad, "RUN", "DIREKTTOAPP")) <> 0

                ' A blank MAXTOKENS uses the active model's limit. The API key and languages
                ' always come from the global settings, while model, temperature, top-p, count,
                ' clipboard and viewer come from the file.
                ChatGPTAnfrage(ANFRAGE, HOTKEY_ID_QUEUE, Model, AIHotkeyMod.API_PRODUKT_KEY, If(String.IsNullOrWhiteSpace(MaxTokens), AIHotkeyMod.MyMaxtokens, CInt(MaxTokens)), AIHotkeyMod.Language1, AIHotkeyMod.Language2, ROLE, Temperature, TopPValue, ANZText, Clipboard, ShowTooltip)
            End If

        Catch ex As Exception

        End Try

    End Sub

    Private Sub NotifyIcon1_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles NotifyIcon1.MouseDoubleClick

    End Sub

    ''' <summary>
    ''' Hands the model-name request in the AI.MODEL.ANF/ANT files under the local MCAI folder to
    ''' MCAIQueueRequest on a thread-pool thread.
    ''' </summary>
    Private Async Function ProcessModelNameQueueAsync() As Task
        Const requestFolder As String = "AI.MODEL.ANF"
        Const answerFolder As String = "AI.MODEL.ANT"

        Dim mcaiDirectory As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "MCAI")
        Dim requestPath As String = IO.Path.Combine(mcaiDirectory, requestFolder)
        Dim answerPath As String = IO.Path.Combine(mcaiDirectory, answerFolder)
        ' The configuration values are copied into locals on the UI thread, so the background
        ' lambda works with one consistent set even if settings are reloaded meanwhile.
        Dim useIxdelix As Boolean = AIHotkeyMod.ConfigForIXDELIX
        Dim modelConfigurationPath As String = AIHotkeyMod.LMASPIFile
        Dim configurationPath As String = AIHotkeyMod.STDINIFILE

        Await Task.Run(Function() MCAIQueueRequest.ProcessModelNameRequest(
                                      requestPath,
                                      answerPath,
                                      useIxdelix,
                                      modelConfigurationPath, configurationPath))
    End Function

    ''' <summary>
    ''' Runs one central queue request end to end: read its ID, clear the old answer, read and
    ''' re-check the request, call the model, write the answer, then apply clipboard, viewer or
    ''' paste. Failures are written as a failure answer, or logged if that is not possible. The
    ''' Finally block always disposes the progress form and clears IsRunning, which the caller set
    ''' before starting.
    ''' </summary>
    Private Async Function ProcessCentralQueueAsync(requestPath As String) As Task
        Dim progressForm As MINIMSG = Nothing
        Dim requestId As String = Nothing
        Try
            Try
                ' The ID read first is used to check every later step, so an answer is never
                ' written for a request file that has since been replaced.
                requestId = MCAIQueueRequest.ReadRequestId(requestPath)

                ' When the old answer cannot be cleared for this request, the request is dropped
                ' without an answer.
                If Not MCAIQueueRequest.ClearResponse(AIHotkeyMod.QueueFileANT, requestPath, requestId) Then Return

                Dim request As MCAIQueueRequest = MCAIQueueRequest.Read(requestPath, AIHotkeyMod.ConfigForIXDELIX,
                                                                     AIHotkeyMod.LMASPIFile,
                                                                     AIHotkeyMod.STDINIFILE)
                ' Stops when the parsed request carries another ID or the request file no longer
                ' holds this request, e.g. when a newer request arrived while it was being read.
                If Not request.RequestId.Equals(requestId, StringComparison.OrdinalIgnoreCase) OrElse
                Not MCAIQueueRequest.IsCurrentRequest(requestPath, requestId) Then Return

                progressForm = New MINIMSG()
                progressForm.PictureBox1.Image = My.Resources.Anim17
                progressForm.Show()

                Dim response As LMModelResponse =
                    Await New LMModelClient().SendTextAsync(
                        request.SelectedModel,
                        request.Prompt,
                        request.SystemPrompt,
                        Nothing,
                        Nothing,
                        Nothing,
                        1)
                ' Normalises every line break to CR+LF in three steps: CR+LF to LF, single CR to
                ' LF, then LF to CR+LF. Example: "a\rb\r\nc" becomes "a\r\nb\r\nc".
                Dim responseText As String = response.Text.Replace(Chr(13) & Chr(10), Chr(10)).Replace(Chr(13), Chr(10)).Replace(Chr(10), Chr(13) & Chr(10))
                ' Clipboard, viewer and paste run only when the answer was actually written for
                ' the current request.
                If Not MCAIQueueRequest.WriteSuccess(AIHotkeyMod.QueueFileANT, responseText, requestPath, requestId) Then Return
                Try
                    PlayConfirmationSound()
                    If request.CopyToClipboard Then
                        Clipboard.Clear()
                        Clipboard.SetText(responseText)
                    End If
                    If request.ShowToolTip Then
                        Dim answerView As New ViewText()
                        answerView.RTF1.Text = responseText
                        answerView.Label1.Visible = request.CopyToClipboard
                        answerView.Show()
                    ElseIf request.CopyToClipboard AndAlso request.DirectToApp Then
                        ' The simulated Ctrl+V pastes the clipboard answer into whichever window
                        ' has keyboard focus; it runs only when the answer was copied and no
                        ' viewer window opened.
                        KeyboardSim.TapKey(KeyboardSim.VK_V, New Byte() {KeyboardSim.VK_CONTROL}, 10)
                    End If
                Catch ex As Exception
                    WriteStartupFailure(ex)
                End Try
            Catch ex As Exception
                ' The model call failed: the error message goes to the answer file for the same
                ' request. If writing is refused or throws, the error is logged instead, so it is
                ' never lost silently.
                Try
                    If Not MCAIQueueRequest.WriteFailure(AIHotkeyMod.QueueFileANT, ex.Message, requestPath, requestId) Then WriteStartupFailure(ex)
                Catch writeException As Exception
                    WriteStartupFailure(writeException)
                End Try
            End Try
        Finally
            ' Runs on success, on failure and on the early Returns, so the progress window always
            ' closes and the busy flag is always cleared.
            If progressForm IsNot Nothing Then
                progressForm.Dispose()
            End If
            AIHotkeyMod.IsRunning = False
        End Try
    End Function

    ''' <summary>
    ''' Async Sub called without await from hotkeys, menus and OpenQueue. It sets IsRunning, picks
    ''' the system prompt and animation from Type, sends the text to the resolved model, and then
    ''' delivers the answer. Every exit path visible here clears IsRunning and disposes the progress
    ''' form. Queue requests use the parameters for clipboard and viewer; all other types use the
    ''' global AutoClipboard, ShowTooltip and DirektToApp settings and ignore those two parameters.
    ''' </summary>
    Public Async Sub ChatGPTAnfrage(ByVal OriginalText As String, ByVal Type As Integer, ByVal Modelname As String, ByVal APIKEYSTR As String, ByVal maxtokens As Integer, ByVal Language1 As String, ByVal Language2 As String, ByVal ExtRole As String, ByVal Temperatur As Decimal, ByVal TopPValue As Decimal, ByVal ANZText As Integer, ByVal SETAutoClipboard As Boolean, ByVal SETShowToolTip As Boolean)

        Dim modelClient As New LMModelClient()

        ' Set before the first await, so a hotkey pressed during the request sees busy and is
        ' ignored.
        AIHotkeyMod.IsRunning = True

        ' An empty clipboard shows a modal hint to copy text first and ends the request without
        ' calling the model.
        If OriginalText = "" Then
            Dim hintForm As MSGFRM = New MSGFRM()
            hintForm.Label1.Text = "Markieren Sie einen Text und kopieren diesen ins ClipBoard! (Strg-C)"
            hintForm.ShowDialog()
            AIHotkeyMod.IsRunning = False
            Exit Sub
        End If

        Dim max_answer_tokens As Integer

        max_answer_tokens = maxtokens

        Dim MINIMSGForm As MINIMSG

        Dim ROLE_HOTKEY As String

        MINIMSGForm = New MINIMSG()

        ' Published so HandleProgress can update the progress text; reset to Nothing before this
        ' request ends.
        AktMSG = MINIMSGForm

        ' PNG zur Animation
        ' Anim17.png
        ' Anim36.png
        ' Anim49.png 
        ' 68 Bilder

        Select Case Type

            ' Nur Korrigieren
            Case HOTKEY_ID_KORR
                ROLE_HOTKEY = AIHotkeyMod.ROLE_HOTKEY_ID_KORR

                MINIMSGForm.PictureBox1.Image = My.Resources.Textkorrektur_3D
                MINIMSGForm.Show()
                MINIMSGForm.Refresh()

            Case HOTKEY_ID_VERB

                ' Verbessern mit Unterverzweigung
                Select Case Temperatur
                    ' Decimal equality selects the prompt, so only exactly 0.0, 0.5, 0.7, 1 or 1.5
                    ' get their own prompt. With the default 0.7 the TEMP0.7D prompt is used; 0.6
                    ' falls to ELSE.
                    Case 0.0D
                        ROLE_HOTKEY = AIHotkeyMod.ROLE_HOTKEY_ID_VERB_TEMP00D
                    Case 0.5D
                        ROLE_HOTKEY = AIHotkeyMod.ROLE_HOTKEY_ID_VERB_TEMP05D
                    Case 0.7D
                        ROLE_HOTKEY = AIHotkeyMod.ROLE_HOTKEY_ID_VERB_TEMP07D
                    Case 1D
                        ROLE_HOTKEY = AIHotkeyMod.ROLE_HOTKEY_ID_VERB_TEMP1D
                    Case 1.5D
                        ROLE_HOTKEY = AIHotkeyMod.ROLE_HOTKEY_ID_VERB_TEMP15D
                    Case Else
                        ROLE_HOTKEY = AIHotkeyMod.ROLE_HOTKEY_ID_VERB_TEMPELSE
                End Select

                Try
                    MINIMSGForm.PictureBox1.Image = My.Resources.Textkorrektur_3D
                    MINIMSGForm.Show()
                    MINIMSGForm.Refresh()
                Catch ex As Exception

                End Try

            Case HOTKEY_ID_LANG
                ROLE_HOTKEY = AIHotkeyMod.ROLE_HOTKEY_ID_LANG
                Try
                    MINIMSGForm.PictureBox1.Image = My.Resources.Uebersetzung_3D_Animiert
                    MINIMSGForm.Show()
                    MINIMSGForm.Refresh()
                Catch ex As Exception

                End Try

            Case HOTKEY_ID_LANG2
                ROLE_HOTKEY = AIHotkeyMod.ROLE_HOTKEY_ID_LANG2
                Try
                    MINIMSGForm.PictureBox1.Image = My.Resources.Uebersetzung_3D_Animiert
                    MINIMSGForm.Show()
                    MINIMSGForm.Refresh()
                Catch ex As Exception

                End Try

            Case HOTKEY_ID_QUEUE

                ROLE_HOTKEY = ExtRole
                Try
                    MINIMSGForm.PictureBox1.Image = My.Resources.Anim17
                    MINIMSGForm.Show()
                    MINIMSGForm.Refresh()
                Catch ex As Exception

                End Try

        End Select

        ' Queue requests name their own model, so it is resolved again here; an unknown or
        ' unreleased name closes the progress form and reports the name without sending anything.
        Dim usedModel As LMModelDefinition = AIHotkeyMod.CentralModelCatalog.ResolveTextModel(Modelname)
        If usedModel Is Nothing Then
            MINIMSGForm.Dispose()
            AktMSG = Nothing
            AIHotkeyMod.IsRunning = False
            AIHotkeyMod.ShowMessageBox("Das ausgewählte Modell ist in der LMASPI.INI nicht freigegeben: " & Modelname)
            Exit Sub
        End If

        Dim response As LMModelResponse
        Try
            ' Temperature and top-p are passed as Double; maxtokens and ANZText come straight from
            ' the caller or the queue file.
            response = Await modelClient.SendTextAsync(usedModel, OriginalText, ROLE_HOTKEY, CDbl(Temperatur), CDbl(TopPValue), maxtokens, ANZText)
        Catch sendException As Exception
            MINIMSGForm.Dispose()
            AktMSG = Nothing
            AIHotkeyMod.IsRunning = False
            AIHotkeyMod.ShowMessageBox("Fehler bei der Modellanfrage ''" & usedModel.DisplayName & "'':" & Environment.NewLine & sendException.Message)
            Exit Sub
        End Try

        Dim answerText As String = response.Text
        ' Converts CR+LF to LF and then every LF to CR+LF, so "a\nb" becomes "a\r\nb"; a single CR
        ' stays as it is.
        answerText = answerText.Replace(Chr(13) & Chr(10), Chr(10)).Replace(Chr(10), Chr(13) & Chr(10))

        ' Cleared before the form is disposed, so HandleProgress cannot write into a disposed
        ' form.
        AktMSG = Nothing

        MINIMSGForm.Dispose()

        PlayConfirmationSound()

        Try
            Select Case Type

                ' Queue answers use the flags from the request file and are always written to the
                ' answer file as well.
                Case HOTKEY_ID_QUEUE
                    If SETAutoClipboard Then
                        Clipboard.Clear()
                        Clipboard.SetText(answerText)
                    End If

                    If SETShowToolTip Then
                        Dim NewTT As ViewText = New ViewText()
                        NewTT.RTF1.Text = answerText
                        If SETAutoClipboard Then
                            NewTT.Label1.Visible = True
                        Else
                            NewTT.Label1.Visible = False
                        End If
                        NewTT.Show()

                    Else

                        ' The paste happens only when no viewer opened, the answer is on the
                        ' clipboard, and the request file enabled direct insertion.
                        If SETAutoClipboard AndAlso _queueDirektToApp Then
                            KeyboardSim.TapKey(KeyboardSim.VK_V, New Byte() {KeyboardSim.VK_CONTROL}, 10)
                        End If


                    End If

                    ' Overwrites the answer file with the system default ANSI encoding; a
                    ' companion program reads the answer from there.
                    Using writer As New StreamWriter(AIHotkeyMod.QueueFileANT, False, System.Text.Encoding.Default)
                        writer.WriteLine(answerText)
                    End Using

                ' Hotkey and menu requests use the global settings, not the SETAutoClipboard and
                ' SETShowToolTip parameters.
                Case Else
                    If AIHotkeyMod.AutoClipboard Then
                        Clipboard.Clear()
                        Clipboard.SetText(answerText)
                    End If

                    If AIHotkeyMod.ShowTooltip Then
                        Dim NewTT As ViewText = New ViewText()
                        NewTT.RTF1.Text = answerText
                        If AIHotkeyMod.AutoClipboard Then
                            NewTT.Label1.Visible = True
                        Else
                            NewTT.Label1.Visible = False
                        End If
                        NewTT.Show()

                    Else
                        ' Pastes into the window that had focus, but only when the answer went to
                        ' the clipboard and no viewer window was opened.
                        If AIHotkeyMod.AutoClipboard AndAlso AIHotkeyMod.DirektToApp Then
                            KeyboardSim.TapKey(KeyboardSim.VK_V, New Byte() {KeyboardSim.VK_CONTROL}, 10)
                        End If
                    End If
            End Select
            Try
                AIHotkeyMod.IsRunning = False
            Catch ex As Exception

            End Try
            AIHotkeyMod.IsRunning = False
        Catch ex As Exception
            AIHotkeyMod.IsRunning = False
        End Try
    End Sub

End Class
End Namespace
