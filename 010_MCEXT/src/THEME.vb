' Applies a color and font theme, read from one section of an INI file, to a Windows Forms form
' and everything on it. ApplyTheme reads the section into a case-insensitive key/value dictionary
' and sets the form's font and background. It then walks the control tree and passes each control
' to a type-specific handler that looks up its own keys. Menus and tool strips are colored through
' a custom ToolStripRenderer built from the MENU_* keys, and context menus are also found through
' the form's private components container. A missing or malformed color key becomes Color.Empty,
' and most setters then leave the matching property unchanged.
Imports System.Runtime.InteropServices
Imports System.ComponentModel

Module THEME

    ''' <summary>
    ''' Fills a fixed 32767-character buffer through the Win32 GetPrivateProfileSection call, which
    ''' writes the section's entries as key=value strings separated by null characters. len is the
    ''' number of characters written, so zero or less means a missing or empty section and yields an
    ''' empty dictionary. Entries are split at the first '=' only, so A=b=c gives key A and value
    ''' b=c.
    ''' </summary>
    Public Function ReadSectionTHEME(iniPath As String, section As String) As Dictionary(Of String, String)
        Dim buffer As Integer = 32767
        Dim bufferString = Space(buffer)
        Dim len = GetPrivateProfileSection(section, bufferString, buffer, iniPath)
        ' Keys compare case-insensitively, so later lookups such as GetColor find FontSize as well
        ' as FONTSIZE; a repeated key keeps the value of its last occurrence.
        Dim dic As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        If len <= 0 Then Return dic
        Dim data = bufferString.Substring(0, len)
        Dim lines = data.Split(ChrW(0))
        For Each line In lines
            If String.IsNullOrWhiteSpace(line) Then Continue For
            If Not line.Contains("=") Then Continue For
            Dim parts = line.Split(New Char() {"="c}, 2)
            Dim key = parts(0).Trim()
            Dim value = parts(1).Trim()
            ' Strips one pair of surrounding double quotes, e.g. "Dark Blue" gives Dark Blue. The
            ' length check stops a value that is a lone quote character from reaching Substring
            ' with a negative length.
            If value.StartsWith("""") AndAlso value.EndsWith("""") AndAlso value.Length >= 2 Then
                value = value.Substring(1, value.Length - 2)
            End If
            ' A line such as =value has an empty key after trimming and is dropped.
            If key = "" Then Continue For
            dic(key) = value
        Next
        Return dic
    End Function
    ''' <summary>
    ''' Entry point, where mode names the INI section after trimming and upper-casing. Nothing on
    ''' the form changes when the form is null, the file does not exist or the section yields no
    ''' entries.
    ''' </summary>
    Public Sub ApplyTheme(frm As Form, iniPath As String, mode As String)
        If frm Is Nothing Then Exit Sub
        If String.IsNullOrWhiteSpace(iniPath) OrElse Not IO.File.Exists(iniPath) Then Exit Sub
        Dim currSection As String = mode.Trim().ToUpper()
        Dim theme = ReadSectionTHEME(iniPath, currSection)
        If theme.Count = 0 Then Exit Sub
        ' The form's font is replaced first, keeping its family and style. Without a FONTSIZE key
        ' the fallback is the form's own current size.
        Dim baseFontSize As Single = GetFontSize(theme, "FONTSIZE", frm.Font.Size)
        frm.Font = New Font(frm.Font.FontFamily, baseFontSize, frm.Font.Style)
        Dim formBg = GetColor(theme, "FORM_BG_COLOR")
        If formBg <> Color.Empty Then frm.BackColor = formBg
        ' Controls are walked before menus. ApplyAllMenus then covers the main menu strip and the
        ' components container, which the control walk reaches only through ContextMenuStrip
        ' properties and strips placed among the controls.
        ApplyRecursive(frm, theme)
        ApplyAllMenus(frm, theme)
    End Sub

    ''' <summary>
    ''' Depth-first walk: each control gets the FONTSIZE value, or without that key its parent's
    ''' current size, then its context menu, its type-specific handler and finally its own children.
    ''' Because handlers run after the font is set, handlers that derive from the font, such as the
    ''' TextBox height and the title label size, see the themed size.
    ''' </summary>
    Private Sub ApplyRecursive(parent As Control, theme As Dictionary(Of String, String))
        Dim fontsize As Single = GetFontSize(theme, "FONTSIZE", parent.Font.Size)
        For Each ctl As Control In parent.Controls
            ctl.Font = New Font(ctl.Font.FontFamily, fontsize, ctl.Font.Style)
            If ctl.ContextMenuStrip IsNot Nothing Then
                ApplyContextMenu(ctl.ContextMenuStrip, theme)
            End If
            ApplyControl(ctl, theme)
            If ctl.HasChildren Then
                ApplyRecursive(ctl, theme)
            End If
        Next
    End Sub
    Private Function GetFontSize(theme As Dictionary(Of String, String), key As String, fallback As Single) As Single
        If theme Is Nothing OrElse Not theme.ContainsKey(key) Then Return fallback
        ' Commas become dots before an invariant-culture parse, so both 10,5 and 10.5 give 10.5;
        ' an unparsable value returns the fallback.
        Dim raw = theme(key).Trim().Replace(",", ".")
        Dim value As Single
        If Single.TryParse(raw, Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, value) Then Return value
        Return fallback
    End Function
    Private Sub ApplyControl(ctl As Control, theme As Dictionary(Of String, String))
        ' Select Case True runs only the first case whose TypeOf test matches, so a control
        ' derived from an earlier listed type is handled as that type. Controls matching no case,
        ' such as panels, only get the font change and the recursion.
        Select Case True
            Case TypeOf ctl Is DataGridView
                ApplyDgv(CType(ctl, DataGridView), theme)
            Case TypeOf ctl Is TextBox
                ApplyTextBox(CType(ctl, TextBox), theme)
            Case TypeOf ctl Is RichTextBox
                ApplyRichTextBox(CType(ctl, RichTextBox), theme)
            Case TypeOf ctl Is ComboBox
                ApplyComboBox(CType(ctl, ComboBox), theme)
            Case TypeOf ctl Is Button
                ApplyButton(CType(ctl, Button), theme)
            Case TypeOf ctl Is CheckBox
                ApplyCheckBox(CType(ctl, CheckBox), theme)
            Case TypeOf ctl Is RadioButton
                ApplyRadioButton(CType(ctl, RadioButton), theme)
            Case TypeOf ctl Is Label
                ApplyLabel(CType(ctl, Label), theme)
            Case TypeOf ctl Is ListBox
                ApplyListBox(CType(ctl, ListBox), theme)
            Case TypeOf ctl Is CheckedListBox
                ApplyCheckedListBox(CType(ctl, CheckedListBox), theme)
            Case TypeOf ctl Is ToolStrip
                ApplyToolStripRecursive(CType(ctl, ToolStrip), theme)
            Case TypeOf ctl Is PictureBox
                ApplyPictureBox(CType(ctl, PictureBox), theme)
        End Select
    End Sub

#Region "1.DataGridView"
    ''' <summary>
    ''' Reads all eight DGV_* colors up front and sets each group only when its color is present.
    ''' Header visual styles are switched off because otherwise the system theme draws the column
    ''' headers and the header colors set below do not show. The grid settings at the end are
    ''' applied whatever the theme contains.
    ''' </summary>
    Private Sub ApplyDgv(dgv As DataGridView, theme As Dictionary(Of String, String))
        Dim bg = GetColor(theme, "DGV_BG_COLOR")
        Dim fg = GetColor(theme, "DGV_FONT_COLOR")
        Dim altBg = GetColor(theme, "DGV_ALTROW_BG_COLOR")
        Dim selBg = GetColor(theme, "DGV_SELECTION_BG_COLOR")
        Dim selFg = GetColor(theme, "DGV_SELECTION_FONT_COLOR")
        Dim headerBg = GetColor(theme, "DGV_HEADER_BG_COLOR")
        Dim headerFg = GetColor(theme, "DGV_HEADER_FONT_COLOR")
        Dim gridColor = GetColor(theme, "DGV_GRID_COLOR")
        ' Standard-Look neutralisieren
        dgv.EnableHeadersVisualStyles = False
        ' HINTERGRUND DER Cellen
        If bg <> Color.Empty Then
            dgv.BackgroundColor = bg
            ' Cells and row headers share the DGV_BG_COLOR background.
            dgv.DefaultCellStyle.BackColor = bg
            dgv.RowHeadersDefaultCellStyle.BackColor = bg
        End If
        If fg <> Color.Empty Then
            dgv.DefaultCellStyle.ForeColor = fg
            dgv.RowHeadersDefaultCellStyle.ForeColor = fg
        End If
        ' ALTERNATE ROW Color
        If altBg <> Color.Empty Then
            dgv.AlternatingRowsDefaultCellStyle.BackColor = altBg
        End If
        ' HIGHLIGHT COLORS
        If selBg <> Color.Empty Then
            dgv.DefaultCellStyle.SelectionBackColor = selBg
        End If
        If selFg <> Color.Empty Then
            dgv.DefaultCellStyle.SelectionForeColor = selFg
        End If
        ' HEADER COLOR
        If headerBg <> Color.Empty Then
            dgv.ColumnHeadersDefaultCellStyle.BackColor = headerBg
            ' Header selection colors equal the normal header colors, so a selected column's
            ' header looks unchanged.
            dgv.ColumnHeadersDefaultCellStyle.SelectionBackColor = headerBg
        End If
        If headerFg <> Color.Empty Then
            dgv.ColumnHeadersDefaultCellStyle.ForeColor = headerFg
            dgv.ColumnHeadersDefaultCellStyle.SelectionForeColor = headerFg
        End If
        ' ZEilengrößenanzeige
        If bg <> Color.Empty Then
            ' Row headers likewise keep the cell colors when their row is selected; without
            ' DGV_BG_COLOR or DGV_FONT_COLOR they keep their previous selection colors.
            dgv.RowHeadersDefaultCellStyle.SelectionBackColor = bg
        End If
        If fg <> Color.Empty Then
            dgv.RowHeadersDefaultCellStyle.SelectionForeColor = fg
        End If
        If gridColor <> Color.Empty Then
            dgv.GridColor = gridColor
        End If
        ' DGV standard settings:
        dgv.AllowUserToResizeRows = False
        ' Row heights are fixed for the user while column widths stay adjustable; automatic column
        ' sizing and header-height resizing are turned off.
        dgv.AllowUserToResizeColumns = True
        dgv.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        dgv.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        dgv.ColumnHeadersBorderStyle = DataGridViewHeaderBorderStyle.Single
    End Sub
#End Region

#Region "2.TextBox - PictureBox"
    ''' <summary>
    ''' TEXTBOX_FONT_COLOR takes priority over the shared CONTROL_FONT_COLOR; the background comes
    ''' only from CONTROL_BG_COLOR.
    ''' </summary>
    Private Sub ApplyTextBox(tb As TextBox, theme As Dictionary(Of String, String))
        Dim bg = GetColor(theme, "CONTROL_BG_COLOR")
        Dim fg = GetColor(theme, "TEXTBOX_FONT_COLOR")
        If fg = Color.Empty Then
            fg = GetColor(theme, "CONTROL_FONT_COLOR")
        End If
        If bg <> Color.Empty Then tb.BackColor = bg
        If fg <> Color.Empty Then tb.ForeColor = fg
        ' Einzeilige TextBoxen optimieren
        If Not tb.Multiline Then
            ' Single-line boxes are resized to the measured height of a sample with an ascender
            ' and a descender plus 4 pixels, e.g. a measured 15 gives 19. Multiline boxes keep
            ' their designed height.
            Dim textHeight As Integer = TextRenderer.MeasureText("Hg", tb.Font).Height
            tb.Height = textHeight + 4
        End If
    End Sub

    ''' <summary>
    ''' A RichTextBox whose Tag reads msg, in any case and with surrounding spaces, takes
    ''' FORM_BG_COLOR; others use RTB_BG_COLOR. If the chosen key is missing the background stays as
    ''' it was. The font key is spelled RTB_FONTCOLOR, unlike the other *_FONT_COLOR keys, and falls
    ''' back to CONTROL_FONT_COLOR.
    ''' </summary>
    Private Sub ApplyRichTextBox(rtb As RichTextBox, theme As Dictionary(Of String, String))
        Dim isMsgBox As Boolean = (rtb.Tag IsNot Nothing AndAlso rtb.Tag.ToString().Trim().ToLower() = "msg")
        Dim bg As Color
        ' 👉 Wenn als Meldung getaggt → IMMER Formularhintergrund
        Dim formBg = GetColor(theme, "FORM_BG_COLOR")
        If isMsgBox Then
            bg = formBg
        Else
            bg = GetColor(theme, "RTB_BG_COLOR")
        End If
        ' 2️⃣ Schriftfarbe
        Dim fg = GetColor(theme, "RTB_FONTCOLOR")
        If fg = Color.Empty Then
            fg = GetColor(theme, "CONTROL_FONT_COLOR")   ' Fallback
        End If
        If bg <> Color.Empty Then rtb.BackColor = bg
        If fg <> Color.Empty Then rtb.ForeColor = fg
    End Sub
#End Region

#Region "3.Button - CheckBox - Radio - ComboBox"

    ''' <summary>
    ''' Uses only the shared CONTROL_* colors, as do ListBox and CheckedListBox below.
    ''' </summary>
    Private Sub ApplyComboBox(cb As ComboBox, theme As Dictionary(Of String, String))
        Dim bg = GetColor(theme, "CONTROL_BG_COLOR")
        Dim fg = GetColor(theme, "CONTROL_FONT_COLOR")
        If bg <> Color.Empty Then cb.BackColor = bg
        If fg <> Color.Empty Then cb.ForeColor = fg
    End Sub
    ''' <summary>
    ''' Buttons are switched to flat style with a 1-pixel border so the FlatAppearance colors below
    ''' take effect; this happens whether or not the theme has any button colors. Colors resolve
    ''' BUTTON_* first, then CONTROL_*.
    ''' </summary>
    Private Sub ApplyButton(btn As Button, theme As Dictionary(Of String, String))
        btn.UseVisualStyleBackColor = False
        btn.FlatStyle = FlatStyle.Flat
        btn.FlatAppearance.BorderSize = 1

        ' Hintergrund / Vordergrund Fallbacks
        Dim bg = GetColor(theme, "CONTROL_BG_COLOR")
        Dim fg = GetColor(theme, "CONTROL_FONT_COLOR")
        ' Optional: buttonspezifische Farben (falls vorhanden)
        Dim btnBg = GetColor(theme, "BUTTON_BG_COLOR")
        If btnBg <> Color.Empty Then bg = btnBg
        Dim btnFont = GetColor(theme, "BUTTON_FONT_COLOR")
        If btnFont <> Color.Empty Then fg = btnFont

        If bg <> Color.Empty Then btn.BackColor = bg
        If fg <> Color.Empty Then btn.ForeColor = fg

        ' Hover/Down automatisch ableiten
        Dim hover As Color = Color.Empty
        Dim down As Color = Color.Empty
        If bg <> Color.Empty Then
            ' Hover and pressed colors derive from the final background through ControlPaint.Light
            ' with 0.35 and ControlPaint.Dark with 0.2. With no background both stay Empty and the
            ' existing flat colors are kept.
            hover = ControlPaint.Light(bg, 0.35F)
            down = ControlPaint.Dark(bg, 0.2F)
            btn.FlatAppearance.MouseOverBackColor = hover
            btn.FlatAppearance.MouseDownBackColor = down
        End If

        ' Rand
        Dim border = GetColor(theme, "BUTTON_BORDER_COLOR")
        ' Without BUTTON_BORDER_COLOR the border reuses the hover color; if that is Empty too, the
        ' border color is left alone.
        If border = Color.Empty Then
            border = hover ' Hover aus der Theme-Farbe ableiten
        End If
        If border <> Color.Empty Then btn.FlatAppearance.BorderColor = border

    End Sub
    ''' <summary>
    ''' CheckBox and RadioButton get only a font color; their background is not touched.
    ''' </summary>
    Private Sub ApplyCheckBox(chk As CheckBox, theme As Dictionary(Of String, String))
        Dim fg = GetColor(theme, "CONTROL_FONT_COLOR")
        If fg <> Color.Empty Then chk.ForeColor = fg
    End Sub
    Private Sub ApplyRadioButton(radioButton As RadioButton, theme As Dictionary(Of String, String))
        Dim fg = GetColor(theme, "CONTROL_FONT_COLOR")
        If fg <> Color.Empty Then radioButton.ForeColor = fg
    End Sub
#End Region

#Region "4.Label - ListBox"
    ''' <summary>
    ''' A label whose Tag is titel, compared lower-cased but not trimmed, is made 2 larger than its
    ''' current font size. ApplyRecursive has just set that size, so FONTSIZE 9 gives 11.
    ''' </summary>
    Private Sub ApplyLabel(label As Label, theme As Dictionary(Of String, String))
        Dim fg = GetColor(theme, "CONTROL_FONT_COLOR")
        If fg <> Color.Empty Then label.ForeColor = fg
        ' TITEL-Label Schriftgröße
        If label.Tag IsNot Nothing AndAlso label.Tag.ToString().ToLower() = "titel" Then
            Dim oldFont = label.Font
            label.Font = New Font(oldFont.FontFamily, oldFont.Size + 2, oldFont.Style)
        End If
    End Sub
    Private Sub ApplyListBox(lb As ListBox, theme As Dictionary(Of String, String))
        Dim bg = GetColor(theme, "CONTROL_BG_COLOR")
        Dim fg = GetColor(theme, "CONTROL_FONT_COLOR")
        If bg <> Color.Empty Then lb.BackColor = bg
        If fg <> Color.Empty Then lb.ForeColor = fg
    End Sub

    Private Sub ApplyCheckedListBox(clb As CheckedListBox, theme As Dictionary(Of String, String))
        Dim bg = GetColor(theme, "CONTROL_BG_COLOR")
        Dim fg = GetColor(theme, "CONTROL_FONT_COLOR")
        If bg <> Color.Empty Then clb.BackColor = bg
        If fg <> Color.Empty Then clb.ForeColor = fg
    End Sub
#End Region

#Region "5.Menüs komponentenbasiert"
    ''' <summary>
    ''' The main menu strip is themed first, then each component in the form's components container.
    ''' ContextMenuStrip is tested before ToolStrip because a ContextMenuStrip is itself a
    ''' ToolStrip; it receives only its own renderer, while other strips also pass theirs to their
    ''' items' dropdowns. Components of other types are skipped.
    ''' </summary>
    Private Sub ApplyAllMenus(frm As Form, theme As Dictionary(Of String, String))
        ' 1) Haupt-MenuStrip
        If frm.MainMenuStrip IsNot Nothing Then
            ApplyToolStripRecursive(frm.MainMenuStrip, theme)
        End If
        ' 2) Alle anderen Komponenten des Formulars (ContextMenus, Top-Level-ToolStrips)
        For Each comp As Component In GetFormComponents(frm)
            Dim cms = TryCast(comp, ContextMenuStrip)
            If cms IsNot Nothing Then
                ApplyContextMenu(cms, theme)
                Continue For
            End If
            Dim ts = TryCast(comp, ToolStrip)
            If ts IsNot Nothing Then
                ApplyToolStripRecursive(ts, theme)
                Continue For
            End If
        Next
    End Sub
    ' Liest die privaten "components" eines Formulars (falls vorhanden) auch für Runtime-Erstellte Menüs
    Private Function GetFormComponents(frm As Form) As IEnumerable(Of Component)
        ' Reads the non-public instance field named components from the form's runtime type by
        ' reflection; this is the IContainer the Windows Forms designer generates for components
        ' such as context menus. GetField does not return private fields declared on a base form
        ' class. A missing field, a value that is not a container, or any exception gives an empty
        ' sequence.
        Try
            Dim fiComps = frm.GetType().GetField("components", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
            Dim container = TryCast(If(fiComps IsNot Nothing, fiComps.GetValue(frm), Nothing), ComponentModel.IContainer)
            If container Is Nothing Then Return Array.Empty(Of Component)()
            Return container.Components.Cast(Of Component)().ToArray()
        Catch
            Return Array.Empty(Of Component)()
        End Try
    End Function
    ''' <summary>
    ''' Each call builds a new renderer from the current MENU_* keys. A menu reached both from a
    ''' control and from the components container simply gets a fresh renderer the second time.
    ''' </summary>
    Private Sub ApplyContextMenu(cm As ContextMenuStrip, theme As Dictionary(Of String, String))
        Dim renderer = CreateMenuRenderer(theme)
        cm.RenderMode = ToolStripRenderMode.ManagerRenderMode
        cm.Renderer = renderer
    End Sub
    Private Sub ApplyToolStrip(ts As ToolStrip, theme As Dictionary(Of String, String))
        Dim renderer = CreateMenuRenderer(theme)
        ts.RenderMode = ToolStripRenderMode.ManagerRenderMode
        ts.Renderer = renderer
    End Sub
    ''' <summary>
    ''' The strip's renderer instance is then shared by the dropdowns of its direct items. The loop
    ''' does not descend into items inside those dropdowns.
    ''' </summary>
    Private Sub ApplyToolStripRecursive(ts As ToolStrip, theme As Dictionary(Of String, String))
        ' 1) Selbst färben
        ApplyToolStrip(ts, theme)
        ' 2) Alle Dropdowns färben
        For Each item As ToolStripItem In ts.Items
            Dim ddi = TryCast(item, ToolStripDropDownItem)
            If ddi IsNot Nothing AndAlso ddi.DropDown IsNot Nothing Then
                ddi.DropDown.RenderMode = ToolStripRenderMode.ManagerRenderMode
                ddi.DropDown.Renderer = ts.Renderer
            End If
        Next
    End Sub
#End Region

#Region "6. PictureBox mit IMPORT PngColor"
    ''' <summary>
    ''' Tints only when an image is present and PNG_COLOR is non-blank; the image is replaced by the
    ''' new bitmap TintPng returns.
    ''' </summary>
    Private Sub ApplyPictureBox(pb As PictureBox, theme As Dictionary(Of String, String))
        If pb.Image Is Nothing Then Exit Sub
        If Not theme.ContainsKey("PNG_COLOR") Then Exit Sub
        Dim tintHex = theme("PNG_COLOR")
        If String.IsNullOrWhiteSpace(tintHex) Then Exit Sub
        pb.Image = TintPng(pb.Image, tintHex)
    End Sub
    ''' <summary>
    ''' Copies the image to a bitmap and rebuilds it pixel by pixel: each pixel keeps its alpha and
    ''' takes the tint's red, green and blue. A pixel (A 128, R 10, G 20, B 30) with tint #FF0000
    ''' becomes (128, 255, 0, 0), and fully transparent pixels stay transparent. An unparsable tint
    ''' returns an untinted copy. The temporary copy is disposed, and the caller owns the result.
    ''' </summary>
    Private Function TintPng(img As Image, tintHex As String) As Bitmap
        Dim tint = HexToColor(tintHex)
        If tint = Color.Empty Then Return New Bitmap(img)
        Dim source As New Bitmap(img)
        Dim result As New Bitmap(source.Width, source.Height)
        For y = 0 To source.Height - 1
            For x = 0 To source.Width - 1
                Dim p = source.GetPixel(x, y)
                If p.A = 0 Then
                    result.SetPixel(x, y, Color.Transparent)
                Else
                    result.SetPixel(x, y, Color.FromArgb(p.A, tint.R, tint.G, tint.B))
                End If
            Next
        Next
        source.Dispose()
        Return result
    End Function
#End Region

#Region "COLOR CONVERSION"
    ''' <summary>
    ''' Missing MENU_* keys reach the renderer as Color.Empty.
    ''' </summary>
    Private Function CreateMenuRenderer(theme As Dictionary(Of String, String)) As ToolStripRenderer
        Dim bg = GetColor(theme, "MENU_BG_COLOR")
        Dim fg = GetColor(theme, "MENU_FONT_COLOR")
        Dim selBg = GetColor(theme, "MENU_SELECTION_BG_COLOR")
        Dim selFg = GetColor(theme, "MENU_SELECTION_FONT_COLOR")
        Dim borderColor = GetColor(theme, "MENU_BORDER_COLOR")
        Dim sepColor = GetColor(theme, "MENU_SEPARATOR_COLOR")
        Return New ThemeToolStripRenderer(bg, fg, selBg, selFg, borderColor, sepColor)
    End Function
    ' Renderer-Klasse
    Public Class ThemeToolStripRenderer
        Inherits ToolStripProfessionalRenderer
        ''' <summary>
        ''' The six colors are fixed per renderer; changing the theme requires building a new
        ''' renderer.
        ''' </summary>
        Private ReadOnly _bg As Color, _fg As Color, _selBg As Color, _selFg As Color, _border As Color, _sep As Color
        Public Sub New(bg As Color, fg As Color, selBg As Color, selFg As Color, border As Color, sep As Color)
            ' The base class draws everything not overridden below with this default table, and
            ' also draws the backgrounds when their color is Empty.
            MyBase.New(New ProfessionalColorTable()) ' Table egal; wir zeichnen selbst
            _bg = bg : _fg = fg : _selBg = selBg : _selFg = selFg : _border = border : _sep = sep
        End Sub

        Protected Overrides Sub OnRenderToolStripBackground(e As ToolStripRenderEventArgs)
            ' A missing menu key arrives as Color.Empty, whose alpha is 0. The professional
            ' renderer then paints the background, here and for the menu items below.
            If _bg = Color.Empty Then MyBase.OnRenderToolStripBackground(e) : Return
            ' Hintergrund anders setzen
            Using b As New SolidBrush(_bg)
                e.Graphics.FillRectangle(b, e.AffectedBounds)
            End Using
        End Sub

        ''' <summary>
        ''' Bounds start at the origin and use the item's size because item painting happens in the
        ''' item's own coordinates. A selected or pressed item takes the selection color, and an
        ''' Empty fill hands painting back to the base class.
        ''' </summary>
        Protected Overrides Sub OnRenderMenuItemBackground(e As ToolStripItemRenderEventArgs)
            ' Hintergrund anders setzen
            Dim bounds = New Rectangle(Point.Empty, e.Item.Size)
            Dim fill = If(e.Item.Selected OrElse e.Item.Pressed, _selBg, _bg)
            If fill = Color.Empty Then MyBase.OnRenderMenuItemBackground(e) : Return
            Using b As New SolidBrush(fill)
                e.Graphics.FillRectangle(b, bounds)
            End Using
        End Sub
        ''' <summary>
        ''' Text color follows the same selected-or-pressed switch; the base class then draws the
        ''' text in that color.
        ''' </summary>
        Protected Overrides Sub OnRenderItemText(e As ToolStripItemTextRenderEventArgs)
            e.TextColor = If(e.Item.Selected OrElse e.Item.Pressed, _selFg, _fg)
            MyBase.OnRenderItemText(e)
        End Sub

        ''' <summary>
        ''' Draws one line at half the item height using integer division, e.g. height 7 gives y 3,
        ''' running from x 2 to the item width minus 4.
        ''' </summary>
        Protected Overrides Sub OnRenderSeparator(e As ToolStripSeparatorRenderEventArgs)
            ' Einfache horizontale Linie
            Dim y = e.Item.Height \ 2
            Using p As New Pen(_sep)
                e.Graphics.DrawLine(p, 2, y, e.Item.Width - 4, y)
            End Using
        End Sub
        ''' <summary>
        ''' The rectangle is one pixel smaller than the strip because DrawRectangle with a 1-pixel
        ''' pen covers width plus one pixels; this keeps the right and bottom edges visible.
        ''' </summary>
        Protected Overrides Sub OnRenderToolStripBorder(e As ToolStripRenderEventArgs)
            Using p As New Pen(_border)
                Dim r = New Rectangle(0, 0, e.ToolStrip.Width - 1, e.ToolStrip.Height - 1)
                e.Graphics.DrawRectangle(p, r)
            End Using
        End Sub
    End Class
    ''' <summary>
    ''' A null theme and a missing key both give Color.Empty, which callers treat as "not set".
    ''' </summary>
    Private Function GetColor(theme As Dictionary(Of String, String), key As String) As Color
        If theme Is Nothing Then Return Color.Empty
        If Not theme.ContainsKey(key) Then Return Color.Empty
        Return HexToColor(theme(key))
    End Function
    ''' <summary>
    ''' Accepts exactly six hex digits with an optional leading #, e.g. #1E90FF gives R 30, G 144, B
    ''' 255 at full alpha. Other lengths such as #FFF are rejected. Non-hex digits make Convert
    ''' throw, which the Catch turns into Color.Empty. A color from FromArgb never equals
    ''' Color.Empty, so 000000 is a real black.
    ''' </summary>
    Private Function HexToColor(hex As String) As Color
        If String.IsNullOrWhiteSpace(hex) Then Return Color.Empty
        hex = hex.Trim()
        If hex.StartsWith("#") Then hex = hex.Substring(1)
        If hex.Length <> 6 Then Return Color.Empty
        Try
            Dim r = Convert.ToInt32(hex.Substring(0, 2), 16)
            Dim g = Convert.ToInt32(hex.Substring(2, 2), 16)
            Dim b = Convert.ToInt32(hex.Substring(4, 2), 16)
            Return Color.FromArgb(r, g, b)
        Catch
            Return Color.Empty
        End Try
    End Function
#End Region
End Module
