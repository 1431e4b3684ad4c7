' A hidden dictation form that records speech on a global hotkey and turns it into inserted text.
' On load it reads the command line to find the user INI and model catalog, loads the transcript
' rules and the replacement word list, and registers two hotkeys. The first toggle shows a small
' topmost waveform window and starts NAudio capture into the WAV file of a new dictation cache
' entry. The second toggle stops capture, which runs OnRecordingStopped and then TranskriptWave:
' transcription, then a command action or corrected, translated or answered text pasted through
' the clipboard. The flags _preparingRecording, _stoppingRecording and _closingRecording block
' re-entry, and _audioWriteSync guards the writer and sample buffer shared with the capture
' thread.
Imports System.Text
Imports System.IO
Imports System.Threading
Imports Newtonsoft.Json.Linq
Imports System.Text.RegularExpressions
Imports NAudio.Wave
Imports BeltaNor

Public Class TranscriptMain
    ''' <summary>
    ''' Modifier flags for RegisterHotKey. MOD_SHIFT is OR'ed onto the configured modifiers to build
    ''' the second, prompt-mode hotkey on the same key.
    ''' </summary>
    Const MOD_NONE As UInt32 = &H0
    Const MOD_CONTROL As UInt32 = &H2
    Const MOD_SHIFT As UInt32 = &H4
    Const MOD_ALT As UInt32 = &H1
    Const VK_F5 As UInt32 = &H74      ' F5-Taste
    Const VK_F6 As UInt32 = &H75       ' F6-Taste
    Const VK_F7 As UInt32 = &H76       ' F7-Taste
    Const VK_F8 As UInt32 = &H77       ' F8-Taste
    Const VK_F9 As UInt32 = &H78       ' F9-Taste
    Const VK_F10 As UInt32 = &H79      ' F10-Taste
    Const VK_F11 As UInt32 = &H7A      ' F11-Taste
    Const VK_F12 As UInt32 = &H7B      ' F12-Taste
    Const VK_PLAY As UInt32 = &HB3     ' Play-Taste

    Const VK_INSERT As UInt32 = &H2D ' Die virtuelle Tastencode für Einfügen ist 0x2D in HEX

    ''' <summary>
    ''' Ids handed to RegisterHotKey and returned in WParam of WM_HOTKEY. WndProc routes on them: id
    ''' 3 toggles plain dictation, id 4 (same key plus Shift) toggles prompt mode.
    ''' </summary>
    Private Const HOTKEY_ID_TOGGLE As Integer = 3
    Private Const HOTKEY_ID_TOGGLE_FREE As Integer = 4
    Public Const WM_HOTKEY As Integer = &H312
    Public Const WM_USER As Integer = &H400
    ''' <summary>
    ''' Window message another process can post to drive recording. WParam 1000 toggles dictation,
    ''' WParam 2000 toggles prompt mode, and LParam then carries the virtual key that was pressed.
    ''' </summary>
    Public Const CUSTOM_MESSAGE As Integer = WM_USER + 1
    Private Const WM_DEVICECHANGE As Integer = &H219
    ''' <summary>
    ''' recorder and writer exist only between the start and the end of one recording and are set
    ''' back to Nothing afterwards. writer is touched only under _audioWriteSync because the capture
    ''' callback writes to it.
    ''' </summary>
    Private recorder As WaveInEvent
    Private writer As WaveFileWriter
    Private WAVEOutputFile As String
    Private _dictationCache As DictationCacheStore
    ''' <summary>
    ''' Cache entry of the running recording. It is taken over and cleared by OnRecordingStopped,
    ''' OnFormClosed or the start-failure path, so each entry receives its final status once.
    ''' </summary>
    Private _recordingEntry As DictationCacheEntry
    ''' <summary>
    ''' First exception raised in the capture callback. It is stored with
    ''' Interlocked.CompareExchange so later failures cannot overwrite it, and OnRecordingStopped
    ''' prefers it over the device's own stop error.
    ''' </summary>
    Private _recordingFailure As Exception
    Private ReadOnly _audioWriteSync As New Object()

    ''' <summary>
    ''' Set from INI key TRANSKRIPTUB (any nonzero value means on). ExecResult can switch it at
    ''' runtime through a spoken TRANSLATE command. The prompt text translates from TranslateLANG2
    ''' into TranslateLANG1.
    ''' </summary>
    Private TranslateWave As Boolean
    Private TranslateLANG1 As String
    Private TranslateLANG2 As String
    ''' <summary>
    ''' True while a recording runs; ToggleAufnahme uses it to decide between starting and stopping.
    ''' </summary>
    Private ToggleRec As Boolean

    Private STDINIFILE As String
    Private STDTRANSLATEFILE As String
    Private STDMCDMSREGFILE As String
    Private LMASPIFile As String
    Private TranscriptRulesFile As String
    Private _transcriptRuleEngine As TranscriptRuleEngine
    Private ReadOnly _ixdelixScriptRunner As New IxdelixScriptRunner()
    Private ModelCatalog As LMModelCatalog
    Private ActiveTranscriptionModel As LMModelDefinition
    Private ActiveTextModel As LMModelDefinition
    Private ReadOnly ModelClient As New LMModelClient()

    Public USERNAME As String
    Public MCEXISTS As Boolean    ' Boolean flag
    Public MCPATH As String

    Public ConfigForIXDELIX As Boolean
    Public STDConfigFile As String

    ''' <summary>
    ''' Section names of the active models. They are stored on every cache entry and passed into
    ''' error messages.
    ''' </summary>
    Private TranskriptModel As String
    Private TransKripttoTextModel As String
    ''' <summary>
    ''' True for a prompt recording, whose transcript is sent as a question to the text model
    ''' instead of being inserted directly.
    ''' </summary>
    Public FreePromptMode As Boolean
    ''' <summary>
    ''' Virtual key of the recording hotkey, passed to the selection capture.
    ''' _recordingHotkeyUsesCopy marks a Ctrl+C hotkey; prompt mode then refuses to start because
    ''' copying the selection would need the same combination.
    ''' </summary>
    Private _recordingVirtualKey As Integer
    Private _recordingHotkeyUsesCopy As Boolean
    ''' <summary>
    ''' Re-entry guards. While any of them is set, WndProc and ToggleAufnahme ignore toggle
    ''' requests.
    ''' </summary>
    Private _preparingRecording As Boolean
    Private _stoppingRecording As Boolean
    Private _closingRecording As Boolean
    ''' <summary>
    ''' Selection text captured when a prompt recording starts. OnRecordingStopped takes it and
    ''' clears the field.
    ''' </summary>
    Private _promptSelection As String = String.Empty
    Public AIHOTKEY_INSTALL_MAXTOKENS As Long
    Public AIHOTKEY_INSTALL_ABLAUFDATUM As DateTime
    Public AIHOTKEY_INSTALL_LICENCENAME As String
    ''' <summary>
    ''' Two sound players built from the same CSIGNAL.WAV. player confirms inserted text, CMDplayer
    ''' confirms executed commands. Each is used only when its Init flag is set.
    ''' </summary>
    Dim player As Media.SoundPlayer
    Dim CMDplayer As Media.SoundPlayer
    Dim ISPlayerInit As Boolean
    Dim CMDISPlayerInit As Boolean
    Private ReplacementFilePath As String
    ''' <summary>
    ''' Parallel arrays of search terms and replacements filled by LoadTranslations. TranslateCount
    ''' is the number of valid pairs; the arrays can hold one spare trailing slot.
    ''' </summary>
    Private TransLateWord() As String
    Private TranslateReplace() As String
    Private TranslateCount As Integer
    ''' <summary>
    ''' Rolling buffer of normalized samples (-1..1) for the waveform. It holds at most maxSamples
    ''' values, one second at the recording rate.
    ''' </summary>
    Private samples As New List(Of Single)()
    ''' <summary>
    ''' Also used as the sample rate passed to WaveFormat when recording starts.
    ''' </summary>
    Private Const maxSamples As Integer = 44100 ' Maximale Anzahl der Samples (1 Sekunde bei 44.1kHz)
    Private ZIELFORMAT As String = "MP3"
    ''' <summary>
    ''' audioGain is applied to the recorded data before it is written, so the WAV file holds
    ''' boosted audio. visualizationGain scales only the drawn curve. Example: raw sample 5000 × 3
    ''' gives 15000; raw 12000 × 3 gives 36000, which is clamped to 32767.
    ''' </summary>
    Private audioGain As Single = 3.0F ' 1.0 = normal, 2.0 = doppelt so laut
    Private visualizationGain As Single = 3.0F
    Private Pause As Boolean

    ''' <summary>
    ''' HKCU key holding the window position as invariant-culture strings.
    ''' </summary>
    Private Const TranscriptRegistryPath As String = "Software\WELDENOR SOFTWARE\AI\TRANSKRIP"
    Private Const RegistryWindowLeft As String = "WINDOW_LEFT"
    Private Const RegistryWindowTop As String = "WINDOW_TOP"
    Private WindowPositionInitialized As Boolean
    ''' <summary>
    ''' Position used when the window is shown. It is kept apart from Location because the hidden
    ''' form is parked at -10000 during load.
    ''' </summary>
    Private WindowDisplayPosition As Point
    ''' <summary>
    ''' Set once the window has been displayed. FormClosing saves the position only after that, so
    ''' the parked load position is never persisted.
    ''' </summary>
    Private WindowWasShown As Boolean
    Private WindowIsDragging As Boolean
    Private WindowDragOffset As Point

    Private Sub TranscriptMain_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try

            ' Rendern als Split das Formular von sehen ausserhalb des sichtbaren Bereichs
            Me.Left = -10000
            Me.Top = -10000
            ' Has to run first. It sets STDINIFILE, MCPATH, the model fields and
            ' TranscriptRulesFile, which every later step reads.
            InitializeModelConfigurationFromArguments()
            LoadTranscriptRuleEngine()
            _dictationCache = New DictationCacheStore(STDINIFILE, Nothing)
            ' Val returns 0 for an empty or non-numeric value, so a missing key means translation
            ' is off.
            TranslateWave = Not Val(ReadIni(STDINIFILE, "RUN", "TRANSKRIPTUB")) = 0

            TranslateLANG1 = ReadIni(STDINIFILE, "RUN", "LANGUAGE1")
            TranslateLANG2 = ReadIni(STDINIFILE, "RUN", "LANGUAGE2")
            InitializeWindowPosition()

            Me.Cursor = Cursors.SizeAll
            ' PictureBox soll SizeAll-Cursor anzeigen
            picWaveform.Cursor = Cursors.SizeAll

            ' Raw hotkey text. RegisterTranscriptionHotkeys parses it and falls back to F11.
            Dim HotKey = ReadIni(STDINIFILE, "RUN", "KEYTRANSKRIPT")

            ' If neither replacement file exists, a message is shown but startup continues with an
            ' empty replacement list.
            ReplacementFilePath = STDTRANSLATEFILE
            If My.Computer.FileSystem.FileExists(ReplacementFilePath) Then
                LoadTranslations(ReplacementFilePath)
            Else
                If My.Computer.FileSystem.FileExists(Application.StartupPath & "\AI-HOTKEY-REPLACE.TXT") Then
                    ReplacementFilePath = Application.StartupPath & "\AI-HOTKEY-REPLACE.TXT"
                    LoadTranslations(ReplacementFilePath)
                Else
                    ShowMessageBox("Translation replacement file (" & Application.StartupPath & "\AI-HOTKEY-REPLACE.TXT) nicht gefunden!")
                End If
            End If

            ' Reading Handle forces creation of the window handle that RegisterHotKey needs, even
            ' though the form is never shown here.
            Dim WHandle = Me.Handle

            RegisterTranscriptionHotkeys(WHandle, HotKey)

            If My.Computer.FileSystem.FileExists(Application.StartupPath & "\CSIGNAL.WAV") Then
                player = New System.Media.SoundPlayer(Application.StartupPath & "\CSIGNAL.WAV")
                ISPlayerInit = True
            End If
            If My.Computer.FileSystem.FileExists(Application.StartupPath & "\CSIGNAL.WAV") Then
                CMDplayer = New System.Media.SoundPlayer(Application.StartupPath & "\CSIGNAL.WAV")
                CMDISPlayerInit = True
            End If
            ' The form stays hidden until the first recording starts.
            Me.Hide()
        Catch ex As Exception
            ShowMessageBox("AI-TRANSCRIPT konnte nicht gestartet werden:" &
                           Environment.NewLine & ex.Message)
            Application.Exit()
        End Try
    End Sub

    ''' <summary>
    ''' Parses the configured key. Text that cannot be parsed, or that already contains Shift, falls
    ''' back to F11, because Shift is reserved for the prompt variant. If either of the two
    ''' registrations fails, both ids are released and the exception stops startup through Load's
    ''' handler.
    ''' </summary>
    Private Sub RegisterTranscriptionHotkeys(handle As IntPtr, configuredValue As String)
        Dim hotkey As TranscriptionHotkeyDefinition = Nothing

        If Not TranscriptionHotkey.TryParse(configuredValue, hotkey) OrElse TranscriptionHotkey.UsesShift(hotkey) Then
            TranscriptionHotkey.TryParse("F11", hotkey)
        End If

        _recordingVirtualKey = CInt(hotkey.VirtualKeyCode)
        ' Ctrl+C as recording key is recorded here so prompt mode can reject it later.
        _recordingHotkeyUsesCopy = hotkey.VirtualKeyCode = KeyboardSim.VK_C AndAlso hotkey.RegisterModifiers = MOD_CONTROL

        Dim toggleRegistered = RegisterHotKey(handle, HOTKEY_ID_TOGGLE, hotkey.RegisterModifiers, hotkey.VirtualKeyCode)
        Dim promptModifiers = hotkey.RegisterModifiers Or MOD_SHIFT
        Dim promptRegistered = RegisterHotKey(handle, HOTKEY_ID_TOGGLE_FREE, promptModifiers, hotkey.VirtualKeyCode)

        If Not toggleRegistered OrElse Not promptRegistered Then
            UnregisterHotKey(handle, HOTKEY_ID_TOGGLE)
            UnregisterHotKey(handle, HOTKEY_ID_TOGGLE_FREE)
            Throw New InvalidOperationException(
                "Die Aufnahmetaste '" & hotkey.DisplayText &
                "' oder deren Prompt-Kombination mit UMSCHALT ist bereits belegt und konnte nicht registriert werden.")
        End If
    End Sub

    ''' <summary>
    ''' Reads the semicolon-separated argument string. Example:
    ''' "C:\cfg\U.INI;user1;x;D:\MC\CFG\LMASPI.INI" gives STDINIFILE C:\cfg\U.INI, USERNAME user1
    ''' and that LMASPI path; the third field is not read, and the empty rules file is resolved at
    ''' the end.
    ''' </summary>
    Private Sub InitializeModelConfigurationFromArguments()
        Dim raw = Command().Trim()
        ' Removes one pair of surrounding double quotes when the whole argument string was passed
        ' quoted.
        If raw.Length >= 2 AndAlso raw(0) = ChrW(34) AndAlso raw(raw.Length - 1) = ChrW(34) Then
            raw = raw.Substring(1, raw.Length - 2)
        End If

        Dim args = raw.Split(";"c)
        ' Struktur: Benutzerkonfiguration; Benutzername; ...; LMASPI.INI (optional); Transkript-Regeln (optional)
        If args.Length < 2 Then Throw New ArgumentException(
            "Ungültige Übergabe-Parameter in AI-TRANSCRIPT.")

        STDINIFILE = args(0).Trim().Trim(""""c)
        USERNAME = args(1).Trim()
        LMASPIFile = If(args.Length >= 4, args(3).Trim().Trim(""""c), String.Empty)
        TranscriptRulesFile = If(args.Length >= 5, args(4).Trim().Trim(""""c), String.Empty)
        ' The user INI is required; every later setting is read from it.
        If Not File.Exists(STDINIFILE) Then Throw New FileNotFoundException(
            "Die Benutzerkonfiguration wurde nicht gefunden.", STDINIFILE)
        ' Without an explicit catalog path, ResolveModelConfigurationPath derives one from the INI
        ' location.
        If String.IsNullOrWhiteSpace(LMASPIFile) Then
            LMASPIFile = ResolveModelConfigurationPath(STDINIFILE)
        End If

        Dim configDirectory = Path.GetDirectoryName(STDINIFILE)
        ' The replacement list is looked for next to the user INI first, then in the application
        ' folder.
        STDTRANSLATEFILE = Path.Combine(configDirectory, "AI-HOTKEY-REPLACE.TXT")
        If Not File.Exists(STDTRANSLATEFILE) Then STDTRANSLATEFILE = Path.Combine(
            Application.StartupPath, "AI-HOTKEY-REPLACE.TXT")

        ' Both models must resolve: the text model from [RUN] MODEL, the transcription model from
        ' [RUN] TRANSKRIPTMODEL. A failure throws and aborts startup.
        ModelCatalog = New LMModelConfigurationService().Load(LMASPIFile)
        ActiveTextModel = ModelCatalog.ResolveTextModel(ReadIni(STDINIFILE, "RUN", "MODEL"))
        If ActiveTextModel Is Nothing Then Throw New InvalidDataException(
            "In der LMASPI.INI ist kein freigegebenes Textmodell vorhanden.")
        ActiveTranscriptionModel = ModelCatalog.ResolveTranscriptionModel(
            ReadIni(STDINIFILE, "RUN", "TRANSKRIPTMODEL"), False)
        If ActiveTranscriptionModel Is Nothing Then Throw New InvalidDataException(
            "Das unter [RUN] TRANSKRIPTMODEL konfigurierte Transkriptionsmodell ist in der " &
            "aktiven LMASPI.INI nicht eindeutig verfügbar. Bitte dort ein Transkriptionsmodell " &
            "freigeben und in AI-HOTKEY auswählen.")
        TranskriptModel = ActiveTranscriptionModel.SectionName
        TransKripttoTextModel = ActiveTextModel.SectionName

        Dim localLmaspiPath = Path.GetFullPath(LMConfigurationPaths.LocalModelConfigurationPath())
        ' Any model configuration other than the local one counts as IXDELIX mode. MCPATH is then
        ' the parent of the folder holding that file. Example: X:\MC\CFG\LMASPI.INI gives X:\MC.
        ConfigForIXDELIX = Not Path.GetFullPath(LMASPIFile).Equals(
            localLmaspiPath, StringComparison.OrdinalIgnoreCase)
        ' In ConfigForIXDELIX mode STDMCDMSREGFILE points at the user INI. In local mode an empty
        ' user name falls back to the machine name.
        If ConfigForIXDELIX Then
            Dim mcPathDirectory = Directory.GetParent(Path.GetDirectoryName(LMASPIFile))
            If mcPathDirectory Is Nothing Then Throw New InvalidDataException(
                "MCPATH konnte aus dem LMASPI-Pfad nicht ermittelt werden.")
            MCPATH = mcPathDirectory.FullName
            STDMCDMSREGFILE = STDINIFILE
        ElseIf String.IsNullOrWhiteSpace(USERNAME) Then
            USERNAME = Environment.MachineName
        End If
        ' If no rules file was passed, the default location depends on the mode: the local one, or
        ' one derived from MCPATH.
        If String.IsNullOrWhiteSpace(TranscriptRulesFile) Then TranscriptRulesFile = If(
            ConfigForIXDELIX,
            LMConfigurationPaths.McTranscriptRulesPath(MCPATH),
            LMConfigurationPaths.LocalTranscriptRulesPath())
    End Sub

    ''' <summary>
    ''' A broken rules file is not fatal. An engine with an empty rule list is installed, so later
    ''' calls still work and simply match nothing.
    ''' </summary>
    Private Sub LoadTranscriptRuleEngine()
        Try
            _transcriptRuleEngine = TranscriptRuleEngine.Load(
                TranscriptRulesFile, If(ConfigForIXDELIX, MCPATH, String.Empty))
        Catch ex As Exception
            _transcriptRuleEngine = New TranscriptRuleEngine(New TranscriptRule() {})
            ShowMessageBox("Die Transkript-Korrekturen konnten nicht geladen werden:" &
                Environment.NewLine & TranscriptRulesFile &
                Environment.NewLine & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Picks the catalog for a user INI. The local user configuration maps to the local catalog.
    ''' Any other INI maps to LMASPI.INI in the parent of its folder, e.g. X:\MC\USR\U.INI gives
    ''' X:\MC\LMASPI.INI. An INI directly in a drive root has no parent folder, so it throws.
    ''' </summary>
    Private Shared Function ResolveModelConfigurationPath(userConfigurationPath As String) As String
        Dim localUserConfigurationPath = Path.GetFullPath(
            LMConfigurationPaths.LocalUserConfigurationPath())
        If Path.GetFullPath(userConfigurationPath).Equals(
            localUserConfigurationPath, StringComparison.OrdinalIgnoreCase) Then
            Return LMConfigurationPaths.LocalModelConfigurationPath()
        End If

        Dim mcPathDirectory = Directory.GetParent(Path.GetDirectoryName(userConfigurationPath))
        If mcPathDirectory Is Nothing Then Throw New InvalidDataException(
            "Der zentrale LMASPI-Pfad konnte nicht aus der Benutzerkonfiguration ermittelt werden.")
        Return Path.Combine(mcPathDirectory.FullName, "LMASPI.INI")
    End Function

    ' Diese Sub wird ausgeführt, wenn die PictureBox neu gezeichnet werden muss.
    Private Sub picWaveform_Paint(sender As Object, e As PaintEventArgs) Handles picWaveform.Paint
        Dim g As Graphics = e.Graphics
        g.Clear(Color.Black) ' Hintergrund löschen

        ' Drawn before the waveform, so the curve lies on top of the faint prompt-mode marker.
        DrawPromptModeIndicator(g, picWaveform.ClientRectangle, FreePromptMode)

        ' The capture thread adds and removes samples under _audioWriteSync, so the drawing works
        ' on a copy taken under the same lock.
        Dim waveSamples As Single()
        SyncLock _audioWriteSync
            waveSamples = samples.ToArray()
        End SyncLock

        ' A line needs at least two points, so an empty or single-sample buffer leaves only the
        ' background.
        If waveSamples.Length >= 2 Then
            ' Breite und Höhe der PictureBox abrufen
            Dim boxWidth As Integer = picWaveform.Width
            Dim boxHeight As Integer = picWaveform.Height

            ' Stroke colour shows the endpoint type: light blue for a local transcription
            ' endpoint, pink-red otherwise.
            Dim strokeColor = If(
                ActiveTranscriptionModel IsNot Nothing AndAlso ActiveTranscriptionModel.IsLocalEndpoint,
                Color.LightSkyBlue,
                Color.FromArgb(255, 0, 120))
            Using wavePen As New Pen(strokeColor, 1)
                ' Startpunkt festlegen
                Dim lastY As Integer = boxHeight

                ' One point per pixel column. The sample index scales the column across the
                ' buffer, e.g. 44100 samples in 200 px: x = 100 gives index 22050. The y value
                ' maps +1 to the top, 0 to mid-height and -1 to the bottom; with height 60, a
                ' sample of 0.1 × 3 = 0.3 gives y = 0.7 × 30 = 21.
                For x As Integer = 0 To boxWidth - 1

                    ' Berechnen Sie den Sample-Index basierend auf der Breite
                    Dim sampleIndex As Integer = CInt(waveSamples.Length * x / boxWidth)

                    ' Erhöhen Sie den Amplitudenwert
                    Dim sampleValue As Single = Math.Max(-1.0F, Math.Min(1.0F, waveSamples(sampleIndex) * visualizationGain))

                    ' Normalisieren Sie den Wert auf die Höhe der PictureBox
                    Dim y As Integer = CInt(((1.0F - sampleValue) * (boxHeight / 2)))

                    ' Linie vom letzten Punkt zum aktuellen Punkt zeichnen
                    If x > 0 Then
                        g.DrawLine(wavePen, x - 1, lastY, x, y)
                    End If

                    ' Aktuellen Punkt als letzten Punkt speichern
                    lastY = y
                Next
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Draws a large, roughly 20% opaque white "?" centred in the area, but only in prompt mode.
    ''' The font size is min(0.95 × height, 1.5 × width) px and at least 1; a 200×60 area gives 57
    ''' px. Save and Restore keep the changed text rendering hint from affecting later drawing.
    ''' </summary>
    Private Shared Sub DrawPromptModeIndicator(
            canvas As Graphics,
            area As Rectangle,
            isPromptMode As Boolean)

        If Not isPromptMode OrElse area.Width <= 0 OrElse area.Height <= 0 Then Return
        Dim state = canvas.Save()
        Try
            canvas.TextRenderingHint =
                Drawing.Text.TextRenderingHint.AntiAliasGridFit

            Dim fontSize = CSng(Math.Max(
                1, Math.Min(area.Height * 0.95, area.Width * 1.5)))
            Using indicatorFont As New Font(
                "Segoe UI",
                fontSize,
                FontStyle.Bold,
                GraphicsUnit.Pixel)

                Using indicatorBrush As New SolidBrush(Color.FromArgb(51, Color.White))

                    Dim centerFormat As New StringFormat()
                    centerFormat.Alignment = StringAlignment.Center
                    centerFormat.LineAlignment = StringAlignment.Center

                    Using textFormat = centerFormat
                        canvas.DrawString(
                            "?",
                            indicatorFont,
                            indicatorBrush,
                            New RectangleF(
                                area.X,
                                area.Y,
                                area.Width,
                                area.Height),
                            textFormat)
                    End Using

                End Using
            End Using
        Finally
            canvas.Restore(state)
        End Try
    End Sub

    ''' <summary>
    ''' Dragging is handled for both the form and the picture box, which covers most of it. The
    ''' offset between cursor and window corner is kept so the window moves without jumping.
    ''' </summary>
    Private Sub TranscriptWindow_MouseDown(sender As Object, e As MouseEventArgs) Handles picWaveform.MouseDown, MyBase.MouseDown
        If e.Button = MouseButtons.Left Then
            WindowIsDragging = True
            WindowDragOffset = New Point(Cursor.Position.X - Left, Cursor.Position.Y - Top)
        End If
    End Sub

    Private Sub TranscriptWindow_MouseMove(sender As Object, e As MouseEventArgs) Handles picWaveform.MouseMove, MyBase.MouseMove
        If WindowIsDragging Then
            Location = New Point(
                Cursor.Position.X - WindowDragOffset.X,
                Cursor.Position.Y - WindowDragOffset.Y)
        End If
    End Sub

    ''' <summary>
    ''' When the drag ends, the window is clamped into the working area, then that position becomes
    ''' the display position and is written to the registry.
    ''' </summary>
    Private Sub TranscriptWindow_MouseUp(sender As Object, e As MouseEventArgs) Handles picWaveform.MouseUp, MyBase.MouseUp
        If WindowIsDragging Then
            WindowIsDragging = False
            KeepWindowInsideWorkingArea()
            WindowDisplayPosition = Location
            SaveWindowPosition()
        End If
    End Sub

    ''' <summary>
    ''' Saves the position only when it was initialized and the window was actually shown.
    ''' </summary>
    Private Sub TranscriptMain_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        If WindowPositionInitialized AndAlso WindowWasShown Then
            KeepWindowInsideWorkingArea()
            WindowDisplayPosition = Location
            SaveWindowPosition()
        End If
    End Sub

    ''' <summary>
    ''' Loads the saved position. A missing key, an unreadable or non-numeric value, or a position
    ''' no longer on any screen (for example after a monitor was removed) leads to the default
    ''' corner.
    ''' </summary>
    Private Sub InitializeWindowPosition()
        Dim savedLeft As Integer
        Dim savedTop As Integer
        Dim hasSavedPosition = False

        Try
            Using key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(TranscriptRegistryPath, False)
                If key IsNot Nothing Then
                    Dim leftValue = Convert.ToString(key.GetValue(RegistryWindowLeft, ""), Globalization.CultureInfo.InvariantCulture)
                    Dim topValue = Convert.ToString(key.GetValue(RegistryWindowTop, ""), Globalization.CultureInfo.InvariantCulture)
                    hasSavedPosition = Integer.TryParse(leftValue, savedLeft) AndAlso Integer.TryParse(topValue, savedTop)
                End If
            End Using
        Catch ex As Exception
            hasSavedPosition = False
        End Try

        If hasSavedPosition AndAlso IsWindowPositionVisible(New Point(savedLeft, savedTop)) Then
            WindowDisplayPosition = New Point(savedLeft, savedTop)
        Else
            SetDefaultWindowPosition()
        End If

        WindowPositionInitialized = True
    End Sub

    ''' <summary>
    ''' Default is 50 px from the right and 80 px from the bottom of the primary working area, never
    ''' left of or above it. Example: a 1920×1040 area and a 300×60 form give (1570, 900).
    ''' </summary>
    Private Sub SetDefaultWindowPosition()
        Dim workingArea = Screen.PrimaryScreen.WorkingArea
        WindowDisplayPosition = New Point(
            Math.Max(workingArea.Left, workingArea.Right - 50 - Width),
            Math.Max(workingArea.Top, workingArea.Bottom - 80 - Height))
    End Sub

    ''' <summary>
    ''' Counts as visible when at least 40×40 px, or the whole form if it is smaller, overlaps the
    ''' working area of some screen.
    ''' </summary>
    Private Function IsWindowPositionVisible(position As Point) As Boolean
        Dim windowBounds = New Rectangle(position, Me.Size)

        For Each displayScreen In Screen.AllScreens
            Dim intersection = Rectangle.Intersect(windowBounds, displayScreen.WorkingArea)
            If intersection.Width >= Math.Min(40, Width) AndAlso intersection.Height >= Math.Min(40, Height) Then
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Clamps the window into the working area of the screen it mostly lies on. A window larger
    ''' than that area is pinned to the left and top edges.
    ''' </summary>
    Private Sub KeepWindowInsideWorkingArea()
        Dim workingArea = Screen.FromRectangle(New Rectangle(Location, Size)).WorkingArea
        Dim maximumLeft = Math.Max(workingArea.Left, workingArea.Right - Width)
        Dim maximumTop = Math.Max(workingArea.Top, workingArea.Bottom - Height)

        Left = Math.Max(workingArea.Left, Math.Min(Left, maximumLeft))
        Top = Math.Max(workingArea.Top, Math.Min(Top, maximumTop))
    End Sub

    ''' <summary>
    ''' Registry write errors are ignored; saving the position is best effort.
    ''' </summary>
    Private Sub SaveWindowPosition()
        Try
            Using key = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(TranscriptRegistryPath)
                key.SetValue(RegistryWindowLeft, WindowDisplayPosition.X.ToString(Globalization.CultureInfo.InvariantCulture), Microsoft.Win32.RegistryValueKind.String)
                key.SetValue(RegistryWindowTop, WindowDisplayPosition.Y.ToString(Globalization.CultureInfo.InvariantCulture), Microsoft.Win32.RegistryValueKind.String)
            End Using
        Catch ex As Exception
        End Try
    End Sub

    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        ' Set first so that hotkeys, the capture failure path and any processing still awaiting
        ' see that the form is going away.
        _closingRecording = True
        _promptSelection = String.Empty
        Dim activeEntry = _recordingEntry
        _recordingEntry = Nothing
        Try
            If recorder IsNot Nothing Then
                ' Handlers are detached before stopping, so OnRecordingStopped does not start
                ' transcription; the running entry is marked interrupted here instead.
                RemoveHandler recorder.DataAvailable, AddressOf OnDataAvailable
                RemoveHandler recorder.RecordingStopped, AddressOf OnRecordingStopped
                Try
                    recorder.StopRecording()
                Finally
                    recorder.Dispose()
                End Try
            End If
        Catch
        Finally
            recorder = Nothing
            ' The writer is disposed under the lock so no capture callback writes into it while it
            ' is closed.
            SyncLock _audioWriteSync
                Try
                    If writer IsNot Nothing Then writer.Dispose()
                Catch
                Finally
                    writer = Nothing
                End Try
            End SyncLock
        End Try
        SaveRecordingState(
            activeEntry,
            "Unterbrochen",
            "Die Anwendung wurde während der Aufnahme geschlossen.")
        ' Releases both hotkeys so the key combinations become free for other programs.
        UnregisterHotKey(Me.Handle, HOTKEY_ID_TOGGLE)
        UnregisterHotKey(Me.Handle, HOTKEY_ID_TOGGLE_FREE)
        MyBase.OnFormClosed(e)
    End Sub

    ''' <summary>
    ''' Reads "search=replacement" lines; blank lines and lines starting with // are skipped. A
    ''' search side may list several terms separated by ";", and each becomes its own pair. Example:
    ''' "foo;bar=baz" adds foo→baz and bar→baz. Lines that do not split into exactly two parts at
    ''' "=" are reported one by one, and loading goes on.
    ''' </summary>
    Public Sub LoadTranslations(TranslateFile As String)

        ReDim TransLateWord(0)
        ReDim TranslateReplace(0)
        ' Prüfe, ob die Datei existiert
        If Not System.IO.File.Exists(TranslateFile) Then
            Throw New System.IO.FileNotFoundException("Die Datei wurde nicht gefunden:  " & TranslateFile)
        End If

        ' Lese die Datei zeilenweise und verarbeite jede Zeile
        For Each line As String In System.IO.File.ReadAllLines(TranslateFile)
            ' Überspringe leere Zeilen und Kommentare
            If String.IsNullOrWhiteSpace(line) OrElse Strings.Left(line, 2) = "//" Then
                Continue For
            End If

            ' Teile die Zeile anhand des Trennzeichens in EINZELN und KOMBI
            Dim parts() As String = line.Split("="c)

            ' Überprüfe, ob die Zeile genau zwei Teile hat
            If parts.Length = 2 Then
                ' Füge den EINZELN- und KOMBI-Wert zu den Arrays hinzu
                TranslateCount += 1
                ReDim Preserve TransLateWord(TranslateCount - 1)
                ReDim Preserve TranslateReplace(TranslateCount - 1)
                TransLateWord(TranslateCount - 1) = parts(0).Trim()
                TranslateReplace(TranslateCount - 1) = parts(1).Trim()
                ' Mehrere Suchbegriffe, getrennt durch Semikolon
                If InStr(parts(0).Trim(), ";") > 0 Then
                    Dim strs() As String = Split(parts(0).Trim, ";")
                    If strs.Count > 1 Then
                        For I = 0 To strs.Count - 1
                            If strs(I) <> "" Then
                                TransLateWord(TranslateCount - 1) = strs(I)
                                TranslateReplace(TranslateCount - 1) = parts(1).Trim()
                                TranslateCount += 1
                                ReDim Preserve TransLateWord(TranslateCount - 1)
                                ReDim Preserve TranslateReplace(TranslateCount - 1)
                            End If
                        Next
                        TranslateCount -= 1
                    Else
                        TransLateWord(TranslateCount - 1) = parts(0).Trim()
                        TranslateReplace(TranslateCount - 1) = parts(1).Trim()
                    End If

                End If
                ' The {CR} marker in a replacement becomes a real carriage return at load time.
                If InStr(TranslateReplace(TranslateCount - 1), "{CR}") > 0 Then
                    TranslateReplace(TranslateCount - 1) = Replace(TranslateReplace(TranslateCount - 1), "{CR}", vbCr)
                End If
                If InStr(TranslateReplace(TranslateCount - 1), "{LF}") > 0 Then
                    TranslateReplace(TranslateCount - 1) = Replace(TranslateReplace(TranslateCount - 1), "{LF}", vbCr)
                End If

            Else
                ' Fehlerbehandlung für ungültige Zeilen
                ShowMessageBox($"Ungültiges Zeilenformat bei Zeile: {line}" & vbCrLf & $"IN {TranslateFile}")
            End If
        Next

    End Sub

    ''' <summary>
    ''' Toggle hotkeys and toggle commands that arrive while a start, stop or close is in progress
    ''' are dropped without passing them to the base handler.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As Message)
        If m.Msg = WM_HOTKEY Then
            Dim hotkeyId = m.WParam.ToInt32()
            If (hotkeyId = HOTKEY_ID_TOGGLE OrElse hotkeyId = HOTKEY_ID_TOGGLE_FREE) AndAlso
                    (_preparingRecording OrElse _stoppingRecording OrElse _closingRecording) Then
                Return
            End If

            Select Case hotkeyId
                Case HOTKEY_ID_TOGGLE
                    ' The plain key keeps prompt mode only while a prompt recording runs, so it
                    ' can stop that recording as a prompt. Otherwise it starts or stops a plain
                    ' dictation.
                    If Not (FreePromptMode And ToggleRec) Then
                        FreePromptMode = False
                    End If
                    ToggleAufnahme()
                Case HOTKEY_ID_TOGGLE_FREE
                    FreePromptMode = True
                    ToggleAufnahme()
            End Select
        End If

        If m.Msg = CUSTOM_MESSAGE Then
            Dim commandCode = m.WParam.ToInt32()
            Dim pressedVirtualKey = m.LParam.ToInt32()
            If (commandCode = 1000 OrElse commandCode = 2000) AndAlso
                    (_preparingRecording OrElse _stoppingRecording OrElse _closingRecording) Then
                Return
            End If

            Select Case commandCode
                Case 1000
                    FreePromptMode = False
                    ToggleAufnahme()
                Case 2000
                    FreePromptMode = True
                    ' A key outside 1..255 is passed as 0, which means no trigger key to the
                    ' selection capture.
                    Dim triggerVirtualKey =
                        If(pressedVirtualKey >= 1 AndAlso pressedVirtualKey <= 255, pressedVirtualKey, 0)
                    ToggleAufnahme(triggerVirtualKey)
            End Select
        End If
        MyBase.WndProc(m)
    End Sub


    ' Ereignishandler zur Verarbeitung von aufgenommenen Audiodaten
    Private Sub OnDataAvailable(sender As Object, e As WaveInEventArgs)
        If Object.ReferenceEquals(sender, recorder) Then
            Try
                SyncLock _audioWriteSync
                    If writer Is Nothing Then Return

                    'Boost Audio
                    Dim audioData As Byte() = e.Buffer
                    ' Boosts each little-endian 16-bit sample in place by audioGain, clamped to
                    ' the Short range. The step of 2 up to BytesRecorded - 2 skips an odd trailing
                    ' byte. The format set in ToggleAufnahme makes the data 16-bit mono.
                    For i As Integer = 0 To e.BytesRecorded - 2 Step 2
                        Dim sample As Integer = CInt(BitConverter.ToInt16(audioData, i) * audioGain)
                        ' Clamping
                        If sample > Short.MaxValue Then sample = Short.MaxValue
                        If sample < Short.MinValue Then sample = Short.MinValue

                        ' Zurückschreiben als 16-bit PCM
                        Dim bytes As Byte() = BitConverter.GetBytes(CShort(sample))
                        audioData(i) = bytes(0)
                        audioData(i + 1) = bytes(1)
                    Next
                    'Schreiben in Datei
                    writer.Write(audioData, 0, e.BytesRecorded)
                    writer.Flush()
                    ' Audiodaten in samples einfügen
                    For i As Integer = 0 To e.BytesRecorded - 2 Step 2
                        samples.Add(BitConverter.ToInt16(audioData, i) / 32768.0F)
                    Next

                    ' Wenn die maximale Anzahl von Samples überschritten wird, älteste Samples entfernen
                    If samples.Count > maxSamples Then
                        samples.RemoveRange(0, samples.Count - maxSamples)
                    End If
                End SyncLock
            Catch ex As Exception
                ' Only the first failure stores its exception and schedules a stop. The stop runs
                ' on the UI thread through BeginInvoke and only if that recorder is still current.
                ' If StopRecording throws, OnRecordingStopped is called directly so the recording
                ' still ends. Errors from BeginInvoke itself are swallowed.
                If Interlocked.CompareExchange(_recordingFailure, ex, Nothing) Is Nothing Then
                    Dim failedRecorder = recorder
                    Try
                        If Not _closingRecording AndAlso IsHandleCreated Then
                            BeginInvoke(New MethodInvoker(Sub()
                                                             If failedRecorder IsNot Nothing AndAlso
                                                                     ReferenceEquals(failedRecorder, recorder) Then
                                                                 Try
                                                                     failedRecorder.StopRecording()
                                                                 Catch stopException As Exception
                                                                     OnRecordingStopped(
                                                                         failedRecorder,
                                                                         New StoppedEventArgs(stopException))
                                                                 End Try
                                                             End If
                                                         End Sub))
                        End If
                    Catch
                    End Try
                End If
            End Try
        End If
    End Sub

    ' Subroutine zum Toggeln der Aufnahme
    Private Async Sub ToggleAufnahme(Optional triggerVirtualKey As Integer = 0)
        ' Async Sub started from WndProc. Returning early here is a second guard against
        ' overlapping toggles.
        If _preparingRecording OrElse _stoppingRecording OrElse _closingRecording Then Return

        If ToggleRec Then
            ' Stop branch. StopRecording finishes asynchronously by raising RecordingStopped.
            ' _stoppingRecording stays set until OnRecordingStopped clears it, so further toggles
            ' are ignored in between. If stopping fails, the flag is cleared again so the user can
            ' retry.
            _stoppingRecording = True
            Try
                Me.Hide()
                recorder.StopRecording()
                SyncLock _audioWriteSync
                    samples.Clear()
                End SyncLock
                Timer1.Stop()
                ToggleRec = False
            Catch ex As Exception
                _stoppingRecording = False
                ShowMessageBox(
                    "Die Aufnahme konnte nicht beendet werden:" &
                    Environment.NewLine & ex.Message)
            End Try
            Exit Sub
        End If

        ' Start branch. _preparingRecording blocks toggles across the awaited selection capture
        ' and is cleared in Finally on every exit, including the early Return.
        _preparingRecording = True
        _promptSelection = String.Empty
        ' promptStart stays True only while the selection is being captured, so the error message
        ' can tell a failed copy from a failed recording start.
        Dim promptStart = FreePromptMode
        Try
            If FreePromptMode Then
                If _recordingHotkeyUsesCopy Then
                    Throw New InvalidOperationException(
                        "Strg+C ist als Aufnahmetaste belegt und kann deshalb keine Textauswahl kopieren. " &
                        "Bitte in AI-HOTKEY eine andere Aufnahmetaste wählen, zum Beispiel F11.")
                End If
                ' The lambda lets the capture give up when the form closes. triggerVirtualKey is
                ' non-zero only for commands posted with a key code.
                _promptSelection = Await TranscriptPromptContext.CaptureSelectionAsync(
                    _recordingVirtualKey, Function() _closingRecording OrElse IsDisposed OrElse Disposing,
                    triggerVirtualKey)
            End If
            If _closingRecording OrElse IsDisposed OrElse Disposing Then Return

            promptStart = False

            If Not WindowPositionInitialized Then
                InitializeWindowPosition()
            End If

            ' Shows the window at its stored position, topmost and without a taskbar button.
            ' Refresh paints it at once, before capture starts.
            Location = WindowDisplayPosition
            ShowInTaskbar = False
            TopMost = True
            Visible = True
            WindowWasShown = True

            ToggleRec = True
            Refresh()

            ' The entry type depends on the mode: prompt gives "Frage", translation gives
            ' "Übersetzung", otherwise "Diktat". The cache entry supplies the path of the WAV
            ' file.
            Dim EntryType As String = If(FreePromptMode, "Frage",
                If(TranslateWave, "Übersetzung", "Diktat"))
            _recordingEntry = _dictationCache.CreateEntry(
                EntryType, TranskriptModel, TransKripttoTextModel, _promptSelection)
            _recordingFailure = Nothing
            WAVEOutputFile = _recordingEntry.AudioFilePath

            recorder = New WaveInEvent
            ' NAudio's WaveFormat(rate, channels) is 16-bit PCM, which OnDataAvailable relies on
            ' when it reads two bytes per sample.
            recorder.WaveFormat = New WaveFormat(maxSamples, 1) ' Abtastrate 44100 Hz, Monokanal

            ' The writer is created and the handlers are attached before StartRecording, so the
            ' first buffer already has a target.
            writer = New WaveFileWriter(WAVEOutputFile, recorder.WaveFormat)
            AddHandler recorder.DataAvailable, AddressOf OnDataAvailable
            AddHandler recorder.RecordingStopped,
                AddressOf OnRecordingStopped

            recorder.StartRecording()

            ' Vorhandene Wellenform aktualisieren
            SyncLock _audioWriteSync
                samples.Clear()
            End SyncLock
            Timer1.Interval = 50 ' Timer-Intervall auf 50ms setzen
            Timer1.Start()
        Catch ex As OperationCanceledException
            _promptSelection = String.Empty
        Catch ex As Exception
            _promptSelection = String.Empty
            ToggleRec = False
            Timer1.Stop()
            Me.Hide()
            Try
                If recorder IsNot Nothing Then
                    RemoveHandler recorder.DataAvailable, AddressOf OnDataAvailable
                    RemoveHandler recorder.RecordingStopped, AddressOf OnRecordingStopped
                    recorder.Dispose()
                End If
            Catch
            Finally
                recorder = Nothing
            End Try
            SyncLock _audioWriteSync
                Try
                    If writer IsNot Nothing Then writer.Dispose()
                Catch
                Finally
                    writer = Nothing
                End Try
            End SyncLock
            SaveRecordingState(_recordingEntry, "Aufnahmefehler", ex.Message)
            _recordingEntry = Nothing
            ShowMessageBox(
                If(promptStart,
                "Die Textauswahl für die Prompt-Aufnahme konnte nicht übernommen werden:",
                "Die Aufnahme konnte nicht gestartet werden:") &
                Environment.NewLine & ex.Message)
        Finally
            _preparingRecording = False
        End Try
    End Sub

    ''' <summary>
    ''' Handles the end of a recording. Stale senders are ignored. All per-recording state is copied
    ''' into locals and cleared first, because _stoppingRecording is released before transcription
    ''' is awaited, so a new recording may start meanwhile and must not mix with this one.
    ''' </summary>
    Private Async Sub OnRecordingStopped(sender As Object, e As StoppedEventArgs)
        If Not Object.ReferenceEquals(sender, recorder) Then Return

        Dim audioFile = WAVEOutputFile
        Dim finishedEntry = _recordingEntry
        _recordingEntry = Nothing
        ' A capture-callback failure takes priority over the stop error reported by the device.
        Dim stopError = If(_recordingFailure, e.Exception)
        _recordingFailure = Nothing
        Dim usesPromptResponse = FreePromptMode
        Dim promptText =
            If(usesPromptResponse, _promptSelection, String.Empty)
        _promptSelection = String.Empty
        Dim messages As New TranscriptProcessingMessages()
        _stoppingRecording = True
        Try
            Try
                ' The writer is disposed under the lock and the fields are cleared even if Dispose
                ' throws. The Finally then resets the UI and the flags on every path.
                Try
                    SyncLock _audioWriteSync
                        If writer IsNot Nothing Then writer.Dispose()
                    End SyncLock
                Finally
                    writer = Nothing
                    Try
                        If recorder IsNot Nothing Then recorder.Dispose()
                    Finally
                        recorder = Nothing
                    End Try
                End Try
            Finally
                ToggleRec = False
                If Not IsDisposed Then
                    Timer1.Stop()
                    Me.Hide()
                End If
                _stoppingRecording = False
            End Try

            ' After a failed recording the entry is marked and the audio is kept, but no
            ' transcription is attempted.
            If stopError IsNot Nothing Then
                SaveRecordingState(
                    finishedEntry,
                    "Aufnahmefehler",
                    stopError.Message,
                    messages)
                messages.RecordError(
                    "Die Aufnahme wurde unterbrochen:" &
                    Environment.NewLine & stopError.Message &
                    Environment.NewLine &
                    "Die vorhandene Audiodatei bleibt im Diktatverlauf erhalten.")
                Exit Sub
            End If

            ' Marked "Aufgenommen" first. If the form is closing, it is overwritten with
            ' "Unterbrochen" and processing stops.
            SaveRecordingState(finishedEntry, "Aufgenommen", messages:=messages)

            If _closingRecording OrElse IsDisposed Then
                SaveRecordingState(
                    finishedEntry,
                    "Unterbrochen",
                    messages:=messages)
                Exit Sub
            End If

            If Not _closingRecording AndAlso
                    My.Computer.FileSystem.FileExists(audioFile) Then
                Await TranskriptWave(
                    audioFile, usesPromptResponse,
                    promptText, finishedEntry, messages)
            End If
        Catch ex As Exception
            SaveRecordingState(
                finishedEntry,
                "Aufnahmefehler",
                ex.Message,
                messages)
            messages.RecordError(
                "Die Aufnahme konnte nicht verarbeitet werden:" &
                Environment.NewLine & ex.Message)
        Finally
            If Not _closingRecording AndAlso Not IsDisposed Then
                Dim statusMessage = messages.GetMessage()
                If Not String.IsNullOrEmpty(statusMessage) Then
                    ShowMessageBox(statusMessage)
                End If
            End If
        End Try
    End Sub

    ' Funktion zum Transkribieren einer WAV-Datei
    Private Async Function TranskriptWave(
        FileName As String,
        FreeAnf As Boolean,
        selectedText As String,
        recordedEntry As DictationCacheEntry,
        messages As TranscriptProcessingMessages) As Task

        Dim result As String
        Dim currentStage = TranscriptProcessingStage.Preparation
        ' The progress window shows the current step through its image. It is disposed before any
        ' keystrokes or paste are sent.
        Dim progressWindow = New MINIMSG()
        Try
            If Not File.Exists(FileName) Then Throw New FileNotFoundException(
                "Die Audiodatei wurde nicht gefunden.", FileName)

            SaveRecordingState(recordedEntry, "Verarbeitung", messages:=messages)
            progressWindow.PictureBox1.Image = My.Resources.Transkription_3D_Farbig
            If FreeAnf Then
                progressWindow.AMSG.Text = "Warte auf Antwort..."
            Else
                progressWindow.AMSG.Text = "Audio transkribieren..."
            End If
            progressWindow.Show()
            currentStage = TranscriptProcessingStage.AudioTranscription
            result = Await TranscribeAudioAsync(FileName)
            ' The raw transcription is saved on the entry before any rule changes it.
            recordedEntry.Transcription = result
            SaveRecordingState(recordedEntry, "Transkribiert", messages:=messages)

            ' Checked after every awaited call, so a form that closed meanwhile ends the run as
            ' interrupted.
            If _closingRecording OrElse IsDisposed Then
                Throw New OperationCanceledException()
            End If
            currentStage = TranscriptProcessingStage.CommandRecognition
            Dim matchedScriptRule As TranscriptRule = Nothing
            Dim matchedCommand As TranscriptCommandMatch = Nothing
            If Not FreeAnf AndAlso _transcriptRuleEngine IsNot Nothing Then
                matchedCommand = _transcriptRuleEngine.FindCommandMatch(result)
                If matchedCommand IsNot Nothing Then matchedScriptRule = matchedCommand.Rule
            End If
            ' Dispatches by rule action: script actions run a script, SendKeySequence types the
            ' rule's replacement (arguments are rejected), and all other actions start a program.
            If matchedScriptRule IsNot Nothing Then
                Dim scriptResult As IxdelixScriptResult = Nothing
                If matchedScriptRule.Action = TranscriptRuleAction.RunScript OrElse
                        matchedScriptRule.Action = TranscriptRuleAction.RunTextBlockScript Then
                    currentStage = TranscriptProcessingStage.ScriptExecution
                    progressWindow.AMSG.Text = "IXDELIX-Script ausführen..."
                    scriptResult = Await ExecuteScriptRuleAsync(matchedCommand)
                    messages.AcceptScriptResult(scriptResult)
                    If _closingRecording OrElse IsDisposed Then
                        Throw New OperationCanceledException()
                    End If
                    currentStage = TranscriptProcessingStage.Completion
                ElseIf matchedScriptRule.Action = TranscriptRuleAction.SendKeySequence Then
                    currentStage = TranscriptProcessingStage.KeySequence
                    If Not String.IsNullOrWhiteSpace(matchedScriptRule.Arguments) Then Throw New InvalidOperationException(
                        "Tastenfolgen verwenden keine Programmargumente.")

                    ' The progress window is closed before the keys are typed. The stage is then
                    ' set back so a typing error is reported as a key-sequence error.
                    currentStage = TranscriptProcessingStage.Completion
                    progressWindow.Dispose()
                    currentStage = TranscriptProcessingStage.KeySequence
                    KeyboardSim.SendKeySequence(matchedScriptRule.Replacement)
                Else
                    currentStage = TranscriptProcessingStage.ProgramStart
                    Dim processStartInfo = PrepareProgramStartInfo(matchedScriptRule)
                    ' A Nothing start info, meaning no IXDELIX or no current patient, starts nothing
                    ' and is not an error. Process.Start returning Nothing is treated as a
                    ' failure.
                    If processStartInfo IsNot Nothing AndAlso
                            Process.Start(processStartInfo) Is Nothing Then Throw New InvalidOperationException(
                            "Das konfigurierte Programm konnte nicht gestartet werden.")
                End If
                currentStage = TranscriptProcessingStage.Completion
                progressWindow.Dispose()
                ' A script asking to abort ends with a status and no output. A successful script
                ' with text has that text pasted through the clipboard and Ctrl+V.
                If scriptResult IsNot Nothing AndAlso scriptResult.ShouldAbort Then
                    SaveRecordingState(
                        recordedEntry, "Script beendet (ohne Ausgabe)",
                        messages:=messages)
                    Return
                ElseIf scriptResult IsNot Nothing AndAlso scriptResult.Success AndAlso
                        Not String.IsNullOrEmpty(scriptResult.Text) Then
                    recordedEntry.ResultText = scriptResult.Text
                    SaveRecordingState(recordedEntry, "Ergebnis vorhanden", messages:=messages)
                    currentStage = TranscriptProcessingStage.TextInsertion
                    Clipboard.Clear()
                    Clipboard.SetText(scriptResult.Text)
                    KeyboardSim.TapKey(KeyboardSim.VK_V, {KeyboardSim.VK_CONTROL}, 10)
                End If
                ' Actions confirm with CMDplayer and end here, skipping the text path.
                currentStage = TranscriptProcessingStage.ConfirmationSound
                If CMDISPlayerInit Then CMDplayer.Play()
                SaveRecordingState(recordedEntry, "Aktion verarbeitet", messages:=messages)
                Return
            End If

            currentStage = TranscriptProcessingStage.TextCorrection
            progressWindow.PictureBox1.Image = My.Resources.Textkorrektur_3D
            ' A standalone return command, when recognized, replaces the whole transcript. The
            ' resulting returnText is later sent through SendReturnFormattingText instead of being
            ' pasted. Otherwise ApplyText runs the correction rules.
            Dim returnText As String = Nothing
            If _transcriptRuleEngine IsNot Nothing Then
                returnText =
                    _transcriptRuleEngine.ResolveStandaloneReturnCommand(result)
                result =
                    If(returnText, _transcriptRuleEngine.ApplyText(result))
            End If
            ' True only for non-empty text made solely of whitespace, such as a line break. Such
            ' text skips replacements, translation and the prompt answer. Examples: "\r\n" gives
            ' True, "" and " a" give False.
            Dim formattingOnlyResult = IsFormattingOnlyText(result)
            If TranslateWave AndAlso Not FreeAnf AndAlso
                    Not formattingOnlyResult Then
                ' Replacements run before ExecResult, so a replacement line that maps a spoken
                ' phrase to a TRANSLATE{...} or EXECUTE{...} command is executed instead of being
                ' translated.
                If TranslateCount > 0 Then
                    result = ReplaceWords(result)
                End If
                ' Führe die Ausführung durch und wiederhole die Abfrage, falls ExecResult True ist
                If ExecResult(result) Then
                    If ISPlayerInit = True Then
                        currentStage = TranscriptProcessingStage.ConfirmationSound
                        player.Play()
                    End If
                    currentStage = TranscriptProcessingStage.Completion
                    progressWindow.Dispose()
                    SaveRecordingState(
                        recordedEntry, "Aktion verarbeitet",
                        messages:=messages)
                    Return
                End If

                ' Übersetzung des Textes
                Dim SYSPROMPT1 As String =
                    $"Wir haben heute den {Date.Now.ToString("yyyy-MM-dd")} " &
                    $"Du bist ein Übersetzter, gib nur die Überseztung aus, keine Komentare oder sonstiges!" & vbCrLf
                Dim prompt As String =
                    $"Übersetzte den folgenden Text von " & TranslateLANG2 &
                    " nach " & TranslateLANG1 & ":" & vbCrLf & result
                Dim temperature As Decimal = 0.7D
                currentStage = TranscriptProcessingStage.TextTranslation
                progressWindow.PictureBox1.Image = My.Resources.Uebersetzung_3D_Animiert
                Dim returnText1 As String =
                    Await GetTextCompletionAsync(prompt, temperature, SYSPROMPT1)
                If _closingRecording OrElse IsDisposed Then
                    Throw New OperationCanceledException()
                End If
                currentStage = TranscriptProcessingStage.TextCorrection
                progressWindow.PictureBox1.Image = My.Resources.Textkorrektur_3D
                ' Line feeds from the model become CRLF, and the replacement list is applied to
                ' the translated text as well.
                returnText1 = returnText1.Replace(vbLf, vbCrLf)
                If TranslateCount > 0 Then
                    returnText1 = ReplaceWords(returnText1)
                End If
                result = returnText1
            Else
                ' Without translation the replacements run once. In prompt mode the corrected
                ' question and the captured selection are then combined by BuildPrompt and
                ' answered by the text model.
                If TranslateCount > 0 AndAlso Not formattingOnlyResult Then
                    result = ReplaceWords(result)
                End If

                ' Antwort generieren
                If FreeAnf AndAlso Not formattingOnlyResult Then
                    Dim SYSPROMPT2 As String =
                        $"Wir haben heute den {DateTime.Now.ToString("yyyy-MM-dd")} " &
                        $"Du bist ein hilfreicher Assistent." &
                        $" Bitte beantworte mir die Anforderungen und gib keine einleitenden " &
                        $"oder nachfolgenden Informationen aus. Nur der Text mit der Anfrage!" &
                        $" Bitte keine Formatierungen wie Markdown verwenden, " &
                        $"aber Zeilenschaltungen und Tabulatoren sind erlaubt." & vbCrLf
                    Dim USERPROMPT2 As String =
                        TranscriptPromptContext.BuildPrompt(result, selectedText)
                    Dim temperature As Decimal = 0.7D
                    currentStage = TranscriptProcessingStage.PromptRequest
                    progressWindow.PictureBox1.Image = My.Resources.Anim17
                    Dim returnText2 As String =
                        Await GetTextCompletionAsync(USERPROMPT2, temperature, SYSPROMPT2)
                    If _closingRecording OrElse IsDisposed Then
                        Throw New OperationCanceledException()
                    End If
                    currentStage = TranscriptProcessingStage.TextCorrection
                    progressWindow.PictureBox1.Image = My.Resources.Textkorrektur_3D
                    returnText2 = returnText2.Replace(vbLf, vbCrLf)
                    result = returnText2
                End If
            End If
            currentStage = TranscriptProcessingStage.TextCorrection
            progressWindow.PictureBox1.Image = My.Resources.Textkorrektur_3D
            ' Translated or answered text gets its own correction pass because it did not exist
            ' during the first one. returnText is reassigned here, so only the final text decides
            ' the insertion path.
            If TranslateWave OrElse FreeAnf Then
                If Not formattingOnlyResult AndAlso
                        _transcriptRuleEngine IsNot Nothing Then
                    returnText =
                        _transcriptRuleEngine.ResolveStandaloneReturnCommand(result)
                    result =
                        If(returnText, _transcriptRuleEngine.ApplyText(result))
                End If
            End If
            ' Recomputed because translation, answering or corrections may have changed the text.
            formattingOnlyResult = IsFormattingOnlyText(result)
            currentStage = TranscriptProcessingStage.Completion
            progressWindow.Dispose()
            recordedEntry.ResultText = result
            SaveRecordingState(recordedEntry, "Ergebnis vorhanden", messages:=messages)

            ' Insertion: a return command is typed as formatting keys; otherwise ExecResult may
            ' consume the text as a command; otherwise it is pasted through the clipboard with
            ' Ctrl+V. An answered prompt is followed by Ctrl+Shift+Up.
            If returnText IsNot Nothing Then
                currentStage = TranscriptProcessingStage.TextInsertion
                KeyboardSim.SendReturnFormattingText(returnText)
            ElseIf Not ExecResult(result) Then
                currentStage = TranscriptProcessingStage.TextInsertion
                Clipboard.Clear()
                Clipboard.SetText(result)
                KeyboardSim.TapKey(KeyboardSim.VK_V, {KeyboardSim.VK_CONTROL}, 10)
                If FreeAnf AndAlso Not formattingOnlyResult Then
                    KeyboardSim.TapKey(KeyboardSim.VK_UP, {KeyboardSim.VK_CONTROL, KeyboardSim.VK_SHIFT}, 10)
                End If
            End If
            ' A failing confirmation sound is ignored, so the entry still ends as "Erfolgreich".
            Try
                If ISPlayerInit Then
                    currentStage = TranscriptProcessingStage.ConfirmationSound
                    player.Play()
                End If
            Catch ex As Exception
            End Try
            SaveRecordingState(recordedEntry, "Erfolgreich", messages:=messages)
        Catch ex As Exception
            ' The status is "Unterbrochen" when the form was closing, otherwise "Fehler". Only
            ' transcription, translation and prompt stages get their own operation name in the
            ' stored summary. The user message includes the stage and both model names.
            progressWindow.Dispose()
            Dim interrupted = _closingRecording OrElse IsDisposed
            Dim operation =
                If(currentStage = TranscriptProcessingStage.AudioTranscription, "Transkription",
                If(currentStage = TranscriptProcessingStage.TextTranslation, "Übersetzung",
                If(currentStage = TranscriptProcessingStage.PromptRequest, "Frage", "Verarbeitung")))
            SaveRecordingState(
                recordedEntry,
                If(interrupted, "Unterbrochen", "Fehler"),
                DictationReplayService.FailureSummary(operation, ex),
                messages)
            messages.RecordError(
                TranscriptErrorMessages.Format(
                    currentStage, ex, TranskriptModel, TransKripttoTextModel) &
                Environment.NewLine &
                "Die Aufnahme bleibt im Diktatverlauf der AI-HOTKEY-Einstellungen erhalten.")
        End Try
    End Function

    Private Shared Function IsFormattingOnlyText(value As String) As Boolean
        Return Not String.IsNullOrEmpty(value) AndAlso String.IsNullOrWhiteSpace(value)
    End Function

    ''' <summary>
    ''' Returns Nothing, meaning start nothing, when the rule needs a patient id but the mode is not
    ''' ConfigForIXDELIX or no current patient (id ≤ 0) exists. A temporary engine without rules,
    ''' bound to MCPATH and the patient id, builds the start info.
    ''' </summary>
    Private Function PrepareProgramStartInfo(
            rule As TranscriptRule) As ProcessStartInfo

        ' Rules that need a patient id start nothing outside IXDELIX mode or without a current
        ' patient (id ≤ 0).
        Dim patientId = 0
        If TranscriptRuleEngine.RequiresPatientId(rule) Then
            If Not ConfigForIXDELIX Then Return Nothing
            patientId = IxdelixScriptRunner.ReadCurrentPatientId(MCPATH, USERNAME)
            If patientId <= 0 Then Return Nothing
        End If

        Dim engine = New TranscriptRuleEngine(
            New TranscriptRule() {},
            If(ConfigForIXDELIX, MCPATH, String.Empty), patientId)
        Return engine.CreateProgramStartInfo(rule)
    End Function

    ''' <summary>
    ''' Sets status and error text and saves the entry; a Nothing entry or a missing cache makes it
    ''' a no-op. The duration is read from the WAV file only while it is still ≤ 0, and read errors
    ''' are ignored. A failed save becomes a warning, queued in messages if given, otherwise shown
    ''' unless the form is closing.
    ''' </summary>
    Private Sub SaveRecordingState(
        entry As DictationCacheEntry,
        status As String,
        Optional errorMessage As String = "",
        Optional messages As TranscriptProcessingMessages = Nothing)

        If entry Is Nothing OrElse _dictationCache Is Nothing Then Exit Sub

        Try
            entry.Status = status
            entry.ErrorMessage = errorMessage
            If entry.DurationSeconds <= 0 AndAlso IO.File.Exists(entry.AudioFilePath) Then
                Try
                    Using reader As New WaveFileReader(entry.AudioFilePath)
                        entry.DurationSeconds = reader.TotalTime.TotalSeconds
                    End Using
                Catch
                End Try
            End If
            _dictationCache.Save(entry)
        Catch ex As Exception
            Dim warning = "Die Zusatzdaten zum Diktat konnten nicht gespeichert werden." &
                Environment.NewLine & "Die Audiodatei bleibt erhalten: " & entry.AudioFilePath &
                Environment.NewLine & ex.Message
            If messages IsNot Nothing Then
                messages.RecordCacheWarning(warning)
            ElseIf Not _closingRecording AndAlso Not IsDisposed Then
                ShowMessageBox(warning)
            End If
        End Try
    End Sub

    ' Funktion zum Extrahieren des Textes aus der JSON-Antwort
    Private Function ParseTextFromJson(json As String) As String
        ' Returns the trimmed "text" property. Invalid JSON throws from JObject.Parse.
        Dim jsonObj As JObject = JObject.Parse(json)
        Return jsonObj("text").ToString.Trim()
    End Function

    ''' <summary>
    ''' Shows the text in a modal MSGFRM. Any exception is swallowed so reporting an error cannot
    ''' raise another one.
    ''' </summary>
    Public Sub ShowMessageBox(Text As String)
        Try
            Dim dummyForm As New MSGFRM()
            dummyForm.Label1.Text = Text
            dummyForm.ShowDialog()

        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' Treats text of the form TOKEN{ARG} as a command. The part before the first "{" must equal
    ''' the token exactly, and the argument runs up to the last "}". Example: "TRANSLATE{EN}" gives
    ''' TRANSLATE and EN; "Note TRANSLATE{EN}" matches nothing. True means the text was consumed and
    ''' must not be pasted.
    ''' </summary>
    Public Function ExecResult(Result As String) As Boolean
        Dim returnregister As String
        Try
            If InStr(Result, "{") Then
                Dim bracePosition = InStr(Result, "{")
                Dim firsttoken = Result.Substring(0, bracePosition - 1)
                Dim secondtoken = Result.Substring(bracePosition)
                If InStrRev(secondtoken, "}") > 0 Then
                    secondtoken = Strings.Left(secondtoken, InStrRev(secondtoken, "}") - 1)
                End If
                Select Case firsttoken
                    Case "EXECUTE"
                        ' EXECUTE starts a target only when some replacement in the loaded list
                        ' contains exactly EXECUTE{target}. Spoken text therefore cannot start
                        ' programs that the replacement file does not name.
                        If Not IsConfiguredExecuteTarget(secondtoken) Then Return False
                        Process.Start(secondtoken)
                        If ISPlayerInit = True Then
                            CMDplayer.Play()
                        End If
                        Return True
                    Case "TRANSLATE"
                        ' The argument is upper-cased, so the on and off words match regardless of
                        ' case. Any other argument switches translation on and makes it the target
                        ' language, e.g. TRANSLATE{Englisch} sets TranslateLANG1 to "Englisch".
                        Select Case secondtoken.ToUpper
                            Case "ON", "AN", "EIN", "EINSCHALTEN", "ALLUMÉ", "ALLUMER", "ENCENDIDO", "ENCENDER",
                                "ACCESO", "ACCENDERE", "LIGADO", "LIGAR", "ВКЛ", "ВКЛЮЧИТЬ", "开",
                                "开启", "تشغيل", "تشغيل الجهاز", "चालू", "चालू करना", "オン", "入れる", "켬", "켜다"
                                TranslateWave = True
                                If CMDISPlayerInit Then CMDplayer.Play()
                                Return True

                            Case "OF", "AUS", "OFF", "ABSCHALTEN", "AUSSCHALTEN", "ÉTEINT", "ARRÊTER", "APAGADO",
                                "APAGAR", "SPENTO", "SPEGNERE", "DESLIGADO", "DESLIGAR", "ВЫКЛ", "ВЫКЛЮЧИТЬ",
                                "关", "关闭", "إيقاف", "إيقاف التشغيل", "बंद", "बंद करना", "オフ",
                                "切る", "끔", "끄다"
                                TranslateWave = False
                                If CMDISPlayerInit Then CMDplayer.Play()
                                Return True

                            Case Else
                                TranslateWave = True
                                If InStr(Result, "{") Then
                                    TranslateLANG1 = secondtoken
                                End If
                                Return True
                        End Select
                    Case Else
                        Return False
                End Select
            Else
                Return False
            End If
        Catch ex As Exception

        End Try

    End Function

    ''' <summary>
    ''' Ordinal substring search over the loaded replacements, limited by both TranslateCount and
    ''' the array length.
    ''' </summary>
    Private Function IsConfiguredExecuteTarget(target As String) As Boolean
        If TranslateReplace Is Nothing OrElse String.IsNullOrWhiteSpace(target) Then Return False
        Dim command = "EXECUTE{" & target & "}"
        For i As Integer = 0 To Math.Min(TranslateCount, TranslateReplace.Length) - 1
            If TranslateReplace(i) IsNot Nothing AndAlso
                    TranslateReplace(i).IndexOf(command, StringComparison.Ordinal) >= 0 Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Each search term is escaped and replaced case-insensitively as literal text, in file order,
    ''' so a later term also sees earlier replacements. The markers {CR}, {TAB}, {LF} and {RET} are
    ''' then turned into control characters, case-insensitively.
    ''' </summary>
    Public Function ReplaceWords(ByVal inputText As String) As String
        Dim result As String = inputText
        For i As Integer = 0 To TranslateCount - 1
            If TransLateWord(i) <> "" Then
                Dim pattern As String = Regex.Escape(TransLateWord(i))
                Dim replacement As String = TranslateReplace(i)

                ' Verwende Regex.Replace, um Ergebnisse ohne Beachtung der Groß- und Kleinschreibung zu ersetzen
                result = Regex.Replace(result, pattern, replacement, RegexOptions.IgnoreCase)
                If InStr(pattern, ".") <> 0 Then
                    result = Regex.Replace(result, pattern + ".", replacement, RegexOptions.IgnoreCase)
                End If

            End If
        Next
        result = Replace(result, "{CR}", ControlChars.Cr, 1, , CompareMethod.Text)
        result = Replace(result, "{TAB}", ControlChars.Tab, 1, , CompareMethod.Text)
        result = Replace(result, "{LF}", ControlChars.Lf, 1, , CompareMethod.Text)
        result = Replace(result, "{RET}", vbCrLf, 1, , CompareMethod.Text)


        ' Tidies text around CRLF in a fixed order. Example: "Hallo {RET} Welt" becomes
        ' "Hallo\r\nWelt". "a\r\n, b" first becomes "a,\r\n b" and then "a,\r\nb". ".\r\n."
        ' collapses to ".\r\n".
        result = Replace(result, " " & vbCrLf, vbCrLf, 1, , CompareMethod.Binary)
        result = Replace(result, vbCrLf & " ", vbCrLf, 1, , CompareMethod.Binary)
        result = Replace(result, "." & vbCrLf & ".", "." & vbCrLf, 1, , CompareMethod.Binary)
        result = Replace(result, "," & vbCrLf & ",", "," & vbCrLf, 1, , CompareMethod.Binary)
        result = Replace(result, "," & vbCrLf & ".", "," & vbCrLf, 1, , CompareMethod.Binary)
        result = Replace(result, vbCrLf & ",", "," & vbCrLf, 1, , CompareMethod.Binary)
        result = Replace(result, vbCrLf & ".", vbCrLf, 1, , CompareMethod.Binary)
        result = Replace(result, "," & vbCrLf & " ", "," & vbCrLf, 1, , CompareMethod.Binary)
        result = Replace(result, vbCrLf & " ", vbCrLf, 1, , CompareMethod.Binary)

        Return result
    End Function


    ''' <summary>
    ''' Symmetric XOR with the key repeated over the input. Mode True first appends "|:|" and
    ''' ExtDate when that is a valid future date, then writes each XOR'ed character code as two hex
    ''' digits; 'A' (65) with key char 'B' (66) gives "03". Mode False reads hex pairs back and XORs
    ''' them again.
    ''' </summary>
    Public Function CryptStr(ByVal Inp As String, ByVal Key As String, ByVal Mode As Boolean, Optional ByRef ExtDate As String = "", Optional ByRef ExtMaxToken As String = "", Optional ByRef LICNAME As String = "") As String
        Dim sb As New StringBuilder()
        Dim index As Integer = 0

        If Mode = True Then
            If ExtDate <> "" Then
                If IsValidAndFutureDate(ExtDate) = True Then
                    Inp += "|:|" + ExtDate
                End If
            End If
        End If
        For i As Integer = 1 To Inp.Length
            index += 1
            If index > Key.Length Then index = 1

            Dim keyCode As Integer = Asc(Key.Chars(index - 1))
            Dim ResultCode As Long
            Dim charCode As Long
            Dim HexString As String
            Dim Result As String

            If Mode = True Then
                charCode = Asc(Inp.Chars(i - 1))
                ResultCode = charCode Xor keyCode
                HexString = ResultCode.ToString("X2") ' Format the result as a two-digit hex string
                sb.Append(HexString) ' Append the hex string to the result

            Else
                ' Decoding consumes two hex digits per character, so it stops after half the input
                ' length.
                If i > Inp.Length \ 2 Then Exit For
                ResultCode = Convert.ToByte(Inp.Substring(((i - 1) * 2), 2), 16) ' Convert hex string to byte
                charCode = ResultCode Xor keyCode
                Result = Chr(CInt(charCode))
                sb.Append(Result)

            End If
        Next
        Dim Ret As String = sb.ToString
        Try
            ' A decoded text containing "|:|" is split into text, date, token limit and licence
            ' name. Without it, the outputs default to tomorrow, "0" and "NONAME". Parse errors
            ' are swallowed, keeping what was assigned so far.
            If Mode = False Then
                If InStr(Ret, "|:|") Then
                    Dim strs() As String = Split(Ret, "|:|")
                    ExtDate = strs(1)
                    ExtMaxToken = strs(2)
                    LICNAME = strs(3)
                    Ret = Ret.Substring(0, InStr(Ret, "|:|") - 1)
                Else
                    ExtDate = Date.Today.AddDays(+1)
                    ExtMaxToken = "0"
                    LICNAME = "NONAME"
                End If
            End If
        Catch e As Exception
        End Try

        Return Ret
    End Function

    ''' <summary>
    ''' Accepts only the exact dd.MM.yyyy form and a moment strictly after now. Today's date parses
    ''' to midnight and so gives False.
    ''' </summary>
    Public Function IsValidAndFutureDate(input As String) As Boolean
        Dim parsedDate As DateTime
        If DateTime.TryParseExact(input, "dd.MM.yyyy", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, parsedDate) AndAlso
           DateTime.Compare(parsedDate, DateTime.Now) > 0 Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Missing keys or sections return the empty default. Values longer than the 6000-character
    ''' buffer are cut off by GetPrivateProfileString.
    ''' </summary>
    Public Function ReadIni(ByVal iniFilePath As String, ByVal section As String, ByVal key As String) As String
        Dim result As New StringBuilder(6000)
        Dim defaultValue As String = ""
        GetPrivateProfileString(section, key, defaultValue, result, result.Capacity, iniFilePath)
        Return result.ToString()
    End Function

    Public Function SaveIni(ByVal iniFilePath As String, ByVal section As String, ByVal key As String, ByVal value As String) As Boolean
        ' WritePrivateProfileString returns nonzero on success.
        Return WritePrivateProfileString(section, key, value, iniFilePath) <> 0
    End Function


    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        ' The 50 ms timer repaints the waveform about 20 times per second while recording.
        picWaveform.Invalidate()
    End Sub


    Private Async Function GetTextCompletionAsync(
        prompt As String,
        temperatur As Decimal,
        rolle As String) As Task(Of String)

        ' Sends the prompt to the active text model with the role text as system prompt. The
        ' Decimal temperature is converted to Double.
        Dim response = Await ModelClient.SendTextAsync(
            ActiveTextModel,
            prompt,
            rolle,
            Convert.ToDouble(temperatur),
            Nothing,
            Nothing,
            1)
        Return response.Text
    End Function

    Private Async Function ExecuteScriptRuleAsync(
            commandMatch As TranscriptCommandMatch) As Task(Of IxdelixScriptResult)

        ' Without IXDELIX or a current patient, an empty result is returned and no script runs.
        If Not ConfigForIXDELIX Then Return New IxdelixScriptResult()

        ' The patient id is read for the configured user. A temporary engine bound to MCPATH and
        ' that id resolves the script path, and the runner receives the last whisper and the text
        ' block name from the match.
        Dim scriptMcPath = Me.MCPATH
        Dim patientId = IxdelixScriptRunner.ReadCurrentPatientId(scriptMcPath, Me.USERNAME)
        If patientId <= 0 Then Return New IxdelixScriptResult()
        If commandMatch Is Nothing Then Throw New ArgumentNullException(NameOf(commandMatch))

        Dim scriptRuleEngine = New TranscriptRuleEngine(
            New TranscriptRule() {}, scriptMcPath, patientId)
        Dim scriptPath = scriptRuleEngine.ResolveScriptPath(commandMatch.Rule)
        Return Await _ixdelixScriptRunner.ExecuteAsync(
            scriptMcPath, scriptPath, patientId, commandMatch.LastWhisper, commandMatch.BausteinName)
    End Function

    Private Async Function TranscribeAudioAsync(filePath As String) As Task(Of String)
        ' Transcribes in the language configured on the transcription model.
        Dim response = Await ModelClient.TranscribeAsync(
            ActiveTranscriptionModel, filePath, ActiveTranscriptionModel.Language)
        Return response.Text
    End Function

    ' Funktion zur Überprüfung der Signalstärke einer WAV-Datei
    Public Async Function WavHasSpeech(wavFilePath As String) As Task(Of Boolean)
        Try
            ' Öffnen der WAV-Datei
            Using reader As New WaveFileReader(wavFilePath)
                Dim bytes As Byte() = New Byte(reader.WaveFormat.BlockAlign - 1) {}
                Dim bytesRead As Integer
                Dim sum As Double = 0
                Dim count As Integer = 0

                ' Lesen der Audiodaten und Berechnung des durchschnittlichen Pegels
                Do
                    bytesRead = reader.Read(bytes, 0, bytes.Length)
                    If bytesRead = 0 Then Exit Do

                    For i As Integer = 0 To CInt(bytesRead / 2) - 1
                        Dim sample As Short = BitConverter.ToInt16(bytes, i * 2)
                        sum += Math.Abs(sample / 32768.0) ' Normalisieren des Pegels zwischen 0 und 1
                        count += 1
                    Next
                Loop

                ' Durchschnittlichen Pegel berechnen
                Dim averageLevel = sum / count

                ' Überprüfen, ob der Pegel einen bestimmten Schwellenwert überschreitet
                Dim threshold = 0.01 ' Schwellenwert für Rauschpegel
                Return averageLevel > threshold
            End Using
        Catch ex As Exception
            ' Fehlerbehandlung
            Return False
        End Try
    End Function

End Class
