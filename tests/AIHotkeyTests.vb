' These tests drive the tray program's MainFrm through its menu items and its window procedure. A
' local ModelServer answers the chat and transcription endpoints named in a temporary model INI.
' RunUi runs each body on its own STA thread with a queueing synchronization context, and Pump
' empties that queue and the message loop until a condition holds, so the program's awaited work
' finishes while a test waits. AIHotkeyFixture writes the INIs and points AIHotkeyMod's shared
' paths and flags at them, and StartFrame then builds the form on those settings.
' AIHotkeyDialogWatch closes modal boxes on a timer and records their text for the assertions.
Imports System.Net
Imports System.Net.Sockets
Imports System.Runtime.ExceptionServices
Imports System.Threading
Imports System.Windows.Forms
Imports AI_Hotkey

' AI-HOTKEY (004): the jobs through MainFrm and the queue classes. Each test runs on its own STA
' thread with the model-server stand-in in-process; the INIs live in a temporary IXDELIX tree. UI tests share the collection "WinForms".
Friend Module AIHotkeyTestKit
    ''' <summary>
    ''' Blocks the caller until the body ends on a fresh thread. An exception from the body is
    ''' captured there and rethrown here with its original stack trace, so the test runner reports
    ''' the real failure instead of an unhandled thread exception.
    ''' </summary>
    Public Sub RunUi(body As Action)
        Dim failure As ExceptionDispatchInfo = Nothing
        Dim worker As New Thread(Sub()
                                     Dim autoInstall = WindowsFormsSynchronizationContext.AutoInstall
                                     Try
                                         ' With AutoInstall off, creating the first control does
                                         ' not replace the context installed on the next line, so
                                         ' continuations keep going into AIHotkeyUiContext's queue
                                         ' where Pump runs them.
                                         WindowsFormsSynchronizationContext.AutoInstall = False
                                         SynchronizationContext.SetSynchronizationContext(New AIHotkeyUiContext())
                                         body()
                                     Catch ex As Exception
                                         failure = ExceptionDispatchInfo.Capture(ex)
                                     Finally
                                         ' Restored in Finally so a failing body does not leave
                                         ' the flag changed.
                                         WindowsFormsSynchronizationContext.AutoInstall = autoInstall
                                     End Try
                                 End Sub)
        ' STA is required for the clipboard and for WinForms dialogs that the tests use.
        worker.SetApartmentState(ApartmentState.STA)
        worker.Start()
        worker.Join()
        If failure IsNot Nothing Then failure.Throw()
    End Sub

    ''' <summary>
    ''' Each pass checks the condition, then runs queued continuations, processes pending window
    ''' messages (timers, dialog closes, menu events), and sleeps 20 ms. It must be called inside
    ''' RunUi: if the current context is not an AIHotkeyUiContext, the cast or the Drain call fails.
    ''' With the default 20 seconds it gives up with a TimeoutException.
    ''' </summary>
    Public Sub Pump(done As Func(Of Boolean), Optional seconds As Integer = 20)
        Dim deadline = DateTime.Now.AddSeconds(seconds)
        Do Until done()
            ' The deadline is checked before any work, so a condition that is already true returns
            ' at once and never times out.
            If DateTime.Now > deadline Then Throw New TimeoutException("Bedingung nicht erreicht.")
            DirectCast(SynchronizationContext.Current, AIHotkeyUiContext).Drain()
            Application.DoEvents()
            Thread.Sleep(20)
        Loop
    End Sub

    ''' <summary>
    ''' Returns Nothing until a visible form of that type exists, which is why the tests poll it
    ''' through Pump rather than reading it once.
    ''' </summary>
    Public Function OpenForm(Of T As Form)() As T
        Return Application.OpenForms.OfType(Of T)().FirstOrDefault(Function(form) form.Visible)
    End Function
End Module

''' <summary>
''' Runs the awaits' continuations on the test thread while Pump waits (Mono's
''' WindowsFormsSynchronizationContext posts to one control made on the first thread that used it).
''' </summary>
Friend NotInheritable Class AIHotkeyUiContext
    Inherits SynchronizationContext
    ''' <summary>
    ''' Concurrent because Post may be called from thread-pool threads where awaited I/O completes,
    ''' while Drain reads on the test thread.
    ''' </summary>
    Private ReadOnly _posted As New Concurrent.ConcurrentQueue(Of Action)

    ''' <summary>
    ''' Nothing runs here: the callback only waits in the queue until the next Drain runs it on the
    ''' test thread. Send is not overridden, so the base class runs those calls synchronously on the
    ''' caller's thread.
    ''' </summary>
    Public Overrides Sub Post(callback As SendOrPostCallback, state As Object)
        _posted.Enqueue(Sub() callback(state))
    End Sub

    ''' <summary>
    ''' Returning the same instance keeps every captured copy feeding the one queue that Pump
    ''' drains.
    ''' </summary>
    Public Overrides Function CreateCopy() As SynchronizationContext
        Return Me
    End Function

    ''' <summary>
    ''' Keeps dequeuing until the queue is empty, so work that is posted by a callback during the
    ''' drain also runs in the same call.
    ''' </summary>
    Public Sub Drain()
        Dim work As Action = Nothing
        Do While _posted.TryDequeue(work)
            work()
        Loop
    End Sub
End Class

''' <summary>Closes the modal boxes that open (MSGFRM, MessageBox) and keeps their text; a handler sees each other form first.</summary>
Friend NotInheritable Class AIHotkeyDialogWatch
    Implements IDisposable
    ''' <summary>
    ''' Filled in the order the boxes are closed; the tests count entries and read them by index.
    ''' </summary>
    Public ReadOnly Texts As New List(Of String)
    Private ReadOnly _handler As Func(Of Form, Boolean)
    ''' <summary>
    ''' A WinForms timer ticks only while the thread processes messages: during Pump's DoEvents, or
    ''' inside a modal box's own loop. That second case lets a test read Texts right after a click
    ''' that opened a modal box.
    ''' </summary>
    Private ReadOnly _timer As New System.Windows.Forms.Timer With {.Interval = 50}

    Public Sub New(Optional handler As Func(Of Form, Boolean) = Nothing)
        _handler = handler
        AddHandler _timer.Tick, AddressOf Tick
        _timer.Start()
    End Sub

    Private Sub Tick(sender As Object, e As EventArgs)
        ' ToList takes a snapshot first, because closing a form changes Application.OpenForms
        ' during the loop.
        For Each form In Application.OpenForms.Cast(Of Form)().Where(Function(item) item.Visible).ToList()
            If form.GetType().Name = "MSGFRM" Then
                ' MSGFRM's message is the text of its child control "Label1"; for MessageBoxForm
                ' the caption (form.Text) is kept.
                Texts.Add(form.Controls("Label1").Text)
                form.Close()
            ElseIf form.GetType().Name = "MessageBoxForm" Then
                Texts.Add(form.Text)
                form.Close()
            ElseIf _handler IsNot Nothing AndAlso _handler(form) Then
                Texts.Add(form.Name)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Stops the ticks; boxes that open afterwards are no longer closed.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        _timer.Dispose()
    End Sub
End Class

''' <summary>
''' A subclass only to reach MainFrm's protected WndProc.
''' </summary>
Friend Class AIHotkeyTestFrame
    Inherits MainFrm

    ''' <summary>
    ''' Calls WndProc directly and synchronously, bypassing the message queue, with lParam zero. It
    ''' returns the Result that MainFrm set, which the queue tests compare with 1 and -1.
    ''' </summary>
    Public Function Send(msg As Integer, wParam As Integer) As Integer
        Dim m = Message.Create(Handle, msg, New IntPtr(wParam), IntPtr.Zero)
        WndProc(m)
        Return m.Result.ToInt32()
    End Function
End Class

Friend NotInheritable Class AIHotkeyFixture
    Implements IDisposable
    ''' <summary>
    ''' A new GUID folder per fixture, so the files of one test never meet another's.
    ''' </summary>
    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "aihk-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Server As ModelServer
    Public ReadOnly UserIni As String
    Public ReadOnly ModelIni As String

    ''' <summary>
    ''' The given userSettings text goes into the [RUN] section ahead of the fixed MODEL and
    ''' AUTOCLIPBOARD lines.
    ''' </summary>
    Public Sub New(Optional userSettings As String = "")
        Directory.CreateDirectory(Path.Combine(Root, "CONFIG", "USER"))
        ' Binding port 0 lets the OS pick a free loopback port; the listener is stopped at once so
        ' ModelServer can bind that port.
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Server = New ModelServer("127.0.0.1:" & port)
        Server.Start()
        ModelIni = Path.Combine(Root, "CONFIG", "LMASPI.INI")
        ' Four profiles: two chat profiles on the local server (chat-a, chat-b), a transcription
        ' profile, and Broken, which points at port 1 with a 5-second timeout; the server-error
        ' test expects that request to fail.
        File.WriteAllText(ModelIni, String.Join(vbCrLf,
            "[General]", "DefaultModel=Text",
            "[Model:Text]", "DisplayName=Text", "Model=chat-a", "ApiKey=k", "Endpoint=" & Server.BaseAddress & "/chat/completions",
            "[Model:Second]", "DisplayName=Zweites", "Model=chat-b", "ApiKey=k", "Endpoint=" & Server.BaseAddress & "/chat/completions",
            "[Model:Whisper]", "DisplayName=Whisper", "ModelType=Transcription", "Model=whisper", "ApiKey=k", "Endpoint=" & Server.BaseAddress & "/audio/transcriptions",
            "[Model:Broken]", "DisplayName=Broken", "Model=none", "ApiKey=k", "TimeoutSeconds=5", "Endpoint=http://127.0.0.1:1/v1/chat/completions"))
        ' Written in code page 1252, the encoding SetSetting and Setting also use for the INI
        ' files; the {Language1} placeholder is filled in by the program (the start test expects
        ' "Übersetze in Spanisch.").
        File.WriteAllText(Path.Combine(Root, "CONFIG", "PROMPTS.CFG"), String.Join(vbCrLf,
            "[HOTKEY_ID_KORR]", "ROLE=Korrigiere.",
            "[HOTKEY_ID_VERB]", "TEMP0.7D=Verbessere kreativ.", "ELSE=Verbessere.",
            "[HOTKEY_ID_LANG]", "HOTKEY_ID_LANG1=Übersetze in {Language1}.", "HOTKEY_ID_LANG2=Übersetze in {Language2}."), Text.Encoding.GetEncoding(1252))
        UserIni = Path.Combine(Root, "CONFIG", "USER", "AI_tester.INI")
        File.WriteAllText(UserIni, "[RUN]" & vbCrLf & userSettings & vbCrLf & "MODEL=chat-a" & vbCrLf & "AUTOCLIPBOARD=1" & vbCrLf)
        ' AIHotkeyMod holds shared static state. Each fixture overwrites every path and flag it
        ' uses, and resets IsRunning to no job, so a test does not inherit the previous test's
        ' values.
        AIHotkeyMod.ConfigForIXDELIX = True
        AIHotkeyMod.MCPATH = Root
        AIHotkeyMod.UserName = "tester"
        AIHotkeyMod.STDINIFILE = UserIni
        AIHotkeyMod.LMASPIFile = ModelIni
        AIHotkeyMod.TranscriptRulesFile = Path.Combine(Root, "CONFIG", "DIKTATE_REPLACE.XML")
        AIHotkeyMod.QueueFileANF = Path.Combine(Root, "AI.ANF")
        AIHotkeyMod.QueueFileANT = Path.Combine(Root, "AI.ANT")
        AIHotkeyMod.CentralModelCatalog = Nothing
        AIHotkeyMod.IsRunning = False
    End Sub

    ''' <summary>The tray form as the start leaves it: handle made, settings read, hotkeys registered.</summary>
    Public Function StartFrame() As AIHotkeyTestFrame
        ' CreateControl plus reading Handle forces the window handle to exist before ReadStandard
        ' and before Send puts that handle into its messages.
        Dim frame As New AIHotkeyTestFrame()
        frame.CreateControl()
        Dim handle = frame.Handle
        frame.ReadStandard()
        Return frame
    End Function

    ''' <summary>Writes an MCAI request (UTF-8); fields "KEY=value" replace the defaults. Returns its REQUESTID.</summary>
    Public Function WriteRequest(requestPath As String, ParamArray fields() As String) As String
        ' Case-insensitive keys, so a field such as "protocol=…" replaces the default. The
        ' defaults form a valid request: a 32-hex-digit REQUESTID from the "N" format, this
        ' fixture's model INI, and an ANFRAGE whose "|" the queue test sees answered as a line
        ' break.
        Dim values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
            {"PROTOCOL", "LMASPI-1"}, {"REQUESTID", Guid.NewGuid().ToString("N")}, {"LMASPI", ModelIni}, {"ANFRAGE", "Bitte|zusammenfassen"}}
        For Each field In fields
            ' Splits at the first "=", so "ANFRAGE=" gives an empty value and "a=b=c" keeps "b=c".
            ' A field with no "=" makes Substring throw.
            values(field.Substring(0, field.IndexOf("="c))) = field.Substring(field.IndexOf("="c) + 1)
        Next
        Directory.CreateDirectory(Path.GetDirectoryName(requestPath))
        ' UTF-8 without a byte-order mark, a single [AI] section followed by one KEY=value line
        ' per entry.
        File.WriteAllLines(requestPath, {"[AI]"}.Concat(values.Select(Function(pair) pair.Key & "=" & pair.Value)), New Text.UTF8Encoding(False))
        ' Returns the final REQUESTID, including an overridden one such as "1234".
        Return values("REQUESTID")
    End Function

    ''' <summary>
    ''' If the key is missing, an empty "key=" line is added right after [RUN], and the regex then
    ''' sets its value. Example: SetSetting("LANGUAGE1", "Italienisch") without that key first
    ''' writes "LANGUAGE1=" and then turns it into "LANGUAGE1=Italienisch". The key goes into the
    ''' pattern unescaped, so it must not contain regex metacharacters.
    ''' </summary>
    Public Sub SetSetting(key As String, value As String)
        Dim encoding = Text.Encoding.GetEncoding(1252)
        Dim content = File.ReadAllText(UserIni, encoding)
        If Not Text.RegularExpressions.Regex.IsMatch(content, "(?im)^" & key & "=") Then content = content.Replace("[RUN]", "[RUN]" & vbCrLf & key & "=")
        File.WriteAllText(UserIni, Text.RegularExpressions.Regex.Replace(content, "(?im)^" & key & "=.*?$", key & "=" & value), encoding)
    End Sub

    Public Function Setting(key As String) As String
        ' Reads the first matching line of the whole file, not only of [RUN]. \r? keeps a CR out
        ' of the value. A missing key yields "" because an unmatched group's Value is empty.
        Return Text.RegularExpressions.Regex.Match(File.ReadAllText(UserIni, Text.Encoding.GetEncoding(1252)), "(?im)^" & key & "=(.*?)\r?$").Groups(1).Value
    End Function

    ''' <summary>
    ''' Errors from deleting the tree (such as a file still held open) are swallowed. The
    ''' AIHotkeyMod fields keep pointing at the deleted paths until the next fixture resets them.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Server.Stop()
        Try
            Directory.Delete(Root, True)
        Catch
        End Try
    End Sub
End Class

''' <summary>
''' xUnit runs tests in the same collection one after another, which these tests need because they
''' share AIHotkeyMod's statics, the clipboard and Application.OpenForms.
''' </summary>
<Collection("WinForms")>
Public Class AIHotkeyTests

    <Fact>
    Public Sub Start_ReadsTheSettingsAndNamesTheHotkeysInTheTray()
        RunUi(Sub()
                  ' Only LANGUAGE1 and KEY1 are given. The start is expected to write KEY2's
                  ' default "O" into the INI, replace MODEL=chat-a with the profile name "Text",
                  ' default Language2 to "Deutsch", and list both keys in the tray text.
                  Using fixture As New AIHotkeyFixture("LANGUAGE1=Spanisch" & vbCrLf & "KEY1=Q")
                      Using frame = fixture.StartFrame()
                          Assert.Equal("Text", AIHotkeyMod.TextModelname)
                          Assert.Equal("Text", fixture.Setting("MODEL"))
                          Assert.Equal("O", fixture.Setting("KEY2"))
                          Assert.Equal("Deutsch", AIHotkeyMod.Language2)
                          Assert.Equal("Übersetze in Spanisch.", AIHotkeyMod.ROLE_HOTKEY_ID_LANG)
                          Assert.StartsWith("AI-Hotkey (Strg-Shift-Q Strg-Shift-O", frame.NotifyIcon1.Text)
                      End Using
                  End Using
              End Sub)
    End Sub

    <Fact>
    Public Sub Start_WithoutModelIni_HandsOverToLMSetup()
        Dim folder = Path.Combine(Path.GetTempPath(), "aihk-setup-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Try
            Dim missing = Path.Combine(folder, "LMASPI.INI")
            ' No form and no RunUi: this checks only the static helper. With LMSetup.exe absent it
            ' throws a FileNotFoundException that names it.
            Assert.Contains("LMSetup.exe", Assert.Throws(Of FileNotFoundException)(Function() MainFrm.CreateModelSetupStartInfo(missing, folder)).Message)
            ' An empty file is enough, because the start info is only built and never run. Its
            ' arguments are the missing INI path in quotes.
            File.WriteAllText(Path.Combine(folder, "LMSetup.exe"), "")
            Dim startInfo = MainFrm.CreateModelSetupStartInfo(missing, folder)
            Assert.Equal(Path.Combine(folder, "LMSetup.exe"), startInfo.FileName)
            Assert.Equal("""" & missing & """", startInfo.Arguments)
        Finally
            Directory.Delete(folder, True)
        End Try
    End Sub

    <Fact>
    Public Sub TrayMenuCorrection_PutsTheAnswerOnTheClipboard()
        RunUi(Sub()
                  Using fixture As New AIHotkeyFixture(), frame = fixture.StartFrame()
                      Clipboard.SetText("Das ist ein tesst")
                      frame.KorrigierenToolStripMenuItem.PerformClick()
                      ' IsRunning drops back to False when the job ends. ModelServer's reply names
                      ' the model and the word count and echoes the text: four words here.
                      Pump(Function() Not AIHotkeyMod.IsRunning)
                      Assert.Equal("Antwort von chat-a auf 4 Wörter: Das ist ein tesst", Clipboard.GetText())
                  End Using
              End Sub)
    End Sub

    <Fact>
    Public Sub ImproveHotkey_ShowsTheAnswerInThePopUp()
        RunUi(Sub()
                  ' TOOLTIP=1 sends the answer to the ViewText pop-up instead of leaving it only
                  ' on the clipboard.
                  Using fixture As New AIHotkeyFixture("TOOLTIP=1" & vbCrLf & "TEMPERATUR=0.7D"), frame = fixture.StartFrame()
                      Clipboard.SetText("Satz eins")
                      frame.Send(MainFrm.WM_HOTKEY, MainFrm.HOTKEY_ID_VERB)
                      Pump(Function() OpenForm(Of ViewText)() IsNot Nothing)
                      Dim popUp = OpenForm(Of ViewText)()
                      Assert.Equal("Antwort von chat-a auf 2 Wörter: Satz eins", popUp.RTF1.Text)
                      Assert.True(popUp.Label1.Visible)
                      ' Disposed here because the fixture closes no forms, and a visible ViewText
                      ' would be found by the next OpenForm call.
                      popUp.Dispose()
                  End Using
              End Sub)
    End Sub

    <Fact>
    Public Sub TextJobs_EmptyClipboardBusyAndServerErrorAreAnswered()
        RunUi(Sub()
                  Using fixture As New AIHotkeyFixture("MODEL=Broken"), frame = fixture.StartFrame(), watch As New AIHotkeyDialogWatch()
                      ' Setting text and then clearing leaves the clipboard empty, so the menu
                      ' click meets no text.
                      Clipboard.SetText(" ")
                      Clipboard.Clear()
                      frame.Language1ToolStripMenuItem.PerformClick()
                      ' Single works without Pump because the box is modal, and its own message
                      ' loop lets the watch's timer close it.
                      Assert.Contains("Markieren Sie einen Text", watch.Texts.Single())
                      Clipboard.SetText("Hallo Welt")
                      ' While a job is flagged as running, the hotkey must be ignored without a
                      ' message, so the count stays one.
                      AIHotkeyMod.IsRunning = True
                      frame.Send(MainFrm.WM_HOTKEY, MainFrm.HOTKEY_ID_LANG2)
                      Assert.Single(watch.Texts)
                      AIHotkeyMod.IsRunning = False
                      frame.Send(MainFrm.WM_HOTKEY, MainFrm.HOTKEY_ID_LANG2)
                      ' The real request goes to the Broken profile and fails. The second message
                      ' reports it, and the clipboard keeps the original text.
                      Pump(Function() watch.Texts.Count = 2)
                      Assert.StartsWith("Fehler bei der Modellanfrage ''Broken''", watch.Texts(1))
                      Assert.Equal("Hallo Welt", Clipboard.GetText())
                  End Using
              End Sub)
    End Sub

    <Fact>
    Public Sub ChatMenu_StartsTheChatProgramWithUserAndModelIni()
        ' A recorder script in the program folder takes the chat program's place (Mono starts it).
        Dim chat = Path.Combine(Application.StartupPath, "Chatter.exe")
        ' A shell script with the chat program's file name writes its arguments to
        ' "<script>.args"; chmod makes it executable.
        File.WriteAllText(chat, "#!/bin/sh" & vbLf & "echo ""$@"" > ""$0.args""" & vbLf)
        Process.Start("chmod", "+x """ & chat & """").WaitForExit()
        Try
            RunUi(Sub()
                      Using fixture As New AIHotkeyFixture(), frame = fixture.StartFrame()
                          frame.ToolStripMenuItem3.PerformClick()
                          ' Waits for a non-empty file, because the file may exist before echo has
                          ' written to it.
                          Pump(Function() File.Exists(chat & ".args") AndAlso New FileInfo(chat & ".args").Length > 0)
                          Assert.Equal("/USER=tester /LMASPI=" & fixture.ModelIni, File.ReadAllText(chat & ".args").Trim())
                      End Using
                  End Sub)
        Finally
            ' Cleaned up outside RunUi, even when the test fails, because the script sits in the
            ' shared program folder.
            File.Delete(chat)
            File.Delete(chat & ".args")
        End Try
    End Sub

    <Fact>
    Public Sub QueueMessage1000_AnswersALegacyRequestInAIAnt()
        RunUi(Sub()
                  Using fixture As New AIHotkeyFixture(), frame = fixture.StartFrame()
                      ' A request without PROTOCOL or REQUESTID, in code page 1252, with the
                      ' answer read back from AI.ANT in the same encoding. The "|" in ANFRAGE
                      ' comes back as CRLF.
                      File.WriteAllLines(AIHotkeyMod.QueueFileANF, {"[AI]", "ANFRAGE=Erste|Zweite", "ROLE=Fasse zusammen.", "MODEL=Second", "MAXTOKENS=200", "TEMPERATUR=0.5"}, Text.Encoding.GetEncoding(1252))
                      frame.Send(MainFrm.CUSTOM_MESSAGE, 1000)
                      Pump(Function() Not AIHotkeyMod.IsRunning)
                      Assert.Equal("Antwort von chat-b auf 2 Wörter: Erste" & vbCrLf & "Zweite", File.ReadAllText(AIHotkeyMod.QueueFileANT, Text.Encoding.GetEncoding(1252)).TrimEnd())
                      ' Without MAXTOKENS the set limit applies; the request's DIREKTTOAPP leaves the setting alone.
                      File.WriteAllLines(AIHotkeyMod.QueueFileANF, {"[AI]", "ANFRAGE=Dritte", "MODEL=Second", "[RUN]", "DIREKTTOAPP=1"}, Text.Encoding.GetEncoding(1252))
                      frame.Send(MainFrm.CUSTOM_MESSAGE, 1000)
                      Pump(Function() Not AIHotkeyMod.IsRunning)
                      Assert.Equal("Antwort von chat-b auf 1 Wörter: Dritte", File.ReadAllText(AIHotkeyMod.QueueFileANT, Text.Encoding.GetEncoding(1252)).TrimEnd())
                      ' DirektToApp still holds the user INI's value, not the request's [RUN]
                      ' value.
                      Assert.False(AIHotkeyMod.DirektToApp)
                  End Using
              End Sub)
    End Sub

    <Fact>
    Public Sub QueueMessage1100_AnswersTheRequestPingsAndIsBusy()
        RunUi(Sub()
                  Using fixture As New AIHotkeyFixture(), frame = fixture.StartFrame()
                      ' The error file sits next to the answer file: AI.ANT becomes AI.ERROR.
                      Dim answer = AIHotkeyMod.QueueFileANT, failure = Path.ChangeExtension(answer, "ERROR")
                      ' Message 1101 answers 1 at once without reading a request.
                      Assert.Equal(1, frame.Send(MainFrm.CUSTOM_MESSAGE, 1101))
                      Dim id = fixture.WriteRequest(AIHotkeyMod.QueueFileANF, "ROLE=Kurz.", "MODEL=Second")
                      AIHotkeyMod.IsRunning = True
                      ' -1 means busy: while IsRunning is set, 1100 refuses the request and leaves
                      ' it in place for the retry two lines down.
                      Assert.Equal(-1, frame.Send(MainFrm.CUSTOM_MESSAGE, 1100))
                      AIHotkeyMod.IsRunning = False
                      Assert.Equal(1, frame.Send(MainFrm.CUSTOM_MESSAGE, 1100))
                      Pump(Function() Not AIHotkeyMod.IsRunning)
                      Assert.Equal("Antwort von chat-b auf 2 Wörter: Bitte" & vbCrLf & "zusammenfassen", File.ReadAllText(answer).TrimEnd())
                      fixture.WriteRequest(AIHotkeyMod.QueueFileANF, "PROTOCOL=LMASPI-9")
                      ' The request file now holds a new REQUESTID, so a late answer for the old
                      ' id is refused (False) instead of being written.
                      Assert.False(MCAIQueueRequest.WriteSuccess(answer, "zu spät", AIHotkeyMod.QueueFileANF, id))
                      frame.Send(MainFrm.CUSTOM_MESSAGE, 1100)
                      Pump(Function() Not AIHotkeyMod.IsRunning)
                      ' A refused request gets both a plain message in the .ERROR file and an
                      ' answer that starts with "FEHLER: ".
                      Assert.StartsWith("Unbekanntes MCAI-Protokoll", File.ReadAllText(failure))
                      Assert.StartsWith("FEHLER: Unbekanntes MCAI-Protokoll", File.ReadAllText(answer))
                  End Using
              End Sub)
    End Sub

    <Theory>
    <InlineData("PROTOCOL=LMASPI-2", True, "Unbekanntes MCAI-Protokoll")>
    <InlineData("REQUESTID=1234", True, "genau 32 Hexadezimalzeichen")>
    <InlineData("ANFRAGE=", True, "keinen Text")>
    <InlineData("LMASPI=LMASPI.INI", True, "absoluter LMASPI-Pfad")>
    <InlineData("LMASPI=/tmp/anderes/LMASPI.INI", True, "andere LMASPI.INI")>
    <InlineData("MODEL=Whisper", True, "kein freigegebenes Textprofil")>
    <InlineData("MODEL=Text", False, "IXDELIX-Benutzermodus")>
    Public Sub QueueRequest_RefusesWhatItCannotAnswer(field As String, ixdelix As Boolean, expected As String)
        Using fixture As New AIHotkeyFixture()
            fixture.WriteRequest(AIHotkeyMod.QueueFileANF, field)
            ' Read is called directly, with no form and no UI thread. Each row changes one field
            ' of an otherwise valid request, and the refusal message must contain the row's text.
            ' The last row passes False for ixdelix and is refused for that reason.
            Dim failure = Assert.ThrowsAny(Of Exception)(Function() MCAIQueueRequest.Read(AIHotkeyMod.QueueFileANF, ixdelix, fixture.ModelIni, fixture.UserIni))
            Assert.Contains(expected, failure.Message)
        End Using
    End Sub

    <Fact>
    Public Sub ModelNameQuery1102_AnswersTheActiveTextProfile()
        RunUi(Sub()
                  Using fixture As New AIHotkeyFixture(), frame = fixture.StartFrame()
                      ' A fixed path under the user's local application data, outside the fixture
                      ' tree, so the Finally block must remove both files.
                      Dim request = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "MCAI", "AI.MODEL.ANF")
                      Try
                          fixture.WriteRequest(request, "OPERATION=GETMODELLNAME", "ANFRAGE=")
                          ' An answer left over from an earlier run would end the wait below at
                          ' once, so it is deleted first.
                          File.Delete(Path.ChangeExtension(request, "ANT"))
                          Assert.Equal(1, frame.Send(MainFrm.CUSTOM_MESSAGE, 1102))
                          Pump(Function() File.Exists(Path.ChangeExtension(request, "ANT")))
                          ' The answer is the active text profile's name, not its model id chat-a.
                          Assert.Equal("Text", File.ReadAllText(Path.ChangeExtension(request, "ANT")).Trim())
                      Finally
                          File.Delete(request)
                          File.Delete(Path.ChangeExtension(request, "ANT"))
                      End Try
                  End Using
              End Sub)
    End Sub

    <Fact>
    Public Sub Messages1200And2000_ShowTheTrayMenu_AndSchliessenEndsTheProgram()
        RunUi(Sub()
                  Using fixture As New AIHotkeyFixture(), frame = fixture.StartFrame()
                      ' 1200 opens the tray menu with Korrigieren disabled; 2000 opens it with
                      ' Korrigieren enabled. The menu is closed between the two so that each
                      ' message opens it anew.
                      frame.Send(MainFrm.CUSTOM_MESSAGE, 1200)
                      Assert.True(frame.AIContextMenu.Visible)
                      Assert.Equal("Übersetzen nach Englisch", frame.Language1ToolStripMenuItem.Text)
                      Assert.False(frame.KorrigierenToolStripMenuItem.Enabled)
                      frame.AIContextMenu.Close()
                      frame.Send(MainFrm.CUSTOM_MESSAGE, 2000)
                      Assert.True(frame.KorrigierenToolStripMenuItem.Enabled)
                      frame.AIContextMenu.Close()
                      frame.SchließenToolStripMenuItem.PerformClick()
                      ' Schließen disposes the form and hides the tray icon. The later Dispose
                      ' from Using then runs on an already disposed form.
                      Assert.True(frame.IsDisposed)
                      Assert.False(frame.NotifyIcon1.Visible)
                  End Using
              End Sub)
    End Sub

    <Fact>
    Public Sub Message4000_RereadsTheSettingsAndRestartsTheCompanions()
        RunUi(Sub()
                  Using fixture As New AIHotkeyFixture(), frame = fixture.StartFrame(), watch As New AIHotkeyDialogWatch()
                      fixture.SetSetting("LANGUAGE1", "Italienisch")
                      fixture.SetSetting("TRANSKRIPTMODEL", "Whisper")
                      ' After 4000 the INI is read again: Language1 and TranskriptModel take the
                      ' values written just before.
                      frame.Send(MainFrm.CUSTOM_MESSAGE, 4000)
                      Pump(Function() AIHotkeyMod.Language1 = "Italienisch")
                      Assert.Equal("Whisper", AIHotkeyMod.TranskriptModel)
                      For Each companion In {"AI-TRANSCRIPT.exe", "AI-BAR.exe"}
                          ' Companion programs are started again; when one is missing from the
                          ' program folder, a box naming it is expected, and the watch records it.
                          If Not File.Exists(Path.Combine(Application.StartupPath, companion)) Then Pump(Function() watch.Texts.Any(Function(text) text.Contains(companion)))
                      Next
                  End Using
              End Sub)
    End Sub

    <Fact>
    Public Sub KillProgWildcard_EndsTheCompanionsStartedAsTheTrayStartsThem()
        Using fixture As New AIHotkeyFixture()
            Dim folder = AppDomain.CurrentDomain.BaseDirectory
            ' Started with the same argument shapes and shell execution the tray uses, so the name
            ' lookup sees the processes as it does in use. Both programs must exist in the test
            ' folder.
            Dim transcript = Process.Start(New ProcessStartInfo(Path.Combine(folder, "AI-TRANSCRIPT.exe"), $"""{fixture.UserIni};tester;;{fixture.ModelIni};{AIHotkeyMod.TranscriptRulesFile}""") With {.UseShellExecute = True})
            Dim bar = Process.Start(New ProcessStartInfo(Path.Combine(folder, "AI-BAR.exe"), $"""{fixture.UserIni}"" /PARENT={Process.GetCurrentProcess().Id}") With {.UseShellExecute = True})
            Try
                Thread.Sleep(2000) ' running, as when the settings are reloaded
                ' In the order of StartCompanionApplications: the ended AI-TRANSCRIPT must not stop the second lookup.
                Assert.True(AIHotkeyMod.KillProgWildcard("AI-TRANSCRIPT"))
                Assert.True(AIHotkeyMod.KillProgWildcard("AI-BAR"))
                ' Each companion gets up to 10 seconds to exit. The Finally block kills any that
                ' are still running so they do not outlive the test.
                Assert.True(transcript.WaitForExit(10000) AndAlso bar.WaitForExit(10000))
            Finally
                For Each companion In {transcript, bar}
                    If Not companion.HasExited Then companion.Kill()
                Next
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub SpeechBoxHotkey_ShowsTheSpeechBox()
        RunUi(Sub()
                  Using fixture As New AIHotkeyFixture(), frame = fixture.StartFrame()
                      ' The speech-box hotkey opens SpeechBoxFRM asynchronously, so the test waits
                      ' for it and then disposes it, since the fixture closes no forms.
                      frame.Send(MainFrm.WM_HOTKEY, MainFrm.HOTKEY_ID_SPEECHBOX)
                      Pump(Function() OpenForm(Of SpeechBoxFRM)() IsNot Nothing)
                      OpenForm(Of SpeechBoxFRM)().Dispose()
                  End Using
              End Sub)
    End Sub
End Class
