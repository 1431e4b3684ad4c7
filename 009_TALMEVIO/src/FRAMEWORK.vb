' Shows message boxes, context menus and check-list dialogs for a host script engine that calls
' ExecuteClass with a command name, a parameter array and a variable-store object, and also writes
' INI values. Commands talk to each other only through "MCFORM.*" keys in that store. FORMS_COLORS
' saves colour strings that the message and menu displays later parse. FORMS_MENU_ADD and
' FORMS_LIST_ADD append numbered entries and raise a count. The matching SHOW command reads the
' entries, writes a result key and resets the count to zero, so ADD calls must come before SHOW
' and each SHOW starts a new list.
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports System.Windows.Forms.ToolStripItemClickedEventArgs
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO

''' <summary>
''' The three GUID constants below give the class, its dispatch interface and its event interface
''' their COM identities, so script hosts can create it by registration.
''' </summary>
<ComClass(FRAMEWORK.ClassId, FRAMEWORK.InterfaceId, FRAMEWORK.EventsId)>
Public Class FRAMEWORK

    Private Const CUSTOM_MESSAGE As Integer = &H400 '-> A Value between 1024 through 32767.

    ''' <summary>
    ''' Backing store for InitPath; nothing else in this class reads it.
    ''' </summary>
    Private MCAppPath As String
    Private APIKEYSTR As String
    'Titel und Nachricht
    Public APIDLGBackcolor As String
    ''' <summary>
    ''' Raw colour text last read from the store; each message or menu display overwrites these
    ''' before parsing them into the shared dialog colour variables.
    ''' </summary>
    Public APIDLGFrameBackcolor As String
    Public APIDLGTitelColor As String
    Public APIDLGTExtColor As String
    Public APIDLGButtonColor As String
    ''' <summary>
    ''' Carries the clicked menu item's Tag from ContextMenu_ItemClicked back to the waiting
    ''' FORMS_MENU_SHOW loop.
    ''' </summary>
    Private MENURESULT As String
    Private ProcessMaxValue As Integer
    Private OPENPROZ As Boolean
    Dim PFRM As New DLGProcessFRM
    Private ErgebnissSTR As String

    ' GUIDs für COM-Komponenten, Änderungen zur Bestätigung eigener Schnittstellen verwenden
    Public Const ClassId As String = "3afc420b-7ed3-43dd-96d6-66943416ca1f"
    Public Const InterfaceId As String = "8b842621-038e-4d03-9b4e-2cbcb7041ae5"
    Public Const EventsId As String = "52f7e0fa-21be-4ba4-9043-dc111f9bf68b"

    <DispId(1)> Public Property InitPath As String
        Get
            Return MCAppPath
        End Get
        Set(value As String)
            MCAppPath = value
        End Set
    End Property
    ''' <summary>
    ''' Dispatches on the upper-cased command, so "forms_menu_show" and "FORMS_MENU_SHOW" behave the
    ''' same; an unknown command matches no case and does nothing. Any exception that is not caught
    ''' inside a case, such as a ParamList with too few entries, reaches the outer handler. That
    ''' handler shows ErrorAktion, which only the list display sets.
    ''' </summary>
    <DispId(2)> Public Function ExecuteClass(ByRef ScriptCommand As String, ByRef ParamList() As String, ByRef MCVarObj As Object) As String
        Dim ErrorAktion As String
        Try
            Select Case ScriptCommand.ToUpper
                Case "FORMS_MESSAGE"
                    Dim MCMessage As New DLGMessage
                    ' An empty store value leaves the earlier dialog colour in place. Any other
                    ' value is parsed by ColorTranslator.FromHtml, so "#28282B" or a colour name
                    ' such as "Red" both work. An unparsable string throws into the outer handler,
                    ' and the dialog is not shown.
                    APIDLGBackcolor = MCVarObj.value("MCFORM.BACKCOLOR")
                    If APIDLGBackcolor <> "" Then
                        DLGBackcolor = ColorTranslator.FromHtml(APIDLGBackcolor)
                    End If

                    APIDLGFrameBackcolor = MCVarObj.value("MCFORM.FRAMEBACKCOLOR")
                    If APIDLGFrameBackcolor <> "" Then
                        DLGFrameBackcolor = ColorTranslator.FromHtml(APIDLGFrameBackcolor)
                    End If

                    APIDLGTitelColor = MCVarObj.value("MCFORM.TITELCOLOR")
                    If APIDLGTitelColor <> "" Then
                        DLGTitelColor = ColorTranslator.FromHtml(APIDLGTitelColor)
                    End If

                    APIDLGTExtColor = MCVarObj.value("MCFORM.TEXTCOLOR")
                    If APIDLGTExtColor <> "" Then
                        DLGTExtColor = ColorTranslator.FromHtml(APIDLGTExtColor)
                    End If

                    APIDLGButtonColor = MCVarObj.value("MCFORM.BUTTONBACKCOLOR")
                    If APIDLGButtonColor <> "" Then
                        DLGButtonColor = ColorTranslator.FromHtml(APIDLGButtonColor)
                    End If

                    ' ParamList(0) is the title, (1) the text, and (2) set to exactly "1" centres
                    ' the text; all three entries must exist.
                    MCMessage.TITLE.Text = ParamList(0)
                    MCMessage.RTFTEXT.Text = ParamList(1)
                    MCMessage.RTFTEXT.ScrollBars = RichTextBoxScrollBars.Vertical
                    If ParamList(2) = "1" Then
                        MCMessage.CenterTextInRichTextBox()
                    End If
                    ' ShowDialog blocks until the user closes the form, and only then is it
                    ' disposed.
                    MCMessage.ShowDialog()
                    MCMessage.Dispose()

                Case "FORMS_COLORS"
                    ' The strings are stored unchecked; a bad colour only fails later, when a
                    ' display command parses it.
                    MCVarObj.Value("MCFORM.BACKCOLOR") = ParamList(0)
                    MCVarObj.Value("MCFORM.FRAMEBACKCOLOR") = ParamList(1)
                    MCVarObj.Value("MCFORM.TITELCOLOR") = ParamList(2)
                    MCVarObj.Value("MCFORM.TEXTCOLOR") = ParamList(3)
                    MCVarObj.Value("MCFORM.BUTTONBACKCOLOR") = ParamList(4)

                Case "FORMS_MENU_ADD"
                    ' A missing or empty count gives Val 0, so the first add uses index 1. Trim is
                    ' needed because Str pads positive numbers with a space: Str(3) is " 3", and
                    ' the keys become "MCFORM.MENU_CAPTION3" and so on.
                    Dim menu_count As Integer = Val(MCVarObj.Value("MCFORM.MENU_COUNT"))
                    menu_count += 1
                    MCVarObj.Value("MCFORM.MENU_CAPTION" & Trim(Str(menu_count))) = ParamList(0)
                    MCVarObj.Value("MCFORM.MENU_VALUE" & Trim(Str(menu_count))) = ParamList(1)
                    MCVarObj.Value("MCFORM.MENU_ICON" & Trim(Str(menu_count))) = ParamList(2)
                    MCVarObj.Value("MCFORM.MENU_COUNT") = Trim(Str(menu_count))

                Case "FORMS_MENU_SHOW"
                    Try
                        'Anzahl Items in Liste ermitteln menu_count
                        Dim menu_count As Integer = Val(MCVarObj.Value("MCFORM.MENU_COUNT"))
                        Dim Icon As String
                        ' With a count of 0, no menu appears and MENU_RESULT keeps its previous
                        ' value.
                        If menu_count > 0 Then
                            Dim menu As New ContextMenuStrip
                            ' Unlike FORMS_MESSAGE, an empty colour here falls back to a fixed
                            ' default instead of keeping the previous colour.
                            APIDLGBackcolor = MCVarObj.value("MCFORM.BACKCOLOR") 'alle Dialoge sollen die gleichen Farben verwenden
                            If APIDLGBackcolor <> "" Then
                                DLGBackcolor = ColorTranslator.FromHtml(APIDLGBackcolor)
                            Else
                                DLGBackcolor = Color.FromArgb(40, 40, 43)
                            End If
                            APIDLGTExtColor = MCVarObj.value("MCFORM.TEXTCOLOR")  'alle Dialoge sollen die gleichen Farben verwenden
                            If APIDLGTExtColor <> "" Then
                                DLGTExtColor = ColorTranslator.FromHtml(APIDLGTExtColor)
                            Else
                                DLGTExtColor = Color.LightGray
                            End If
                            menu.RenderMode = ToolStripRenderMode.System
                            menu.BackColor = DLGBackcolor
                            menu.ForeColor = DLGTExtColor
                            Dim iconNEW As Integer
                            Dim ItemName As String
                            For i = 1 To menu_count
                                ItemName = ""
                                ItemName = MCVarObj.Value("MCFORM.MENU_CAPTION" & Trim(Str(i))).ToString
                                Icon = MCVarObj.Value("MCFORM.MENU_ICON" & Trim(Str(i))).ToString
                                ' A numeric icon string picks a built-in resource. Any non-numeric
                                ' string becomes 999 and is treated as an image file path. For
                                ' example "3" gives resource _3, "0" gives no image, and "30"
                                ' falls to Case Else and gets _6. An empty string is not numeric,
                                ' so it maps to 999 and then fails the file check.
                                If IsNumeric(Icon) Then
                                    iconNEW = Val(Icon)
                                Else
                                    iconNEW = 999
                                End If
                                ' A caption of "-" produces a separator; that entry's value and
                                ' icon are ignored.
                                If ItemName = "-" Then
                                    Dim separatorItem As New System.Windows.Forms.ToolStripSeparator()
                                    menu.Items.Add(separatorItem)
                                Else
                                    Dim item As New ToolStripMenuItem(ItemName)
                                    ' The Tag is what the click handler copies into MENURESULT, so
                                    ' it becomes the menu's result.
                                    item.Tag = MCVarObj.Value("MCFORM.MENU_VALUE" & Trim(Str(i)))
                                    Select Case iconNEW
                                        Case 1
                                            item.Image = My.Resources._1
                                        Case 2
                                            item.Image = My.Resources._2
                                        Case 3
                                            item.Image = My.Resources._3
                                        Case 4
                                            item.Image = My.Resources._4
                                        Case 5
                                            item.Image = My.Resources._5
                                        Case 6
                                            item.Image = My.Resources._6
                                        Case 7
                                            item.Image = My.Resources._7
                                        Case 8
                                            item.Image = My.Resources._8
                                        Case 9
                                            item.Image = My.Resources._9
                                        Case 10
                                            item.Image = My.Resources._10
                                        Case 11
                                            item.Image = My.Resources._11
                                        Case 12
                                            item.Image = My.Resources._12
                                        Case 13
                                            item.Image = My.Resources._13
                                        Case 14
                                            item.Image = My.Resources._14
                                        Case 15
                                            item.Image = My.Resources.DISK
                                        Case 16
                                            item.Image = My.Resources.CheckNo
                                        Case 17
                                            item.Image = My.Resources.CheckYes
                                        Case 18
                                            item.Image = My.Resources.Folder
                                        Case 19
                                            item.Image = My.Resources.FormsBL
                                        Case 20
                                            item.Image = My.Resources.FormsList
                                        Case 21
                                            item.Image = My.Resources.FormsListBL
                                        Case 22
                                            item.Image = My.Resources.key32
                                        Case 23
                                            item.Image = My.Resources.KIMINI
                                        Case 24
                                            item.Image = My.Resources.Refresh
                                        Case 25
                                            item.Image = My.Resources.Labor
                                        Case 999
                                            ' Re-reads the same MENU_ICON key as Icon; loading
                                            ' happens only when the file exists, otherwise the
                                            ' item has no image.
                                            Dim iconPatch As String = MCVarObj.Value("MCFORM.MENU_ICON" & Trim(Str(i)).ToString)
                                            If My.Computer.FileSystem.FileExists(iconPatch) Then
                                                ' The menu keeps a clone, while the Using block
                                                ' disposes the instance loaded from the file.
                                                Using iconImage As Image = Image.FromFile(iconPatch)
                                                    ' Das Bild in das Icon des Menüeintrags laden
                                                    item.Image = CType(iconImage.Clone(), Image)
                                                End Using
                                            End If
                                        Case 0

                                        Case Else
                                            item.Image = My.Resources._6
                                    End Select

                                    menu.Items.Add(item)
                                End If
                            Next
                            ' Ereignis für Klick auf Kontextmenüeinträge abonnieren
                            AddHandler menu.ItemClicked, AddressOf ContextMenu_ItemClicked
                            Dim xPos As Integer
                            Dim yPos As Integer
                            ' A ParamList(0) of 0 or non-numeric text opens the menu at the mouse;
                            ' any other number centres it on the primary screen.
                            If Val(ParamList(0)) = 0 Then 'Default = (0) Mausposition
                                menu.Show(Cursor.Position.X, Cursor.Position.Y)
                            Else 'Parameter (1) Mittig
                                ' Bildschirmauflösung ermitteln und Werte entsprechend ändern

                                Dim screenWidth As Integer = Screen.PrimaryScreen.Bounds.Width
                                Dim screenHeight As Integer = Screen.PrimaryScreen.Bounds.Height

                                ' The division yields a Double that is rounded into an Integer, so
                                ' a 1920x1080 screen gives the point 960,540.
                                xPos = screenWidth / 2
                                yPos = screenHeight / 2

                                ' Kontextmenü mittig anzeigen
                                menu.Show(New Point(xPos, yPos))

                                ' Größe des Kontextmenüs abrufen
                                Dim menuWidth As Integer = menu.Size.Width
                                Dim menuHeight As Integer = menu.Size.Height

                                ' Kontextmenü ausblenden
                                menu.Hide()
                                menu.Show(New Point(xPos - menuWidth / 2, yPos - menuHeight / 2))

                            End If
                            ' Cleared before waiting, so a menu dismissed without a click reports
                            ' an empty result.
                            MENURESULT = ""
                            ' DoEvents keeps messages flowing so the click can reach
                            ' ContextMenu_ItemClicked. The loop exits once the menu closes,
                            ' whether by a click or by a dismissal.
                            While menu.Visible = True 'Warten bis Menü sich Schließt
                                System.Windows.Forms.Application.DoEvents()
                            End While
                            'Ergbnis in ContextMenu_ItemClicked gefunden
                            MCVarObj.Value("MCFORM.MENU_RESULT") = MENURESULT
                            ' Resetting the count makes the next FORMS_MENU_ADD start again at
                            ' index 1, overwriting the old caption keys.
                            MCVarObj.Value("MCFORM.MENU_COUNT") = "0"
                            menu.Dispose()
                        End If
                    Catch ex As Exception

                    End Try

                Case "FORMS_LIST_ADD"
                    ' Same numbering scheme as the menu: Val of a missing count is 0, and
                    ' Trim(Str(n)) builds keys such as "MCFORM.LIST_ITEM1".
                    Dim list_count As Integer = Val(MCVarObj.Value("MCFORM.LIST_COUNT"))
                    list_count += 1
                    MCVarObj.Value("MCFORM.LIST_ITEM" & Trim(Str(list_count))) = ParamList(0)
                    ' Every ';' and '=' is removed from the value, so "a=b;c" is stored as "abc".
                    ParamList(1) = Replace(ParamList(1), ";", "")
                    ParamList(1) = Replace(ParamList(1), "=", "")
                    MCVarObj.Value("MCFORM.LIST_VALUE" & Trim(Str(list_count))) = ParamList(1)
                    ' Empty gives "0" and a positive number gives "1"; otherwise CBool decides.
                    ' "-1" and "True" give "1", while "0" and "False" give "0". Text such as "yes"
                    ' makes CBool throw, and the outer handler runs after the item keys are
                    ' written but before LIST_COUNT is raised.
                    If ParamList(2) <> "" Then
                        If Val(ParamList(2)) > 0 Then
                            MCVarObj.Value("MCFORM.LIST_SELECTED" & Trim(Str(list_count))) = "1"
                        Else
                            If CBool(ParamList(2)) = True Then
                                MCVarObj.Value("MCFORM.LIST_SELECTED" & Trim(Str(list_count))) = "1"
                            Else
                                MCVarObj.Value("MCFORM.LIST_SELECTED" & Trim(Str(list_count))) = "0"
                            End If
                        End If
                    Else
                        MCVarObj.Value("MCFORM.LIST_SELECTED" & Trim(Str(list_count))) = "0"
                    End If
                    ' The count is written last, so SHOW only sees items whose keys are complete.
                    MCVarObj.Value("MCFORM.LIST_COUNT") = Trim(Str(list_count))

                Case "FORMS_LIST_SHOW"

                    ' Liste, um Tupel zu speichern
                    Dim collection As New ArrayList()
                    Dim FRMCHKLIST As New DLGCheckList
                    'Anzahl Items in Liste list_count
                    Dim list_count As Integer = MCVarObj.Value("MCFORM.LIST_COUNT")
                    Dim ItemText As String
                    Dim ItemText2 As String
                    ' fillingList is held True while the tuples are built and set False before the
                    ' dialog is configured.
                    FRMCHKLIST.fillingList = True

                    ErrorAktion = "Tuple.Create"
                    ' Hier erstellen Sie die Tupel und fügen sie zur Liste hinzu
                    For i = 1 To list_count
                        ItemText = ""
                        ItemText = MCVarObj.Value("MCFORM.LIST_ITEM" & Trim(Str(i))).ToString
                        ItemText2 = ""
                        ItemText2 = MCVarObj.Value("MCFORM.LIST_VALUE" & Trim(Str(i))).ToString
                        ' An item starts checked when its SELECTED value has a non-zero Val.
                        Dim checked As Boolean = If(Val(MCVarObj.Value("MCFORM.LIST_SELECTED" & Trim(Str(i))).ToString) <> 0, True, False)
                        Try
                            collection.Add(Tuple.Create(ItemText, ItemText2, checked))
                        Catch ex As Exception
                            MsgBox("Fehler beim erstellen der List of Tuple")
                        End Try
                    Next
                    ErrorAktion = "tupelList As List"
                    ' Copies the untyped ArrayList into a typed list; collection itself keeps
                    ' insertion order.
                    Dim tupelList As List(Of Tuple(Of String, String, Boolean)) = collection.Cast(Of Tuple(Of String, String, Boolean)).ToList()

                    ' Jetzt können Sie eine LINQ-Abfrage verwenden, um die Daten zu sortieren
                    Try
                        ErrorAktion = "tupelList.order"
                        ' Sorts by display text, so list-box positions match the sorted list, not
                        ' the order items were added.
                        tupelList = tupelList.OrderBy(Function(item) item.Item1).ToList()
                    Catch ex As Exception
                        MsgBox("Fehler beim befüllen der List of Tuple")
                    End Try

                    ErrorAktion = "FRMCHKLIST.fillingList"
                    FRMCHKLIST.fillingList = False
                    ' Sie können nun auf die sortierten Daten zugreifen
                    FRMCHKLIST.TITLE.Text = ParamList(0)
                    ' Val makes a missing or non-numeric limit 0.
                    FRMCHKLIST.MaxChecked = Val(ParamList(1))
                    ' ParamList(2) of 0 places the dialog's top-left corner at the mouse; any
                    ' other number centres it.
                    If Val(ParamList(2)) = 0 Then 'Default = (0) Mausposition
                        FRMCHKLIST.StartPosition = FormStartPosition.Manual
                        FRMCHKLIST.Left = Cursor.Position.X
                        FRMCHKLIST.Top = Cursor.Position.Y
                    Else 'Parameter (1) Mittig
                        FRMCHKLIST.StartPosition = FormStartPosition.CenterScreen
                    End If
                    ErrorAktion = "For Each item As Tuple"
                    Try
                        For Each item As Tuple(Of String, String, Boolean) In tupelList
                            ' Each caption is added with its stored checked state, in sorted
                            ' order.
                            FRMCHKLIST.CheckedListBox1.Items.Add(item.Item1, item.Item3)
                        Next
                    Catch ex As Exception
                        MsgBox("Fehler beim befüllen der CheckedList of Tuple")
                    End Try
                    FRMCHKLIST.ShowDialog()  'Dialog anzeigen
                    ' ReturnValue, read after the dialog closes, holds sorted-list positions:
                    ' several separated by ';', or a single one. For "0;2", LIST_RESULT1 gets the
                    ' first sorted caption and LIST_RESULT2 the third.
                    If InStr(ReturnValue, ";") <> 0 Then
                        Dim ArrValue() As String
                        ArrValue = Split(ReturnValue, ";")
                        Dim result_count As Integer
                        For sa = 0 To ArrValue.Count - 1
                            Try
                                ' The position indexes tupelList. IndexOf then finds the equal
                                ' tuple in collection by Tuple's value equality, and its caption
                                ' is taken.
                                Dim item As Tuple(Of String, String, Boolean) = tupelList(Val(ArrValue(sa)))
                                Dim gefundenerIndex As Integer = collection.IndexOf(item)
                                ' Zugriff auf das gefundene Tupel
                                Dim gefundenesTupel As Tuple(Of String, String, Boolean) = CType(collection(gefundenerIndex), Tuple(Of String, String, Boolean))

                                ' Hier können Sie mit dem gefundenen Tupel arbeiten
                                result_count += 1

                                ' result_count only rises for parts whose lookup succeeded, so
                                ' numbered results stay consecutive.
                                MCVarObj.Value("MCFORM.LIST_RESULT" & result_count.ToString) = ""
                                MCVarObj.Value("MCFORM.LIST_RESULT" & result_count.ToString) = gefundenesTupel.Item1
                            Catch ex As Exception
                                MsgBox("Fehler in ExecuteClass / Tuple: " & Err.Description)
                            End Try
                        Next
                        ' The reported count is the number of split parts, including any whose
                        ' lookup failed and wrote no key.
                        MCVarObj.Value("MCFORM.LIST_RESULT_COUNT") = ArrValue.Count.ToString
                    Else
                        ' An empty ReturnValue reports zero results; otherwise the single position
                        ' is resolved the same way as above.
                        If ReturnValue <> "" Then
                            MCVarObj.Value("MCFORM.LIST_RESULT_COUNT") = "1"
                            Dim item As Tuple(Of String, String, Boolean) = tupelList(Val(ReturnValue))
                            Dim gefundenerIndex As Integer = collection.IndexOf(item)
                            Dim gefundenesTupel As Tuple(Of String, String, Boolean) = CType(collection(gefundenerIndex), Tuple(Of String, String, Boolean))
                            MCVarObj.Value("MCFORM.LIST_RESULT1") = gefundenesTupel.Item1.ToString
                        Else
                            MCVarObj.Value("MCFORM.LIST_RESULT_COUNT") = "0"
                        End If
                    End If
                    ' Resetting LIST_COUNT lets the next FORMS_LIST_ADD start again at index 1.
                    MCVarObj.Value("MCFORM.LIST_COUNT") = "0"
                    FRMCHKLIST.Dispose()

            End Select
        Catch ex As Exception
            MsgBox("Fehler in ExecuteClass(" & ErrorAktion & "): " & Err.Description)
        End Try
    End Function
    ''' <summary>
    ''' Writes one key through the Win32 WritePrivateProfileString, which returns non-zero on
    ''' success; that is turned into True here.
    ''' </summary>
    <DispId(3)> Public Function SaveIni(ByVal iniFilePath As String, ByVal section As String, ByVal key As String, ByVal value As String) As Boolean
        ' API-Funktion aufrufen, um den Wert in der INI-Datei zu speichern
        Dim result As Integer = WritePrivateProfileString(section, key, value, iniFilePath)

        Return Not result = 0
    End Function

    ' Ereignis beim Klick auf einen Eintrag des Kontextmenüs
    Private Sub ContextMenu_ItemClicked(sender As Object, e As ToolStripItemClickedEventArgs)


        ' Hier können Sie auf das angeklickte Menüelement zugreifen
        Dim clickedItem As ToolStripMenuItem = e.ClickedItem
        ' The Tag set when the menu was built becomes the menu result that FORMS_MENU_SHOW stores
        ' once the menu has closed.
        MENURESULT = clickedItem.Tag
    End Sub
End Class
