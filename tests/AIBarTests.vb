' 006_AIBAR: AI-BAR.exe started as AI-HOTKEY starts it ("INI" /PARENT=pid /RULES= /PROMPTS=) on the
' test's X display and clicked with xdotool (switches, language menu, parent watch), and the help
' page its Info button writes from a rules file.
Imports System.Diagnostics
Imports System.Text
Imports System.Threading
Imports AI_BAR
Imports BeltaNor

<CollectionDefinition("AI-BAR on the display", DisableParallelization:=True)>
Public Class AIBarDisplay
End Class

<Collection("AI-BAR on the display")>
Public Class AIBarTests
    Implements IDisposable

    Private ReadOnly _dir As String = Path.Combine(Path.GetTempPath(), "aibar-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly _ini As String
    Private ReadOnly _parent As Process
    Private _others As String() ' bars on the display that this test did not start

    Public Sub New()
        Directory.CreateDirectory(_dir)
        _ini = Path.Combine(_dir, "AI-HOTKEY.INI")
        File.WriteAllLines(_ini, {"[RUN]", "KEY1=K", "KEY2=V", "KEY3=E", "KEY4=D", "LANGUAGE1=Englisch", "LANGUAGE2=Deutsch", "KEYTRANSKRIPT=F9", "TOOLTIP=1", "TRANSKRIPTUB=0"})
        ' Stands in for AI-HOTKEY: a process that is not the bar's own child.
        _parent = Process.Start(New ProcessStartInfo("sleep", "120") With {.UseShellExecute = False})
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Every bar of a test watches this parent and ends with it.
        If Not _parent.HasExited Then _parent.Kill()
        If _others IsNot Nothing Then WaitFor(Function() If(Xdo("search --onlyvisible --maxdepth 1 --name ^AI-BAR$").All(AddressOf _others.Contains), "", Nothing))
        Try
            Directory.Delete(_dir, True)
        Catch
        End Try
    End Sub

    ''' <summary>The bar as AI-HOTKEY starts it; HOME points at the test folder, so the bar keeps its
    ''' position (registry) and its help page there and starts at its default place.</summary>
    Private Function StartBar() As Process
        _others = Xdo("search --onlyvisible --maxdepth 1 --name ^AI-BAR$")
        Dim info As New ProcessStartInfo("mono", $"""{Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "AI-BAR.exe")}"" ""{_ini}"" /PARENT={_parent.Id} /RULES=""{Path.Combine(_dir, "rules.xml")}"" /PROMPTS=""{Path.Combine(_dir, "AI-PROMPTS.CFG")}""") With {.UseShellExecute = False}
        info.EnvironmentVariables("HOME") = _dir
        info.EnvironmentVariables("LANG") = "de_DE.UTF-8"
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        Return Process.Start(info)
    End Function

    Private Shared Function Xdo(arguments As String) As String()
        Using tool = Process.Start(New ProcessStartInfo("xdotool", arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True})
            Dim text = tool.StandardOutput.ReadToEnd()
            tool.WaitForExit()
            Return text.Split({ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
        End Using
    End Function

    Private Shared Function WaitFor(Of T)(probe As Func(Of T)) As T
        Dim deadline = DateTime.Now.AddSeconds(40)
        Do
            Dim found = probe()
            If found IsNot Nothing Then Return found
            Thread.Sleep(250)
        Loop Until DateTime.Now > deadline
        Throw New TimeoutException()
    End Function

    ''' <summary>A shown top-level window whose name matches and whose id is not in <paramref name="seen"/>: its id (WINDOW) and bounds.</summary>
    Private Shared Function WaitForWindow(name As String, Optional seen As String() = Nothing) As Dictionary(Of String, String)
        Return WaitFor(Function()
                           Dim id = Xdo("search --onlyvisible --maxdepth 1 --name " & name).FirstOrDefault(Function(w) seen Is Nothing OrElse Not seen.Contains(w))
                           If id Is Nothing Then Return Nothing
                           Thread.Sleep(1000) ' lets the fresh window settle before it is clicked
                           Dim bounds = Xdo("getwindowgeometry --shell " & id).Select(Function(l) l.Split("="c)).ToDictionary(Function(p) p(0), Function(p) p(1))
                           ' Passing windows and tooltips are skipped: the bar and the menu are taller.
                           Return If(bounds.ContainsKey("HEIGHT") AndAlso CInt(bounds("HEIGHT")) >= 40, bounds, Nothing)
                       End Function)
    End Function

    Private Shared Sub Click(window As Dictionary(Of String, String), x As Integer, y As Integer, Optional button As Integer = 1)
        Xdo($"mousemove {CInt(window("X")) + x} {CInt(window("Y")) + y} click {button}")
    End Sub

    Private Function WaitForBar() As Dictionary(Of String, String)
        Return WaitForWindow("^AI-BAR$", _others)
    End Function

    Private Function Ini(key As String) As String
        Return AI_BAR.ReadINIAndRegMod.ReadIni(_ini, "RUN", key, "")
    End Function

    <Fact>
    Public Sub SwitchesWriteTheUserIniAndRestartTheBar()
        Dim first = StartBar()
        Dim bar = WaitForBar()
        Click(bar, 240, 16) ' tooltip/result window switch: top left of the switch block
        Assert.True(first.WaitForExit(40000))
        Assert.Equal({"0", "1", "1"}, {Ini("TOOLTIP"), Ini("DIREKTTOAPP"), Ini("AUTOCLIPBOARD")})

        ' The bar shown now is the one the first started before it ended.
        Click(WaitForBar(), 252, 16) ' transcript translation switch
        WaitFor(Function() If(Ini("TRANSKRIPTUB") = "1", "", Nothing))
    End Sub

    <Fact>
    Public Sub LanguageMenuSetsTheSecondLanguageAndRestarts()
        Dim first = StartBar()
        Dim bar = WaitForBar()
        Dim shown = Xdo("search --onlyvisible --maxdepth 1 --name """"")
        Click(bar, 22 + 32 * 5, 22, 3) ' right click on "translate 2"
        Dim menu = WaitForWindow("""""", shown.Concat({bar("WINDOW")}).ToArray())
        Click(menu, 40, 14) ' first of the sorted languages
        Assert.True(first.WaitForExit(40000))
        Assert.Equal({"Englisch", "Albanisch"}, {Ini("LANGUAGE1"), Ini("LANGUAGE2")})
        WaitForBar()
    End Sub

    <Fact>
    Public Sub BarEndsWhenItsParentEnds()
        Dim bar = StartBar()
        WaitForBar()
        Assert.False(bar.WaitForExit(3000))
        _parent.Kill()
        Assert.True(bar.WaitForExit(15000))
    End Sub

    Private Function SaveRules(ParamArray rules As TranscriptRule()) As String
        Dim file = Path.Combine(_dir, "rules.xml")
        Dim document As New TranscriptRuleDocument()
        document.Rules.AddRange(rules)
        TranscriptRuleStore.Save(file, document)
        Return file
    End Function

    Private Function HelpPage(rulesFile As String) As String
        Dim start = TranscriptCommandsHelpFile.CreateStartInfo(AppDomain.CurrentDomain.BaseDirectory, Path.Combine(_dir, "Help"), rulesFile)
        Assert.True(start.UseShellExecute)
        Return File.ReadAllText(start.FileName, Encoding.UTF8)
    End Function

    <Fact>
    Public Sub HelpPageListsTheCommandsOfTheRulesFile()
        Dim page = HelpPage(SaveRules(
            New TranscriptRule With {.Action = TranscriptRuleAction.TextReplacement, .Patterns = "mfg", .Replacement = "Mit freundlichen Grüßen"},
            New TranscriptRule With {.Action = TranscriptRuleAction.SendKeySequence, .Patterns = "neue Zeile;Absatz", .Description = "Zeile <b>umbrechen</b>"},
            New TranscriptRule With {.Action = TranscriptRuleAction.RunTextBlockScript, .Patterns = "Baustein", .Enabled = False},
            New TranscriptRule With {.Action = TranscriptRuleAction.StartProgram, .Patterns = "Rechner"},
            New TranscriptRule With {.Action = TranscriptRuleAction.RunScript, .Patterns = "Brief"}))

        Assert.DoesNotContain("<!-- CONFIGURED_COMMANDS -->", page)
        Assert.DoesNotContain("mfg", page)
        Assert.Contains("<li><span class=""spoken"">neue Zeile</span></li>", page)
        Assert.Contains("<li><span class=""spoken"">Absatz</span></li>", page)
        Assert.Contains("Zeile &lt;b&gt;umbrechen&lt;/b&gt;", page)
        Assert.Contains("<span class=""spoken"">Baustein</span> <span class=""muted"">+ Bausteinname</span>", page)
        Assert.Contains("<tr id=""command-2"" class=""command disabled"">", page)
        Assert.Contains("Noch keine Erläuterung hinterlegt.", page)
        Assert.Contains("id=""command-4""", page)
        Assert.DoesNotContain("id=""command-5""", page)
    End Sub

    <Fact>
    Public Sub HelpPageWithoutRulesAndItsRefusals()
        Assert.Contains("Keine Regeldatei zugeordnet.", HelpPage(""))
        Assert.Contains("Keine eingerichteten Sprachbefehle vorhanden.", HelpPage(SaveRules(New TranscriptRule With {.Patterns = "mfg"})))
        Assert.Throws(Of ArgumentException)(Function() HelpPage("rules.xml"))
        Assert.Throws(Of InvalidDataException)(Function() TranscriptCommandsHelpRenderer.Render("<!-- CONFIGURED_COMMANDS --><!-- CONFIGURED_COMMANDS -->", Nothing, ""))
    End Sub
End Class
