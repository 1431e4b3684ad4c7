' A borderless, always-on-top toolbar window that keeps clicks from activating it, draws its own
' row of clickable hotspots, and turns clicks into simulated keyboard shortcuts for whatever
' application is in the foreground. Load reads the command line and the INI settings, builds the
' hotspots in a fixed order, lays them out and restores the saved position. OnMouseUp then
' dispatches by hotspot index, so the order of the Add calls in Load and the Select Case there
' must stay in step. Right-clicks open a language flag menu or an external prompt editor, and
' settings switches write the INI and restart the program through RestartHelper. The bar can
' collapse to a small arrow near the taskbar, and a background task ends the program once the
' parent process named on the command line exits.
Imports System.IO
Imports System.Threading
Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices

Partial Public Class AIBarFrm
    ''' <summary>
    ''' Extended window style added in CreateParams. It stops the window from being activated when
    ''' it is shown, so the foreground application keeps its focus and text selection for the
    ''' keystrokes simulated on click.
    ''' </summary>
    Private Const WS_EX_NOACTIVATE As Integer = &H8000000
    ''' <summary>
    ''' Sent when an inactive window is clicked. WndProc answers it with MA_NOACTIVATE, so the click
    ''' still reaches the mouse handlers but the bar does not become the active window.
    ''' </summary>
    Private Const WM_MOUSEACTIVATE As Integer = &H21
    Private Const MA_NOACTIVATE As Integer = 3

    ''' <summary>
    ''' Path of the settings file, taken from the first command-line argument or the legacy fallback
    ''' in ReadStartupArguments. Every ReadIni and SaveIni call and every restart uses it, and Load
    ''' exits the program when the file does not exist.
    ''' </summary>
    Private INIFilename As String
    ''' <summary>
    ''' Process id from the /PARENT= option, or 0 when none was given or it did not parse. It drives
    ''' parent monitoring, the settings-changed message after the prompt editor closes, and is
    ''' passed on at each restart.
    ''' </summary>
    Private _parentProcessId As Integer
    ''' <summary>
    ''' Optional /RULES= path. Its only uses here are passing it on to restarts and handing it to
    ''' the command-help start info.
    ''' </summary>
    Private _transcriptRulesFile As String = String.Empty
    ''' <summary>
    ''' Optional /PROMPTS= path, handed to the prompt editor and passed on to restarts; empty when
    ''' the option is absent.
    ''' </summary>
    Private _promptConfigurationFile As String = String.Empty
    ''' <summary>
    ''' Set while StartePromptsCFG awaits the editor, so a second right-click cannot start another
    ''' editor instance in parallel.
    ''' </summary>
    Private _promptEditorRunning As Boolean
    ''' <summary>
    ''' An Integer rather than a Boolean, so the monitoring task can set it with
    ''' Interlocked.Exchange and the UI thread can read it with Volatile.Read. It becomes 1 once the
    ''' parent is gone.
    ''' </summary>
    Private _parentProcessExited As Integer

    Private USERNAME As String
    ''' <summary>
    ''' Single letters read from the INI keys KEY1 to KEY4. On click they are turned into virtual
    ''' keys by KeyboardSim.VkFromLetter and sent with Control and Shift held.
    ''' </summary>
    Private KEYKORREKTUR As String
    Private KEYVERBESSERN As String
    Private KEYLANG1 As String
    Private KEYLANG2 As String
    ''' <summary>
    ''' Language names from the INI. They feed the translate tooltips, serve as resource names for
    ''' the flag icons, and are replaced through the right-click language menu.
    ''' </summary>
    Private LANGUAGE1 As String
    Private LANGUAGE2 As String
    ''' <summary>
    ''' Hotkey text for the record hotspot. ResolveRecordingHotkey parses it and falls back to F11
    ''' when it is unusable.
    ''' </summary>
    Private KEYTRANSKRIPT As String
    ''' <summary>
    ''' Descriptive phrase built from the TEMPERATUR setting and placed into the improve tooltip. It
    ''' stays Nothing when the INI value is not one of the five strings matched in ReadConfig.
    ''' </summary>
    Private Creativity As String
    ''' <summary>
    ''' Source list for the language context menu. The menu trims it, removes case-insensitive
    ''' duplicates and sorts it before showing it, so order and duplicates here do not affect what
    ''' the user sees.
    ''' </summary>
    Public sprachen As New List(Of String) From {"Deutsch", "Englisch", "Französisch", "Spanisch", "Italienisch", "Niederländisch", "Polnisch", "Portugiesisch", "Rumänisch", "Bulgarisch", "Griechisch", "Kroatisch", "Serbisch", "Bosnisch", "Albanisch", "Türkisch", "Ukrainisch", "Russisch", "Tschechisch", "Ungarisch", "Arabisch", "Persisch", "Paschtu", "Hindi", "Chinesisch", "Vietnamesisch"}

    ''' <summary>
    ''' Chooses the layout rule in LayoutHotspots, the drawing branch in OnPaint and the handling in
    ''' the Case Else branch of OnMouseUp.
    ''' </summary>
    Private Enum HotspotKind
        Normal
        SettingSwitch
        CollapseControl
    End Enum

    ''' <summary>
    ''' One clickable cell of the bar. Rect stays empty until LayoutHotspots assigns it, or until
    ''' CollapseToTaskbar overwrites it for the collapse control. Tooltip is the text shown on
    ''' hover; for switches it is swapped between TooltipOn and TooltipOff on each click.
    ''' </summary>
    Private Class Hotspot
        Public Property Name As String
        Public Property Rect As Rectangle
        Public Property Action As Action
        Public Property Icon As Image
        Public Property TextGlyph As String
        Public Property Tooltip As String
        Public Property Kind As HotspotKind = HotspotKind.Normal
        ''' <summary>
        ''' Only hotspots with this flag are drawn as filled or empty squares and have SwitchOn
        ''' flipped on click; Kind alone does not do that.
        ''' </summary>
        Public Property IsToggleSwitch As Boolean = False
        Public Property SwitchOn As Boolean = False
        ''' <summary>
        ''' Called with the new state after a click flips SwitchOn; the two switches built in Load
        ''' use it to update their backing fields.
        ''' </summary>
        Public Property SwitchChanged As Action(Of Boolean)
        Public Property TooltipOn As String
        Public Property TooltipOff As String
    End Class

    ''' <summary>
    ''' The index in this list is what HitTest returns and what OnMouseUp switches on. Indices 0 to
    ''' 6 are hard-wired to the seven normal hotspots Load adds first, and the switches and the
    ''' collapse control follow at 7 and above.
    ''' </summary>
    Private ReadOnly _hotspots As New List(Of Hotspot)()
    ''' <summary>
    ''' -1 means no hotspot is under the pointer. While collapsed it holds the collapse control's
    ''' index, which makes the mini arrow draw highlighted.
    ''' </summary>
    Private _hoverIndex As Integer = -1
    ''' <summary>
    ''' Loaded by ReadConfig before Load builds the switches, then kept in step by the switches'
    ''' SwitchChanged lambdas so the INI write after a click sees the new value.
    ''' </summary>
    Private _setTooltips As Boolean = False
    Private _transkriptUebersetzungAn As Boolean = False
    Private _miniSchalter3An As Boolean = False
    Private _miniSchalter4An As Boolean = False
    ''' <summary>
    ''' Shown manually with explicit coordinates from OnMouseMove and OnMouseUp instead of being
    ''' attached to controls, and switched inactive while the bar is collapsed.
    ''' </summary>
    Private ReadOnly _tt As New ToolTip() With {
        .ShowAlways = True,
        .InitialDelay = 0,
        .ReshowDelay = 0,
        .AutoPopDelay = 3000
        } ' Für Tooltips beim Hovern über Icons
    ''' <summary>
    ''' Drag state. The mouse-down screen point and the form location are captured once in
    ''' OnMouseDown, and each move applies the screen delta to that start. Window movement therefore
    ''' never shifts the reference point.
    ''' </summary>
    Private _dragging As Boolean = False
    Private _dragMouseDownScreen As Point
    Private _dragFormStart As Point
    ''' <summary>
    ''' Client size of the collapsed bar. CollapseToTaskbar stretches the collapse hotspot over it,
    ''' and PositionMiniBarNearTaskbar uses it through Me.Width and Me.Height.
    ''' </summary>
    Private Const MINI_BAR_WIDTH As Integer = 34
    Private Const MINI_BAR_HEIGHT As Integer = 22
    ''' <summary>
    ''' Kept by reference because the collapse code must look up this hotspot's index and replace
    ''' its rectangle and tooltip without searching by name.
    ''' </summary>
    Private _collapseHotspot As Hotspot
    Private _isCollapsed As Boolean
    ''' <summary>
    ''' Bar location and size saved before collapsing and restored afterwards; Load also sets them
    ''' once the layout and the saved position are known.
    ''' </summary>
    Private _expandedLocation As Point
    Private _expandedSize As Size
    ''' <summary>
    ''' Layout grid. With Load's ten hotspots, the seven normal cells start at x = 10, 42, ..., 202.
    ''' The switch block starts at 234, and the collapse arrow sits at (234, 27). The window becomes
    ''' 268 by 44 pixels.
    ''' </summary>
    Private Const PADDING_X As Integer = 10
    Private Const PADDING_Y As Integer = 10
    Private Const CELL As Integer = 24
    Private Const GAP As Integer = 8
    Private Const SETTING_SWITCH_COLS As Integer = 2
    Private Const SETTING_SWITCH_ROWS As Integer = 2
    ''' <summary>
    ''' Two 12-pixel switches side by side fill exactly one 24-pixel cell, so a switch block takes
    ''' the same width as one button.
    ''' </summary>
    Private Const SETTING_SWITCH_SIZE As Integer = 12
    Private Const COLLAPSE_ARROW_VERTICAL_OFFSET As Integer = 5

    Protected Overrides ReadOnly Property CreateParams As CreateParams
        Get
            ' Takes the base parameters and adds the no-activate style, so every creation of the
            ' window handle carries it.
            Dim cp As CreateParams = MyBase.CreateParams
            cp.ExStyle = cp.ExStyle Or WS_EX_NOACTIVATE
            Return cp
        End Get
    End Property

    ''' <summary>
    ''' For WM_MOUSEACTIVATE, returning without calling the base procedure keeps MA_NOACTIVATE as
    ''' the answer. All other messages go through unchanged.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As Message)
        If m.Msg = WM_MOUSEACTIVATE Then
            m.Result = CType(MA_NOACTIVATE, IntPtr)
            Return
        End If

        MyBase.WndProc(m)
    End Sub

    ''' <summary>
    ''' Argument 1 is the INI path, and options are read from index 2 onward. For example, the
    ''' arguments exe, "settings.ini", /PARENT=1234 give INIFilename settings.ini and a parent id of
    ''' 1234. A /PARENT= value that does not parse leaves the id at 0, because TryParse writes 0 on
    ''' failure.
    ''' </summary>
    Private Sub ReadStartupArguments()
        INIFilename = String.Empty
        _parentProcessId = 0
        Dim arguments = Environment.GetCommandLineArgs()
        _transcriptRulesFile = ReadTranscriptRulesArgument(arguments)
        _promptConfigurationFile = ReadPromptConfigurationArgument(arguments)

        If arguments.Length > 1 Then
            INIFilename = arguments(1).Trim().Trim(""""c)
        End If

        For index = 2 To arguments.Length - 1
            Dim argument = arguments(index).Trim()

            If argument.StartsWith("/PARENT=", StringComparison.OrdinalIgnoreCase) Then
                Integer.TryParse(argument.Substring("/PARENT=".Length), _parentProcessId)
            End If
        Next

        ' Fallback: INI-Pfad aus Command() lesen.
        If Not System.IO.File.Exists(INIFilename) AndAlso _parentProcessId = 0 Then
            ' Command() returns the whole argument string after the program name. A path that was
            ' split into several arguments at spaces can therefore still be found, but only when
            ' no parent id was given.
            Dim legacyCommand = Command().Trim().Trim(""""c)
            If System.IO.File.Exists(legacyCommand) Then
                INIFilename = legacyCommand
            End If
        End If
    End Sub

    ''' <summary>
    ''' Scans the options from index 2. The last /RULES= wins, surrounding quotes and spaces are
    ''' removed, Nothing entries count as empty, and the result is empty when the option is absent.
    ''' </summary>
    Private Shared Function ReadTranscriptRulesArgument(arguments As String()) As String
        Dim rulesFile = String.Empty
        If arguments Is Nothing Then Return rulesFile

        For index = 2 To arguments.Length - 1
            Dim argument = If(arguments(index), String.Empty).Trim()
            If argument.StartsWith("/RULES=", StringComparison.OrdinalIgnoreCase) Then
                rulesFile = argument.Substring("/RULES=".Length).Trim().Trim(""""c)
            End If
        Next

        Return rulesFile
    End Function

    ''' <summary>
    ''' Same scan as the rules option, but for /PROMPTS=, with the same last-wins and
    ''' empty-when-absent rules.
    ''' </summary>
    Private Shared Function ReadPromptConfigurationArgument(arguments As String()) As String
        Dim promptFile = String.Empty
        If arguments Is Nothing Then Return promptFile

        For index = 2 To arguments.Length - 1
            Dim argument = If(arguments(index), String.Empty).Trim()
            If argument.StartsWith("/PROMPTS=", StringComparison.OrdinalIgnoreCase) Then
                promptFile = argument.Substring("/PROMPTS=".Length).Trim().Trim(""""c)
            End If
        Next

        Return promptFile
    End Function

    Private Sub BeginParentProcessMonitoring()
        ' Nothing to watch without a parent id, or when the id is this process's own.
        If _parentProcessId <= 0 OrElse _parentProcessId = Process.GetCurrentProcess().Id Then Return

        Dim parentId = _parentProcessId
        ' Runs on a pool thread. It polls until the parent has exited. If the parent cannot be
        ' opened, for example because it has already ended and GetProcessById throws, it falls
        ' straight through to the shutdown steps below.
        Task.Run(Sub()
                     Try
                         Using parent = Process.GetProcessById(parentId)
                             ' Polled: under Mono WaitForExit returns at once for a process that is not our child.
                             Do Until parent.HasExited
                                 Thread.Sleep(500)
                             Loop
                         End Using
                     Catch
                     End Try

                     ' The flag is set before the exit is requested, so
                     ' CanRestorePromptEditorOwner already refuses to show the bar or dialogs
                     ' again.
                     Interlocked.Exchange(_parentProcessExited, 1)

                     Try
                         ' Application.Exit is marshalled to the UI thread with BeginInvoke, which
                         ' needs a live handle. Errors from a form that is disposed in between are
                         ' swallowed.
                         If Not IsDisposed AndAlso IsHandleCreated Then
                             BeginInvoke(New MethodInvoker(Sub() Application.Exit()))
                         End If
                     Catch
                     End Try
                 End Sub)
    End Sub

    ''' <summary>
    ''' Order matters. Arguments are read first, and the program ends before anything is built when
    ''' the INI file is missing. ReadConfig must run before the hotspots are created because their
    ''' tooltips, flags and glyphs use its values. Any exception stops the setup where it happened,
    ''' leaving a partly built bar.
    ''' </summary>
    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            ReadStartupArguments()
            If Not My.Computer.FileSystem.FileExists(INIFilename) Then
                Application.Exit()
                Return
            End If
            BeginParentProcessMonitoring()

            ' Opacity in percent applied to the resource icons through GetResImageTransParent; 80
            ' scales each pixel's alpha by 0.8.
            Dim IconDeckkraft = 80
            ReadConfig()

            ' Fensterstil konfigurieren
            Me.FormBorderStyle = FormBorderStyle.None
            Me.TopMost = True
            Me.ShowInTaskbar = False
            ' Form auf manuelle Positionierung setzen
            Me.StartPosition = FormStartPosition.Manual
            DoubleBuffered = True
            BackColor = Color.FromArgb(40, 40, 43)

            '--- Neuen Hotspot oben links einfügen (Clipboard Win + v) ---
            Location = New Point(200, 200)
            ' Index 0. The Action lambdas of the normal hotspots do nothing, because OnMouseUp
            ' handles indices 0 to 6 by number and never invokes them.
            Dim image1 = My.Resources.Clipboard ' Beispiel: ClipBoard.png in den Ressourcen
            image1 = GetResImageTransParent(image1, IconDeckkraft)
            AddHotspot("Clipboard", "📋", "Windows-Zwischenablageverlauf", Sub() Exit Sub, image1)

            Dim image3 = My.Resources.BlockRedMicro
            image3 = GetResImageTransParent(image3, IconDeckkraft)
            ' Index 1, record. With an empty glyph it depends on the icon to be visible.
            AddHotspot("Record", "", "Aufnahme starten/stoppen – Shift drücken, um Aufgabe zu diktieren!", Sub() Exit Sub, image3)

            Dim image4 = My.Resources.Korrektur
            image4 = GetResImageTransParent(image4, IconDeckkraft)
            AddHotspot("Korrektur", "K", "Text korrigieren", Sub() Exit Sub, image4)

            Dim image5 = My.Resources.KIVerbessern
            image5 = GetResImageTransParent(image5, IconDeckkraft)
            ' The same CHVERBEXT flag decides in OnMouseUp whether a copy is sent before the
            ' improve shortcut, so the tooltip matches that behaviour.
            Dim verbessernTooltip = If(ReadBooleanSetting("CHVERBEXT"),
                "Aufgabe zum markierten Text diktieren (Frage-Aufnahme)",
                "Text " & Creativity & " verbessern")
            AddHotspot("Verbessern", "V", verbessernTooltip, Sub() Exit Sub, image5)

            ' May be Nothing when no image resource has this language's name.
            ' GetResImageTransParent then returns Nothing too, and OnPaint draws the KEYLANG1
            ' letter as the glyph instead.
            Dim image6 = HoleFlaggeFuerSprache(LANGUAGE1)
            image6 = GetResImageTransParent(image6, IconDeckkraft)
            AddHotspot("Übersetzen1", KEYLANG1, "Übersetze nach " & LANGUAGE1, Sub() Exit Sub, image6)

            Dim image7 = HoleFlaggeFuerSprache(LANGUAGE2)
            image7 = GetResImageTransParent(image7, IconDeckkraft)
            AddHotspot("Übersetzen2", KEYLANG2, "Übersetze nach " & LANGUAGE2, Sub() Exit Sub, image7)

            ' Index 6. Its icon is used at full opacity, unlike the others.
            AddHotspot("Info", "", "Aktuelle Sprachbefehle mit ihren Erläuterungen anzeigen", Sub() Exit Sub, My.Resources.ASPILOGNEUKL60)

            ' Indices 7 and 8. Their start state comes from the TOOLTIP and TRANSKRIPTUB values
            ' ReadConfig just loaded, and note that the off tooltip is passed before the on
            ' tooltip.
            AddSettingToggleHotspot("Tooltip/Ergebnissfenster", "Tooltip/Ergebnissfenster anschalten", "Tooltip/Ergebnissfenster ausschalten", _setTooltips, Sub(isOn) _setTooltips = isOn)
            AddSettingToggleHotspot("Transkript-Übersetzung", "Transkript-Übersetzung anschalten", "Transkript-Übersetzung auschalten", _transkriptUebersetzungAn, Sub(isOn) _transkriptUebersetzungAn = isOn)
            ' Added last, so LayoutHotspots finds the switch block still open and places the arrow
            ' underneath the switches.
            AddCollapseHotspot()

            Dim windowSize = LayoutHotspots()
            Me.Size = windowSize

            ' Restores the position stored under the same "AI-BAR" key that SaveWinsizeRegPos
            ' writes on mouse-up and on collapse.
            ReadINIAndRegMod.LoadWinsizePos(Me, "AI-BAR")

            ' The computed size is applied again because the layout, not any stored size, defines
            ' how large the bar must be.
            Me.Size = windowSize
            ' Baseline for the first collapse and for RestoreExpandedBar.
            _expandedSize = windowSize
            _expandedLocation = Me.Location
        Catch ex As Exception
        End Try
    End Sub

    ' === Hilfsmethoden für Hotspotverwaltung ===
    Private Sub AddHotspot(name As String,
                       glyph As String,
                       tooltip As String,
                       action As Action,
                       Optional icon As Image = Nothing,
                       Optional kind As HotspotKind = HotspotKind.Normal)
        ' Rect is left empty here; it only becomes clickable after LayoutHotspots runs.
        _hotspots.Add(New Hotspot() With {
        .Name = name,
        .TextGlyph = glyph,
        .Tooltip = tooltip,
        .Action = action,
        .Icon = icon,
        .Kind = kind
    })
    End Sub

    ''' <summary>
    ''' The initial Tooltip is picked from startValue, so a switch that starts on shows the text for
    ''' turning it off.
    ''' </summary>
    Private Sub AddSettingToggleHotspot(name As String, tooltipOff As String, tooltipOn As String, startValue As Boolean, switchChanged As Action(Of Boolean))
        _hotspots.Add(New Hotspot() With {
            .Name = name,
            .TextGlyph = "",
            .Tooltip = If(startValue, tooltipOn, tooltipOff),
            .TooltipOff = tooltipOff,
            .TooltipOn = tooltipOn,
            .Action = Nothing,
            .Icon = Nothing,
            .Kind = HotspotKind.SettingSwitch,
            .IsToggleSwitch = True,
            .SwitchOn = startValue,
            .SwitchChanged = switchChanged
        })
    End Sub

    ''' <summary>
    ''' Appends the control to the list like any hotspot and also keeps the reference in
    ''' _collapseHotspot.
    ''' </summary>
    Private Sub AddCollapseHotspot()
        _collapseHotspot = New Hotspot() With {
            .Name = "AI-BAR ein-/ausklappen",
            .TextGlyph = String.Empty,
            .Tooltip = "AI-BAR zur Taskleiste einklappen",
            .Kind = HotspotKind.CollapseControl
        }
        _hotspots.Add(_collapseHotspot)
    End Sub

    ''' <summary>
    ''' Walks the hotspots in list order. Each normal hotspot takes one CELL followed by a GAP. Up
    ''' to four setting switches share one cell-wide 2×2 block, and a collapse control that arrives
    ''' while a block is open goes below the block's first row. It returns the window size: the last
    ''' advance of curX leaves a trailing GAP that is removed before the right padding is added, and
    ''' the height is one cell plus top and bottom padding.
    ''' </summary>
    Private Function LayoutHotspots() As Size
        Dim curX = PADDING_X
        Dim curY = PADDING_Y

        Dim settingCol = 0
        Dim settingRowActive = False
        Dim settingsStartX = -1

        ' ---- Hotspots der Reihe nach anordnen ----
        For Each h In _hotspots
            ' The first switch opens a block at the current x. Later switches fill it left to
            ' right, then top to bottom, without moving curX.
            If h.Kind = HotspotKind.SettingSwitch Then
                If Not settingRowActive Then
                    settingRowActive = True
                    settingCol = 0
                    settingsStartX = curX
                End If

                ' Example: the second switch has settingCol 1, so it goes to column 1, row 0, at x
                ' + 12; a third would go to column 0, row 1, at y + 12.
                Dim colIndex = settingCol Mod SETTING_SWITCH_COLS
                Dim rowIndex = settingCol \ SETTING_SWITCH_COLS

                h.Rect = New Rectangle(
                    curX + colIndex * SETTING_SWITCH_SIZE,
                    curY + rowIndex * SETTING_SWITCH_SIZE,
                    SETTING_SWITCH_SIZE,
                    SETTING_SWITCH_SIZE)

                settingCol += 1
                ' A full block of four switches closes and advances x by one cell, like a normal
                ' button.
                If settingCol >= SETTING_SWITCH_COLS * SETTING_SWITCH_ROWS Then
                    curX += CELL + GAP
                    settingRowActive = False
                    settingCol = 0
                End If
            ElseIf h.Kind = HotspotKind.CollapseControl Then
                ' Placed under the switches' first row, at y = 10 + 12 + 5 = 27, with the cell's
                ' width and a switch's height. This also closes the block.
                If settingRowActive AndAlso settingsStartX >= 0 Then
                    h.Rect = New Rectangle(settingsStartX, curY + SETTING_SWITCH_SIZE + COLLAPSE_ARROW_VERTICAL_OFFSET, CELL, SETTING_SWITCH_SIZE)
                    curX += CELL + GAP
                    settingRowActive = False
                    settingCol = 0
                Else
                    h.Rect = New Rectangle(curX, curY, CELL, CELL)
                    curX += CELL + GAP
                End If
            Else
                ' A normal hotspot after an open block first closes the block, so it does not
                ' overlap the switches.
                If settingRowActive Then
                    curX += CELL + GAP
                    settingRowActive = False
                    settingCol = 0
                End If

                h.Rect = New Rectangle(curX, curY, CELL, CELL)
                curX += CELL + GAP
            End If
        Next

        ' A block still open at the end occupies one cell that curX has not counted yet.
        If settingRowActive Then
            curX += CELL + GAP
        End If

        ' ---- Fenstergroesse so kalkulieren, dass die Buttons zentriert sind ----
        Dim width = curX - GAP + PADDING_X
        'Addiert tatsächliche Breite der Bar-Fläche
        Dim height = CELL + PADDING_Y * 2

        Return New Size(width, height)
    End Function

    ''' <summary>
    ''' The background is painted here in full before drawing. The collapsed state draws only an
    ''' upward arrow across the whole client area, while the expanded state draws each hotspot by
    ''' its kind.
    ''' </summary>
    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)

        Using b As New SolidBrush(Me.BackColor)
            e.Graphics.FillRectangle(b, Me.ClientRectangle)
        End Using

        e.Graphics.DrawRectangle(Pens.Gray, 0, 0, Me.ClientSize.Width - 1, Me.ClientSize.Height - 1)

        If _isCollapsed Then
            ' Inset by one pixel so the hover tint does not cover the gray border drawn above.
            Dim miniRect = New Rectangle(1, 1, Me.ClientSize.Width - 3, Me.ClientSize.Height - 3)
            If _hoverIndex >= 0 Then
                Using hoverBrush As New SolidBrush(Color.FromArgb(30, Color.DodgerBlue))
                    e.Graphics.FillRectangle(hoverBrush, miniRect)
                End Using
            End If

            DrawCollapseArrow(e.Graphics, miniRect, True, _hoverIndex >= 0)
            Return
        End If

        For index = 0 To _hotspots.Count - 1
            Dim h = _hotspots(index)
            Dim isHover = (index = _hoverIndex)

            ' The collapse control is never drawn with an icon or glyph, only a downward arrow,
            ' plus the tint when hovered.
            If h.Kind = HotspotKind.CollapseControl Then
                If isHover Then
                    Using hoverBrush As New SolidBrush(Color.FromArgb(30, Color.DodgerBlue))
                        e.Graphics.FillRectangle(hoverBrush, h.Rect)
                    End Using
                End If

                DrawCollapseArrow(e.Graphics, h.Rect, False, isHover)
                Continue For
            End If

            If h.IsToggleSwitch Then
                ' The width and height are reduced by one because DrawRectangle draws one pixel
                ' beyond the given size. The inner square is inset by two more pixels, so a
                ' 12-pixel switch gets an 11-pixel outline and a 7-pixel fill.
                Dim dotRect = New Rectangle(h.Rect.X, h.Rect.Y, h.Rect.Width - 1, h.Rect.Height - 1)
                Dim innerDotRect = dotRect
                innerDotRect.Inflate(-2, -2)

                If h.SwitchOn Then
                    Using fillBrush As New SolidBrush(Color.FromArgb(180, Color.LightSkyBlue))
                        e.Graphics.FillRectangle(fillBrush, innerDotRect)
                    End Using
                Else
                    Using fillBrush As New SolidBrush(Me.BackColor)
                        e.Graphics.FillRectangle(fillBrush, innerDotRect)
                    End Using
                End If

                If isHover Then
                    Using borderPen As New Pen(Color.DodgerBlue)
                        e.Graphics.DrawRectangle(borderPen, dotRect)
                    End Using
                Else
                    Using borderPen As New Pen(Color.FromArgb(95, 110, 120))
                        e.Graphics.DrawRectangle(borderPen, dotRect)
                    End Using
                End If
            Else
                ' Border choice: the hover tint and blue frame win; otherwise setting switches get
                ' the gray-blue frame, the Info cell a frame close to the background colour, and
                ' the rest dim gray.
                If isHover Then
                    Using b As New SolidBrush(Color.FromArgb(30, Color.DodgerBlue))
                        e.Graphics.FillRectangle(b, h.Rect)
                    End Using
                    e.Graphics.DrawRectangle(Pens.DodgerBlue, h.Rect)
                ElseIf h.Kind = HotspotKind.SettingSwitch Then
                    Using borderPen As New Pen(Color.FromArgb(95, 110, 120))
                        e.Graphics.DrawRectangle(borderPen, h.Rect)
                    End Using
                ElseIf h.Name = "Info" Then
                    Using bordercolor As New Pen(Color.FromArgb(40, 49, 43))
                        e.Graphics.DrawRectangle(bordercolor, h.Rect)
                    End Using
                Else
                    e.Graphics.DrawRectangle(Pens.DimGray, h.Rect)
                End If

                ' Icons are scaled to the 24-pixel cell. Without an icon the glyph text is centred
                ' instead.
                If h.Icon IsNot Nothing Then
                    e.Graphics.DrawImage(h.Icon, h.Rect)
                Else
                    ' A single letter or digit is drawn at 12 points, and anything else, such as
                    ' the emoji or an empty glyph, at 14.
                    Dim glyphFontSize As Single = If(h.TextGlyph.Length = 1 AndAlso Char.IsLetterOrDigit(h.TextGlyph(0)), 12, 14)
                    Using fontGlyph As New Font(Me.Font.FontFamily, glyphFontSize, FontStyle.Regular)
                        TextRenderer.DrawText(e.Graphics, h.TextGlyph, fontGlyph, h.Rect, Color.LightSkyBlue, TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter)
                    End Using
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Draws a three-point chevron centred in the rectangle. The half-width is a third of the width
    ''' clamped to 4 to 8, and the half-height a third of the height clamped to 2 to 4; a 24 by 12
    ''' cell gives 8 and 4. SmoothingMode stays antialiased on this Graphics for the rest of the
    ''' paint.
    ''' </summary>
    Private Sub DrawCollapseArrow(graphics As Graphics, targetRectangle As Rectangle, pointsUp As Boolean, highlighted As Boolean)
        graphics.SmoothingMode = SmoothingMode.AntiAlias

        Dim centerX = targetRectangle.Left + targetRectangle.Width \ 2
        Dim centerY = targetRectangle.Top + targetRectangle.Height \ 2
        Dim arrowHalfWidth = Math.Max(4, Math.Min(8, targetRectangle.Width \ 3))
        Dim arrowHalfHeight = Math.Max(2, Math.Min(4, targetRectangle.Height \ 3))

        Dim arrowPoints As Point()
        If pointsUp Then
            arrowPoints = {
                New Point(centerX - arrowHalfWidth, centerY + arrowHalfHeight),
                New Point(centerX, centerY - arrowHalfHeight),
                New Point(centerX + arrowHalfWidth, centerY + arrowHalfHeight)
            }
        Else
            arrowPoints = {
                New Point(centerX - arrowHalfWidth, centerY - arrowHalfHeight),
                New Point(centerX, centerY + arrowHalfHeight),
                New Point(centerX + arrowHalfWidth, centerY - arrowHalfHeight)
            }
        End If

        Using arrowPen As New Pen(If(highlighted, Color.DodgerBlue, Color.LightSkyBlue), 2.0F)
            arrowPen.StartCap = LineCap.Round
            arrowPen.EndCap = LineCap.Round
            arrowPen.LineJoin = LineJoin.Round
            graphics.DrawLines(arrowPen, arrowPoints)
        End Using
    End Sub

    ''' <summary>
    ''' The collapse control's click lands here in both states, because HitTest maps the whole
    ''' collapsed window to it.
    ''' </summary>
    Private Sub ToggleCollapsedState()
        If _isCollapsed Then
            RestoreExpandedBar()
        Else
            CollapseToTaskbar()
        End If
    End Sub

    ''' <summary>
    ''' Location and size are saved, and the expanded position persisted, before the window shrinks,
    ''' so the stored values describe the full bar. The hover index is set to the collapse control
    ''' because the pointer is on it, which makes the arrow draw highlighted.
    ''' </summary>
    Private Sub CollapseToTaskbar()
        _expandedLocation = Me.Location
        _expandedSize = Me.Size

        ReadINIAndRegMod.SaveWinsizeRegPos(Me, "AI-BAR")

        _tt.Hide(Me)
        _tt.Active = False
        _isCollapsed = True
        _collapseHotspot.Tooltip = "AI-BAR ausklappen"
        _hoverIndex = _hotspots.IndexOf(_collapseHotspot)

        ' The size must change before positioning, because PositionMiniBarNearTaskbar aligns using
        ' the new Me.Width and Me.Height. It picks the screen from _expandedLocation, which was
        ' set first.
        Me.Size = New Size(MINI_BAR_WIDTH, MINI_BAR_HEIGHT)
        _collapseHotspot.Rect = New Rectangle(1, 1, ClientSize.Width - 2, ClientSize.Height - 2)
        PositionMiniBarNearTaskbar()
        Me.Cursor = Cursors.Hand
        Me.Invalidate()
    End Sub

    ''' <summary>
    ''' LayoutHotspots has to run again because collapsing overwrote the collapse control's
    ''' rectangle. The saved location is clamped so the restored bar lies inside a working area.
    ''' </summary>
    Private Sub RestoreExpandedBar()
        _isCollapsed = False
        _tt.Active = True
        _collapseHotspot.Tooltip = "AI-BAR zur Taskleiste einklappen"
        Me.Size = _expandedSize
        Me.Location = EnsureVisibleExpandedLocation(_expandedLocation, _expandedSize)
        LayoutHotspots()
        _hoverIndex = -1
        Me.Cursor = Cursors.Default
        Me.Invalidate()
    End Sub

    ''' <summary>
    ''' Treats the screen edge where bounds and working area differ most as the taskbar and puts the
    ''' mini bar in a corner next to it. Ties go to top, then left, then right, and anything else,
    ''' including no difference, lands bottom right. Example: a 1920×1080 screen with a 40-pixel
    ''' bottom bar gives x = 1920 − 34 − 10 = 1876 and y = 1040 − 22 = 1018.
    ''' </summary>
    Private Sub PositionMiniBarNearTaskbar()
        Dim targetScreen = Screen.FromRectangle(New Rectangle(_expandedLocation, _expandedSize))
        Dim bounds = targetScreen.Bounds
        Dim workingArea = targetScreen.WorkingArea
        Dim topBarHeight = workingArea.Top - bounds.Top
        Dim bottomBarHeight = bounds.Bottom - workingArea.Bottom
        Dim leftBarWidth = workingArea.Left - bounds.Left
        Dim rightBarWidth = bounds.Right - workingArea.Right
        Dim maxBarSize = Math.Max(Math.Max(leftBarWidth, rightBarWidth), Math.Max(topBarHeight, bottomBarHeight))

        Dim x As Integer
        Dim y As Integer

        If maxBarSize = topBarHeight AndAlso topBarHeight > 0 Then
            x = workingArea.Right - Me.Width - 10
            y = workingArea.Top
        ElseIf maxBarSize = leftBarWidth AndAlso leftBarWidth > 0 Then
            x = workingArea.Left
            y = workingArea.Bottom - Me.Height - 10
        ElseIf maxBarSize = rightBarWidth AndAlso rightBarWidth > 0 Then
            x = workingArea.Right - Me.Width
            y = workingArea.Bottom - Me.Height - 10
        Else
            x = workingArea.Right - Me.Width - 10
            y = workingArea.Bottom - Me.Height
        End If

        Me.Location = New Point(x, y)
    End Sub

    ''' <summary>
    ''' Clamps the point so the window fits inside the working area of the screen it overlaps most.
    ''' Example: with a 0 to 1920 area and width 268, x = 1800 becomes 1652. The outer Max keeps the
    ''' left or top edge visible when the window is larger than the area.
    ''' </summary>
    Private Function EnsureVisibleExpandedLocation(location As Point, size As Size) As Point
        Dim workingArea = Screen.FromRectangle(New Rectangle(location, size)).WorkingArea
        Dim maxX = Math.Max(workingArea.Left, workingArea.Right - size.Width)
        Dim maxY = Math.Max(workingArea.Top, workingArea.Bottom - size.Height)

        Return New Point(
            Math.Max(workingArea.Left, Math.Min(location.X, maxX)),
            Math.Max(workingArea.Top, Math.Min(location.Y, maxY)))
    End Function

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        MyBase.OnMouseMove(e)

        ' Uses screen coordinates, because e.Location is relative to the form that is itself
        ' moving.
        If _dragging Then
            Dim nowScreen = Control.MousePosition
            Dim dx = nowScreen.X - _dragMouseDownScreen.X
            Dim dy = nowScreen.Y - _dragMouseDownScreen.Y
            Me.Location = New Point(_dragFormStart.X + dx, _dragFormStart.Y + dy)
            Return
        End If

        Dim hit = HitTest(e.Location)
        ' Tooltip, cursor and repaint are only updated when the hotspot under the pointer changes,
        ' not on every move. Empty space shows the move cursor to signal that it can be dragged.
        If hit <> _hoverIndex Then
            _hoverIndex = hit

            Me.Cursor = If(_hoverIndex >= 0,
                       Cursors.Hand, Cursors.SizeAll)

            ' Tooltip aktualisieren
            _tt.Hide(Me)
            ' The tooltip is not shown while collapsed, because the ToolTip is also inactive then.
            If _hoverIndex >= 0 AndAlso Not _isCollapsed Then
                Dim hs = _hotspots(_hoverIndex)
                _tt.Show(hs.Tooltip, Me,
                     hs.Rect.Left, hs.Rect.Bottom + 6,
                     2500)
            End If

            Me.Invalidate()   ' Redraw für Hover-Effekt
        End If
    End Sub

    Protected Overrides Sub OnMouseLeave(e As EventArgs)
        MyBase.OnMouseLeave(e)
        ' Hover state is kept during a drag, because a fast drag can briefly leave the window
        ' while it is still being moved.
        If Not _dragging Then
            _hoverIndex = -1
            Me.Cursor = Cursors.Default
            _tt.Hide(Me)
            Me.Invalidate()
        End If
    End Sub

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        If e.Button = MouseButtons.Left Then
            ' Nur draggen, wenn NICHT auf Button geklickt
            If HitTest(e.Location) < 0 Then
                _dragging = True
                _dragMouseDownScreen = Control.MousePosition
                _dragFormStart = Me.Location   ' aktuelle Fensterposition
                Me.Cursor = Cursors.SizeAll
            End If
        End If
    End Sub

    Protected Overrides Sub OnMouseUp(e As MouseEventArgs)

        MyBase.OnMouseUp(e)

        ' Any button release while expanded persists the current position and size, which also
        ' records the end of a drag.
        If Not _isCollapsed Then ReadINIAndRegMod.SaveWinsizeRegPos(Me, "AI-BAR")

        If e.Button = MouseButtons.Left Then
            ' Releasing after a drag only ends the drag and never triggers the hotspot under the
            ' pointer.
            If _dragging Then
                _dragging = False
                ' Cursor und Hover sauber setzen:
                Dim endHit = HitTest(e.Location)
                Me.Cursor = If(endHit >= 0, Cursors.Hand, Cursors.Default)
                Exit Sub
            End If

            Dim hit = HitTest(e.Location)
            If hit < 0 Then Exit Sub

            Select Case hit
                Case 0
                    ' Passes V with the left Windows key as modifier, the same Win+V
                    ' combination the hotspot's tooltip names.
                    KeyboardSim.TapKey(KeyboardSim.VK_V, New Byte() {KeyboardSim.VK_LWIN}, 20)
                Case 1
                    ' The record hotspot sends the configured transcription hotkey, adding Shift
                    ' when Shift is already held.
                    SendRecordingHotkey()
                Case 2
                    Dim vkE = KeyboardSim.VkFromLetter(KEYKORREKTUR)
                    ' First passes C with Control so the foreground selection is copied.
                    ' Then it sends the configured letter with Control and Shift.
                    KeyboardSim.TapKey(KeyboardSim.VK_C, New Byte() {KeyboardSim.VK_CONTROL}, 10)
                    KeyboardSim.TapKey(vkE, New Byte() {KeyboardSim.VK_CONTROL, KeyboardSim.VK_SHIFT}, 10)
                Case 3
                    Dim vkE = KeyboardSim.VkFromLetter(KEYVERBESSERN)
                    ' With CHVERBEXT set, the improve key is sent without copying the selection
                    ' first, matching the alternative tooltip chosen in Load.
                    If Not ReadBooleanSetting("CHVERBEXT") Then
                        KeyboardSim.TapKey(KeyboardSim.VK_C, New Byte() {KeyboardSim.VK_CONTROL}, 10)
                    End If
                    KeyboardSim.TapKey(vkE, New Byte() {KeyboardSim.VK_CONTROL, KeyboardSim.VK_SHIFT}, 10)
                Case 4
                    ' The two translate hotspots follow the same copy-then-shortcut pattern as
                    ' correction, each with its own configured letter.
                    Dim vkE = KeyboardSim.VkFromLetter(KEYLANG1)
                    KeyboardSim.TapKey(KeyboardSim.VK_C, New Byte() {KeyboardSim.VK_CONTROL}, 10)
                    KeyboardSim.TapKey(vkE, New Byte() {KeyboardSim.VK_CONTROL, KeyboardSim.VK_SHIFT}, 10)
                Case 5
                    Dim vkE = KeyboardSim.VkFromLetter(KEYLANG2)
                    KeyboardSim.TapKey(KeyboardSim.VK_C, New Byte() {KeyboardSim.VK_CONTROL}, 10)
                    KeyboardSim.TapKey(vkE, New Byte() {KeyboardSim.VK_CONTROL, KeyboardSim.VK_SHIFT}, 10)
                Case 6
                    OpenCommandHelp()
                ' Indices from 7 upward: the switches and the collapse control.
                Case Else
                    Dim hs = _hotspots(hit)
                    If hs.Kind = HotspotKind.CollapseControl Then
                        ToggleCollapsedState()
                    ElseIf hs.Kind = HotspotKind.SettingSwitch Then
                        If hs.IsToggleSwitch Then
                            ' The state, tooltip and backing field are updated first, so the INI
                            ' writes below use the new value.
                            hs.SwitchOn = Not hs.SwitchOn
                            hs.Tooltip = If(hs.SwitchOn, hs.TooltipOn, hs.TooltipOff)
                            If hs.SwitchChanged IsNot Nothing Then
                                hs.SwitchChanged.Invoke(hs.SwitchOn)
                            End If
                            _tt.Hide(Me)
                            _tt.Show(hs.Tooltip, Me, hs.Rect.Left, hs.Rect.Bottom + 6, 2500)
                            Me.Invalidate(hs.Rect)

                            ' Each switch persists its setting and then restarts the program with
                            ' the same INI, parent, rules and prompt arguments, so the new value
                            ' takes effect on the next start.
                            Select Case hs.Name
                                Case "Tooltip/Ergebnissfenster"
                                    SaveTooltipSetting(INIFilename, _setTooltips)
                                    RestartHelper.RestartApplication(INIFilename, _parentProcessId, _transcriptRulesFile, _promptConfigurationFile)

                                Case "Transkript-Übersetzung"
                                    If _transkriptUebersetzungAn = False Then
                                        ReadINIAndRegMod.SaveIni(INIFilename, "RUN", "TRANSKRIPTUB", "0")
                                    Else
                                        ReadINIAndRegMod.SaveIni(INIFilename, "RUN", "TRANSKRIPTUB", "1")
                                    End If
                                    RestartHelper.RestartApplication(INIFilename, _parentProcessId, _transcriptRulesFile, _promptConfigurationFile)
                            End Select
                        ElseIf hs.Action IsNot Nothing Then
                            hs.Action.Invoke()
                        End If
                    End If
            End Select
        Else
            ' Every non-left button ends up here, and only clicks on a hotspot open a menu.
            ' Indices 2 and 3 start the prompt editor, and the returned Task is not awaited, so
            ' this handler returns while the editor still runs.
            Dim hit2 = HitTest(e.Location)
            If hit2 >= 0 Then   ' Kontextmenü nur auf Hotspots, nicht anf Handle bar.
                Select Case hit2
                    Case 2, 3 ' Promptauswahlmenü
                        If Not My.Computer.FileSystem.FileExists(
                        Application.StartupPath & "\AI-PROMPTSCFG.exe") Then Exit Sub
                        StartePromptsCFG()
                        Return
                    Case 4 ' Kontextmenü mit Sprachflaggen
                        ' The language menu opens at the click point and blocks until it closes.
                        ' Nothing is returned when the user dismisses it, and in that case nothing
                        ' is saved.
                        Dim gewaehlteSprache = ZeigeSprachKontextmenue(Me, e.X, e.Y, False)
                        If gewaehlteSprache Is Nothing Then Exit Sub
                        LANGUAGE1 = gewaehlteSprache
                        'INIdatei lokal und global nachführen
                        LANGUAGE1 = CStr(ReadINIAndRegMod.SaveIni(INIFilename, "RUN", "LANGUAGE1", gewaehlteSprache))
                        ' The restart rebuilds the flag, glyph and tooltip from the newly saved
                        ' language.
                        RestartHelper.RestartApplication(INIFilename, _parentProcessId, _transcriptRulesFile, _promptConfigurationFile)
                    Case 5
                        Dim gewaehlteSprache = ZeigeSprachKontextmenue(Me, e.X, e.Y, False)
                        If gewaehlteSprache Is Nothing Then Exit Sub
                        'lokal und global nachführen
                        LANGUAGE2 = gewaehlteSprache
                        LANGUAGE2 = CStr(ReadINIAndRegMod.SaveIni(INIFilename, "RUN", "LANGUAGE2", gewaehlteSprache))
                        RestartHelper.RestartApplication(INIFilename, _parentProcessId, _transcriptRulesFile, _promptConfigurationFile)
                End Select
            End If
        End If
    End Sub

    ''' <summary>
    ''' When collapsed, any point inside the client area counts as the collapse control. Otherwise
    ''' it returns the index of the first rectangle containing the point, or -1; the layout keeps
    ''' the rectangles from overlapping.
    ''' </summary>
    Private Function HitTest(p As Point) As Integer
        If _isCollapsed Then
            If ClientRectangle.Contains(p) Then
                Return _hotspots.IndexOf(_collapseHotspot)
            End If

            Return -1
        End If

        For index = 0 To _hotspots.Count - 1
            If _hotspots(index).Rect.Contains(p) Then
                Return index
            End If
        Next
        Return -1
    End Function

    ''' <summary>
    ''' The editor runs from the application folder. The /PROMPTS= option, with its path quoted by
    ''' RestartHelper, is only added when a prompt file is known.
    ''' </summary>
    Friend Shared Function CreatePromptEditorStartInfo(applicationDirectory As String, promptConfigurationFile As String) As ProcessStartInfo
        Return New ProcessStartInfo() With {
            .FileName = Path.Combine(applicationDirectory, "AI-PROMPTSCFG.exe"),
            .WorkingDirectory = applicationDirectory,
            .UseShellExecute = True,
            .Arguments = If(String.IsNullOrWhiteSpace(promptConfigurationFile),
                String.Empty,
                "/PROMPTS=" & RestartHelper.QuoteWindowsArgument(promptConfigurationFile))
        }
    End Function

    ''' <summary>
    ''' False once the form is disposed or disposing, after the monitor marked the parent as exited,
    ''' or when the parent process cannot be opened or has ended. It is true when no parent was
    ''' given.
    ''' </summary>
    Private Function CanRestorePromptEditorOwner() As Boolean
        If IsDisposed OrElse Disposing OrElse Volatile.Read(_parentProcessExited) <> 0 Then
            Return False
        End If

        If _parentProcessId > 0 Then
            Try
                Using parentProcess = Process.GetProcessById(_parentProcessId)
                    Return Not parentProcess.HasExited
                End Using
            Catch
                Return False
            End Try
        End If

        Return True
    End Function

    ''' <summary>
    ''' Hides the bar, waits for the editor on a pool thread, and after a clean exit (code 0) posts
    ''' RestartHelper.SettingsChangedMessageCode to the parent. Await returns to the UI thread, so
    ''' the Finally block can show the form again. The bar is only brought back, and error boxes
    ''' only shown, while the owner is still valid.
    ''' </summary>
    Private Async Function StartePromptsCFG() As Task
        If _promptEditorRunning OrElse Not CanRestorePromptEditorOwner() Then Return

        Dim startInfo = CreatePromptEditorStartInfo(Application.StartupPath, _promptConfigurationFile)
        If Not File.Exists(startInfo.FileName) Then
            MessageBox.Show("Die Datei AI-PROMPTSCFG.exe wurde im Programmverzeichnis nicht gefunden.",
                            "Datei nicht gefunden",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Exclamation)
            Return
        End If

        _promptEditorRunning = True
        Dim messagePosted As Boolean

        Try
            Try
                Me.Hide()
                Using editorProcess = Process.Start(startInfo)
                    If editorProcess IsNot Nothing Then
                        ' WaitForExit blocks, so it runs inside Task.Run, which keeps the bar's
                        ' message loop and the parent monitor free.
                        Await Task.Run(Sub() editorProcess.WaitForExit())

                        If editorProcess.ExitCode = 0 AndAlso _parentProcessId > 0 AndAlso CanRestorePromptEditorOwner() Then
                            Dim messageSender As New SendMessageToApp()
                            messagePosted = messageSender.PostCustomMessageToProcess(_parentProcessId, RestartHelper.SettingsChangedMessageCode)
                        End If
                    End If
                End Using
            Catch ex As Exception
                If CanRestorePromptEditorOwner() Then
                    MessageBox.Show("Fehler beim Starten von AI-PROMPTSCFG.exe:" & Environment.NewLine & ex.Message,
                                    "Fehler",
                                    MessageBoxButtons.OK,
                                    MessageBoxIcon.Error)
                End If
            End Try
        Finally
            _promptEditorRunning = False
            If CanRestorePromptEditorOwner() Then
                Me.Show()
                Me.WindowState = FormWindowState.Normal
                ' Activation is done only when no message reached the parent.
                If Not messagePosted Then
                    Me.Activate()
                    Me.BringToFront()
                End If
            End If
        End Try
    End Function

    Rem KILL Prozess anhand vorgegebener PartialProcessName
    Function KillProgWildcard(ByVal ProcessName As String) As Boolean
        ' Kills every process in the current session whose name contains the given text, ignoring
        ' case, because InStr returns a nonzero position on a match. It returns True when at least
        ' one process was killed. Any exception stops the loop and returns False, even if earlier
        ' processes were already killed.
        Try
            Dim ProcessFound As Boolean

            For Each p As Process In Process.GetProcesses
                If InStr(p.ProcessName.ToUpper, ProcessName.ToUpper) Then
                    If p.SessionId = Process.GetCurrentProcess.SessionId Then
                        p.Kill()
                        ProcessFound = True
                    End If
                End If

            Next
            If ProcessFound = True Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The modifier bits are 1 Alt, 2 Control, 4 Shift and 8 Win, the RegisterHotKey values. A
    ''' physically held Shift switches to prompt mode, and modifiers the user is already holding are
    ''' not pressed again. Example: a Control hotkey while Shift is held gives 2 or 4 = 6, minus the
    ''' held 4 leaves Control as the only simulated modifier.
    ''' </summary>
    Private Sub SendRecordingHotkey()
        Dim modifiers As UInteger = GetPressedRecordingModifiers()
        Dim promptMode As Boolean = (modifiers And 4UI) <> 0UI
        Dim hotkey = ResolveRecordingHotkey(KEYTRANSKRIPT, promptMode)

        Dim modifierKeys = GetRecordingModifierKeys(hotkey.RegisterModifiers, modifiers)
        KeyboardSim.TapKey(CByte(hotkey.VirtualKeyCode), modifierKeys, 0)
    End Sub

    ''' <summary>
    ''' Shift marks prompt mode, so a configured hotkey that already uses Shift, or one that does
    ''' not parse, is replaced by F11. The result has the merged modifiers and a display text
    ''' formatted to match them.
    ''' </summary>
    Private Shared Function ResolveRecordingHotkey(value As String, promptMode As Boolean) As BeltaNor.TranscriptionHotkeyDefinition
        Dim hotkey As BeltaNor.TranscriptionHotkeyDefinition = Nothing
        If Not BeltaNor.TranscriptionHotkey.TryParse(value, hotkey) OrElse BeltaNor.TranscriptionHotkey.UsesShift(hotkey) Then
            BeltaNor.TranscriptionHotkey.TryParse("F11", hotkey)
        End If

        Dim modifiers As UInteger = hotkey.RegisterModifiers
        If promptMode Then
            modifiers = modifiers Or 4UI
        End If

        Return New BeltaNor.TranscriptionHotkeyDefinition(
            hotkey.VirtualKeyCode,
            modifiers,
            BeltaNor.TranscriptionHotkey.Format(hotkey.VirtualKeyCode, modifiers))
    End Function

    ''' <summary>
    ''' Keeps only the required modifiers that are not already held and returns their virtual keys
    ''' in the order Control, Alt, Shift, Win. The Control test is the same as testing
    ''' remainingModifiers.
    ''' </summary>
    Private Shared Function GetRecordingModifierKeys(modifiers As UInteger, pressedModifiers As UInteger) As Byte()
        Dim keys As New List(Of Byte)()
        Dim remainingModifiers = modifiers And Not pressedModifiers

        If (modifiers And Not pressedModifiers And 2UI) <> 0UI Then keys.Add(KeyboardSim.VK_CONTROL)
        If (remainingModifiers And 1UI) <> 0UI Then keys.Add(KeyboardSim.VK_MENU)
        If (remainingModifiers And 4UI) <> 0UI Then keys.Add(KeyboardSim.VK_SHIFT)
        If (remainingModifiers And 8UI) <> 0UI Then keys.Add(KeyboardSim.VK_LWIN)

        Return keys.ToArray()
    End Function

    ''' <summary>
    ''' The high bit (&amp;H8000) of the GetAsyncKeyState result means the key is down right now, so
    ''' this gives a snapshot of the held modifiers at click time. Either Windows key sets the Win
    ''' bit.
    ''' </summary>
    Private Shared Function GetPressedRecordingModifiers() As UInteger
        Dim modifiers As UInteger = 0UI

        If (GetAsyncKeyState(KeyboardSim.VK_CONTROL) And &H8000S) <> 0 Then modifiers = modifiers Or 2UI
        If (GetAsyncKeyState(KeyboardSim.VK_MENU) And &H8000S) <> 0 Then modifiers = modifiers Or 1UI
        If (GetAsyncKeyState(KeyboardSim.VK_SHIFT) And &H8000S) <> 0 Then modifiers = modifiers Or 4UI
        If (GetAsyncKeyState(KeyboardSim.VK_LWIN) And &H8000S) <> 0 OrElse (GetAsyncKeyState(&H5C) And &H8000S) <> 0 Then modifiers = modifiers Or 8UI ' &H5C is VK_RWIN

        Return modifiers
    End Function

    ''' <summary>
    ''' All values come from the RUN section, with empty defaults. An exception stops the reads
    ''' where it happened and leaves the earlier fields set.
    ''' </summary>
    Public Sub ReadConfig()
        Try
            KEYKORREKTUR = ReadINIAndRegMod.ReadIni(INIFilename, "RUN", "KEY1", "")
            KEYVERBESSERN = ReadINIAndRegMod.ReadIni(INIFilename, "RUN", "KEY2", "")
            KEYLANG1 = ReadINIAndRegMod.ReadIni(INIFilename, "RUN", "KEY3", "")
            KEYLANG2 = ReadINIAndRegMod.ReadIni(INIFilename, "RUN", "KEY4", "")
            LANGUAGE1 = ReadINIAndRegMod.ReadIni(INIFilename, "RUN", "LANGUAGE1", "")
            LANGUAGE2 = ReadINIAndRegMod.ReadIni(INIFilename, "RUN", "LANGUAGE2", "")
            KEYTRANSKRIPT = ReadINIAndRegMod.ReadIni(INIFilename, "RUN", "KEYTRANSKRIPT", "")
            _transkriptUebersetzungAn = ReadBooleanSetting("TRANSKRIPTUB")
            _setTooltips = ReadBooleanSetting("TOOLTIP")

            Dim cre = ReadINIAndRegMod.ReadIni(INIFilename, "RUN", "TEMPERATUR", "")
            ' The match is on the exact stored text, including the D suffix; any other value
            ' leaves Creativity unchanged.
            Select Case cre
                Case "0.0D"
                    Creativity = "Konservativ Kreativ"
                Case "0.5D"
                    Creativity = "leicht Kreativ"
                Case "0.7D"
                    Creativity = "kreativ"
                Case "1D"
                    Creativity = "ideenreich und kreativ"
                Case "1.5D"
                    Creativity = "erfinderisch"
            End Select

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' TOOLTIP and DIREKTTOAPP are always written as opposites. Turning the option off also forces
    ''' AUTOCLIPBOARD to 1, while turning it on leaves AUTOCLIPBOARD as it was.
    ''' </summary>
    Friend Shared Sub SaveTooltipSetting(iniFilePath As String, enabled As Boolean)
        ReadINIAndRegMod.SaveIni(iniFilePath, "RUN", "TOOLTIP", If(enabled, "1", "0"))
        ReadINIAndRegMod.SaveIni(iniFilePath, "RUN", "DIREKTTOAPP", If(enabled, "0", "1"))
        If Not enabled Then
            ReadINIAndRegMod.SaveIni(iniFilePath, "RUN", "AUTOCLIPBOARD", "1")
        End If
    End Sub

    ''' <summary>
    ''' Accepts True or False words first, and otherwise any number through Val. "1" or "2" give
    ''' True, while "0", an empty value or non-numeric text give False because Val returns 0 for
    ''' them.
    ''' </summary>
    Private Function ReadBooleanSetting(key As String) As Boolean
        Dim raw = ReadINIAndRegMod.ReadIni(INIFilename, "RUN", key, "").Trim()
        Dim boolResult As Boolean

        If Boolean.TryParse(raw, boolResult) Then
            Return boolResult
        End If

        Return Val(raw) <> 0
    End Function

    Private Sub OpenCommandHelp()
        Try
            ' The help folder under the local application data directory is passed together with
            ' the rules file to TranscriptCommandsHelpFile.CreateStartInfo. Any failure is
            ' reported in a message box instead of propagating.
            Dim helpFile = Path.Combine(
                Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
                "WELDENOR Software",
                "AI-HOTKEY",
                "Help")

            Process.Start(TranscriptCommandsHelpFile.CreateStartInfo(Application.StartupPath, helpFile, _transcriptRulesFile))

        Catch ex As Exception
            MessageBox.Show(
                Me,
                "Die Sprachbefehle-Übersicht konnte nicht geöffnet werden." &
                Environment.NewLine & ex.Message,
                "Sprachbefehle",
                MessageBoxButtons.OK,
                MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' The resource name is the trimmed language name, for example "Englisch". It returns Nothing
    ''' for a blank name or when no image resource with that name exists.
    ''' </summary>
    Private Function HoleFlaggeFuerSprache(sprache As String) As Image
        If String.IsNullOrWhiteSpace(sprache) Then
            Return Nothing
        End If

        Dim key = sprache.Trim() ' z.B. "Englisch"

        ' Versuch, Bild aus Ressourcen zu holen
        Dim obj = My.Resources.ResourceManager.GetObject(key)

        If obj IsNot Nothing AndAlso TypeOf obj Is Image Then
            Return DirectCast(obj, Image)
        End If

        ' Falls kein Bild für diese Sprache vorhanden ist -kein Icon
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the uppercase first character of the name, or "?" for a blank or Nothing value.
    ''' </summary>
    Private Function HoleSpracheKurz(sprache As String) As String
        If String.IsNullOrWhiteSpace(sprache) Then Return "?"
        Return sprache.Substring(0, 1).ToUpper()
    End Function

    ''' <summary>
    ''' Returns a new bitmap of the same size and resolution, redrawn through a colour matrix that
    ''' scales only alpha. Percent is clamped to 0 to 100, a Nothing image gives Nothing, and the
    ''' source image is left as it was.
    ''' </summary>
    Function GetResImageTransParent(ByVal MyResImage As Image, Percent As Integer) As Image
        If MyResImage Is Nothing Then
            Return Nothing
        End If

        ' Prozentwert im Bereich 0–100 begrenzen.

        If Percent < 0 Then Percent = 0
        If Percent > 100 Then Percent = 100

        ' -----------------------------------------------------------------
        ' Neues Bitmap mit derselben Größe wie das Quellbild erzeugen.
        ' -----------------------------------------------------------------
        Dim TransBitMap As New Bitmap(MyResImage.Width, MyResImage.Height)

        ' Bildauflösung des Quellbildes auf das neue Bitmap übertragen.
        TransBitMap.SetResolution(MyResImage.HorizontalResolution, MyResImage.VerticalResolution)

        ' Transparenzfaktor berechnen (0.0 – 1.0).
        Dim Opacity As Single = Percent / 100.0F

        ' -----------------------------------------------------------------
        ' Grafiksystem vorbereiten.
        ' -----------------------------------------------------------------
        Using TransGrafics = Graphics.FromImage(TransBitMap)

            ' Farbmatrix definieren:
            ' Matrix00, Matrix11, Matrix22 => Farben unverändert lassen (R, G, B)
            ' Matrix33                    => Alphakanal (Transparenz) verändern
            ' Matrix44                    => Homogene Koordinate (immer 1)
            Dim transparencyMatrix As New System.Drawing.Imaging.ColorMatrix()

            transparencyMatrix.Matrix00 = 1.0F        ' Rotauswertung bleibt erhalten
            transparencyMatrix.Matrix11 = 1.0F        ' Grünauswertung bleibt erhalten
            transparencyMatrix.Matrix22 = 1.0F        ' Blauauswertung bleibt erhalten
            ' Example: at 80 percent a fully opaque pixel's alpha of 255 becomes 204, while colour
            ' values stay the same.
            transparencyMatrix.Matrix33 = Opacity     ' Neuer Transparenzwert
            transparencyMatrix.Matrix44 = 1.0F

            ' ImageAttributes-Objekt erzeugen und ColorMatrix zuweisen.
            Using attributes As New System.Drawing.Imaging.ImageAttributes()
                attributes.SetColorMatrix(transparencyMatrix,
                    System.Drawing.Imaging.ColorMatrixFlag.Default,
                    System.Drawing.Imaging.ColorAdjustType.Bitmap)

                ' -----------------------------------------------------------------
                ' Bild mit angewendeter Transparenz auf das Zielbitmap zeichnen.
                ' DrawImage mit Parameter (destRect, srcX, srcY, srcW, srcH, unit, attributes)
                ' -----------------------------------------------------------------
                TransGrafics.DrawImage(
                MyResImage,
                    New Rectangle(0, 0, TransBitMap.Width, TransBitMap.Height),
                    0, 0, MyResImage.Width, MyResImage.Height,
                    GraphicsUnit.Pixel,
                    attributes)
            End Using
        End Using

        ' Rückgabe des neuen Bitmap mit Transparenzeffekt
        Return TransBitMap
    End Function

    ''' <summary>
    ''' Zeigt ein Kontextmenü zur Sprachauswahl relativ zu einem Steuerelement.
    ''' Standardmäßig wird unter dem Anker-Steuerelement ausgerichtet.
    ''' </summary>
    ''' <param name="anker">Steuerelement, das als Ankerpunkt dient.</param>
    ''' <param name="gruppierenNachAnfangsbuchstabe">
    ''' Gibt an, ob die Sprachliste in Untermenüs nach Anfangsbuchstaben gruppiert
    ''' werden soll. Ohne Gruppierung liefert die Methode standardmäßig eine
    ''' lange, alphabetisch sortierte Liste.
    ''' </param>
    ''' <returns>
    ''' Den Namen der gewählten Sprache oder <c>Nothing</c>, falls abgebrochen wurde.
    ''' </returns>
    Public Function ZeigeSprachKontextmenue(anker As Control,
                                        Optional gruppierenNachAnfangsbuchstabe As Boolean = True) As String

        ' Anchors the menu at the anchor's bottom-left corner. A Nothing anchor throws, and a
        ' disposed anchor returns Nothing without showing anything.
        If anker Is Nothing Then
            Throw New ArgumentNullException(NameOf(anker))
        End If

        If anker.IsDisposed Then
            Return Nothing
        End If

        Return ZeigeSprachKontextmenue(anker,
                                       New Point(0, anker.Height),
                                       gruppierenNachAnfangsbuchstabe)
    End Function

    ''' <summary>
    ''' Überladung mit festen Koordinaten relativ zum Steuerelement.
    ''' </summary>
    Public Function ZeigeSprachKontextmenue(anker As Control,
                                            x As Integer,
                                            y As Integer,
                                            Optional gruppierenNachAnfangsbuchstabe As Boolean = True) As String

        ' OnMouseUp uses this overload with the click coordinates and without grouping.
        Return ZeigeSprachKontextmenue(anker,
                                       New Point(x, y),
                                       gruppierenNachAnfangsbuchstabe)
    End Function

    ''' <summary>
    ''' Kernlogik zur Erzeugung und Anzeige des Kontextmenüs.
    ''' </summary>
    Public Function ZeigeSprachKontextmenue(anker As Control,
                                        position As Point,
                                            Optional gruppierenNachAnfangsbuchstabe As Boolean = True) As String

        ' Builds a dark menu from the cleaned language list and keeps it open in a local message
        ' loop until it closes. It returns the clicked language, or Nothing when the menu was
        ' dismissed or would have been empty.
        If anker Is Nothing Then
            Throw New ArgumentNullException(NameOf(anker))
        End If

        If anker.IsDisposed Then
            Return Nothing
        End If

        ' --- Neues ContextMenuStrip erzeugen ---
        Dim menu As New ContextMenuStrip
        menu.BackColor = Color.FromArgb(40, 40, 43)
        menu.ForeColor = Color.Silver   'Aendert alle Texte automatisch
        menu.Renderer = New DunklerContextMenuRenderer()
        menu.ImageScalingSize = New Size(CELL, 16)
        menu.ShowImageMargin = True

        ' Captured by the click and close lambdas below; the waiting loop and the final return
        ' read them.
        Dim selectedLanguage As String = Nothing
        Dim userSelected As Boolean = False
        Dim menuClosed As Boolean = False

        ' Duplikate entfernen (trimmen, doppelte Removen)
        Dim uniqueLanguages As New List(Of String)()
        ' Blank entries are skipped, and names are trimmed before the case-insensitive duplicate
        ' check, so " Deutsch" and "deutsch" count as the same entry as "Deutsch".
        For Each sprache In sprachen
            If Not String.IsNullOrWhiteSpace(sprache) Then
                Dim value = sprache.Trim()
                If Not uniqueLanguages.Exists(Function(x) String.Equals(x, value, StringComparison.CurrentCultureIgnoreCase)) Then
                    uniqueLanguages.Add(value)
                End If
            End If
        Next

        ' Sorting also puts names with the same initial next to each other, which the grouping
        ' loop below relies on.
        uniqueLanguages.Sort(StringComparer.CurrentCultureIgnoreCase)

        Dim itemClickedHandler As New EventHandler(
        Sub(sender As Object, argument As EventArgs)
            Dim senderItem = TryCast(sender, ToolStripMenuItem)
            ' Only language items carry a Tag, so clicking a letter group header neither selects
            ' anything nor closes the menu.
            If senderItem IsNot Nothing AndAlso senderItem.Tag IsNot Nothing Then
                selectedLanguage = CStr(senderItem.Tag)
                userSelected = True
                menu.Close()
            End If
        End Sub)

        Dim AddLanguageItem As Action(Of ToolStripItemCollection, String) =
            Sub(targetItems As ToolStripItemCollection, sprache As String)
                Dim flagImage = HoleFlaggeFuerSprache(sprache)
                Dim cloneImage As Image = Nothing
                If flagImage IsNot Nothing Then
                    ' Menu images are disposed when the menu closes. Each item gets its own clone,
                    ' and the image from HoleFlaggeFuerSprache is released right after cloning.
                    cloneImage = DirectCast(flagImage.Clone(), Image)
                    flagImage.Dispose()
                End If
                ' The visible text and the Tag are the same name, and the Tag is what the click
                ' handler returns.
                Dim languageItem As New ToolStripMenuItem(sprache, cloneImage)
                languageItem.Tag = sprache
                AddHandler languageItem.Click, itemClickedHandler
                targetItems.Add(languageItem)
            End Sub

        ' Because the list is sorted, a new group item is only created when the uppercase initial
        ' changes. For example, "Bosnisch" and "Bulgarisch" share the B group.
        If gruppierenNachAnfangsbuchstabe Then
            Dim currentInitial As String = Nothing  ' Alle Sprachnamen in Buchstabengruppen aufteilen
            Dim currentGroup As ToolStripMenuItem = Nothing

            For Each sprache In uniqueLanguages
                Dim initial = sprache.Substring(0, 1).ToUpper()

                If currentInitial Is Nothing OrElse initial <> currentInitial Then
                    currentGroup = New ToolStripMenuItem(initial)
                    menu.Items.Add(currentGroup)
                    currentInitial = initial
                End If

                AddLanguageItem(currentGroup.DropDownItems, sprache)
            Next
        Else
            For Each sprache In uniqueLanguages
                AddLanguageItem(menu.Items, sprache)
            Next
        End If
        AddHandler menu.Closed, Sub(sender, e) menuClosed = True
        ' With no items the menu would show nothing and never raise Closed, so it is disposed and
        ' Nothing is returned right away.
        If menu.Items.Count = 0 Then ' Leeres Menü vermeiden
            menu.Dispose()
            Return Nothing
        End If
        ' Under Mono the anchor still holds the capture of the right click, which would take the menu's first click.
        anker.Capture = False
        menu.Show(anker, position)
        ' Waits without blocking the UI. DoEvents pumps messages until the menu's Closed event
        ' fires, and the 10 ms sleep keeps the loop from spinning. The loop also ends if the
        ' anchor is disposed in the meantime.
        While Not menuClosed
            Application.DoEvents()
            Thread.Sleep(10)
            If anker.IsDisposed Then Exit While
        End While
        ' Item images are released recursively before the menu itself is disposed; this covers the
        ' cloned flags of every item, including those inside letter groups.
        EntsorgeMenuBilder(menu.Items)
        menu.Dispose()

        If userSelected Then ' --- Wenn ein Eintrag angeklickt wurde: Auswahl liefern ---
            Return selectedLanguage
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Descends into each menu item's drop-down first and then disposes the item's own image,
    ''' setting it to Nothing. Group items have no image, so only the language items in them are
    ''' affected.
    ''' </summary>
    Private Sub EntsorgeMenuBilder(items As ToolStripItemCollection)
        For Each item As ToolStripItem In items
            ' Untermenüs (Gruppen) durchlaufen
            If TypeOf item Is ToolStripMenuItem Then
                EntsorgeMenuBilder(DirectCast(item, ToolStripMenuItem).DropDownItems)
            End If

            ' Bild freigeben, falls vorhanden
            If item.Image IsNot Nothing Then
                item.Image.Dispose()
                item.Image = Nothing
            End If
        Next
    End Sub
End Class
