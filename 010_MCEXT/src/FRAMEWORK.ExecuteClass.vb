' Turns a script command name and an array of text parameters into a call on one FRAMEWORK helper,
' and returns that helper's result as a string. ExecuteClass matches the command
' case-insensitively and reads positional parameters, giving many of them per-command defaults. It
' converts them to numbers, dates or flags and then calls the helper that shows a dialog, works on
' files, INI sections or XML, uses the clipboard or does date calculations. ExecuteClass keeps no
' state of its own between calls, and only the two INI section readers write into MCVarObj. An
' exception that reaches the outer handler, or an unknown command, makes the function return
' Nothing instead of a string.
Imports System.Drawing
Imports System.Text
Imports System.Windows.Forms

Partial Class FRAMEWORK

    ''' <summary>
    ''' ScriptCommand chooses the case, and ParamList holds the positional arguments as strings with
    ''' index 0 first. None of the three ByRef arguments is reassigned here; MCVarObj changes only
    ''' through values written into its Value. If ScriptCommand or ParamList is Nothing, the first
    ''' access to it throws inside the Try, so the call yields Nothing.
    ''' </summary>
    Public Function ExecuteClass(ByRef ScriptCommand As String,
                                         ByRef ParamList() As String,
                                         ByRef MCVarObj As Object) As String

        ' --------------------------------------------------------------------------
        Try
            ' --------------------------------------------------------------------------
            ' Funktions-Init
            Dim retString As String = ""
            ' The list starts empty, so when getOrderDays or getAmbOrderDaysXML fails inside its
            ' own Try, the joining loop still runs over an empty list and the command returns an
            ' empty string.
            Dim retList As List(Of myList) = New List(Of myList)
            ' ToUpper uses the current culture, so "outlook", "Outlook" and "OUTLOOK" all reach
            ' the same case. A command with no matching case falls through to Case Else.
            Select Case ScriptCommand.ToUpper

                ' The optional parameters here and in the dialog cases share one pattern: an index
                ' past the end of the array gives the default instead of an exception. A script
                ' may therefore pass fewer arguments, for example only a recipient.
                Case "OUTLOOK"
                    ' --------------------------------------------------------------------------------------
                    Dim pTo As String = If(ParamList.Length > 0, ParamList(0), "")
                    Dim pSubject As String = If(ParamList.Length > 1, ParamList(1), "")
                    Dim pBody As String = If(ParamList.Length > 2, ParamList(2), "")
                    Dim pAttachments As String = If(ParamList.Length > 3, ParamList(3), "")
                    ' Recipient, subject, body and attachments reach OUTLOOK_MAIL as raw strings,
                    ' and its return value is the command's result without change.
                    Return OUTLOOK_MAIL(pTo, pSubject, pBody, pAttachments)
                    ' --------------------------------------------------------------------------------------


                Case "DLGCOMBO"
                    ' --------------------------------------------------------------------------------------
                    Dim pTitle As String = If(ParamList.Length > 0, ParamList(0), "")
                    Dim pText As String = If(ParamList.Length > 1, ParamList(1), "")
                    Dim pItems As String = If(ParamList.Length > 2, ParamList(2), "")
                    ' A flag counts as set only when its trimmed, lowercased text is one of the
                    ' five listed words. "  Yes " becomes "yes" and gives True, while "wahr" or
                    ' "2" gives False. A missing index gives False because AndAlso skips the index
                    ' access.
                    Dim pSorted As Boolean = (ParamList.Length > 3 AndAlso
                                                   {"1", "true", "ja", "yes", "y"}.Contains(ParamList(3).Trim().ToLower()))
                    ' IsNumeric decides whether the text is used at all, and Val then reads the
                    ' number from the start of the text. "800" gives 800 and "abc" gives 0. CInt
                    ' rounds the Double that Val returns half to even.
                    Dim pFormWidth As Integer = If(ParamList.Length > 4 AndAlso IsNumeric(ParamList(4)), CInt(Val(ParamList(4))), 0)
                    Dim pFormHeight As Integer = If(ParamList.Length > 5 AndAlso IsNumeric(ParamList(5)), CInt(Val(ParamList(5))), 0)
                    ' Theme file path and mode pass through without change, and an absent value
                    ' becomes an empty string.
                    Dim pThemeIniPath As String = If(ParamList.Length > 6, ParamList(6), "")
                    Dim pThemeMode As String = If(ParamList.Length > 7, ParamList(7), "")
                    ' An empty value at this index is treated like a missing one, so the button
                    ' label passed on is never an empty string; both cases give "OK".
                    Dim pBtnOKText As String = If(ParamList.Length > 8 AndAlso ParamList(8) <> "", ParamList(8), "OK")

                    ' The items arrive as one semicolon-separated string. Each piece is trimmed
                    ' and empty pieces are dropped, so "A; B;;C " becomes the three items A, B and
                    ' C, and an empty string gives an empty array.
                    Dim lst As String() = pItems.Split(";"c) _
                        .Select(Function(x) x.Trim()) _
                        .Where(Function(x) x <> "") _
                        .ToArray

                    ' The array is not sorted in this method; only the sort flag goes on to
                    ' SHOW_DLGCOMBO.
                    Return SHOW_DLGCOMBO(pTitle, pText, lst,
                                             pSorted,
                                             pFormWidth, pFormHeight, pThemeIniPath, pThemeMode,
                                             pBtnOKText)

                    ' --------------------------------------------------------------------------------------


                Case "DLGLIST"
                    ' --------------------------------------------------------------------------------------
                    Dim pTitle As String = If(ParamList.Length > 0, ParamList(0), "")
                    Dim pText As String = If(ParamList.Length > 1, ParamList(1), "")
                    Dim pItems As String = If(ParamList.Length > 2, ParamList(2), "")
                    Dim pSorted As Boolean = (ParamList.Length > 3 AndAlso
                                                   {"1", "true", "ja", "yes", "y"}.Contains(ParamList(3).Trim().ToLower()))
                    ' DLGLIST adds the selection limits at positions 6 and 7, which shifts the theme
                    ' and label parameters two places later than in DLGCOMBO.
                    Dim pFormWidth As Integer = If(ParamList.Length > 4 AndAlso IsNumeric(ParamList(4)), CInt(Val(ParamList(4))), 0)
                    Dim pFormHeight As Integer = If(ParamList.Length > 5 AndAlso IsNumeric(ParamList(5)), CInt(Val(ParamList(5))), 0)
                    ' List minimum and maximum become 0 when absent or non-numeric, through the
                    ' same IsNumeric and Val conversion as the form size.
                    Dim pListMin As Integer = If(ParamList.Length > 6 AndAlso IsNumeric(ParamList(6)), CInt(Val(ParamList(6))), 0)
                    Dim pListMax As Integer = If(ParamList.Length > 7 AndAlso IsNumeric(ParamList(7)), CInt(Val(ParamList(7))), 0)
                    Dim pThemeIniPath As String = If(ParamList.Length > 8, ParamList(8), "")
                    Dim pThemeMode As String = If(ParamList.Length > 9, ParamList(9), "")
                    Dim pBtnOKText As String = If(ParamList.Length > 10 AndAlso ParamList(10) <> "", ParamList(10), "OK")

                    ' The items are parsed exactly as in DLGCOMBO, so both dialogs accept the same
                    ' item string.
                    Dim lst As String() = pItems.Split(";"c) _
                        .Select(Function(x) x.Trim()) _
                        .Where(Function(x) x <> "") _
                        .ToArray

                    ' The result of SHOW_DLGLIST is returned without change. As in DLGCOMBO, the
                    ' sort flag is passed on and the array is not sorted here.
                    Return SHOW_DLGLIST(pTitle, pText, lst,
                                             pSorted,
                                             pFormWidth, pFormHeight, pListMin, pListMax, pThemeIniPath, pThemeMode,
                                             pBtnOKText)

                    ' --------------------------------------------------------------------------------------

                Case "DLGTEXT"
                    ' -------------------------------------------------------------------------
                    ' -------------------------------------------------------------------------
                    Dim pTitle As String = If(ParamList.Length > 0, ParamList(0), "")
                    Dim pText As String = If(ParamList.Length > 1, ParamList(1), "")
                    ' The start value passes through untrimmed, and it is an empty string when
                    ' missing.
                    Dim pStartValue As String = If(ParamList.Length > 2, ParamList(2), "")
                    Dim pFormWidth As Integer = If(ParamList.Length > 3 AndAlso IsNumeric(ParamList(3)), CInt(Val(ParamList(3))), 0)
                    Dim pFormHeight As Integer = If(ParamList.Length > 4 AndAlso IsNumeric(ParamList(4)), CInt(Val(ParamList(4))), 0)
                    ' Format case is passed raw and untrimmed, while DIALOG trims and lowercases
                    ' its format case before the call.
                    Dim pFormatCase As String = If(ParamList.Length > 5, ParamList(5), "")
                    ' The format type and the allowed characters go to SHOW_DLGTEXT as raw
                    ' strings.
                    Dim pFormatType As String = If(ParamList.Length > 6, ParamList(6), "")
                    Dim pAllowedChars As String = If(ParamList.Length > 7, ParamList(7), "")
                    ' A missing or non-numeric maximum length becomes 0 through IsNumeric and Val,
                    ' as with the form size.
                    Dim pMaxLen As Integer = If(ParamList.Length > 8 AndAlso IsNumeric(ParamList(8)), CInt(Val(ParamList(8))), 0)
                    ' Multiline uses the same five-word flag test as the sort flags of the list
                    ' dialogs.
                    Dim pMultiLine As Boolean = (ParamList.Length > 9 AndAlso {"1", "true", "ja", "yes", "y"}.Contains(ParamList(9).Trim().ToLower()))
                    Dim pThemeIniPath As String = If(ParamList.Length > 10, ParamList(10), "")
                    Dim pThemeMode As String = If(ParamList.Length > 11, ParamList(11), "")
                    ' DLGTEXT reads thirteen positions, index 0 to 12. The button label falls back
                    ' to "OK" when it is empty or missing.
                    Dim pBtnOKText As String = If(ParamList.Length > 12 AndAlso ParamList(12) <> "", ParamList(12), "OK")

                    ' Every value goes positionally to SHOW_DLGTEXT, and its string is the
                    ' command's result.
                    Return SHOW_DLGTEXT(pTitle, pText, pStartValue, pFormWidth, pFormHeight, pFormatCase, pFormatType, pAllowedChars, pMaxLen, pMultiLine, pThemeIniPath, pThemeMode,
                                        pBtnOKText)

                    ' -------------------------------------------------------------------------

                Case "SENDMAIL"
                    ' -------------------------------------------------------------------------
                    ' -------------------------------------------------------------------------
                    Return SENDMAIL(ParamList)
                    ' -------------------------------------------------------------------------


                Case "GRID"
                    ' -------------------------------------------------------------------------
                    ' -------------------------------------------------------------------------
                    Dim pTitle As String = If(ParamList.Length > 0, ParamList(0), "")
                    ' Description, SQL, display field, return field and search field
                    ' specifications pass as raw strings. Their syntax is not checked here.
                    Dim pBeschreibung As String = If(ParamList.Length > 1, ParamList(1), "")
                    Dim pRetSQLSpec As String = If(ParamList.Length > 2, ParamList(2), "")
                    Dim pDisplayFieldsSpec As String = If(ParamList.Length > 3, ParamList(3), "")
                    Dim pRetFieldsSpec As String = If(ParamList.Length > 4, ParamList(4), "")
                    Dim pSearchFldSpec As String = If(ParamList.Length > 5, ParamList(5), "")
                    ' Unlike the dialog cases, this uses CInt directly, which parses with the
                    ' current culture and rounds half to even. A missing or non-numeric limit
                    ' gives 0.
                    Dim pMinSelect As Integer = If((ParamList.Length > 6 AndAlso IsNumeric(ParamList(6))), CInt(ParamList(6)), 0)
                    Dim pMaxSelect As Integer = If((ParamList.Length > 7 AndAlso IsNumeric(ParamList(7))), CInt(ParamList(7)), 0)
                    Dim pFormWidth As Integer = 0
                    Dim pFormHeight As Integer = 0
                    ' Width and height stay 0 when absent or non-numeric. SHOW_GRID receives 0 in
                    ' that case.
                    If ParamList.Length > 8 AndAlso IsNumeric(ParamList(8)) Then pFormWidth = CInt(ParamList(8))
                    If ParamList.Length > 9 AndAlso IsNumeric(ParamList(9)) Then pFormHeight = CInt(ParamList(9))
                    Dim pThemeIniPath As String = If(ParamList.Length > 10, ParamList(10), "")
                    Dim pThemeMode As String = If(ParamList.Length > 11, ParamList(11), "")
                    ' All twelve positions are optional, so GRID with no parameters still calls
                    ' SHOW_GRID with empty strings and zeros.
                    Dim res As String = SHOW_GRID(pTitle, pBeschreibung, pRetSQLSpec, pDisplayFieldsSpec, pRetFieldsSpec, _
                                                  pSearchFldSpec, pMinSelect, pMaxSelect, pFormWidth, pFormHeight, _
                                                  pThemeIniPath, pThemeMode)
                    ' Like "ERR_*" matches a result that starts with ERR_, for example "ERR_SQL".
                    ' The modal message box blocks until it is dismissed, and the error text is
                    ' still returned afterwards so the script can test it too.
                    If res Like "ERR_*" Then
                        MessageBox.Show("GRID Fehler: " & res, "GRID", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End If
                    ' Any other result, including an empty one, is returned without a message.
                    Return res
                    ' -------------------------------------------------------------------------
                    '

                    ' -|--------------------------------------------------------|-----------
                Case "DLGMSG"
                    ' -|--------------------------------------------------------|-----------
                    Dim p_titel = If(ParamList.Length > 0, ParamList(0), "IXDELIX")
                    Dim p_text = If(ParamList.Length > 1, ParamList(1), "")
                    ' The image file name passes through as given and is an empty string when
                    ' missing.
                    Dim p_bilddatei = If(ParamList.Length > 2, ParamList(2), "")
                    ' The button code and the clipboard flag are passed lowercased, and the flag
                    ' defaults to the text "false", not a Boolean.
                    Dim p_button = If(ParamList.Length > 3, ParamList(3).ToLower(), "ok")
                    ' Both values are lowercased with ToLower but not trimmed, so surrounding
                    ' spaces stay in the strings that reach SHOW_DLGMSG.
                    Dim p_clipboard = If(ParamList.Length > 4, ParamList(4).ToLower(), "false")
                    ' This flag is not trimmed and does not accept "yes" or "y". Only "1", "true"
                    ' and "ja" in any case give True, so " true" with a leading space gives False.
                    Dim p_rtf = If(ParamList.Length > 5 AndAlso {"1", "true", "ja"}.Contains(ParamList(5).ToLower()), True, False)
                    ' Width and height use CInt directly, which reads the text with the current
                    ' culture and rounds half to even. Absent or non-numeric values give 0.
                    Dim p_width = If(ParamList.Length > 6 AndAlso IsNumeric(ParamList(6)), CInt(ParamList(6)), 0)
                    Dim p_height = If(ParamList.Length > 7 AndAlso IsNumeric(ParamList(7)), CInt(ParamList(7)), 0)
                    Dim p_theme_ini = If(ParamList.Length > 8, ParamList(8), "")
                    Dim p_theme_mode = If(ParamList.Length > 9, ParamList(9), "")
                    ' The ten values go to SHOW_DLGMSG in positional order, and its return value
                    ' becomes the command's result.
                    Return SHOW_DLGMSG(p_titel, p_text, p_bilddatei, p_button, p_clipboard, p_rtf,
                                    p_width, p_height, p_theme_ini, p_theme_mode)
                    ' -|--------------------------------------------------------|-----------

                Case "GETDAUER"
                    ' --------------------------------------------------------------------------------------
                    retString = CStr(getDauer(ParamList(0),
                                             CDate(ParamList(1)),
                                             CDate(ParamList(2)),
                                             CBool(ParamList(3)),
                                             CBool(ParamList(4)),
                                             CBool(ParamList(5)),
                                             CBool(ParamList(6)),
                                             ParamList(7),
                                             CBool(ParamList(8)),
                                             0L,
                                             "",
                                             ParamList(9),
                                             ""))
                    ' All ten positions, index 0 to 9, are required. A shorter array, a date CDate
                    ' cannot read under the current culture, or a flag CBool rejects throws, and
                    ' the outer handler then makes the call yield Nothing. CBool accepts "True",
                    ' "False" and numeric text, so "1" is True, "0" is False and "ja" throws.
                    ' getDauer gets 0L, an empty string and an empty string as its tenth, eleventh
                    ' and thirteenth arguments, and script index 9 goes to its twelfth.
                    Return retString
                    ' --------------------------------------------------------------------------------------
                Case "GETENTDATUM"
                    ' --------------------------------------------------------------------------------------
                    Try
                        ' Nine positions are required. This inner Try catches a failed conversion
                        ' or a failing getEntDatum, so the command then returns the empty string
                        ' retString started with. GETDAUER returns Nothing in the same situation.
                        ' CInt at indexes 1 and 7 reads the text with the current culture.
                        retString = CStr(getEntDatum(
                                                CDate(ParamList(0)),
                                                CInt(ParamList(1)),
                                                CBool(ParamList(2)),
                                                CBool(ParamList(3)),
                                                CBool(ParamList(4)),
                                                CBool(ParamList(5)),
                                                ParamList(6),
                                                CInt(ParamList(7)),
                                                ParamList(8)))
                    Catch ex As Exception
                    End Try
                    ' On success this is getEntDatum's value converted with CStr.
                    Return retString

                Case "GETORDERDAYS"
                    Try
                        ' Index 0 must convert with CLng and indexes 1 and 2 with CDate. If any
                        ' conversion or getOrderDays itself throws, retList stays the empty list
                        ' and the command returns an empty string.
                        retList = getOrderDays(
                                           CLng(ParamList(0)),
                                           CDate(ParamList(1)),
                                           CDate(ParamList(2)),
                                           CBool(ParamList(3)),
                                           CBool(ParamList(4)),
                                           CBool(ParamList(5)),
                                           CBool(ParamList(6)),
                                           ParamList(7),
                                           ParamList(8))
                    Catch ex As Exception
                    End Try

                    Try
                        ' Each entry's datum is appended with ", ". Entries d1 and d2 build "d1,
                        ' d2, ", and the next step strips the final separator to give "d1, d2".
                        For Each i As FRAMEWORK.myList In retList
                            retString &= i.datum & ", "
                        Next
                        ' The ordinal check removes only the trailing ", " that the loop added.
                        ' With an empty list retString is still empty and nothing is cut.
                        If retString.EndsWith(", ", StringComparison.Ordinal) Then retString = retString.Substring(0, retString.Length - 2)
                        ' ParamList(9) is optional. With a value CBool cannot convert, the
                        ' exception is caught below, no Return runs, and the call yields Nothing
                        ' instead of the day list.
                        If ParamList.Length > 9 AndAlso (ParamList(9) IsNot Nothing) AndAlso CBool(ParamList(9)) Then
                            ' With the week flag set, the commas are removed first, so "d1, d2"
                            ' reaches GetListeKW as "d1 d2" with spaces between the entries.
                            retString = Replace(retString, ",", "")
                            retString = GetListeKW(retString, True)
                        End If
                        ' Without the flag the comma-separated list is returned as it is.
                        Return retString
                    Catch ex As Exception
                    End Try
                    ' --------------------------------------------------------------------------------------

                Case "GETBREAKDAYS"
                    ' There is no inner Try here. A CLng failure at index 1, or an array with
                    ' fewer than three entries, goes to the outer handler and the call yields
                    ' Nothing. ParamList(0) is passed on without conversion.
                    retList = getBreakDays(ParamList(0), CLng(ParamList(1)))
                    For Each i As FRAMEWORK.myList In retList
                        retString &= i.datum & ", "
                    Next
                    ' The trailing separator is stripped in the same way as in GETORDERDAYS.
                    If retString.EndsWith(", ", StringComparison.Ordinal) Then retString = retString.Substring(0, retString.Length - 2)
                    ' Index 2 must exist even when no week list is wanted. A Nothing entry skips
                    ' the conversion, and any other value must be text CBool can read.
                    If (ParamList(2) IsNot Nothing) AndAlso CBool(ParamList(2)) Then
                        retString = Replace(retString, ",", "")
                        ' Commas are removed before GetListeKW, as in GETORDERDAYS.
                        retString = GetListeKW(retString, True)
                    End If
                    Return retString
                    ' --------------------------------------------------------------------------------------

                Case "GETBREAKDAYCOUNT"
                    ' The count comes from getBreakDayCount and takes the same two arguments as
                    ' GETBREAKDAYS, with CLng applied to the second.
                    retString = getBreakDayCount(ParamList(0), CLng(ParamList(1)))
                    Return retString
                    ' --------------------------------------------------------------------------------------

                    ' -|--------------------------------------------------------|-----------
                Case "FILESAVE"
                    ' -|--------------------------------------------------------|-----------
                    retString = FILESAVE(ParamList(0), ParamList(1), CBool(ParamList(2)), ParamList(3).ToLower())
                    ' FILESAVE needs four positions: two strings, a CBool flag and a fourth string
                    ' that is lowercased before the call. Any missing position throws and yields
                    ' Nothing.
                    Return retString
                    ' -|--------------------------------------------------------|-----------

                Case "READFILE"
                    ' -------------------------------------------------------------------------
                    ' READ Txt File
                    retString = READFILE(ParamList(0))
                    ' READFILE takes only the path and decides the encoding itself. READFILE_UTF8
                    ' below fixes the encoding to UTF-8.
                    Return retString

                Case "READFILE_UTF8"
                    ' Reads the whole file as UTF-8 into one string. A missing or unreadable file
                    ' throws, and the outer handler turns that into a Nothing result.
                    retString = My.Computer.FileSystem.ReadAllText(ParamList(0), Encoding.UTF8)
                    Return retString


                Case "GET_GUID"
                    ' -------------------------------------------------------------------------
                    ' The default GUID format: 36 lowercase characters with hyphens.
                    Return System.Guid.NewGuid.ToString()

                ' BASE64SET and BASE64GET each take just the first parameter and return the
                ' helper's string without change.
                Case "BASE64SET"
                    ' -------------------------------------------------------------------------
                    retString = BASE64SET(ParamList(0))
                    Return retString

                Case "BASE64GET"
                    ' -------------------------------------------------------------------------
                    retString = BASE64GET(ParamList(0))
                    Return retString

                Case "COMPRESSDB"
                    ' -------------------------------------------------------------------------
                    ' Returns: Komprimiert die Datenbank
                    '
                    retString = dbCompress(ParamList(0), CBool(ParamList(1)))
                    ' dbCompress receives the path at index 0 and a CBool flag at index 1, and
                    ' both are required.
                    Return retString

                Case "GETAMBORDERDAYSXML"
                    ' -------------------------------------------------------------------------
                    Try
                        ' Same contract as GETORDERDAYS: a failed conversion or call leaves the
                        ' list empty, and ParamList(9) is optional.
                        retList = getAmbOrderDaysXML(
                                           CLng(ParamList(0)),
                                           CDate(ParamList(1)),
                                           CDate(ParamList(2)),
                                           CBool(ParamList(3)),
                                           CBool(ParamList(4)),
                                           CBool(ParamList(5)),
                                           CBool(ParamList(6)),
                                           ParamList(7),
                                           ParamList(8))
                    Catch ex As Exception
                    End Try

                    Try
                        ' Joining and week-list handling match GETORDERDAYS. With the flag off the
                        ' result is "d1, d2", and with it on "d1 d2" is passed through GetListeKW.
                        For Each i As FRAMEWORK.myList In retList
                            retString &= i.datum & ", "
                        Next
                        ' The same ordinal check strips only the separator the loop appended.
                        If retString.EndsWith(", ", StringComparison.Ordinal) Then retString = retString.Substring(0, retString.Length - 2)

                        If ParamList.Length > 9 AndAlso (ParamList(9) IsNot Nothing) AndAlso CBool(ParamList(9)) Then
                            retString = Replace(retString, ",", "")
                            retString = GetListeKW(retString, True)
                        End If

                        Return retString
                    Catch ex As Exception
                    End Try


                Case "VALIDATEXML"

                    Dim xmlInput As String = ParamList(0)
                    Dim xsdFiles As String = ParamList(1)

                    ' Boolean.Parse accepts only "True" or "False" in any case, with surrounding
                    ' white space allowed. "1" or "ja" throws and the call yields Nothing. There
                    ' is no default, so index 2 is required.
                    Dim isXmlString As Boolean = Boolean.Parse(ParamList(2))

                    Dim errorLines As List(Of String) = ValidateXml(xmlInput, xsdFiles, isXmlString)

                    ' An empty string means the XML passed validation. With two errors the result
                    ' is the German header line followed by each error on its own line, joined
                    ' with Environment.NewLine.
                    If errorLines.Count = 0 Then
                        retString = ""
                    Else
                        retString = String.Format("Die XML-Datei ist NICHT valide:{0}{1}", Environment.NewLine, String.Join(Environment.NewLine, errorLines))
                    End If
                    Return retString


                Case "FORMATXML"
                    Dim xml As String = ParamList(0)
                    ' The same Boolean.Parse rule as in VALIDATEXML applies, here at index 1.
                    Dim isXmlString As Boolean = Boolean.Parse(ParamList(1))

                    ' FormatXmlInput's string is returned directly, and the XML is not changed
                    ' here.
                    Return FormatXmlInput(xml, isXmlString)


                ' WARTE passes the same fixed values that WARTE_MIT_HINWEIS falls back to: bar
                ' "0", empty hint text, size 12 and no colours. Only the first flag comes from the
                ' script, and it must be "True" or "False" or the call yields Nothing.
                Case "WARTE"
                    ' -------------------------------------------------------------------------
                    Warte.WaitForm(Boolean.Parse(ParamList(0)), "0", "", 12, "", "")
                    ' retString is still the empty string here, so WARTE returns "".
                    Return retString
                Case "WARTE_MIT_HINWEIS"
                    ' 	Parameter 1: Sichtbarkeit des Hinweistext-Overlay "true"|"false" | Default = false
                    ' 	Parameter 2: Sichtbarkeit der Progress-Bar | Default = "0"
                    ' 	Parameter 3: Zu zeigender Hinweistext | Default = ""
                    ' 	Parameter 4: Schriftgröhße des Text in pixeln: 12, 14, 18...  | Default = 12 | Integer
                    ' 	Parameter 5: Hinweis-Balken Hintergrundsfarbe | Default= none | GREEN, YELLOW, RED, BROWN, BLACK, WHITE...
                    '            Siehe: http://www.codeproject.com/Articles/4673/Introduction-to-Colors-in-the-NET-Framework
                    ' 	Parameter 6: Hinweis-Text Schriftsfarbe | Default=none | GREEN, YELLOW, RED, BROWN, BLACK, WHITE...
                    '            Siehe: http://www.codeproject.com/Articles/4673/Introduction-to-Colors-in-the-NET-Framework
                    Dim sichtbarkeitText As Boolean = False
                    ' Boolean.TryParse leaves the flag False for text other than "True" or
                    ' "False", so "ja" gives False instead of throwing as Boolean.Parse in WARTE
                    ' does.
                    If ParamList.Length > 0 AndAlso Not String.IsNullOrWhiteSpace(ParamList(0)) Then
                        Boolean.TryParse(ParamList(0), sichtbarkeitText)
                    End If
                    ' Missing, empty or whitespace-only entries take the defaults, so "  " for the
                    ' bar becomes "0".
                    Dim sichtbarkeitBalken As String = If(ParamList.Length > 1 AndAlso Not String.IsNullOrWhiteSpace(ParamList(1)), ParamList(1), "0")
                    Dim hinweistext As String = If(ParamList.Length > 2 AndAlso Not String.IsNullOrWhiteSpace(ParamList(2)), ParamList(2), "")
                    Dim schriftGroesse As Integer = 12
                    ' Integer.TryParse writes 0 into its target when parsing fails, which is why
                    ' the size has to be set back to 12 afterwards.
                    If ParamList.Length > 3 AndAlso Not String.IsNullOrWhiteSpace(ParamList(3)) Then
                        ' A value that is present but does not parse (for example "large") keeps
                        ' the size at 12, just as a missing or blank parameter does.
                        If Not Integer.TryParse(ParamList(3), schriftGroesse) Then schriftGroesse = 12
                    End If
                    Dim hintergrundFarbe As String = If(ParamList.Length > 4 AndAlso Not String.IsNullOrWhiteSpace(ParamList(4)), ParamList(4), "")
                    Dim schriftFarbe As String = If(ParamList.Length > 5 AndAlso Not String.IsNullOrWhiteSpace(ParamList(5)), ParamList(5), "")
                    ' The colour names are passed as text, and turning them into colours is left
                    ' to Warte.WaitForm.
                    Warte.WaitForm(sichtbarkeitText, sichtbarkeitBalken, hinweistext, schriftGroesse, hintergrundFarbe, schriftFarbe)
                    ' The command returns an empty string whatever the wait form does.
                    Return ""
                    Return retString


                    ' ------------------------------------------------------------------------
                Case "CLIPBOARD_CLEAR"
                    ' -------------------------------------------------------------------------	                
                    retString = CLIPBOARD_CLEAR()
                    Return retString

                ' Like CLIPBOARD_CLEAR, this reads no parameters, so an empty ParamList is enough.
                Case "CLIPBOARD_GET_TEXT"
                    ' -------------------------------------------------------------------------
                    retString = CLIPBOARD_GET_TEXT()
                    Return retString

                ' Both the text and a flag read with Boolean.Parse are required. A flag of "1"
                ' throws and the call yields Nothing.
                Case "CLIPBOARD_SET_TEXT"
                    ' -------------------------------------------------------------------------
                    retString = CLIPBOARD_SET_TEXT(ParamList(0), Boolean.Parse(ParamList(1)))
                    Return retString


                ' GETSTRASSE and GETHAUSNUMMER each pass the first parameter to their helper, so
                ' they need at least one entry.
                Case "GETSTRASSE"
                    ' --------------------------------------------------------------------------------------
                    retString = GetStrasse(ParamList(0))
                    Return retString
                Case "GETHAUSNUMMER"
                    ' --------------------------------------------------------------------------------------
                    retString = GetHausnummer(ParamList(0))
                    Return retString
                    ' --------------------------------------------------------------------------------------
                Case "GET_FILES_IN_PATH"
                    ' --------------------------------------------------------------------------------------
                    Dim p_path As String = ParamList(0)
                    Dim p_filter As String = ParamList(1)
                    Dim p_all As Boolean = False
                    ' The condition is the same as Length >= 3. TryParse leaves p_all False for
                    ' anything other than "True" or "False", so "1" runs with the flag off.
                    If Not ParamList.Length < 3 Then Boolean.TryParse(ParamList(2), p_all)
                    ' GET_FILES_IN_PATH builds the returned string, and it is passed back without
                    ' change.
                    retString = GET_FILES_IN_PATH(p_path, p_filter, p_all)
                    Return retString
                    ' --------------------------------------------------------------------------------------

                    ' -|--------------------------------------------------------|-----------------------------
                Case "WRITE_ONE_FILE_FROMEXTENSION"
                    ' -|--------------------------------------------------------|-----------------------------

                    Dim dirPath As String = If(ParamList.Length >= 1, ParamList(0), "")
                    Dim extension As String = If(ParamList.Length >= 2, ParamList(1), "")
                    Dim outputFileName As String = If(ParamList.Length >= 3, ParamList(2), "")

                    Dim append As Boolean = False  ' file: false = overwrite, true = append
                    ' The encoding defaults to the text "utf-8 mit bom". A script value replaces
                    ' it after trimming but keeps its case, and WRITE_ONE_FILE_FROMEXTENSION
                    ' interprets it.
                    Dim fileEncoding As String = "utf-8 mit bom"
                    If ParamList.Length >= 4 Then
                        ' Append accepts "true", "1", "yes" and "y" but not "ja", unlike the
                        ' dialog flags. ToString on a Nothing entry throws, and the whole call
                        ' then yields Nothing.
                        Dim appendString = ParamList(3).ToString().Trim().ToLowerInvariant()
                        append = (appendString = "true" OrElse appendString = "1" OrElse appendString = "yes" OrElse appendString = "y")
                    End If
                    If ParamList.Length >= 5 Then
                        fileEncoding = ParamList(4).ToString().Trim()
                    End If


                    Dim fileWrittenWithoutIssue As Boolean = WRITE_ONE_FILE_FROMEXTENSION(dirPath, extension, outputFileName, append, fileEncoding)
                    ' Boolean.ToString gives "True" or "False", which is the text the script
                    ' receives.
                    retString = fileWrittenWithoutIssue.ToString()

                    Return retString

                    ' ------------------------------------------------------------------------------------
                Case "MOVE_FILES"
                    ' ------------------------------------------------------------------------------------
                    Dim sourcePath As String = ParamList(0)
                    Dim extension As String = ParamList(1)
                    Dim targetPath As String = ParamList(2)
                    Dim overwrite As Boolean = False
                    ' Overwrite accepts only "true", "1" and "yes", so "y" and "ja" leave it
                    ' False.
                    If Not ParamList.Length < 4 Then
                        Dim moveString = ParamList(3).ToString().Trim().ToLowerInvariant()
                        overwrite = (moveString = "true" OrElse moveString = "1" OrElse moveString = "yes")
                    End If

                    Dim b As Boolean = MOVE_FILES(sourcePath, extension, targetPath, overwrite)
                    ' The Boolean from MOVE_FILES becomes the text "True" or "False".
                    retString = b.ToString()

                    Return retString

                    ' ------------------------------------------------------------------------------------
                Case "DIALOG"
                    ' ------------------------------------------------------------------------------------

                    Dim pTitle As String = If(ParamList.Length > 0, ParamList(0), "")
                    Dim pText As String = If(ParamList.Length > 1, ParamList(1), "")
                    Dim pItemsCsv As String = If(ParamList.Length > 2, ParamList(2), "")
                    ' The type is lowercased but not trimmed, so leading spaces are kept. Without
                    ' a value the type is "combo".
                    Dim pTyp As String = If(ParamList.Length > 3, ParamList(3).ToLower(), "combo")
                    Dim pSorted As Boolean = (ParamList.Length > 4 AndAlso {"true", "1", "ja", "yes", "y"}.Contains(ParamList(4).Trim().ToLower()))
                    ' Control height uses CInt directly, and an absent or non-numeric value gives
                    ' 0.
                    Dim pControlHeight As Integer = If(ParamList.Length > 5 AndAlso IsNumeric(ParamList(5)), CInt(ParamList(5)), 0)
                    ' Parsed with the current culture. Font size defaults to 10, and width and
                    ' height to 400 each.
                    Dim pFontSize As Single = If(ParamList.Length > 6 AndAlso IsNumeric(ParamList(6)), CSng(ParamList(6)), 10)
                    Dim pWidth As Integer = If(ParamList.Length > 7 AndAlso IsNumeric(ParamList(7)), CInt(ParamList(7)), 400)
                    Dim pHeight As Integer = If(ParamList.Length > 8 AndAlso IsNumeric(ParamList(8)), CInt(ParamList(8)), 400)
                    ' Format case and format type reach SHOW_DIALOG trimmed and lowercased.
                    Dim pFormatCase As String = If(ParamList.Length > 9, ParamList(9).ToLower().Trim(), "")
                    Dim pFormatType As String = If(ParamList.Length > 10, ParamList(10).ToLower().Trim(), "")
                    ' The allowed characters pass raw, without trimming or case change.
                    Dim pAllowedChars As String = If(ParamList.Length > 11, ParamList(11), "")
                    ' The maximum length and the list limits all become 0 when absent or
                    ' non-numeric.
                    Dim pMaxLen As Integer = If(ParamList.Length > 12 AndAlso IsNumeric(ParamList(12)), CInt(ParamList(12)), 0)
                    Dim pListMin As Integer = If(ParamList.Length > 13 AndAlso IsNumeric(ParamList(13)), CInt(ParamList(13)), 0)
                    Dim pListMax As Integer = If(ParamList.Length > 14 AndAlso IsNumeric(ParamList(14)), CInt(ParamList(14)), 0)
                    Dim pMultiline As Boolean = (ParamList.Length > 15 AndAlso {"true", "1", "ja", "yes", "y"}.Contains(ParamList(15).Trim().ToLower()))
                    Dim pBackColor As String = If(ParamList.Length > 16, ParamList(16).Trim(), "")
                    Dim pForeColor As String = If(ParamList.Length > 17, ParamList(17).Trim(), "")
                    ' The RTF flag uses the same five-word test as the sort and multiline flags.
                    Dim pRtfText As Boolean = (ParamList.Length > 18 AndAlso {"true", "1", "ja", "yes", "y"}.Contains(ParamList(18).Trim().ToLower()))

                    ' ----------------------
                    Dim lst As String() = pItemsCsv.Split(";"c) _
                        .Select(Function(x) x.Trim()) _
                        .Where(Function(x) x <> "") _
                        .ToArray

                    ' Items are sorted case-insensitively only when sorting is asked for.
                    ' Otherwise the order given is kept.
                    If pSorted = True Then System.Array.Sort(lst, StringComparer.InvariantCultureIgnoreCase)

                    ' In this case the items are already sorted before the call, and pSorted is
                    ' passed on as well. For the input "b;A;c" with the flag set, the array is A,
                    ' b, c.
                    Return SHOW_DIALOG(pTitle,
                                       pText,
                                       lst,
                                       pTyp,
                                       pSorted,
                                       pControlHeight,
                                       pFontSize,
                                       pWidth, pHeight,
                                       pFormatCase, pFormatType,
                                       pAllowedChars,
                                       pMaxLen,
                                       pListMin,
                                       pListMax,
                                       pMultiline,
                                       pBackColor,
                                       pForeColor,
                                       pRtfText)


                    ' -|--------------------------------------------------------|-----------------------------
                Case "SYSCOLOR"
                    ' -|--------------------------------------------------------|-----------------------------
                    Dim dialogTyp As String = If(ParamList.Length > 0, ParamList(0).ToLower(), "")
                    ' The clipboard flag uses the five-word test, and the colour is copied only
                    ' after the user confirms a choice.
                    Dim useClipboard As Boolean =
                                (ParamList.Length > 1 AndAlso {"true", "1", "ja", "yes", "y"}.Contains(ParamList(1).Trim().ToLower()))

                    ' Using disposes the dialog on every path out of the block, including both
                    ' Return statements.
                    Using dlg As New ColorDialog()
                        dlg.FullOpen = True
                        dlg.AllowFullOpen = True
                        dlg.AnyColor = True

                        ' ---------------------------------------------
                        If dialogTyp = "mc" Then
                            ' For type "mc" the custom colour slots are filled from
                            ' ConvertHexColorsToOle applied to a fixed colour list. Types other
                            ' than "mc" and the two pastel names leave the slots as the dialog
                            ' sets them.
                            dlg.CustomColors = ConvertHexColorsToOle(WeldenorStandardColors)

                        ElseIf dialogTyp = "past" Or dialogTyp = "pastell" Then

                            ' ColorsWin32(15) declares indexes 0 to 15, sixteen entries, one for
                            ' each custom colour slot of the dialog.
                            Dim ColorsWin32(15) As Integer
                            Dim pastells As String() = {"#FFB3BA", "#FFDFD3", "#FFD9B3", "#FFF5BA", "#EAFFBA", "#BAFFC9", "#BAFFE0", "#BAF3FF", "#BAE1FF", "#D7BAFF", "#E3BAFF", "#FFBAF2", "#E8E8E8", "#F5E6CC", "#CCF5E1", "#CFF5FF"}
                            ' Each HTML colour string is parsed with ColorTranslator.FromHtml and
                            ' converted to the Win32 integer form that CustomColors takes.
                            For i = 0 To 15
                                Dim col As Color = ColorTranslator.FromHtml(pastells(i))
                                ColorsWin32(i) = ColorTranslator.ToWin32(col)
                            Next
                            dlg.CustomColors = ColorsWin32
                        End If


                        ' ---------------------------------------------
                        Dim result As DialogResult = dlg.ShowDialog()

                        If result = DialogResult.OK Then
                            Dim c As Color = dlg.Color
                            ' Each channel is written as two uppercase hex digits, so R=255, G=8,
                            ' B=0 gives "#FF0800". The alpha channel is dropped.
                            Dim hex As String = $"#{c.R:X2}{c.G:X2}{c.B:X2}"

                            If useClipboard Then
                                ' If setting the clipboard throws, the error is ignored and the
                                ' colour is still returned.
                                Try
                                    Clipboard.SetText(hex)
                                Catch
                                    ' Fehler beim Kopieren ignorieren
                                End Try
                            End If

                            Return hex
                        End If

                        ' When the dialog ends with anything other than OK, an empty string is
                        ' returned.
                        Return ""
                    End Using


                    ' -|--------------------------------------------------------|-----------------------------
                Case "READ_SECTION"
                    ' -|--------------------------------------------------------|-----------------------------
                    ' Liest eine komplette INI-Sektion und verteilt die Daten an MCVarObj
                    ' -|--------------------------------------------------------|-----------------------------
                    ' -| Use in script:
                    ' -| CALL EX,MCEXT.FRAMEWORK.READ_SECTION(p1ini, p2section)
                    ' -|--------------------------------------------------------|-----------------------------


                    Dim pFile = ParamList(0)
                    Dim pSectiom = ParamList(1)

                    ' A missing file returns an empty string, the same result as an empty or
                    ' unknown section. The script can recognise success only by the text "True".
                    If Not System.IO.File.Exists(pFile) Then
                        Return ""
                        Return "Datei nicht gefunden: " & pFile
                    End If

                    Dim iniStructure As New iniDatei(pFile)
                    ' ReadSection gets only the section name, because the file path was given to
                    ' the constructor.
                    Dim values As Dictionary(Of String, String) = iniStructure.ReadSection(pSectiom)
                    If values Is Nothing OrElse values.Count = 0 Then
                        Return ""
                        Return "Sektion nicht gefunden: " & pSectiom
                    End If

                    ' Each key is written through MCVarObj.Value with late binding, since MCVarObj
                    ' is typed Object. An entry that fails is skipped by its own Catch, so the
                    ' remaining keys are still copied.
                    For Each kvp As KeyValuePair(Of String, String) In values
                        Try
                            MCVarObj.Value(kvp.Key.ToString) = kvp.Value.ToString
                        Catch
                        End Try
                    Next

                    ' "True" is returned once the loop finishes, even if some entries could not be
                    ' written.
                    Return "True"

                    ' -|--------------------------------------------------------|-----------------------------
                Case "READ_SECTION_UTF8"
                    ' -|--------------------------------------------------------|-----------------------------
                    ' Liest eine komplette INI-Sektion und verteilt die Daten an MCVarObj
                    ' -|--------------------------------------------------------|-----------------------------
                    ' -| Use in script:
                    ' -| CALL EX,MCEXT.FRAMEWORK.READ_SECTION_UTF8(p1ini, p2section)
                    ' -|--------------------------------------------------------|-----------------------------

                    Dim pFile = ParamList(0)
                    Dim pSectiom = ParamList(1)

                    If Not System.IO.File.Exists(pFile) Then
                        Return ""
                        Return "Datei nicht gefunden: " & pFile
                    End If

                    Dim iniStructure As New iniDatei(pFile)
                    ' ReadSectionUtf8 is given the file path again as an argument, in addition to
                    ' the one passed to the constructor.
                    Dim values As Dictionary(Of String, String) = iniStructure.ReadSectionUtf8(pFile, pSectiom)
                    If values Is Nothing OrElse values.Count = 0 Then
                        Return ""
                        Return "Sektion nicht gefunden: " & pSectiom
                    End If

                    ' The values are copied the same way as in READ_SECTION, each assignment
                    ' guarded on its own.
                    For Each kvp As KeyValuePair(Of String, String) In values
                        Try
                            MCVarObj.Value(kvp.Key.ToString) = kvp.Value.ToString
                        Catch
                        End Try
                    Next

                    Return "True"


                Case "WRITE_SECTION"
                    ' -|--------------------------------------------------------|---------------------
                    ' Schreib eine komplette INI-Sektion (ersetzt den gesamten Inhalt der INI-Sektion)
                    ' -|--------------------------------------------------------|---------------------
                    ' ParamList(0): Dateiname (mit Pfad)
                    ' ParamList(1): Sektionsname
                    ' ParamList(2): Einträge in der Sektion  (Wertpaare "var=wert"; Trennzeichen = "{RET}"
                    ' -|--------------------------------------------------------|---------------------
                    Dim pFile = ParamList(0)
                    Dim pSectiom = ParamList(1)
                    Dim pValues = ParamList(2)
                    ' Entries are joined in one parameter with the marker {RET}, so "a=1{RET}b=2"
                    ' becomes "a=1", a CR LF line break and "b=2".
                    pValues = pValues.Replace("{RET}", vbCrLf)

                    ' Unlike the readers, this does not check that the file exists. The Boolean
                    ' from WriteSection decides between "OK" and "ERROR".
                    Dim iniStructure As New iniDatei(pFile)
                    Dim b As Boolean = iniStructure.WriteSection(pSectiom, pValues)
                    If b Then
                        Return "OK"
                    Else
                        Return "ERROR"
                    End If

                    ' -|--------------------------------------------------------|-----------------------------

                    ' -------------------------------------------------------------------------------------------
                Case "TIMESTAMP"
                    ' -------------------------------------------------------------------------------------------
                    ' Genaues Zeitformat
                    Return DateTime.Now.ToString("yyyyMMddHHmmssffff")
                    ' -------------------------------------------------------------------------------------------

                    ' -------------------------------------------------------------------------------------------
                Case "GET_SQL_DATE"
                    ' -------------------------------------------------------------------------------------------
                    ' ===========================================================================================
                    ' Syntax	: GET_SQL_DATE,1,EingabeDatum,Typ(ACCESS/SQL),
                    ' Purpose	: Datum für Datenbankabfrage formatieren
                    ' Returns	: Datum in Access- oder SQL-Format
                    ' ===========================================================================================
                    Dim strInputDate = ParamList(0)
                    ' The type is uppercased, so "access" selects the Access form. A missing type
                    ' means SQL.
                    Dim strType As String = If(ParamList.Length > 1, ParamList(1).ToUpper(), "SQL")
                    Dim eingabeDatum As DateTime
                    ' TryParse reads the text with the current culture, and text it cannot read
                    ' returns "ERR" before any formatting.
                    If Not DateTime.TryParse(strInputDate, eingabeDatum) Then
                        Return "ERR"
                    End If

                    Dim rueckgabeDatum As String

                    ' The yyyy-MM-dd format drops any time of day. ACCESS wraps the date in #
                    ' signs, giving #yyyy-MM-dd#, while SQL and every other type wrap it in single
                    ' quotes.
                    Select Case strType
                        Case "ACCESS"
                            rueckgabeDatum = "#" & eingabeDatum.ToString("yyyy-MM-dd") & "#"
                        Case "SQL"
                            rueckgabeDatum = "'" & eingabeDatum.ToString("yyyy-MM-dd") & "'"
                        Case Else
                            rueckgabeDatum = "'" & eingabeDatum.ToString("yyyy-MM-dd") & "'"
                    End Select

                    Return rueckgabeDatum

                    ' -------------------------------------------------------------------------------------------

                    ' -------------------------------------------------------------------------------------------
                Case "CREATE_DIRECTORY"
                    ' -------------------------------------------------------------------------------------------
                    ' ------------------------------------------------------------------------------------------- 
                    Dim pPath = ParamList(0)
                    ' Reading ParamList(0) happens before this Try, so an empty array still yields
                    ' Nothing. A blank or whitespace path returns ERR:EMPTY_PATH before the file
                    ' system is used.
                    Try
                        If String.IsNullOrWhiteSpace(pPath) Then Return "ERR:EMPTY_PATH"
                        ' CreateDirectory also creates missing parent folders and does not fail
                        ' when the folder already exists, so both cases return "True".
                        IO.Directory.CreateDirectory(pPath)
                        Return "True"
                    Catch ex As Exception
                        ' Exceptions from CreateDirectory come back as "ERR:" followed by the
                        ' exception message, not as Nothing.
                        Return "ERR:" & ex.Message
                    End Try
                    ' -------------------------------------------------------------------------------------------
                    '

                Case "DATETIMEPICKER"

                    ' All nine positions are optional, and the three dates stay text for
                    ' SHOW_DATETIME_DIALOG to interpret.
                    Dim pTitle As String = If(ParamList.Length > 0, ParamList(0), "")
                    Dim pStartDatum As String = If(ParamList.Length > 1, ParamList(1), "")
                    Dim pMinDatum As String = If(ParamList.Length > 2, ParamList(2), "")
                    Dim pMaxDatum As String = If(ParamList.Length > 3, ParamList(3), "")
                    ' Both weekday flags use the five-word test.
                    Dim pKeinSamstag As Boolean = (ParamList.Length > 4 AndAlso {"true", "1", "ja", "yes", "y"}.Contains(ParamList(4).Trim().ToLower()))
                    Dim pKeinSonntag As Boolean = (ParamList.Length > 5 AndAlso {"true", "1", "ja", "yes", "y"}.Contains(ParamList(5).Trim().ToLower()))
                    ' The font size is a Single with default 10, as in DIALOG.
                    Dim pFontSize As Single = If(ParamList.Length > 6 AndAlso IsNumeric(ParamList(6)), CSng(ParamList(6)), 10)
                    ' The colours are trimmed but keep their case.
                    Dim pBackColor As String = If(ParamList.Length > 7, ParamList(7).Trim(), "")
                    Dim pForeColor As String = If(ParamList.Length > 8, ParamList(8).Trim(), "")

                    ' ----------------------

                    retString = SHOW_DATETIME_DIALOG(pTitle,
                                                    pStartDatum,
                                                    pMinDatum,
                                                    pMaxDatum,
                                                    pKeinSamstag,
                                                    pKeinSonntag,
                                                            pFontSize,
                                                            pBackColor,
                                                            pForeColor)

                    ' The string from SHOW_DATETIME_DIALOG is returned without change.
                    Return retString

                Case "SYSINFO"
                    Dim sVerzeichnis As String = If(ParamList.Length > 0, ParamList(0), "")
                    Dim sExtListe As String = If(ParamList.Length > 1, ParamList(1), "")
                    ' When no title is given, the list uses "IXDELIX-Systeminformationen".
                    Dim sTitel As String = If(ParamList.Length > 2, ParamList(2), "IXDELIX-Systeminformationen")

                    ' The value returned by SHOW_SYSINFO_LIST is not kept, and the command returns
                    ' an empty string.
                    SHOW_SYSINFO_LIST(sVerzeichnis, sExtListe, sTitel)

                    Return ""

                    ' ----- DIRECTORY----------
                Case "DIRECTORY"
                    Dim pPath As String = If(ParamList.Length > 0, ParamList(0), "")
                    ' The type defaults to the text "0", not a number, and reaches CHECK_DIRECTORY
                    ' as a string.
                    Dim pTyp As String = If(ParamList.Length > 1, ParamList(1), "0")
                    Dim pTitle As String = If(ParamList.Length > 2, ParamList(2), "")
                    Dim pText As String = If(ParamList.Length > 3, ParamList(3), "")

                    Return CHECK_DIRECTORY(pPath, pTyp, pTitle, pText)

                    '-----------------------
                Case "GETSTRINGBETWEEN"
                    Dim pText As String = If(ParamList.Length > 0, ParamList(0), "")
                    Dim pBegin As String = If(ParamList.Length > 1, ParamList(1), "")
                    Dim pEnd As String = If(ParamList.Length > 2, ParamList(2), "")
                    Dim pRight As String = If(ParamList.Length > 3, ParamList(3), "")


                    ' All four values are optional and go to GETSTRINGBETWEEN as text without
                    ' conversion.
                    Return GETSTRINGBETWEEN(pText, pBegin, pEnd, pRight)

                    ' -------------------------------------------------------------------------------------------
                Case "GETWEEKNUMBER"
                    ' -------------------------------------------------------------------------------------------
                    ' ===========================================================================================
                    ' Syntax  : GETWEEKNUMBER,1,DATUM
                    ' Purpose : Gibt die Kalenderwoche zurück, in der das eingegebene Datum liegt.
                    ' ===========================================================================================
                    Dim pDatum As String = If(ParamList.Length > 0, ParamList(0), "")

                    ' The date stays text here, and GETWEEKNUMBER does the parsing.
                    Return GETWEEKNUMBER(pDatum)

                    ' -------------------------------------------------------------------------------------------
                Case "GETWEEKDATE"
                    ' -------------------------------------------------------------------------------------------
                    ' ===========================================================================================
                    ' Syntax  : GETWEEKDATE,1,KALENDERWOCHE,JAHR
                    ' Purpose : Informationen zur eingegebenen Kalenderwoche zurückgeben
                    ' ===========================================================================================
                    Dim pKalenderWoche As String = If(ParamList.Length > 0, ParamList(0), "")
                    Dim pJahr As String = If(ParamList.Length > 1, ParamList(1), "")

                    ' Week and year pass as text, and both default to empty strings.
                    Return GETWEEKDATE(pKalenderWoche, pJahr)

                    ' -------------------------------------------------------------------------------------------
                Case "GETWEEKLIST"
                    ' -------------------------------------------------------------------------------------------
                    ' ===========================================================================================
                    ' Purpose : Gibt eine Liste der Kalenderwochen
                    ' ===========================================================================================
                    Dim pDatum As String = If(ParamList.Length > 0, ParamList(0), "")
                    Dim pJahr As String = If(ParamList.Length > 1, ParamList(1), "")
                    ' The week count defaults to the text "0", not an empty string.
                    Dim pAnzahlKW As String = If(ParamList.Length > 2, ParamList(2), "0")

                    Return GETWEEKLIST(pDatum, pJahr, pAnzahlKW)

                ' An unknown command runs nothing and leaves the Select. The function then ends
                ' without a Return, so the caller receives Nothing rather than an empty string.
                Case Else

            End Select


        Catch ex As Exception

        End Try

    End Function


End Class
