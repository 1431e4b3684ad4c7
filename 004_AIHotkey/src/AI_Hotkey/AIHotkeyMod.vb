' Holds the application's settings as shared public fields, plus helpers that parse colours, show
' a modal message, start a companion chat program, keep the window geometry in the current user's
' registry, switch autostart on or off, and find or end processes in the current session. The
' helpers call one another only where shown: StartInstalledChat uses FindInstalledChat and reads
' UserName and LMASPIFile, and RegisterApp and UnRegisterApp use GetNetPfad. LoadWinsize reads the
' same four registry values that SaveWinsize writes. Most helpers catch every exception and fall
' back to a default value or do nothing.
Imports System.IO
Imports System.Text
Imports System.Security.Cryptography
Imports System.Reflection
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Diagnostics
Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports Newtonsoft.Json
Imports System.Net.Http.Headers
Namespace AI_Hotkey
Module AIHotkeyMod
    Public TextModelname As String 'Modellname für Textverarbeitung
    Public ShowTooltip As Boolean 'Tooltip anzeigen?
    Public AutoClipboard As Boolean 'Clipboardübernahme ein
    Public DirektToApp As Boolean 'Ausgabe direkt in App
    Public StartTemp As Decimal 'Starttemperatur
    Public Language1 As String 'Sprache 1
    Public Language2 As String 'Sprache 2
    Public AutoStartWindows As Boolean 'Start mit Windows
    Public TopP As Decimal 'Top P
    Public AnzahlText As Integer 'Anzahl an Tools
    Public API_PRODUKT_KEY As String
    Public QueueDir As String 'Dateiqueueordner
    Public MCPATH As String 'Microtar-Pfad
    Public UserName As String 'Username
    Public ConfigForIXDELIX As Boolean 'MICROTARINIFILE wird verwendet
    Public INITApplikation As Boolean 'App wurde gestartet = TRUE
    Public QueueFileANF As String 'Prefix für FileQueue Anfägen
    Public QueueFileANT As String 'Prefix für FileQueue Antworten
    Public STDINIFILE As String 'Name der Standard-INI-Datei für den AI-Hotkey
    Public STDINIFILEREG As String 'Registry-Eintrag für die INI-Datei
    Public IsRunning As Boolean 'programm ist gestartet
    Public ShowMain As Boolean 'Hauptfenster anzeigen
    Public STDConfigFile As String
    Public PromptStandardsFile As String
    Public TranskriptModel As String
    Public LMASPIFile As String
    Public TranscriptRulesFile As String
    Public CentralModelCatalog As BeltaNor.LMModelCatalog = Nothing
    Public ActiveTextModel As BeltaNor.LMModelDefinition = Nothing
    Public ActiveTranscriptionModel As BeltaNor.LMModelDefinition = Nothing

    ' Zentrale Hotkey-Rollen-IDs (technische Schlüssel für Parameter-Mapping)
    Public ROLE_HOTKEY_ID_KORR As String
    Public ROLE_HOTKEY_ID_VERB_TEMP00D As String
    Public ROLE_HOTKEY_ID_VERB_TEMP05D As String
    Public ROLE_HOTKEY_ID_VERB_TEMP07D As String
    Public ROLE_HOTKEY_ID_VERB_TEMP1D As String
    Public ROLE_HOTKEY_ID_VERB_TEMP15D As String
    Public ROLE_HOTKEY_ID_VERB_TEMPELSE As String
    Public ROLE_HOTKEY_ID_LANG As String
    Public ROLE_HOTKEY_ID_LANG2 As String

    Public MyMaxtokens As Integer = 500

    ''' <summary>
    ''' Expects "red;green;blue" as decimal integers; for example "255;128;0" gives
    ''' Color.FromArgb(255, 128, 0). Fewer than three parts, a non-numeric part or a value outside 0
    ''' to 255 throws inside the Try, so the default Color value is returned.
    ''' </summary>
    Public Function TranslateColorString(Costring As String) As Color
        Dim Retcolor As Color
        Try
            Dim ColorParts() As String
            ColorParts = Split(Costring, ";")
            Retcolor = Color.FromArgb(CType(ColorParts(0), Integer), CType(ColorParts(1), Integer), CType(ColorParts(2), Integer))
        Catch ex As Exception
        End Try
        Return Retcolor
    End Function

    Public Sub ShowMessageBox(Text As String)
        Try
            ' Using disposes the dialog once ShowDialog returns, so the caller is blocked until
            ' the user closes it.
            Using MyMFRM As New MSGFRM
                MyMFRM.Label1.Text = Text
                MyMFRM.ShowDialog()
            End Using
        Catch ex As Exception
        End Try

    End Sub


    Public Function FindInstalledChat() As String
        ' The names are checked in this order and the first file found in the startup folder wins.
        Dim CandidateNames() As String = {"Chatter.exe", "LMChatter.exe", "AI-CHAT.exe"}
        For Each CandidateName In CandidateNames
            Dim CandidatePath As String = Path.Combine(Application.StartupPath, CandidateName)
            If File.Exists(CandidatePath) Then Return CandidatePath
        Next
        Return String.Empty
    End Function

    Public Function StartInstalledChat() As Boolean
        Dim ChatPath As String = FindInstalledChat()
        If String.IsNullOrWhiteSpace(ChatPath) Then
            ShowMessageBox("Im Installationsverzeichnis wurde weder Chatter.exe noch LMChatter.exe oder AI-CHAT.exe gefunden.")
            Return False
        End If

        Dim StartInfo As New ProcessStartInfo()
        StartInfo.FileName = ChatPath
        StartInfo.WorkingDirectory = Application.StartupPath
        StartInfo.UseShellExecute = True

        ' Each argument is quoted so paths with spaces survive; empty values are left out, so with
        ' neither set the program starts with no arguments. Process.Start is not inside a Try, so
        ' a failed start throws to the caller instead of returning False.
        Dim Arguments As New List(Of String)
        If Not String.IsNullOrWhiteSpace(UserName) Then Arguments.Add("/USER=""" & UserName & """")
        If Not String.IsNullOrWhiteSpace(LMASPIFile) Then Arguments.Add("/LMASPI=""" & LMASPIFile & """")
        StartInfo.Arguments = String.Join(" ", Arguments)

        Process.Start(StartInfo)
        Return True
    End Function

    Function KillProgWildcard(ProcessName As String) As Boolean
        Try
            Dim myProzess() As Process = Process.GetProcesses()
            Dim GefundeneProzesse As Boolean

            For Each aProzess As Process In myProzess
                ' Under Mono a program runs in the runtime's process ("mono-sgen"); Linux names its
                ' program file in /proc/<id>/cmdline.
                Dim CmdLine As String = "/proc/" & aProzess.Id & "/cmdline"
                ' On Windows there is no /proc entry, so ProgramFile is "". FirstOrDefault yields
                ' Nothing when no argument ends in .exe, which the following & "" turns into an
                ' empty string.
                Dim ProgramFile As String = If(IO.File.Exists(CmdLine), IO.File.ReadAllText(CmdLine).Split(ChrW(0)).Skip(1).FirstOrDefault(Function(Arg) Arg.EndsWith(".exe", StringComparison.OrdinalIgnoreCase)), "")
                ' Unlike KillProg this is a case-insensitive substring match: InStr returns a
                ' position, and any non-zero position counts as True. "CHAT" would therefore match
                ' every process whose name contains it.
                If InStr(aProzess.ProcessName.ToUpper, ProcessName.ToUpper) OrElse InStr(IO.Path.GetFileName(ProgramFile & "").ToUpper, ProcessName.ToUpper) Then
                    If aProzess.SessionId = Process.GetCurrentProcess.SessionId Then
                        aProzess.Kill()
                        ' An ended process that still stands in the list (Mono) makes the next lookup throw.
                        aProzess.WaitForExit(3000)
                        GefundeneProzesse = True
                    End If
                End If
            Next

            If GefundeneProzesse = True Then
                Return True
            Else
                Return False
            End If
        Catch exp As Exception
            ' Any exception returns False, even if some processes were already ended before it.
            Return False

        End Try
    End Function

    Public Sub LoadWinsize(ByRef Myform As Form)
        Try
            ' A missing value yields the default 572 by 272. If the whole key is missing, GetValue
            ' returns Nothing, which converts to 0, and the minimums below then apply.
            Myform.Width = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\WELDENOR SOFTWARE\AI\MAIN", "WIDTH", 572)
            Myform.Height = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\WELDENOR SOFTWARE\AI\MAIN", "HEIGHT", 272)
            If Myform.Height < 230 Then Myform.Height = 230
            If Myform.Width < 540 Then Myform.Width = 540
            Dim DefVorschubLeft As Integer
            Dim DefVorschubTop As Integer
            ' Centres the window in the primary working area. For a 1920 by 1040 area and a 572 by
            ' 272 window this gives Left 674 and Top 384. The "/" division produces a Double that
            ' is rounded back to Integer.
            DefVorschubLeft = (Screen.PrimaryScreen.WorkingArea.Width - Myform.Width) / 2
            DefVorschubTop = (Screen.PrimaryScreen.WorkingArea.Height - Myform.Height) / 2
            Myform.Top = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\WELDENOR SOFTWARE\AI\MAIN", "TOP", DefVorschubTop)
            Myform.Left = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\WELDENOR SOFTWARE\AI\MAIN", "LEFT", DefVorschubLeft)
            ' A stored position of exactly 0 is treated as unset, so a window saved at the
            ' screen's top or left edge comes back centred on that axis.
            If Myform.Top = 0 Then Myform.Top = DefVorschubTop
            If Myform.Left = 0 Then Myform.Left = DefVorschubLeft
        Catch ex As Exception

        End Try

    End Sub

    Public Sub SaveWinsize(ByRef Myform As Form)
        Try
            My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\WELDENOR SOFTWARE\AI\MAIN", "WIDTH", Myform.Width)
            My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\WELDENOR SOFTWARE\AI\MAIN", "HEIGHT", Myform.Height)
            My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\WELDENOR SOFTWARE\AI\MAIN", "TOP", Myform.Top)
            My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\WELDENOR SOFTWARE\AI\MAIN", "LEFT", Myform.Left)

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Keeps only the drive letter, so "Z:\" becomes "Z:". WNetGetConnection fills the buffer with
    ''' the UNC path of a mapped network drive. For a local drive it leaves the buffer empty, and
    ''' callers then keep the local path.
    ''' </summary>
    Public Function GetNetPfad(ByVal Drive As String) As String
        Dim RemoteNamsBuffer As New System.Text.StringBuilder(255)
        Try
            Drive = Drive.Substring(0, 1) & ":"
            Dim l = 255
            Dim Ret = WNetGetConnection(Drive, RemoteNamsBuffer, l)
        Catch ex As Exception
            Debugger.Break()
        End Try
        Return RemoteNamsBuffer.ToString()
    End Function

    Public Sub RegisterApp()
        Try
            Dim AbsPfad As String = ""
            AbsPfad = Application.ExecutablePath
            If AbsPfad <> "" Then
                ' Replaces a mapped drive with its network path. For example, "Z:\Tools\App.exe"
                ' with Z mapped to "\\srv\share" becomes "\\srv\share\Tools\App.exe", because
                ' Substring(2) keeps "\Tools\App.exe".
                If AbsPfad.Substring(1, 1) = ":" Then
                    Dim PN As String
                    PN = GetNetPfad(AbsPfad.Substring(0, 3))
                    If PN.Trim <> "" Then
                        AbsPfad = PN & AbsPfad.Substring(2)
                    End If
                End If
                ' The quoted path in the current user's Run key makes Windows start the program at
                ' sign-in.
                My.Computer.Registry.SetValue("HKEY_CURRENT_USER\SOFTWARE\Microsoft\Windows\CurrentVersion\Run", "AI-Hotkey", Chr(34) & AbsPfad & Chr(34))


                Dim StartInfo As New ProcessStartInfo()
                Dim Pfad As String = Path.GetDirectoryName(AbsPfad) & "\INSTALL-AI-HOTKEY.PS1"
                StartInfo.FileName = "powershell.exe"
                StartInfo.Arguments = "-ExecutionPolicy Bypass -File """ & Pfad & """"
                ' If the user refuses the elevation prompt, Process.Start throws and the Catch
                ' swallows it, but the Run entry written above stays in place.
                StartInfo.Verb = "runas"  ' Administratorrechte anfordern
                Process.Start(StartInfo)

            End If
        Catch ex As Exception

        End Try
    End Sub

    Public Sub UnRegisterApp()
        Try
            Dim AbsPfad As String = ""
            AbsPfad = Application.ExecutablePath
            If AbsPfad <> "" Then
                If AbsPfad.Substring(1, 1) = ":" Then
                    Dim PN As String
                    PN = GetNetPfad(AbsPfad.Substring(0, 3))
                    If PN.Trim <> "" Then
                        AbsPfad = PN & AbsPfad.Substring(2)
                    End If
                End If
                ' Writes an empty string instead of deleting the value, so the Run entry remains
                ' with no command.
                My.Computer.Registry.SetValue("HKEY_CURRENT_USER\SOFTWARE\Microsoft\Windows\CurrentVersion\Run", "AI-Hotkey", "") '(Cancel falls Änderungen abgebrochen werden)

                Dim StartInfo As New ProcessStartInfo()
                Dim Pfad As String = Path.GetDirectoryName(AbsPfad) & "\UNINSTALL-AI-HOTKEY.PS1"
                StartInfo.FileName = "powershell.exe"
                StartInfo.Arguments = "-ExecutionPolicy Bypass -File """ & Pfad & """"
                StartInfo.Verb = "runas"  ' Administratorrechte anfordern
                Process.Start(StartInfo)

            End If
        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Returns the Id of the first process in the current session whose name matches exactly,
    ''' ignoring case, or 0 when none matches. On an exception the function ends without a Return
    ''' and also yields 0.
    ''' </summary>
    Public Function FindProg(Prozessname As String) As Integer
        Try
            Dim myProzess() As Process = Process.GetProcesses()

            For Each aProzess As Process In myProzess
                If aProzess.ProcessName.ToUpper = Prozessname.ToUpper Then
                    If aProzess.SessionId = Process.GetCurrentProcess.SessionId Then
                        Return aProzess.Id
                    End If
                End If
            Next
            Return 0
        Catch exp As Exception

        End Try

    End Function


    ''' <summary>
    ''' Matches the whole process name exactly, ignoring case, and does not wait for the process to
    ''' exit, unlike KillProgWildcard.
    ''' </summary>
    Public Function KillProg(ProcessName As String) As Boolean
        Try
            Dim myProzess() As Process = Process.GetProcesses()
            Dim GefundeneProzesse As Boolean

            For Each aProzess As Process In myProzess
                If aProzess.ProcessName.ToUpper = ProcessName.ToUpper Then
                    If aProzess.SessionId = Process.GetCurrentProcess.SessionId Then
                        aProzess.Kill()
                        GefundeneProzesse = True
                    End If
                End If
            Next

            If GefundeneProzesse = True Then
                Return True
            Else
                Return False
            End If
        Catch exp As Exception
            Return False

        End Try
    End Function
End Module
End Namespace
