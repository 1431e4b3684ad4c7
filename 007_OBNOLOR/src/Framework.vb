' Exposes a COM-creatable class whose ExecuteClass entry point takes a command word and a string
' array of parameters, dispatches to a private or public helper, and hands every result back as a
' string. The largest group of helpers counts or lists the days between two dates. These helpers
' skip German public holidays, Saturdays and Sundays on request, derive holidays from the Easter
' date and per-state bit masks, and drop interruption days read per patient from an Access table
' through DAO. The other commands wrap file writing, merging and moving, Base64, database
' compaction, XML schema validation and formatting, clipboard access, address splitting, and
' WinForms dialogs built entirely in code. Many helpers catch their own exceptions and report
' failure as an empty string, an error text, Nothing or a message box, so callers must check the
' returned text rather than expect exceptions.
Imports System.IO
Imports System.Text
Imports System.Data
Imports DAO
Imports System.Windows.Forms

Imports System.Xml
Imports System.Xml.Schema
Imports System.Xml.Linq
Imports System.Text.RegularExpressions
Imports System.Globalization
Imports System.Drawing
Imports System.Drawing.Drawing2D

''' <summary>
''' ComClass exposes the public members of this class to COM clients under the three identifiers
''' declared below; ExecuteClass is the member the calling script uses.
''' </summary>
<ComClass(FRAMEWORK.ClassId, FRAMEWORK.InterfaceId, FRAMEWORK.EventsId)>
Public Class FRAMEWORK
	''' <summary>
	''' Holds the path handed over by INITPath.
	''' </summary>
	Private MCAppPath As String
	' These GUIDs provide the COM identity for this class 
	' and its COM interfaces. If you change them, existing 
	' clients will no longer be able to access the class.
	Public Const ClassId As String = "238747be-5d05-4519-a7a2-9461d326ff4a"
	Public Const InterfaceId As String = "dfbe86e6-cfff-4cf5-88d4-bc36d1472c2f"
	Public Const EventsId As String = "6e332b42-ce5d-4239-9787-218db4aec4fe"

	' A creatable COM class must have a Public Sub New() 
	' with no parameters, otherwise, the class will not be 
	' registered in the COM registry and cannot be created 
	' via CreateObject.
	Public Sub New()
		MyBase.New()
	End Sub

	''' <summary>
	''' One calendar day in a computed day list. datum is the short date text in the current
	''' culture, tag the two-letter German weekday, and the flags record why a day was excluded; the
	''' date helpers fill all fields, while getBreakDays fills only datum.
	''' </summary>
	Private Class myList
		Public datum As String
		Public tag As String
		Public berechnungOhneFeiertag As Boolean
		Public berechnungOhneSamstag As Boolean
		Public berechnungOhneSonntag As Boolean
		Public berechneTag As Boolean
		Public istFeiertag As Boolean
		Public noOrderDay As Boolean
	End Class

	''' <summary>
	''' Sixteen hex colors loaded into the ColorDialog custom palette when SYSCOLOR is called with
	''' "mc"; sixteen matches the number of custom color slots that dialog offers.
	''' </summary>
	Private Shared WeldenorStandardColors() As String = {"#54699c", "#eaedf4", "#8392ba", "#acb9d2", "#28282b", "#46464b", "#7ec8e6", "#ffc080", "#6E8299", "#df4e12", "#c8c8c8", "#142450", "#128fdc", "#e5a90a", "#ffcc40", "#1d222c"}

	''' <summary>
	''' Dispatches on the upper-cased command word. ParamList entries are strings and are converted
	''' per command, often implicitly, so a value that does not convert raises an exception that the
	''' outer Try swallows. A missing index throws the same way. An unknown command, or an exception
	''' not handled inside its Case, makes the function return Nothing.
	''' </summary>
	Public Function ExecuteClass(ByRef ScriptCommand As String,
								 ByRef ParamList() As String,
								 ByRef MCVarObj As Object) As String
		Try
			Dim tmpResult As String = ""

			Dim tmpList As New List(Of myList)
			Select Case ScriptCommand.ToUpper
				Case "GETDAUER"
					' GETDAUER maps ParamList(0) to ParamList(8) onto getDauer's first nine
					' arguments, fixes ID at 0 and leaves fldName and dbTabelle empty, and passes
					' ParamList(9) as dbName; getDauer opens that database only when ParamList(8),
					' mitUnterbrechungen, converts to True.
					tmpResult = getDauer(ParamList(0),
										 ParamList(1),
										 ParamList(2),
										 ParamList(3),
										 ParamList(4),
										 ParamList(5),
										 ParamList(6),
										 ParamList(7),
										 ParamList(8),
										 0,
										 "",
										 ParamList(9),
										 "")
					Return tmpResult
				Case "GETENTDATUM"
					Try
						' ParamList(7) is the patient ID whose interruption count lengthens the
						' stay, and ParamList(8) is the database path; an empty path skips the
						' lookup. The Date result is turned into culture-formatted text by the
						' assignment to tmpResult.
						tmpResult = getEntDatum(ParamList(0), ParamList(1), ParamList(2), ParamList(3), ParamList(4), ParamList(5), ParamList(6), CInt(ParamList(7)), ParamList(8))
					Catch ex As Exception
					End Try
					Return tmpResult
				Case "GETORDERDAYS"
					Try
						' The day list is flattened to "d1, d2, ..."; when getOrderDays returns
						' Nothing or an empty list, the loop or the Substring below throws, the
						' inner Catch swallows it, and the Case falls through so the command
						' returns Nothing.
						tmpList = getOrderDays(ParamList(0), ParamList(1), ParamList(2), ParamList(3), ParamList(4), ParamList(5), ParamList(6), ParamList(7), ParamList(8))

						For Each element In tmpList
							tmpResult = tmpResult & element.datum & ", "
						Next
						' Cuts the separator left after the last date, so "d1, d2, " becomes "d1,
						' d2".
						If tmpResult.Substring(tmpResult.Length - 2) = ", " Then tmpResult = tmpResult.Substring(0, tmpResult.Length - 2)

						' An optional tenth parameter that converts to True switches to week
						' grouping: the commas are removed so GetListeKW can split the dates on
						' the spaces that remain.
						If ParamList.Length > 9 AndAlso Not ParamList(9) Is Nothing Then
							If ParamList(9) Then
								tmpResult = Replace(tmpResult, ",", "")
								tmpResult = GetListeKW(tmpResult, True)
							End If
						End If

						Return tmpResult
					Catch ex As Exception

					End Try
				Case "GETBREAKDAYS"
					' GETBREAKDAYS takes the database path and the patient ID and lists the stored
					' interruption dates; here ParamList(2) must be present, unlike the optional
					' tenth parameter of GETORDERDAYS, and no rows make the command return
					' Nothing.
					tmpList = getBreakDays(ParamList(0), ParamList(1))
					For Each element In tmpList
						tmpResult = tmpResult & element.datum & ", "
					Next
					If tmpResult.Substring(tmpResult.Length - 2) = ", " Then tmpResult = tmpResult.Substring(0, tmpResult.Length - 2)

					If Not ParamList(2) Is Nothing Then
						If ParamList(2) Then
							tmpResult = Replace(tmpResult, ",", "")
							tmpResult = GetListeKW(tmpResult, True)
						End If
					End If

					Return tmpResult
				Case "GETBREAKDAYCOUNT"
					' The row count comes back as text, for example "3"; it is "0" both for no
					' rows and after an error that getBreakDayCount reported by message box.
					tmpResult = getBreakDayCount(ParamList(0), ParamList(1))
					Return tmpResult

				Case "FILESAVE"
					' CBool accepts "True", "False" or numeric text for the append flag, and
					' ParamList(3) must not be Nothing because ToLower is called on it before
					' FILESAVE normalizes the name again.
					Return FILESAVE(ParamList(0),
									ParamList(1),
									CBool(ParamList(2)),
									ParamList(3).ToLower)
				Case "READFILE"
					Return READFILE(ParamList(0))
				Case "BASE64SET"
					Return BASE64SET(ParamList(0))
				Case "BASE64GET"
					Return BASE64GET(ParamList(0))

				Case "COMPRESSDB"
					' ParamList(1) is converted implicitly to the Backup flag, so "True", "False"
					' or a number are accepted.
					Return dbCompress(ParamList(0), ParamList(1))

				Case "GETAMBORDERDAYSXML"
					Try
						' Same flattening, empty-list behaviour and optional week grouping as
						' GETORDERDAYS, fed by getAmbOrderDaysXML instead.
						tmpList = getAmbOrderDaysXML(ParamList(0), ParamList(1), ParamList(2), ParamList(3), ParamList(4), ParamList(5), ParamList(6), ParamList(7), ParamList(8))

						For Each element In tmpList
							tmpResult = tmpResult & element.datum & ", "
						Next
						If tmpResult.Substring(tmpResult.Length - 2) = ", " Then tmpResult = tmpResult.Substring(0, tmpResult.Length - 2)

						If ParamList.Length > 9 AndAlso Not ParamList(9) Is Nothing Then
							If ParamList(9) Then
								tmpResult = Replace(tmpResult, ",", "")
								tmpResult = GetListeKW(tmpResult, True)
							End If
						End If

						Return tmpResult
					Catch ex As Exception

					End Try

				Case "VALIDATEXML"
					Dim xmlInput As String = ParamList(0)
					Dim xsdFiles As String = ParamList(1)
					' Boolean.Parse accepts only "True" or "False", in any case and with
					' surrounding whitespace; any other text throws and the command returns
					' Nothing.
					Dim isXmlString As Boolean = Boolean.Parse(ParamList(2))

					' xsdFiles is a comma-separated list of schema paths, and isXmlString decides
					' whether xmlInput is the XML text itself or a path to read.
					Dim allErrors As List(Of String) = ValidateXml(xmlInput, xsdFiles, isXmlString)

					' An empty string signals a valid document; otherwise a German header line is
					' followed by one collected error per line.
					If allErrors.Count = 0 Then
						tmpResult = ""
					Else
						tmpResult = $"Die XML-Datei ist NICHT valide:{Environment.NewLine}{String.Join(Environment.NewLine, allErrors)}"
					End If
					Return tmpResult

				Case "FORMATXML"
					Dim xmlData As String = ParamList(0)
					Dim isXmlString As Boolean = Boolean.Parse(ParamList(1))

					' Returns the re-indented XML, or a text beginning "FEHLER beim Formatieren:"
					' when reading or parsing fails.
					tmpResult = FormatXmlInput(xmlData, isXmlString)
					Return tmpResult

				Case "WARTE"
					' Only the show or hide flag comes from the caller; the other arguments are
					' the same defaults WARTE_MIT_HINWEIS falls back to when its parameters are
					' missing.
					Warte.WaitForm(Boolean.Parse(ParamList(0)), "0", "", 12, "", "")
					Return tmpResult

				Case "WARTE_MIT_HINWEIS"

					' === Intelligente Standardisierung aller ParamList-Zugriffe ===
					Dim showWaitWindow As Boolean = False
					' Every parameter of this command is optional: missing or blank entries keep
					' the defaults set here, and an unparsable flag stays False because
					' Boolean.TryParse writes False on failure.
					If ParamList.Length > 0 AndAlso Not String.IsNullOrWhiteSpace(ParamList(0)) Then
						Boolean.TryParse(ParamList(0), showWaitWindow)
					End If

					Dim progressBarParam As String = If(ParamList.Length > 1 AndAlso Not String.IsNullOrWhiteSpace(ParamList(1)), ParamList(1), "0")
					Dim hinweisText As String = If(ParamList.Length > 2 AndAlso Not String.IsNullOrWhiteSpace(ParamList(2)), ParamList(2), "")

					Dim fontSizePx As Integer = 12
					If ParamList.Length > 3 AndAlso Not String.IsNullOrWhiteSpace(ParamList(3)) Then
						' TryParse writes 0 on failure, so non-numeric text gives a font size of
						' 0, not 12.
						Integer.TryParse(ParamList(3), fontSizePx)
					End If

					Dim backColorParam As String = If(ParamList.Length > 4 AndAlso Not String.IsNullOrWhiteSpace(ParamList(4)), ParamList(4), "")
					Dim foreColorParam As String = If(ParamList.Length > 5 AndAlso Not String.IsNullOrWhiteSpace(ParamList(5)), ParamList(5), "")

					' === Aufruf ===
					Warte.WaitForm(showWaitWindow, progressBarParam, hinweisText, fontSizePx, backColorParam, foreColorParam)
					Return ""

				'Clipboard zurücksetzen
				Case "CLIPBOARD_CLEAR"
					Return (CLIPBOARD_CLEAR())

				Case "CLIPBOARD_GET_TEXT"
					Return CLIPBOARD_GET_TEXT()

				Case "CLIPBOARD_SET_TEXT"
					' ParamList(1) True appends to text already on the clipboard instead of
					' replacing it; Boolean.Parse throws on other text, and the command then
					' returns Nothing.
					Return CLIPBOARD_SET_TEXT(ParamList(0), Boolean.Parse(ParamList(1)))

				Case "GETSTRASSE"
					' GETSTRASSE and GETHAUSNUMMER run the same split on the full address and each
					' return one half of it.
					Return GetStrasse(ParamList(0))

				Case "GETHAUSNUMMER"
					Return GetHausnummer(ParamList(0))

				Case "GET_FILES_IN_PATH"

					'---> Dateien auslesen und Rohwerte zurückgeben
					' Parameterzuordnung: 0=Pfad, 1=Extension, 2=Rekursiv
					Dim param_pfad As String = ParamList(0)
					Dim param_extension As String = ParamList(1)

					' Prüfen ob 3. Parameter vorhanden
					Dim param_rekursiv As Boolean = False
					' A missing or unparsable third parameter leaves the search at the top
					' directory only.
					If ParamList.Length >= 3 Then
						Boolean.TryParse(ParamList(2), param_rekursiv)
					End If

					Return (GET_FILES_IN_PATH(param_pfad, param_extension, param_rekursiv))

				Case "WRITE_ONE_FILE_FROMEXTENSION"

					' Paramater in Variablen umwandeln mit Defaultwerten
					Dim dirPath As String = If(ParamList.Length >= 1, ParamList(0), "")
					' Missing positions fall back to empty strings, which make
					' WRITE_ONE_FILE_FROMEXTENSION return False for the directory or the output
					' name.
					Dim extension As String = If(ParamList.Length >= 2, ParamList(1), "")
					Dim outputFileName As String = If(ParamList.Length >= 3, ParamList(2), "")
					Dim append As Boolean = False
					Dim formatText As String = "utf-8 mit bom"

					If ParamList.Length >= 4 Then
						Dim val As String = ParamList(3).ToString().Trim().ToLowerInvariant()
						' Only "true", "1", "yes" or "y", in any case and trimmed, turn appending
						' on; any other value overwrites the output file.
						append = (val = "true" OrElse val = "1" OrElse val = "yes" OrElse val = "y")
					End If
					If ParamList.Length >= 5 Then
						' The format text is passed on trimmed; the callee lower-cases it and
						' picks the encoding.
						formatText = ParamList(4).ToString().Trim()
					End If

					' Aufruf der Methode mit korrekt gemappten Werten
					Dim result As Boolean = WRITE_ONE_FILE_FROMEXTENSION(dirPath, extension, outputFileName, append, formatText)

					' Rückgabe als String, da der Rückgabetyp der Methode dies erfordert
					Return result.ToString()


				Case "MOVE_FILES"
					'---> Mehrere Dateien verschieben, Überschreiben optional
					Dim param_sourcePath As String = ParamList(0)
					Dim param_extension As String = ParamList(1)
					Dim param_targetPath As String = ParamList(2)
					Dim lparam_overwrite As Boolean = False

					' Überschreiben (optional)
					If ParamList.Length >= 4 Then
						Dim val As String = ParamList(3).ToString().Trim().ToLowerInvariant()
						' The overwrite flag accepts "true", "1" or "yes"; "y" is not among them
						' here, unlike the append flag of WRITE_ONE_FILE_FROMEXTENSION.
						lparam_overwrite = (val = "true" OrElse val = "1" OrElse val = "yes")
					End If

					' MOVE_FILES returns a Boolean, which becomes the text "True" or "False" on
					' return.
					Return (MOVE_FILES(param_sourcePath, param_extension, param_targetPath, lparam_overwrite))

				Case "DIALOG"

					' Komplett standardisiert: Fehlende Parameter werden zu Defaultwerten
					Dim Titel As String = If(ParamList.Length > 0, ParamList(0), "")
					Dim Beschreibung As String = If(ParamList.Length > 1, ParamList(1), "")
					Dim arrItemsCsv As String = If(ParamList.Length > 2, ParamList(2), "")
					Dim typ As String = If(ParamList.Length > 3, ParamList(3).ToLower, "combo")
					Dim sorted As Boolean = ParamList.Length > 4 AndAlso New String() {"true", "1", "ja", "yes", "y"}.Contains(ParamList(4).Trim().ToLower())
					' Numeric positions are checked with IsNumeric first, so blank or non-numeric
					' text keeps the default instead of making CInt or CSng throw.
					Dim controlHeight As Integer = If(ParamList.Length > 5 AndAlso IsNumeric(ParamList(5)), CInt(ParamList(5)), 0)
					Dim fontsize As Single = If(ParamList.Length > 6 AndAlso IsNumeric(ParamList(6)), CSng(ParamList(6)), 10)			' np: 9 (PDA) , 12 (NB-Buro) , 20 (Monster)
					Dim formWidth As Integer = If(ParamList.Length > 7 AndAlso IsNumeric(ParamList(7)), CInt(ParamList(7)), 400)		' hier wird das maximale Formular angegeben, nicht unbedingt das der Größe der einzelnen Felder 500 - 400 scheinen bis jetzt optimal zu sein
					Dim formHeight As Integer = If(ParamList.Length > 8 AndAlso IsNumeric(ParamList(8)), CInt(ParamList(8)), 400)

					' FormatCase support
					Dim formatCase As String = If(ParamList.Length > 9, ParamList(9).ToLower.Trim, "")

					' FormatType support
					Dim formatType As String = If(ParamList.Length > 10, ParamList(10).ToLower.Trim, "")
					Dim allowedChars As String = If(ParamList.Length > 11, ParamList(11), "")
					Dim maxLen As Integer = If(ParamList.Length > 12 AndAlso IsNumeric(ParamList(12)), CInt(ParamList(12)), 0)
					Dim listMin As Integer = If(ParamList.Length > 13 AndAlso IsNumeric(ParamList(13)), CInt(ParamList(13)), 0)
					Dim listMax As Integer = If(ParamList.Length > 14 AndAlso IsNumeric(ParamList(14)), CInt(ParamList(14)), 0)
					Dim multiline As Boolean = ParamList.Length > 15 AndAlso New String() {"true", "1", "ja", "yes", "y"}.Contains(ParamList(15).Trim().ToLower())

					' BackColor - FrontColor support
					Dim backColorParam As String = If(ParamList.Length > 16, ParamList(16).Trim(), "")
					Dim foreColorParam As String = If(ParamList.Length > 17, ParamList(17).Trim(), "")

					' --- Array aus CSV bauen und sortieren falls gewünscht ---
					Dim arr() As String = arrItemsCsv.Split(";"c).Select(Function(x) x.Trim()).Where(Function(x) x <> "").ToArray()
					If sorted Then Array.Sort(arr, StringComparer.InvariantCultureIgnoreCase)

					Return SHOW_DIALOG(Titel, Beschreibung, arr, typ, sorted, controlHeight, fontsize, formWidth, formHeight, formatCase, formatType, allowedChars, maxLen, listMin, listMax, multiline, backColorParam, foreColorParam)



				Case "SYSCOLOR"

					' "mc" and "past" or "pastell" preload the sixteen custom color slots; any
					' other value leaves the slots at the dialog's defaults.
					Dim palette As String = If(ParamList.Length > 0, ParamList(0).ToLower(), "")
					Dim putToClipboard As Boolean = ParamList.Length > 1 AndAlso New String() {"true", "1", "ja", "yes", "y"}.Contains(ParamList(1).Trim().ToLower())

					Using colorDlg As New ColorDialog()
						colorDlg.FullOpen = True
						colorDlg.AllowFullOpen = True
						colorDlg.AnyColor = True

						If palette = "mc" Then
							' Übergabe vorbereiten (als OLE Integer-Array)
							colorDlg.CustomColors = ConvertHexColorsToOle(WeldenorStandardColors)

						ElseIf palette = "past" Or palette = "pastell" Then
							' Definiere die 16 anzuzeigenden Farben
							Dim colorList(15) As Integer
							Dim pastelColorsHex() As String = {
							  "#FFB3BA", "#FFDFD3", "#FFD9B3", "#FFF5BA", "#EAFFBA", "#BAFFC9", "#BAFFE0", "#BAF3FF",
							  "#BAE1FF", "#D7BAFF", "#E3BAFF", "#FFBAF2", "#E8E8E8", "#F5E6CC", "#CCF5E1", "#CFF5FF"
							}
							For i As Integer = 0 To 15
								Dim pastelColor As System.Drawing.Color = System.Drawing.ColorTranslator.FromHtml(pastelColorsHex(i))
								' ToWin32 packs each color with red in the low byte, then green,
								' then blue, the same layout ConvertHexColorsToOle produces with
								' ToOle and the one CustomColors expects.
								colorList(i) = System.Drawing.ColorTranslator.ToWin32(pastelColor)
							Next
							colorDlg.CustomColors = colorList
						End If

						' Anzeige und Rückgabe
						If colorDlg.ShowDialog() = DialogResult.OK Then

							'SystemColor gewählt, nun RGB-Farbe ermitteln
							Dim rgbColor As System.Drawing.Color = colorDlg.Color
							' The result is upper-case #RRGGBB without alpha; for example R 255, G
							' 128, B 0 gives "#FF8000".
							Dim htmlColor As String = $"#{rgbColor.R:X2}{rgbColor.G:X2}{rgbColor.B:X2}"

							If putToClipboard Then
								Try
									' A clipboard failure is ignored, so the chosen color is still
									' returned.
									Clipboard.SetText(htmlColor)
								Catch
								End Try
							End If
							Return htmlColor

						Else
							' Closing the dialog without OK returns an empty string.
							Return ""
						End If
					End Using

				Case "DLGMESSAGE"

					' 1. Text
					Dim messageText As String = If(ParamList.Length > 0, ParamList(0), "")

					' 2. Typ
					Dim iconTypeStr As String = If(ParamList.Length > 1, ParamList(1).ToLower(), "info")
					' 3. Schaltflächen
					Dim buttonTypeStr As String = If(ParamList.Length > 2, ParamList(2).ToLower(), "ok")
					' 4. Titel
					Dim dialogTitle As String = If(ParamList.Length > 3, ParamList(3), "IXDELIX")
					' 5. Clipboard
					Dim putToClipboard As String = If(ParamList.Length > 4, ParamList(4).ToLower(), "false")

					' -- Icon auswerten --
					Dim tmpIconType As MessageBoxIcon = MessageBoxIcon.Information
					' Icon and button words are compared lower-cased; an unknown word matches no
					' Case and keeps the Information icon and the OK button set as defaults above.
					Select Case iconTypeStr
						Case "info" : tmpIconType = MessageBoxIcon.Information
						Case "warn", "warning" : tmpIconType = MessageBoxIcon.Exclamation
						Case "err", "error" : tmpIconType = MessageBoxIcon.Error
						Case "frage", "question", "q" : tmpIconType = MessageBoxIcon.Question
					End Select

					' -- Buttons auswerten --
					Dim tmpButtonType As MessageBoxButtons = MessageBoxButtons.OK
					' Button sets are named by one word each, for example "yesnocancel" for three
					' buttons.
					Select Case buttonTypeStr
						Case "ok" : tmpButtonType = MessageBoxButtons.OK
						Case "okcancel" : tmpButtonType = MessageBoxButtons.OKCancel
						Case "yesno" : tmpButtonType = MessageBoxButtons.YesNo
						Case "yesnocancel" : tmpButtonType = MessageBoxButtons.YesNoCancel
						Case "retrycancel" : tmpButtonType = MessageBoxButtons.RetryCancel
						Case "abortretryignore" : tmpButtonType = MessageBoxButtons.AbortRetryIgnore
					End Select

					' -- In Zwischenablage kopieren --
					If putToClipboard = "1" Or putToClipboard = "true" Or putToClipboard = "ja" Then
						' Only "1", "true" or "ja" reach this copy; a clipboard failure is ignored
						' and the message box still shows.
						Try
							Clipboard.SetText(messageText)
						Catch
						End Try
					End If

					' -- Meldung anzeigen und Ergebnis zurückgeben --
					Dim dlgResult As DialogResult = MessageBox.Show(messageText, dialogTitle, tmpButtonType, tmpIconType)
					' DialogResult.ToString gives the English member name, such as "OK", "Cancel",
					' "Yes", "No", "Retry", "Abort" or "Ignore", which is what the script
					' receives.
					Return dlgResult.ToString


			End Select
			' Reached after a Case that does not return, as when GETORDERDAYS or
			' GETAMBORDERDAYSXML swallow an error, or after an unknown command; the function then
			' returns Nothing.
			Exit Function
		Catch ex As Exception
		End Try
	End Function

	''' <summary>
	''' Numbering starts at 1 so the day-list loops can run from ftNeujahr to ftWeihnachtsfeiertag2
	''' over every holiday, and FeiertagText keys use the same numbers as text.
	''' </summary>
	Private Enum feiertage
		ftNeujahr = 1
		ftErscheinungsfest = 2
		ftKarfreitag = 3
		ftOstersonntag = 4
		ftOstermontag = 5
		ftMaifeiertag = 6
		ftChristiHimmelfahrt = 7
		ftPfingstmontag = 8
		ftFronleichnam = 9
		ftMariaeHimmelfahrt = 10
		ftTagDerEinheit = 11
		ftReformationstag = 12
		ftAllerheiligen = 13
		ftBussUndBettag = 14
		ftWeihnachtsfeiertag1 = 15
		ftWeihnachtsfeiertag2 = 16
	End Enum
	''' <summary>
	''' Values equal the results of Weekday when the week starts on Sunday, as every Weekday call
	''' compared against this enum requests.
	''' </summary>
	Private Enum eWeekDay
		Sunday = 1
		Monday = 2
		Tuesday = 3
		Wednesday = 4
		Thursday = 5
		Friday = 6
		Saturday = 7
	End Enum
	''' <summary>
	''' Each state is a distinct power of two, so any set of states fits into one integer mask that
	''' IstFeiertagIn tests with And.
	''' </summary>
	Private Enum Bundeslaender
		blBadenWuerttemberg = 1
		blBayern = 2
		blBerlin = 4
		blBrandenburg = 8
		blBremen = 16
		blHamburg = 32
		blHessen = 64
		blMecklenburgVorpommern = 128
		blNiedersachsen = 256
		blNordrheinWestfalen = 512
		blRheinlandPfalz = 1024
		blSaarland = 2048
		blSachsen = 4096
		blSachsenAnhalt = 8192
		blSchleswigHolstein = 16384
		blThueringen = 32768
	End Enum
	''' <summary>
	''' Computes Easter Sunday with integer arithmetic: a is the year's place in the 19-year cycle,
	''' a1 and b1 are century corrections, m is the offset of the spring full moon and d the days
	''' from there to the following Sunday. DateSerial rolls day numbers past 31 into April. For
	''' Jahr 2025: a=11, b=20, a1=4, b1=13, m=23, d=167 Mod 7=6, e=51, so March 51 becomes April 20.
	''' A Jahr of 0 means the current year.
	''' </summary>
	Private Function Ostersonntag(Optional ByVal Jahr As Long = 0) As System.DateTime
		If Jahr = 0 Then Jahr = Year(Now())
		Dim a As Long, b As Long, a1 As Long, b1 As Long, m As Long, d As Long, e As Long
		a = Jahr Mod 19
		b = Jahr \ 100
		a1 = (8 * b + 13) \ 25 - 2			'das ist die Korrektur auf die Mondbahn
		b1 = b - Jahr \ 400 - 2				'das ist die Anpassung an die Schaltjahre
		' Mod binds tighter than +, so only (15 - a1 + b1) is reduced before the sum, and the
		' whole sum is then reduced again; for 2025 that is (209 + 24) Mod 30 = 23.
		m = (19 * (Jahr Mod 19) + (15 - a1 + b1) Mod 30) Mod 30
		' The two corrections keep m at 28 or below, and m plus at most 6 for d plus 22 gives at
		' most 56, so the result lies no later than 25 April.
		If m = 28 Then
			If a > 10 Then
				m = 27
			End If
		ElseIf m = 29 Then
			m = 28
		End If
		d = (b1 + 6 * m + 2 * (Jahr Mod 4) + 4 * (Jahr Mod 7) + 6) Mod 7
		e = m + d + 22
		Ostersonntag = DateSerial(Jahr, 3, e)
	End Function
	''' <summary>
	''' Returns one holiday's date in the given year: fixed holidays through DateSerial, movable
	''' ones as day offsets from Easter Sunday (−2, +1, +39, +50, +60). A value outside the enum
	''' matches no Case and returns the default Date.
	''' </summary>
	Private Function Feiertagsdatum(ByVal Feiertag As feiertage, Optional ByVal Jahr As Long = 0) As Date
		If Jahr = 0 Then Jahr = Year(Now)
		Select Case Feiertag
			Case feiertage.ftNeujahr
				Feiertagsdatum = DateSerial(Jahr, 1, 1)
			Case feiertage.ftErscheinungsfest
				Feiertagsdatum = DateSerial(Jahr, 1, 6)
			Case feiertage.ftKarfreitag
				Feiertagsdatum = DateAdd("d", -2, Ostersonntag(Jahr))
			Case feiertage.ftOstersonntag
				Feiertagsdatum = Ostersonntag(Jahr)
			Case feiertage.ftOstermontag
				Feiertagsdatum = DateAdd("d", 1, Ostersonntag(Jahr))
			Case feiertage.ftMaifeiertag
				Feiertagsdatum = DateSerial(Jahr, 5, 1)
			Case feiertage.ftChristiHimmelfahrt
				Feiertagsdatum = DateAdd("d", 39, Ostersonntag(Jahr))
			Case feiertage.ftPfingstmontag
				Feiertagsdatum = DateAdd("d", 50, Ostersonntag(Jahr))
			Case feiertage.ftFronleichnam
				Feiertagsdatum = DateAdd("d", 60, Ostersonntag(Jahr))
			Case feiertage.ftMariaeHimmelfahrt
				Feiertagsdatum = DateSerial(Jahr, 8, 15)
			Case feiertage.ftTagDerEinheit
				Feiertagsdatum = DateSerial(Jahr, 10, 3)
			Case feiertage.ftReformationstag
				Feiertagsdatum = DateSerial(Jahr, 10, 31)
			Case feiertage.ftAllerheiligen
				Feiertagsdatum = DateSerial(Jahr, 11, 1)
			Case feiertage.ftBussUndBettag
				' Weekday here counts Monday as 1, so the day argument is −7 − w and DateSerial
				' counts back from 30 November. If 25 December is a Wednesday (w=3), the argument
				' is −10, which is 20 November. Across w from 1 to 7 the result is always the
				' Wednesday between 16 and 22 November.
				Feiertagsdatum = DateSerial(Jahr, 12, 25 - Weekday(DateSerial(Jahr, 12, 25), FirstDayOfWeek.Monday) - 28 - 4)
			Case feiertage.ftWeihnachtsfeiertag1
				Feiertagsdatum = DateSerial(Jahr, 12, 25)
			Case feiertage.ftWeihnachtsfeiertag2
				Feiertagsdatum = DateSerial(Jahr, 12, 26)
		End Select
	End Function
	''' <summary>
	''' Full German name for one state flag; a combined mask or 0 matches no Case and returns
	''' Nothing.
	''' </summary>
	Private Function Bundeslandname(ByVal Bundesland As Bundeslaender) As String
		Select Case Bundesland
			Case Bundeslaender.blBadenWuerttemberg
				Bundeslandname = "Baden-Württemberg"
			Case Bundeslaender.blBayern
				Bundeslandname = "Bayern"
			Case Bundeslaender.blBerlin
				Bundeslandname = "Berlin"
			Case Bundeslaender.blBrandenburg
				Bundeslandname = "Brandenburg"
			Case Bundeslaender.blBremen
				Bundeslandname = "Bremen"
			Case Bundeslaender.blHamburg
				Bundeslandname = "Hamburg"
			Case Bundeslaender.blHessen
				Bundeslandname = "Hessen"
			Case Bundeslaender.blMecklenburgVorpommern
				Bundeslandname = "Mecklenburg-Vorpommern"
			Case Bundeslaender.blNiedersachsen
				Bundeslandname = "Niedersachsen"
			Case Bundeslaender.blNordrheinWestfalen
				Bundeslandname = "Nordrhein-Westfalen"
			Case Bundeslaender.blRheinlandPfalz
				Bundeslandname = "Rheinland-Pfalz"
			Case Bundeslaender.blSaarland
				Bundeslandname = "Saarland"
			Case Bundeslaender.blSachsen
				Bundeslandname = "Sachsen"
			Case Bundeslaender.blSachsenAnhalt
				Bundeslandname = "Sachsen-Anhalt"
			Case Bundeslaender.blSchleswigHolstein
				Bundeslandname = "Schleswig-Holstein"
			Case Bundeslaender.blThueringen
				Bundeslandname = "Thüringen"
		End Select
	End Function

	''' <summary>
	''' Maps a two-letter state code, case-insensitively, to its flag. An unknown, empty or missing
	''' code matches no Case and yields 0, which IstFeiertagIn treats as no state, so only
	''' nationwide holidays apply.
	''' </summary>
	Private Function getBundeslandname(ByVal Bundesland As String) As Bundeslaender
		Select Case LCase(Bundesland)
			Case "bw"
				Return Bundeslaender.blBadenWuerttemberg
			Case "by"
				Return Bundeslaender.blBayern
			Case "be"
				Return Bundeslaender.blBerlin
			Case "bb"
				Return Bundeslaender.blBrandenburg
			Case "hb"
				Return Bundeslaender.blBremen
			Case "hh"
				Return Bundeslaender.blHamburg
			Case "he"
				Return Bundeslaender.blHessen
			Case "mv"
				Return Bundeslaender.blMecklenburgVorpommern
			Case "ni"
				Return Bundeslaender.blNiedersachsen
			Case "nw"
				Return Bundeslaender.blNordrheinWestfalen
			Case "rp"
				Return Bundeslaender.blRheinlandPfalz
			Case "sl"
				Return Bundeslaender.blSaarland
			Case "sn"
				Return Bundeslaender.blSachsen
			Case "st"
				Return Bundeslaender.blSachsenAnhalt
			Case "sh"
				Return Bundeslaender.blSchleswigHolstein
			Case "th"
				Return Bundeslaender.blThueringen
		End Select
	End Function

	''' <summary>
	''' Upper-case two-letter code for one state flag, the reverse of getBundeslandname; a combined
	''' mask or 0 returns Nothing.
	''' </summary>
	Private Function Bundeslandkuerzel(ByVal Bundesland As Bundeslaender) As String
		Select Case Bundesland
			Case Bundeslaender.blBadenWuerttemberg
				Bundeslandkuerzel = "BW"
			Case Bundeslaender.blBayern
				Bundeslandkuerzel = "BY"
			Case Bundeslaender.blBerlin
				Bundeslandkuerzel = "BE"
			Case Bundeslaender.blBrandenburg
				Bundeslandkuerzel = "BB"
			Case Bundeslaender.blBremen
				Bundeslandkuerzel = "HB"
			Case Bundeslaender.blHamburg
				Bundeslandkuerzel = "HH"
			Case Bundeslaender.blHessen
				Bundeslandkuerzel = "HE"
			Case Bundeslaender.blMecklenburgVorpommern
				Bundeslandkuerzel = "MV"
			Case Bundeslaender.blNiedersachsen
				Bundeslandkuerzel = "NI"
			Case Bundeslaender.blNordrheinWestfalen
				Bundeslandkuerzel = "NW"
			Case Bundeslaender.blRheinlandPfalz
				Bundeslandkuerzel = "RP"
			Case Bundeslaender.blSaarland
				Bundeslandkuerzel = "SL"
			Case Bundeslaender.blSachsen
				Bundeslandkuerzel = "SN"
			Case Bundeslaender.blSachsenAnhalt
				Bundeslandkuerzel = "ST"
			Case Bundeslaender.blSchleswigHolstein
				Bundeslandkuerzel = "SH"
			Case Bundeslaender.blThueringen
				Bundeslandkuerzel = "TH"
		End Select
	End Function

	''' <summary>
	''' Takes the holiday number as text, so "9" gives "Fronleichnam"; text outside "1" to "16"
	''' returns Nothing.
	''' </summary>
	Private Function FeiertagText(ByVal Feiertag As String) As String
		Select Case Feiertag
			Case "1"
				FeiertagText = "Neujahr"
			Case "2"
				FeiertagText = "Heilige Drei Könige"
			Case "3"
				FeiertagText = "Karfreitag"
			Case "4"
				FeiertagText = "Ostersonntag"
			Case "5"
				FeiertagText = "Ostermontag"
			Case "6"
				FeiertagText = "Tag der Arbeit"
			Case "7"
				FeiertagText = "Christi Himmelfahrt"
			Case "8"
				FeiertagText = "Pfingstmontag"
			Case "9"
				FeiertagText = "Fronleichnam"
			Case "10"
				FeiertagText = "Mariä Himmelfahrt"
			Case "11"
				FeiertagText = "Tag der Deutschen Einheit"
			Case "12"
				FeiertagText = "Reformationstag"
			Case "13"
				FeiertagText = "Allerheiligen"
			Case "14"
				FeiertagText = "Buß- und Bettag"
			Case "15"
				FeiertagText = "1. Weihnachtsfeiertag"
			Case "16"
				FeiertagText = "2. Weihnachtsfeiertag"
		End Select
	End Function
	''' <summary>
	''' Each key carries a trailing space, so only input such as "9 " matches; the result is the
	''' enum member name as text, and anything else returns Nothing.
	''' </summary>
	Private Function FeiertagTyp(ByVal Feiertag As String) As String
		Select Case Feiertag
			Case "1 "
				FeiertagTyp = "ftNeujahr"
			Case "2 "
				FeiertagTyp = "ftErscheinungsfest"
			Case "3 "
				FeiertagTyp = "ftKarfreitag"
			Case "4 "
				FeiertagTyp = "ftOstersonntag"
			Case "5 "
				FeiertagTyp = "ftOstermontag"
			Case "6 "
				FeiertagTyp = "ftMaifeiertag"
			Case "7 "
				FeiertagTyp = "ftChristiHimmelfahrt"
			Case "8 "
				FeiertagTyp = "ftPfingstmontag"
			Case "9 "
				FeiertagTyp = "ftFronleichnam"
			Case "10 "
				FeiertagTyp = "ftMariaeHimmelfahrt"
			Case "11 "
				FeiertagTyp = "ftTagDerEinheit"
			Case "12 "
				FeiertagTyp = "ftReformationstag"
			Case "13 "
				FeiertagTyp = "ftAllerheiligen"
			Case "14 "
				FeiertagTyp = "ftBussUndBettag"
			Case "15 "
				FeiertagTyp = "ftWeihnachtsfeiertag1"
			Case "16 "
				FeiertagTyp = "ftWeihnachtsfeiertag2"
		End Select
	End Function

	''' <summary>
	''' Called without a state, only the ten nationwide holidays listed in the first Select return
	''' True. With a state, each regional holiday returns True only when the state's bit lies inside
	''' that holiday's mask, that is when (Bundesland And mask) equals Bundesland. Nationwide
	''' holidays other than ftTagDerEinheit match no inner Case and keep the True from the first
	''' Select.
	''' </summary>
	Private Function IstFeiertagIn(ByVal Feiertag As feiertage, Optional ByVal Bundesland As Bundeslaender = 0) As Boolean
		' Rückgabe true, wenn Feiertag bundesweit gefeiert wird oder den Feiertag im übergebenen Bundesland
		Select Case Feiertag
			Case feiertage.ftNeujahr, feiertage.ftKarfreitag, feiertage.ftOstersonntag, feiertage.ftOstermontag, feiertage.ftMaifeiertag, feiertage.ftChristiHimmelfahrt, feiertage.ftPfingstmontag, feiertage.ftTagDerEinheit, feiertage.ftWeihnachtsfeiertag1, feiertage.ftWeihnachtsfeiertag2
				IstFeiertagIn = True

		End Select

		' Any nonzero flag counts as True here; the default 0 skips the regional checks entirely.
		If Bundesland Then
			Select Case Feiertag
				Case feiertage.ftTagDerEinheit
					'bundesweiter Feiertag, keine Prüfung je Bundesland
					Exit Function
				Case feiertage.ftErscheinungsfest
					' The state's single bit must appear in the mask for the holiday to count; a
					' state outside the mask gives False.
					IstFeiertagIn = (Bundesland And 8195) = Bundesland
				Case feiertage.ftFronleichnam
					IstFeiertagIn = (Bundesland And 3651) = Bundesland
				Case feiertage.ftMariaeHimmelfahrt
					IstFeiertagIn = (Bundesland And 2050) = Bundesland
				Case feiertage.ftReformationstag
					IstFeiertagIn = (Bundesland And 61880) = Bundesland
				Case feiertage.ftAllerheiligen
					IstFeiertagIn = (Bundesland And 3587) = Bundesland
				Case feiertage.ftBussUndBettag
					' Only the Sachsen flag passes this test.
					IstFeiertagIn = (Bundesland And Bundeslaender.blSachsen) = Bundesland
			End Select
		End If
	End Function

	''' <summary>
	''' Counts the days from aufDatum to entDatum, plus one when inklLetzterTag is set. It subtracts
	''' each day that is a holiday, Saturday or Sunday when the matching flag is set, then subtracts
	''' the patient's interruption rows when mitUnterbrechungen is set. For a Monday to the
	''' following Monday inclusive, with a nationwide holiday on the Wednesday and all three flags
	''' set, there are 8 days minus the holiday, Saturday and Sunday, which gives 5. Errors show a
	''' message box and return 0.
	''' </summary>
	Public Function getDauer(ByVal PatientID As String,
							 ByVal aufDatum As Date,
							 ByVal entDatum As Date,
							 ByVal ohneFeiertage As Boolean,
							 ByVal ohneSamstage As Boolean,
							 ByVal ohneSonntage As Boolean,
							 ByVal inklLetzterTag As Boolean,
							 ByVal bundesLand As String,
							 Optional ByVal mitUnterbrechungen As Boolean = False,
							 Optional ByVal ID As Long = 0,
							 Optional ByVal fldName As String = "",
							 Optional ByVal dbName As String = "",
							 Optional ByVal dbTabelle As String = "") As Integer
		Try
			' DateDiff gives 0 for the same day and a negative number when entDatum lies before
			' aufDatum; in that case the loop below does not run.
			Dim dauer As Integer = DateDiff("d", aufDatum, entDatum)
			If inklLetzterTag Then dauer = dauer + 1

			Dim chkDatum As DateTime
			Dim strJahr As String = ""
			Dim tmpCounter As Integer = 0
			Dim ignoriertFT As Boolean = False
			Dim anzahlDauer As Integer = dauer
			Dim I As Integer

			Dim unterbrochenerTage As Integer

			For I = 1 To dauer			' <--- localize taglich
				If I = 1 Then
					tmpCounter = 0
				Else
					tmpCounter = tmpCounter + 1
				End If
				chkDatum = DateAdd("d", tmpCounter, aufDatum)
				strJahr = chkDatum.Year
				If ohneFeiertage Then
					For pTag As feiertage = feiertage.ftNeujahr To feiertage.ftWeihnachtsfeiertag2		' <---  ftneujahr wg. enumerationen bei 1 beginnend
						' CStr of a midnight DateTime yields only the short date in the current
						' culture, so it compares equal to ToShortDateString of the holiday; a
						' date carrying a time of day never matches.
						If CStr(chkDatum) = Feiertagsdatum(pTag, strJahr).ToShortDateString Then
							' Prüfen ob in diesem Tag ein Feiertag ist
							If IstFeiertagIn(pTag) Then
								' ja, somit nicht weiter prüfen
								ignoriertFT = True
								chkDatum = chkDatum.Date.AddDays(1)
								Exit For
							Else
								' The state-specific rule is asked only for holidays that are not
								' nationwide, with the code first mapped by getBundeslandname.
								If IstFeiertagIn(pTag, getBundeslandname(bundesLand)) Then
									' ja, somit nicht weiter prüfen
									ignoriertFT = True
									chkDatum = chkDatum.Date.AddDays(1)
									Exit For
								End If
							End If
						End If
					Next pTag
				End If

				' The Saturday and Sunday checks run only if the day was not already dropped, so a
				' holiday falling on a weekend is subtracted once.
				If ohneSamstage And Not ignoriertFT Then
					Dim tmpDay As Integer = Weekday(chkDatum, FirstDayOfWeek.Sunday)
					If tmpDay = eWeekDay.Saturday Then
						ignoriertFT = True
						chkDatum = chkDatum.Date.AddDays(1)
					End If
				End If
				If ohneSonntage And Not ignoriertFT Then
					Dim tmpDay As Integer = Weekday(chkDatum, FirstDayOfWeek.Sunday)
					If tmpDay = eWeekDay.Sunday Then
						ignoriertFT = True
						chkDatum = chkDatum.Date.AddDays(1)
					End If
				End If

				' Each dropped day lowers the count by one, and the flag is reset for the next
				' pass.
				If ignoriertFT Then
					ignoriertFT = False
					anzahlDauer = anzahlDauer - 1
					Console.WriteLine(anzahlDauer.ToString)
				End If

			Next

			' unterbrochenerTage stays 0 unless mitUnterbrechungen is set, so the subtraction
			' below is neutral otherwise.
			If mitUnterbrechungen Then
				unterbrochenerTage = getBreakDayCount(dbName, PatientID)
			End If

			anzahlDauer = anzahlDauer - unterbrochenerTage
			Return anzahlDauer
		Catch ex As Exception
			MsgBox(ex.Message)
		End Try
	End Function

	''' <summary>
	''' Lists as myList entries each day from startDatum up to the day before entDatum, or through
	''' entDatum when inklLetzterTag is set, that survives the same holiday, Saturday and Sunday
	''' filters as getDauer. A filtered day is not added, so every added entry keeps the flags
	''' cleared at the top of its pass. Errors show a message box and return Nothing.
	''' </summary>
	Private Function getDatumVonBis(ByVal startDatum As Date,
									ByVal entDatum As Date,
									ByVal ohneFeiertage As Boolean,
									ByVal ohneSamstage As Boolean,
									ByVal ohneSonntage As Boolean,
									ByVal inklLetzterTag As Boolean,
									ByVal bundesLand As String) As List(Of myList)
		Try
			Dim chkDatum As String = ""
			Dim strJahr As String = ""
			Dim tmpCounter As Integer = 0
			Dim tmpTag As String = ""
			Dim ignoriertFT As Boolean
			Dim berechnungOhneFeiertag As Boolean
			Dim berechnungOhneSamstag As Boolean
			Dim berechnungOhneSonntag As Boolean
			Dim istFeiertag As Boolean
			Dim noOrderDay As Boolean

			Dim tmpList As New List(Of myList)
			Dim tmpCount As Integer = DateDiff("d", startDatum, entDatum)

			If inklLetzterTag Then tmpCount = tmpCount + 1

			For i As Integer = 1 To tmpCount
				If i = 1 Then
					tmpCounter = 0
				Else
					tmpCounter = tmpCounter + 1
				End If
				berechnungOhneFeiertag = False
				berechnungOhneSamstag = False
				berechnungOhneSonntag = False
				istFeiertag = False
				noOrderDay = False

				chkDatum = DateAdd("d", tmpCounter, startDatum).ToShortDateString
				' The year is read as the last four characters of the short date text, so the
				' current culture's short date format must end with a four-digit year, as
				' dd.MM.yyyy does.
				strJahr = chkDatum.Substring(chkDatum.Length - 4)

				If ohneFeiertage Then
					For pTag As feiertage = feiertage.ftNeujahr To feiertage.ftWeihnachtsfeiertag2		' <---  ftneujahr wg. enumeration bei 1 beginnend
						If chkDatum = Feiertagsdatum(pTag, strJahr).ToShortDateString Then
							' Prüfen ob in diesem Tag ein Feiertag ist
							If IstFeiertagIn(pTag) Then
								' ja, somit nicht weiter prüfen
								ignoriertFT = True
								If ohneFeiertage Then
									berechnungOhneFeiertag = True
									noOrderDay = True
								End If
								istFeiertag = True
								Exit For
							Else
								If IstFeiertagIn(pTag, getBundeslandname(bundesLand)) Then
									' ja, somit nicht weiter prüfen
									ignoriertFT = True
									If ohneFeiertage Then
										berechnungOhneFeiertag = True
										noOrderDay = True
									End If
									istFeiertag = True
									Exit For
								End If
							End If

						End If
					Next pTag
				End If

				If ohneSamstage And Not ignoriertFT Then
					' Weekday converts the date text back to a Date in the current culture.
					Dim tmpDay As Integer = Weekday(chkDatum, FirstDayOfWeek.Sunday)
					If tmpDay = eWeekDay.Saturday Then
						ignoriertFT = True
						berechnungOhneSamstag = True
						noOrderDay = True
					End If
				End If
				If ohneSonntage And Not ignoriertFT Then
					Dim tmpDay As Integer = Weekday(chkDatum, FirstDayOfWeek.Sunday)
					If tmpDay = eWeekDay.Sunday Then
						ignoriertFT = True
						berechnungOhneSonntag = True
						noOrderDay = True
					End If
				End If

				' The two-letter German weekday goes into tag for every added day.
				Dim tmpW As Integer = Weekday(chkDatum, FirstDayOfWeek.Sunday)
				Select Case tmpW
					Case eWeekDay.Sunday
						tmpTag = "So"
					Case eWeekDay.Monday
						tmpTag = "Mo"
					Case eWeekDay.Tuesday
						tmpTag = "Di"
					Case eWeekDay.Wednesday
						tmpTag = "Mi"
					Case eWeekDay.Thursday
						tmpTag = "Do"
					Case eWeekDay.Friday
						tmpTag = "Fr"
					Case eWeekDay.Saturday
						tmpTag = "Sa"
				End Select

				If Not ignoriertFT Then
					tmpList.Add(New myList With {.datum = chkDatum,
												 .tag = tmpTag,
												 .berechnungOhneFeiertag = berechnungOhneFeiertag,
												 .berechnungOhneSamstag = berechnungOhneSamstag,
												 .berechnungOhneSonntag = berechnungOhneSonntag,
												 .istFeiertag = istFeiertag,
												 .noOrderDay = noOrderDay})
				End If
				' Reset here because ignoriertFT is not cleared with the other flags at the top of
				' the loop.
				ignoriertFT = False
			Next
			Return tmpList
		Catch ex As Exception
			MsgBox(ex.Message)
		End Try
	End Function
	''' <summary>
	''' Applies the same per-day filters and entry layout as getDatumVonBis and feeds
	''' getAmbOrderDaysXML; the two functions share no code, so a change to the filter rules affects
	''' only the one that is edited.
	''' </summary>
	Private Function getDatumVonBisAmbXML(ByVal startDatum As Date,
										  ByVal entDatum As Date,
										  ByVal ohneFeiertage As Boolean,
										  ByVal ohneSamstage As Boolean,
										  ByVal ohneSonntage As Boolean,
										  ByVal inklLetzterTag As Boolean,
										  ByVal bundesLand As String) As List(Of myList)
		' Achtung: diese Funktion wir verwendet für die AmbXML
		Try
			Dim chkDatum As String = ""
			Dim strJahr As String = ""
			Dim tmpCounter As Integer = 0
			Dim tmpTag As String = ""
			Dim ignoriertFT As Boolean
			Dim berechnungOhneFeiertag As Boolean
			Dim berechnungOhneSamstag As Boolean
			Dim berechnungOhneSonntag As Boolean
			Dim istFeiertag As Boolean
			Dim noOrderDay As Boolean

			Dim tmpList As New List(Of myList)
			Dim tmpCount As Integer = DateDiff("d", startDatum, entDatum)

			If inklLetzterTag Then tmpCount = tmpCount + 1

			For i As Integer = 1 To tmpCount
				If i = 1 Then
					tmpCounter = 0
				Else
					tmpCounter = tmpCounter + 1
				End If
				berechnungOhneFeiertag = False
				berechnungOhneSamstag = False
				berechnungOhneSonntag = False
				istFeiertag = False
				noOrderDay = False

				chkDatum = DateAdd("d", tmpCounter, startDatum).ToShortDateString
				' Same four-digit-year precondition on the short date format as in getDatumVonBis.
				strJahr = chkDatum.Substring(chkDatum.Length - 4)

				If ohneFeiertage Then
					For pTag As feiertage = feiertage.ftNeujahr To feiertage.ftWeihnachtsfeiertag2		' <---  ftneujahr wg. enumeration bei 1 beginnend
						If chkDatum = Feiertagsdatum(pTag, strJahr).ToShortDateString Then
							' Prüfen ob in diesem Tag ein Feiertag ist
							If IstFeiertagIn(pTag) Then
								' ja, somit nicht weiter prüfen
								ignoriertFT = True
								If ohneFeiertage Then
									berechnungOhneFeiertag = True
									noOrderDay = True
								End If
								istFeiertag = True
								Exit For
							Else
								If IstFeiertagIn(pTag, getBundeslandname(bundesLand)) Then
									' ja, somit nicht weiter prüfen
									ignoriertFT = True
									If ohneFeiertage Then
										berechnungOhneFeiertag = True
										noOrderDay = True
									End If
									istFeiertag = True
									Exit For
								End If
							End If

						End If
					Next pTag
				End If

				If ohneSamstage And Not ignoriertFT Then
					Dim tmpDay As Integer = Weekday(chkDatum, FirstDayOfWeek.Sunday)
					If tmpDay = eWeekDay.Saturday Then
						ignoriertFT = True
						berechnungOhneSamstag = True
						noOrderDay = True
					End If
				End If
				If ohneSonntage And Not ignoriertFT Then
					Dim tmpDay As Integer = Weekday(chkDatum, FirstDayOfWeek.Sunday)
					If tmpDay = eWeekDay.Sunday Then
						ignoriertFT = True
						berechnungOhneSonntag = True
						noOrderDay = True
					End If
				End If

				Dim tmpW As Integer = Weekday(chkDatum, FirstDayOfWeek.Sunday)
				Select Case tmpW
					Case eWeekDay.Sunday
						tmpTag = "So"
					Case eWeekDay.Monday
						tmpTag = "Mo"
					Case eWeekDay.Tuesday
						tmpTag = "Di"
					Case eWeekDay.Wednesday
						tmpTag = "Mi"
					Case eWeekDay.Thursday
						tmpTag = "Do"
					Case eWeekDay.Friday
						tmpTag = "Fr"
					Case eWeekDay.Saturday
						tmpTag = "Sa"
				End Select

				If Not ignoriertFT Then
					tmpList.Add(New myList With {.datum = chkDatum,
												 .tag = tmpTag,
												 .berechnungOhneFeiertag = berechnungOhneFeiertag,
												 .berechnungOhneSamstag = berechnungOhneSamstag,
												 .berechnungOhneSonntag = berechnungOhneSonntag,
												 .istFeiertag = istFeiertag,
												 .noOrderDay = noOrderDay})	' ---> Der NoorderDay ist neu!
				End If
				ignoriertFT = False
			Next
			Return tmpList
		Catch ex As Exception
			MsgBox(ex.Message)
		End Try
	End Function
	''' <summary>
	''' Finds the end date of a stay of dauer counted days. aufDatum counts as day one without being
	''' checked, and each further day is reached by stepping forward past days that checkNextDay
	''' rejects. When dbName is given, the patient's interruption count lengthens the stay first.
	''' For a Friday start, dauer 3 and weekends skipped: dauer becomes 2, the first step passes
	''' Saturday and Sunday to Monday, and the second lands on Tuesday. A dauer of 1 or less returns
	''' aufDatum.
	''' </summary>
	Private Function getEntDatum(ByVal aufDatum As Date,
								 ByVal dauer As Integer,
								 ByVal ohneFeiertage As Boolean,
								 ByVal ohneSamstage As Boolean,
								 ByVal ohneSonntage As Boolean,
								 ByVal inklLetzterTag As Boolean,
								 ByVal bundesLand As String,
								 Optional ByVal ID As Long = 0,
								 Optional ByVal dbName As String = "") As Date
		Try
			If dbName <> "" Then
				Dim breakDay As Integer = getBreakDayCount(dbName, ID)
				dauer = dauer + breakDay
			End If
			' One is subtracted because the start day already counts as the first day.
			dauer = dauer - 1

			aufDatum.Date.AddDays(dauer)

			Dim tmpDate As DateTime = aufDatum
			For i As Integer = 1 To dauer
				tmpDate = tmpDate.Date.AddDays(1)
				Do Until checkNextDay(tmpDate, bundesLand, ohneFeiertage, ohneSamstage, ohneSonntage) = True
					tmpDate = tmpDate.Date.AddDays(1)
				Loop
			Next

			Return tmpDate
		Catch ex As Exception
			MsgBox(ex.Message)
		End Try
	End Function
	''' <summary>
	''' Returns True when chkDate counts as a day: not a nationwide or state holiday if
	''' ohneFeiertage is set, and not a Saturday or Sunday when those flags are set. Errors show a
	''' message box and return False.
	''' </summary>
	Private Function checkNextDay(ByVal chkDate As Date, ByVal bundesLand As String, ByVal ohneFeiertage As Boolean, ByVal ohneSamstage As Boolean, ByVal ohneSonntage As Boolean) As Boolean
		Try
			If ohneFeiertage Then
				For pTag As feiertage = feiertage.ftNeujahr To feiertage.ftWeihnachtsfeiertag2
					' The text comparison needs chkDate at midnight so that CStr gives only the
					' date; getEntDatum passes .Date values, which meets this.
					If CStr(chkDate) = Feiertagsdatum(pTag, chkDate.Year).ToShortDateString Then
						If IstFeiertagIn(pTag) Then
							Return False
						Else
							If IstFeiertagIn(pTag, getBundeslandname(bundesLand)) Then
								Return False
							End If
						End If
					End If
				Next
			End If
			If ohneSamstage And Weekday(chkDate, FirstDayOfWeek.Sunday) = eWeekDay.Saturday Then
				Return False
			End If
			If ohneSonntage And Weekday(chkDate, FirstDayOfWeek.Sunday) = eWeekDay.Sunday Then
				Return False
			End If
			Return True
		Catch ex As Exception
			MsgBox(ex.Message)
		End Try
	End Function
	''' <summary>
	''' Moves chkDate by dauer days, then steps one day forward when [checked] is True, or one day
	''' backward otherwise, until the date is neither an excluded holiday nor an excluded weekend
	''' day. Continue Do reruns every check after each step, so a step that lands on another
	''' excluded day is handled too. A Saturday with weekends excluded becomes the following Monday
	''' when checked, otherwise the preceding Friday. Errors return the default Date.
	''' </summary>
	Private Function getNextFreeDay(ByVal chkDate As Date,
									dauer As Integer,
									ByVal ohneFeiertage As Boolean,
									ByVal ohneSamstage As Boolean,
									ByVal ohneSonntage As Boolean,
									ByVal inklLetzterTag As Boolean,
									ByVal bundesLand As String,
									Optional ByVal [checked] As Boolean = False) As Date
		Try
			chkDate = chkDate.Date.AddDays(dauer)
			Dim tage As Integer = 0		' ziehe die Anzahl vom Add/DifDay davon um diese nochmal zum Übertrag hinzuzufügen
			Do
				If ohneFeiertage Then
					For pTag As feiertage = feiertage.ftNeujahr To feiertage.ftWeihnachtsfeiertag2
						If CStr(chkDate) = Feiertagsdatum(pTag, chkDate.Year).ToShortDateString Then
							If IstFeiertagIn(pTag) Then
								If [checked] Then
									chkDate = chkDate.Date.AddDays(1)
									tage = tage + 1
								Else
									chkDate = chkDate.Date.AddDays(-1)
									tage = tage - 1
								End If
								Continue Do
							Else
								If IstFeiertagIn(pTag, getBundeslandname(bundesLand)) Then
									If [checked] Then
										chkDate = chkDate.Date.AddDays(1)
										tage = tage + 1
									Else
										chkDate = chkDate.Date.AddDays(-1)
										tage = tage - 1
									End If
									Continue Do
								End If
							End If
						End If
					Next
				End If
				If ohneSamstage And Weekday(chkDate, FirstDayOfWeek.Sunday) = eWeekDay.Saturday Then
					If [checked] Then
						chkDate = chkDate.Date.AddDays(1)
						tage = tage + 1
					Else
						chkDate = chkDate.Date.AddDays(-1)
						tage = tage - 1
					End If
					Continue Do
				End If
				If ohneSonntage And Weekday(chkDate, FirstDayOfWeek.Sunday) = eWeekDay.Sunday Then
					If [checked] Then
						chkDate = chkDate.Date.AddDays(1)
						tage = tage + 1
					Else
						chkDate = chkDate.Date.AddDays(-1)
						tage = tage - 1
					End If
					Continue Do
				End If
				Exit Do
			Loop
			Return chkDate

		Catch ex As Exception

		End Try
	End Function

	''' <summary>
	''' Builds the day list with getDatumVonBis and, when dbName names an existing file, removes
	''' each date stored in unterbrechungen for PatientID. A missing file returns the unfiltered
	''' list, an empty day list returns Nothing, and errors show a message box and return Nothing.
	''' </summary>
	Private Function getOrderDays(ByVal PatientID As Long,
								  ByVal aufDatum As Date,
								  ByVal entDatum As Date,
								  ByVal ohneFeiertage As Boolean,
								  ByVal ohneSamstage As Boolean,
								  ByVal ohneSonntage As Boolean,
								  ByVal inklLetzterTag As Boolean,
								  ByVal BundeslandDigit As String,
								  Optional ByVal dbName As String = "") As List(Of myList)
		Dim db As DAO.Database
		Dim rs As DAO.Recordset
		Dim dbe As New DAO.DBEngine
		Dim tmpList As New List(Of myList)
		Try
			tmpList = getDatumVonBis(aufDatum, entDatum, ohneFeiertage, ohneSamstage, ohneSonntage, inklLetzterTag, BundeslandDigit)

			If tmpList.Count = 0 Then Exit Function
			If dbName <> "" Then
				If Not My.Computer.FileSystem.FileExists(dbName) Then
					Return tmpList
				End If
				db = dbe.OpenDatabase(dbName)
				' PatientID is a Long, so it enters the SQL text as a plain number.
				rs = db.OpenRecordset("select datum from unterbrechungen where patientid=" & PatientID)
				If rs.EOF Then
					db.Close()
					Return tmpList
				End If
				rs.MoveFirst()
				While rs.EOF = False
					For Each p In tmpList
						' Dates are compared as Date values, so different text formats in the
						' table and in the list still match. Exit For is needed because removing
						' from tmpList would invalidate the running For Each enumerator, and it
						' also means each row removes at most one entry.
						If CDate(rs("datum").Value.ToString) = CDate(p.datum) Then
							tmpList.Remove(p)
							Exit For
						End If
					Next
					rs.MoveNext()
				End While
				db.Close()
				Return tmpList
			End If
			Return tmpList
		Catch ex As Exception
			If db IsNot Nothing Then db.Close()
			MsgBox("GetOrderDays benötigt in jedem Fall ein gültiges Start- und Entdatum. " & ex.Message, MsgBoxStyle.Information)
		End Try
	End Function
	''' <summary>
	''' Same interruption filtering, file check and empty-list behaviour as getOrderDays, applied to
	''' the day list from getDatumVonBisAmbXML.
	''' </summary>
	Private Function getAmbOrderDaysXML(ByVal PatientID As Long,
										ByVal aufDatum As Date,
										ByVal entDatum As Date,
										ByVal ohneFeiertage As Boolean,
										ByVal ohneSamstage As Boolean,
										ByVal ohneSonntage As Boolean,
										ByVal inklLetzterTag As Boolean,
										ByVal BundeslandDigit As String,
										Optional ByVal dbName As String = "") As List(Of myList)
		Dim db As DAO.Database
		Dim rs As DAO.Recordset
		Dim dbe As New DAO.DBEngine
		Dim tmpList As New List(Of myList)
		Try
			tmpList = getDatumVonBisAmbXML(aufDatum, entDatum, ohneFeiertage, ohneSamstage, ohneSonntage, inklLetzterTag, BundeslandDigit)

			If tmpList.Count = 0 Then Exit Function
			If dbName <> "" Then
				If Not My.Computer.FileSystem.FileExists(dbName) Then
					Return tmpList
				End If
				db = dbe.OpenDatabase(dbName)
				rs = db.OpenRecordset("select datum from unterbrechungen where patientid=" & PatientID)
				If rs.EOF Then
					db.Close()
					Return tmpList
				End If
				rs.MoveFirst()
				While rs.EOF = False
					For Each p In tmpList
						If CDate(rs("datum").Value.ToString) = CDate(p.datum) Then
							tmpList.Remove(p)
							Exit For
						End If
					Next
					rs.MoveNext()
				End While
				db.Close()
				Return tmpList
			End If
			Return tmpList
		Catch ex As Exception
			If db IsNot Nothing Then db.Close()
			MsgBox("GetOrderDays benötigt in jedem Fall ein gültiges Start- und Entdatum. " & ex.Message, MsgBoxStyle.Information)
		End Try
	End Function
	''' <summary>
	''' Builds a text with one line per ISO calendar week: each line starts with "KW nn:", then a
	''' space, then that week's dates separated by ", ". Dates from two weeks, two in week 1 and one
	''' in week 2, give "KW 01:  d1, d2" and "KW 02:  d3" on two lines. With KW False the dates are
	''' only joined by ", ". Empty input returns Nothing, and each date text is converted to a Date
	''' in the current culture.
	''' </summary>
	Private Function GetListeKW(ByVal Tage As String, ByVal KW As Boolean) As String
		' Tage = durch Leerzeichen getrennte Datumswerte
		' KW = True -> mit Kalenderwochenkommentar

		' [Für jeden Tag] -> prüfen, ob sich die Kalenderwochen unterscheiden -> Kalenderwochentext einfügen
		If Tage & "" <> "" Then
			' Split without a separator splits on whitespace; adjacent spaces yield empty entries,
			' which the check below skips.
			Dim dieTage As List(Of String) = Tage.Split().ToList
			Dim tmpKW As Integer			' gewählte KW 
			Dim tmpResult As String = ""
			Dim tmpPrefix As String = "KW replace: "
			Dim checkKW As Integer		' temporärer Vergleich mit tmpKW

			Try
				For Each d In dieTage		' <--- Work on each Date
					' Verify next(!) date ==> entweder gleiche KW ansonsten Kommentar einfügen
					If d & "" <> "" Then
						If KW = True Then
							' Check, ob sich die KW geändert hat.
							tmpKW = GetWeekNumberNew(d)
							' checkKW starts at 0, which no week number equals, so the first date
							' always opens a new week line.
							If Not tmpKW = checkKW Then
								' Removes the ", " after the previous week's last date before the
								' line break is added.
								If tmpResult & "" <> "" Then If tmpResult.EndsWith(", ") Then tmpResult = tmpResult.Substring(0, tmpResult.Length - 2)
								' GetWeekNumberNew returns an Integer, so the leading zero for
								' weeks 1 to 9 is added here.
								If tmpKW <= 9 Then
									tmpResult = tmpResult & vbNewLine & Replace(tmpPrefix, "replace", "0" & tmpKW) & " " & d & ", "
								Else
									tmpResult = tmpResult & vbNewLine & Replace(tmpPrefix, "replace", tmpKW) & " " & d & ", "
								End If
							Else
								tmpResult = tmpResult & d & ", "
							End If
							checkKW = GetWeekNumberNew(d)
						Else
							tmpResult = tmpResult & d & ", "
						End If

					End If
				Next
				If tmpResult & "" <> "" Then
					If tmpResult.EndsWith(", ") Then tmpResult = tmpResult.Substring(0, tmpResult.Length - 2)
					' The first week line begins with vbNewLine; TrimStart removes it.
					If tmpResult.StartsWith(vbNewLine) Then tmpResult = tmpResult.TrimStart()
					If tmpResult.EndsWith(vbNewLine) Then tmpResult = tmpResult.TrimEnd()
				End If
			Catch ex As Exception
				MsgBox("GetListeKW: " & ex.Message)
			End Try

			' Return 
			Return tmpResult
		End If

	End Function

	''' <summary>
	''' Weeks are counted from the week containing 1 January, which is week 1 regardless of how many
	''' of its days fall in the new year.
	''' </summary>
	Private Function GetWeekNumber(ByVal D As Date) As Integer
		'USA (Sonntag erster Tag der Woche)
		GetWeekNumber = DatePart("ww", D, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
	End Function

	''' <summary>
	''' Returns the ISO 8601 week number, where week 1 starts on the Monday returned by CalendarWeek
	''' for the week containing 4 January. Dates on or after next year's week-1 Monday belong to
	''' week 1. Dates before this year's week-1 Monday take the week of 28 December of the previous
	''' year, which always lies in that year's last week. Any other date that lies 74 days after
	''' this year's week-1 Monday is in week 74 \ 7 + 1 = 11.
	''' </summary>
	Public Function GetWeekNumberNew(dDate As Date) As Integer

		Dim d4 As Date, d5 As Date, a3 As Integer, a4 As Integer

		'Das erste Datum der neuen Kalenderwoche ermitteln
		d4 = CalendarWeek(1, dDate.Year)

		'Das Datum der ersten Woche des nächsten Jahres ermitteln
		d5 = CalendarWeek(1, dDate.Year + 1)

		'Das angegebene Datum  mit neuer Kalenderwoche vergleichen
		'Erste Kalenderwoche des neuen Jahres
		If dDate >= d5 Then
			' a4 is an Integer, so "01" and the Format text below are converted to numbers and the
			' zero padding does not survive.
			a4 = "01"
			'Erste Kalenderwoche des aktuellen Jahres
		ElseIf dDate < d4 Then
			a4 = DatePart(DateInterval.WeekOfYear, New Date(dDate.Year - 1, 12, 28), FirstDayOfWeek.Monday, FirstWeekOfYear.FirstFourDays)
		Else
			'Errechnung der übrigen Kalenderwochen
			a3 = dDate.Subtract(d4).Days
			a4 = Format(a3 \ 7 + 1, "00")
		End If
		'Rückgabewert - Kalenderwoche
		GetWeekNumberNew = a4
	End Function

	''' <summary>
	''' Returns the Monday of ISO week nWeek. nWeekday maps DayOfWeek to 1 for Monday through 7 for
	''' Sunday, the date steps back to the Monday of 4 January's week, then moves forward by whole
	''' weeks. If 4 January is a Thursday (4), the Monday is three days earlier, on 1 January, and
	''' week 11 starts 70 days after that.
	''' </summary>
	Public Function CalendarWeek(nWeek As Integer, nYear As Integer) As Date

		Dim nWeekday As Integer
		Dim d As Date
		'Ermittelt den ersten Tag (Montag) der angegebenen KW
		'Bestimmung des 4. Januar des Jahres
		d = New Date(nYear, 1, 4)
		'Ermitteln des Wochentages
		nWeekday = (CInt(d.DayOfWeek + 6) Mod 7) + 1
		'Das Datum für den ersten Tag (Montag) der Kalenderwoche ermitteln
		CalendarWeek = d.AddDays(1 - nWeekday).AddDays((nWeek - 1) * 7)

	End Function

	''' <summary>
	''' Reads the patient's interruption rows ordered by date and returns their dates as short date
	''' text; no rows returns Nothing, and errors show a message box and return Nothing.
	''' </summary>
	Private Function getBreakDays(ByVal dbName As String, ByVal ID As Long) As List(Of myList)
		Dim dbe As New DAO.DBEngine
		Dim db As DAO.Database
		Dim rs As DAO.Recordset
		Dim tmpList As New List(Of myList)
		Try
			db = dbe.OpenDatabase(dbName)
			rs = db.OpenRecordset("select * from unterbrechungen where patientid=" & ID & " ORDER BY Datum")
			If rs.EOF Then
				db.Close()
				Exit Function
			Else
				' MoveLast makes DAO fetch all rows, so RecordCount holds the full count before
				' the loop starts again from the first row.
				rs.MoveLast(0)
				rs.MoveFirst()
				For i As Integer = 0 To rs.RecordCount - 1
					tmpList.Add(New myList With {.datum = CDate(rs("datum").Value.ToString).ToShortDateString})
					rs.MoveNext()
				Next i
			End If
			db.Close()
			Return tmpList
		Catch ex As Exception
			If rs IsNot Nothing Then rs.Close()
			If db IsNot Nothing Then db.Close()
			MsgBox(ex.Message)
		End Try
	End Function
	''' <summary>
	''' Counts the patient's interruption rows; the result is 0 when there are none, and also 0
	''' after an error, which is reported by message box.
	''' </summary>
	Private Function getBreakDayCount(ByVal dbname As String, ByVal ID As Long) As Integer
		Dim db As DAO.Database = Nothing
		Try
			Dim dbe As New DAO.DBEngine
			Dim rs As DAO.Recordset
			Dim tmpAnzahl As Integer = 0
			db = dbe.OpenDatabase(dbname)
			rs = db.OpenRecordset("select * from unterbrechungen WHERE PatientID=" & ID)
			If rs.EOF Then
				tmpAnzahl = 0
			Else
				' MoveLast is needed here too, because RecordCount only covers rows visited so
				' far.
				rs.MoveLast(0)
				tmpAnzahl = rs.RecordCount
			End If
			rs.Close()
			db.Close()
			Return tmpAnzahl
		Catch ex As Exception
			If db IsNot Nothing Then db.Close()
			MsgBox(ex.Message)
		End Try
	End Function

	''' <summary>
	''' Shows the text in a message box and returns Nothing.
	''' </summary>
	Public Function testMSG(ByVal test As String) As String
		MsgBox(test)
	End Function

	'----->>> ab hier runtercopy von framework
	Public Sub INITPath(Path As String)
		MCAppPath = Path
	End Sub
	''' <summary>
	''' Writes tmpInhalt to the file, appending or replacing it, in the encoding named by tmpFormat,
	''' and returns "True" on success or "" on any failure. Empty, "default", "ansi" and unknown
	''' names all select Windows code page 1252.
	''' </summary>
	Private Function FILESAVE(ByRef tmpDateiname As String,
							  ByRef tmpInhalt As String,
							  ByRef tmpAppend As Boolean,
							  Optional ByRef tmpFormat As String = "") As String
		Try
			Dim tmpEncoding As Encoding

			Select Case If(tmpFormat, "").Trim.ToLowerInvariant
				Case "", "default", "ansi"
					tmpEncoding = Encoding.GetEncoding(1252)
				Case "ascii"
					tmpEncoding = Encoding.ASCII
				Case "unicode"
					tmpEncoding = Encoding.Unicode
				Case "utf7"
					tmpEncoding = Encoding.UTF7
				Case "utf8"
					' "utf8" writes no byte order mark, while "utf8-bom" uses Encoding.UTF8, whose
					' preamble StreamWriter writes at the start of a new or replaced file.
					tmpEncoding = New UTF8Encoding(False)
				Case "utf8-bom", "utf8bom"
					tmpEncoding = Encoding.UTF8
				Case "utf32"
					tmpEncoding = Encoding.UTF32
				Case Else
					tmpEncoding = Encoding.GetEncoding(1252)
			End Select

			' When appending to a non-empty file the stream does not start at position 0, so
			' StreamWriter writes no second byte order mark.
			Using sw As New StreamWriter(tmpDateiname, tmpAppend, tmpEncoding)
				sw.Write(tmpInhalt)
			End Using

			Return "True"
		Catch
			Return ""
		End Try
	End Function


	''' <summary>
	''' Reads the whole file with Encoding.Default, whose code page depends on the runtime and
	''' system settings; any error returns Nothing.
	''' </summary>
	Public Function READFILE(ByRef tmpDateiname As String) As String
		' Liest den Inhalt einer Datei aus
		Try
			Return My.Computer.FileSystem.ReadAllText(tmpDateiname, Encoding.Default)
		Catch ex As Exception

		End Try
	End Function

	''' <summary>
	''' Encodes the text's bytes in Encoding.Default as Base64, so "AB" becomes the bytes 65 and 66
	''' and then "QUI=". BASE64GET reverses this with the same encoding, so a round trip keeps only
	''' characters that encoding can represent. On failure the exception message is returned in
	''' place of a result.
	''' </summary>
	Public Function BASE64SET(ByVal tmpString As String) As String

		Try
			' .Net-Funktion
			Dim byt() As Byte = Encoding.Default.GetBytes(tmpString)
			Return Convert.ToBase64String(byt)

		Catch ex As Exception
			Return ex.Message
		End Try

	End Function
	''' <summary>
	''' Input that is not valid Base64 makes FromBase64String throw, and the exception message is
	''' returned as the result text.
	''' </summary>
	Public Function BASE64GET(ByVal tmpString As String) As String
		Try
			'.Net Funktion
			Dim tmpbase64Bytes() As Byte = Convert.FromBase64String(tmpString)
			Return Encoding.Default.GetString(tmpbase64Bytes)

		Catch ex As Exception
			Return ex.Message
		End Try
	End Function

	''' <summary>
	''' Optionally copies the database into a BCK folder beside it, then compacts it with DAO into
	''' DB &amp; "1", deletes the original and renames the compacted copy into its place. Returns
	''' the backup folder path with a trailing backslash when Backup is set, otherwise "", or
	''' "ERROR: number|description" on failure.
	''' </summary>
	Public Function dbCompress(ByVal DB As String, ByVal Backup As Boolean) As String
		Dim dbe As New DBEngine
		Dim str As String = ""
		Try
			Dim tDB As String = DB
			If Backup Then
				str = My.Computer.FileSystem.GetParentPath(DB)
				Dim dbName As String = ""
				dbName = Path.GetFileName(DB)
				If Not My.Computer.FileSystem.DirectoryExists(str & "\BCK") Then
					My.Computer.FileSystem.CreateDirectory(str & "\BCK")
				End If
				str = str & "\BCK\"
				' The backup name joins the short date, the short time without colons, the
				' milliseconds and the file name, so a copy taken at 14:07 and 123 ms is named
				' "<date>_1407_123_<name>".
				Dim tmpName As String = str & Now.ToShortDateString & "_" & Replace(Now.ToShortTimeString, ":", "") & "_" & Now.Millisecond.ToString & "_" & dbName
				My.Computer.FileSystem.CopyFile(DB, tmpName)
			End If

			Dim tmp_DB1 As String = DB & "1"

			' The swap below happens only when the compacted file exists, so the original is
			' deleted only after a compacted copy is in place.
			If File.Exists(tDB) Then
				dbe.CompactDatabase(tDB, tmp_DB1)
			End If
			If File.Exists(tmp_DB1) Then
				File.Delete(tDB)
				File.Move(tmp_DB1, tDB)
			End If
		Catch ex As Exception
			dbe = Nothing
			Return "ERROR: " & Err.Number & "|" & Err.Description
		End Try
		Return str
	End Function

	' -------------------------------------------------------------------
	' XML: Validieren und formatieren
	' -------------------------------------------------------------------
	Private Function ValidateXml(ByVal xmlInput As String,
								 ByVal xsdFiles As String,
								 ByVal isXmlString As Boolean) As List(Of String)

		' Returns every problem found in one pass over the document. Schema errors arrive through
		' the handler and reading continues, while a parse error ends reading with one final
		' entry. An empty list means the document is valid.
		Dim allErrors As New List(Of String)
		Dim settings As New XmlReaderSettings()

		Try
			' 1. Schemas laden
			Dim xsdList() As String = xsdFiles.Split(","c)
			For Each xsdFile In xsdList
				' A Nothing target namespace makes the set take the namespace declared in each
				' schema file; the paths are trimmed, so "a.xsd, b.xsd" works.
				settings.Schemas.Add(Nothing, xsdFile.Trim())
			Next
			' Without ValidationType.Schema the reader would not check the document against the
			' loaded schemas.
			settings.ValidationType = ValidationType.Schema

			' 2. Fehler-Handler
			AddHandler settings.ValidationEventHandler, Sub(sender, e)
															' With a handler attached, validation problems are
															' reported here instead of being thrown, so every
															' one of them is collected with its line and column.
															Dim ex As XmlSchemaException = e.Exception
															Dim lineInfo As String = ""
															If ex IsNot Nothing Then
																lineInfo = $" (Zeile {ex.LineNumber}, Spalte {ex.LinePosition})"
															End If
															' Übergib die vereinfachte Nachricht
															allErrors.Add(SimplifyErrorMessage(e.Message) & lineInfo)
														End Sub

			' 3. Quelle einlesen und prüfen
			If isXmlString Then
				Using sr As New StringReader(xmlInput)
					Using reader As XmlReader = XmlReader.Create(sr, settings)
						' Read is called up to the end because validation happens only as each
						' node is read.
						While reader.Read() : End While
					End Using
				End Using
			Else
				' In this branch xmlInput is treated as a file path or URI.
				Using reader As XmlReader = XmlReader.Create(xmlInput, settings)
					While reader.Read() : End While
				End Using
			End If

		Catch ex As XmlException
			' A document that is not well-formed stops reading; errors collected before that point
			' stay in the list.
			allErrors.Add($"XML-Fehler: {ex.Message} (Zeile {ex.LineNumber}, Spalte {ex.LinePosition})")
		Catch ex As Exception
			allErrors.Add($"Allgemeiner Fehler: {ex.Message}")
		End Try

		Return allErrors
	End Function

	Private Function SimplifyErrorMessage(originalMessage As String) As String
		' Start mit der originalen Nachricht
		Dim simplifiedMessage As String = originalMessage

		' 1. Entferne den langen Namespace
		simplifiedMessage = RemoveNamespace(simplifiedMessage)

		' 2. Entferne überflüssige technische Infos wie "--"
		' (Diese Teile sind immer relativ lang und unwichtig)
		If simplifiedMessage.Contains("--") Then
			' Everything from the first "--" on is dropped, so "Ungültig -- Details" becomes
			' "Ungültig".
			simplifiedMessage = simplifiedMessage.Substring(0, simplifiedMessage.IndexOf("--")).Trim()
		End If

		Return simplifiedMessage
	End Function

	Private Function RemoveNamespace(message As String) As String
		' Namespace-Präfix entfernen
		Dim namespacePattern As String = "http://[^\s]+:"
		Return Regex.Replace(message, namespacePattern, String.Empty)
	End Function

	''' <summary>
	''' Re-indents well-formed XML text with tabs and no XML declaration; a parse error returns text
	''' beginning "FEHLER beim Formatieren:".
	''' </summary>
	Private Function FormatXmlString(xmlRaw As String) As String
		Try
			' 1. Parse das XML. Wenn es hier fehlschlägt, ist das XML nicht wohlgeformt.
			Dim doc As XDocument = XDocument.Parse(xmlRaw)

			' 2. Konfiguriere die Einstellungen für die Formatierung
			Dim settings As New XmlWriterSettings()
			settings.Indent = True
			settings.IndentChars = vbTab  ' Verwende Tabs statt Leerzeichen
			settings.NewLineOnAttributes = False ' Setze auf True, wenn jedes Attribut einen neuen Zeilenumbruch erhalten soll
			settings.OmitXmlDeclaration = True ' Ändere nach Bedarf

			' 3. Schreibe das formatierte XML in einen String
			Using sw As New StringWriter()
				Using writer As XmlWriter = XmlWriter.Create(sw, settings)
					doc.Save(writer)
				End Using
				' The StringWriter is read after the XmlWriter is closed, because closing flushes
				' the last buffered output.
				Return sw.ToString()
			End Using

		Catch ex As Exception
			Return "FEHLER beim Formatieren: " & ex.Message
		End Try
	End Function

	''' <summary>
	''' Same formatting as FormatXmlString: isXmlString True treats xmlInput as the XML text, and
	''' False treats it as a file path read with File.ReadAllText.
	''' </summary>
	Private Function FormatXmlInput(xmlInput As String, isXmlString As Boolean) As String
		Try
			Dim raw As String = If(isXmlString,
								   xmlInput,
								   File.ReadAllText(xmlInput))

			' Parse (XDocument) -> XDocument.Save mit Indent
			Dim doc As XDocument = XDocument.Parse(raw)
			Dim settings As New XmlWriterSettings With {
				.Indent = True,
				.IndentChars = vbTab,
				.NewLineOnAttributes = False,
				.OmitXmlDeclaration = True
			}
			Using sw As New StringWriter()
				Using writer As XmlWriter = XmlWriter.Create(sw, settings)
					doc.Save(writer)
				End Using
				Return sw.ToString()
			End Using
		Catch ex As Exception
			Return "FEHLER beim Formatieren: " & ex.Message
		End Try
	End Function

	''' <summary>
	''' Writes to a byte stream so the emitted declaration names UTF-8; an XmlWriter over a
	''' StringWriter would take that writer's UTF-16 encoding instead.
	''' </summary>
	Private Function FormatXmlStringUTF8(xmlRaw As String) As String
		Try
			' 1. Parse das XML. Wenn es hier fehlschlägt, ist das XML nicht wohlgeformt.
			Dim doc As XDocument = XDocument.Parse(xmlRaw)

			' 2. Konfiguriere die Einstellungen für die Formatierung
			Dim settings As New XmlWriterSettings()
			settings.Indent = True
			settings.IndentChars = vbTab  ' Verwende Tabs statt Leerzeichen
			settings.Encoding = New UTF8Encoding(False) ' UTF-8 ohne BOM
			settings.OmitXmlDeclaration = False ' XML-Deklaration einfügen

			' 3. Schreibe das formatierte XML in einen String
			Using ms As New MemoryStream()
				Using writer As XmlWriter = XmlWriter.Create(ms, settings)
					doc.Save(writer)
				End Using
				' The bytes are read after the writer is closed so that all output is in the
				' stream; they carry no byte order mark, so decoding adds no stray character at
				' the start.
				Return Encoding.UTF8.GetString(ms.ToArray())
			End Using
		Catch ex As Exception
			Return "FEHLER beim Formatieren: " & ex.Message
		End Try
	End Function

	'Clipboard zurücksetzen
	Public Function CLIPBOARD_CLEAR() As String

		' Windows Forms clipboard calls need an STA thread and fail while another process holds
		' the clipboard; this returns "" on success and a German error text otherwise.
		Try
			'.Net Funktion
			My.Computer.Clipboard.Clear()
			Return ""
		Catch ex As Exception
			Return "FEHLER beim Clipboard-Löschen: " & ex.Message
		End Try

	End Function

	Public Function CLIPBOARD_SET_TEXT(ByVal inhalt As String, ByVal append As Boolean) As String
		Dim result As String

		Try
			' Appending happens only when the clipboard already holds text; otherwise the new text
			' replaces any content. An empty inhalt makes SetText throw, which is returned as the
			' error text.
			If append AndAlso My.Computer.Clipboard.ContainsText() Then
				Dim aktuellerText As String = My.Computer.Clipboard.GetText()
				My.Computer.Clipboard.SetText(aktuellerText & inhalt)
			Else
				My.Computer.Clipboard.SetText(inhalt)
			End If
			result = ""
		Catch ex As Exception
			result = "FEHLER beim Setzen des Clipboard-Texts: " & ex.Message
		End Try

		Return result
	End Function

	Public Function CLIPBOARD_GET_TEXT() As String
		Try
			' Returns "" when the clipboard holds no text, for example when it holds only an
			' image.
			If My.Computer.Clipboard.ContainsText() Then
				Return My.Computer.Clipboard.GetText()
			Else
				Return ""
			End If
		Catch ex As Exception
			Return "FEHLER beim Lesen des Clipboard-Texts: " & ex.Message
		End Try
	End Function


	' -------------------------------------------------------------------
	' ADRESSEN: Straße und Hausnummer
	' -------------------------------------------------------------------

	Private Function GetStrasse(ByVal fullAddress As String) As String
		Dim parts = SplitStrasseHausnummer(fullAddress)
		Return parts("Strasse")
	End Function

	Private Function GetHausnummer(ByVal fullAddress As String) As String
		Dim parts = SplitStrasseHausnummer(fullAddress)
		Return parts("Hausnummer")
	End Function
	''' <summary>
	''' Splits an address into street and house number; both keys are always present, empty input
	''' leaves both "", and input without a matching number puts the whole trimmed text into
	''' Strasse. "Hauptstraße 12a" gives "Hauptstraße" and "12a", and "Am Markt 3-5" gives "Am
	''' Markt" and "3-5". "Hauptstraße12" has no whitespace before the number and returns only
	''' Strasse.
	''' </summary>
	Private Function SplitStrasseHausnummer(ByVal eingabe As String) As Dictionary(Of String, String)
		Dim ergebnis As New Dictionary(Of String, String) From {
			{"Strasse", ""},
			{"Hausnummer", ""}
		}

		If String.IsNullOrWhiteSpace(eingabe) Then
			Return ergebnis
		End If

		' Regex: Straße (nicht gierig) + erste Zahl + optional Zusatz + ggf. weiterer Bereich
		Dim pattern As String = "^(.*?)(\s+\d+[a-zA-Z]?([-/]\d+[a-zA-Z]?)?)\b(.*)?$"
		' The lazy first group stops before the first whitespace-led number that fits the pattern,
		' so the house number is the earliest such number in the text.
		Dim match = System.Text.RegularExpressions.Regex.Match(eingabe.Trim(), pattern)

		If match.Success Then
			ergebnis("Strasse") = match.Groups(1).Value.Trim()
			ergebnis("Hausnummer") = match.Groups(2).Value.Trim()
		Else
			ergebnis("Strasse") = eingabe.Trim()
		End If

		Return ergebnis
	End Function

	' -------------------------------------------------------------------
	' Datei: GET_FILES_IN_PATH
	' -------------------------------------------------------------------

	Private Function GET_FILES_IN_PATH(pfad As String,
									   extension As String,
									   Optional rekursiv As Boolean = False) As String
		' Returns the file paths below pfad relative to it, each with a leading backslash, joined
		' by ";"; a missing or blank directory or any error gives "". With pfad "D:\Ablage", a
		' recursive hit "D:\Ablage\sub\a.txt" becomes "\sub\a.txt". With pfad "D:\Ablage\", the
		' cut leaves "sub\a.txt" and the backslash is added back.
		Try
			If String.IsNullOrWhiteSpace(pfad) OrElse Not Directory.Exists(pfad) Then
				Return ""
			End If

			' Muster für Suchvorgang festlegen
			Dim suchMuster As String = "*"
			If Not String.IsNullOrWhiteSpace(extension) AndAlso extension <> "*" Then
				' The extension may be given with or without the dot, so "txt" and ".txt" both
				' become "*.txt"; an empty extension or "*" matches all files.
				suchMuster = "*." & extension.TrimStart("."c)
			End If

			' Rufe die Datei-Suche auf. SearchOption.AllDirectories wenn rekursiv, sonst TopDirectoryOnly.
			Dim dateien = Directory.GetFiles(pfad, suchMuster, If(rekursiv, SearchOption.AllDirectories, SearchOption.TopDirectoryOnly))

			' Rückgabe aufbereiten: Absoluten Pfad auf relativen (ab diesem Pfad, mit führendem Backslash)
			' runterrechnen.
			Dim listDateien As New List(Of String)
			For Each datei In dateien
				Dim relDatei = datei.Substring(pfad.Length)
				If Not relDatei.StartsWith("\") Then
					relDatei = "\" & relDatei
				End If
				' Prüfen auf Semikolon; falls vorhanden Abbruch unter Fehlerrückgabe
				If relDatei.Contains(";") Then
					' A semicolon inside a name would be mistaken for the separator, so the whole
					' call fails with this error text.
					Return "ERROR: Dateien mit 'Semikolon' im Dateinamen gefunden"
				End If
				listDateien.Add(relDatei)
			Next

			' Die einzelnen Dateien mit einem Semikolon zur Rückgabe bereit stellen - das muss dann immer im Script ausgewertet werden
			Return String.Join(";", listDateien)

		Catch
			' => bei Fehler OUTVAR="" (leer)
			Return ""
		End Try
	End Function

	' -------------------------------------------------------------------
	' Datei: WRITE_ONE_FILE_FROMEXTENSION
	' -------------------------------------------------------------------

	Public Function WRITE_ONE_FILE_FROMEXTENSION(ByVal directoryPath As String,
												 ByVal extension As String,
												 ByVal outputFileName As String,
												 Optional ByVal append As Boolean = False,
												 Optional ByVal format As String = "utf-8 mit bom") As Boolean
		' Concatenates the files of one directory, without recursion, that match the extension
		' into a single output file, each followed by a blank line. Returns False when an input is
		' missing, no file matches, or any step throws. A relative outputFileName is placed inside
		' directoryPath.
		Try
			' Eingabe prüfen
			If String.IsNullOrWhiteSpace(directoryPath) OrElse Not Directory.Exists(directoryPath) Then
				Return False
			End If
			If String.IsNullOrWhiteSpace(outputFileName) Then
				Return False
			End If

			' Ausgabepfad bestimmen
			Dim outputPath As String
			If IO.Path.IsPathRooted(outputFileName) Then
				outputPath = outputFileName
			Else
				outputPath = IO.Path.Combine(directoryPath, outputFileName)
			End If

			' Dateien suchen
			Dim files() As String
			If String.IsNullOrWhiteSpace(extension) OrElse extension = "*" Then
				files = Directory.GetFiles(directoryPath)
			Else
				files = Directory.GetFiles(directoryPath, "*." & extension.TrimStart("."c))
			End If

			' Ergebnisdatei aus Liste ausschließen (Kopie verhindern)
			Dim ergebnisDateiVollstaendig = IO.Path.GetFullPath(outputPath)
			' The output file is removed from the inputs by comparing full paths
			' case-insensitively, because it may match the extension and already exist; the
			' remaining files are then ordered by their path text.
			files = files.Where(Function(f) Not String.Equals(IO.Path.GetFullPath(f), ergebnisDateiVollstaendig, StringComparison.OrdinalIgnoreCase)).
						  OrderBy(Function(f) f).ToArray()
			If files.Length = 0 Then
				Return False
			End If

			' Encoding nach Parameter bestimmen
			Dim enc As Encoding
			Dim formatTrim = format.Trim().ToLowerInvariant()
			' Format names are compared trimmed and lower-cased; anything unrecognized, such as
			' "utf-16", falls back to UTF-8 with a byte order mark.
			If formatTrim = "utf-8 mit bom" OrElse formatTrim = "utf8 mit bom" OrElse formatTrim = "utf-8-bom" Then
				enc = New UTF8Encoding(True)
			ElseIf formatTrim = "utf-8" OrElse formatTrim = "utf8" Then
				enc = New UTF8Encoding(False)
			ElseIf formatTrim = "ansi" Then
				' In .NET gibt es ANSI als windows-1252 (nicht alle, aber meistens)
				enc = Encoding.GetEncoding(1252)
			Else
				' Default: UTF-8 mit BOM
				enc = New UTF8Encoding(True)
			End If

			' Schreiben oder Anhängen?
			Dim dateiExistiert As Boolean = File.Exists(outputPath)
			' BOM wird nur bei neuen Dateien oder bei Schreibmodus (nicht Append) ausgegeben
			Dim writeBom As Boolean = False
			' Preamble (BOM) nur schreiben, wenn encoding.GetPreamble eine Länge hat
			Dim preamble = enc.GetPreamble()
			If preamble IsNot Nothing AndAlso preamble.Length > 0 Then
				' The byte order mark is written only when the file is newly created or replaced,
				' never when appending to a file that already exists.
				writeBom = (Not append) OrElse (Not dateiExistiert)
			End If

			Using outStream As New FileStream(outputPath, If(append AndAlso dateiExistiert, FileMode.Append, FileMode.Create), FileAccess.Write, FileShare.Read)
				If writeBom Then outStream.Write(preamble, 0, preamble.Length)

				' StreamWriter schreibt hinter der Startposition kein weiteres BOM
				Using writer As New StreamWriter(outStream, enc)
					For Each inputFile In files
						' File.ReadAllText honors a byte order mark found in an input file, so
						' that mark is not copied into the output as text.
						Dim fileText As String = IO.File.ReadAllText(inputFile, enc) ' Jede Datei im selben Encoding lesen
						writer.WriteLine(fileText)
						writer.WriteLine() ' Leerzeile zwischen den Dateien
					Next
				End Using
			End Using

			Return True
		Catch
			Return False
		End Try
	End Function

	' -------------------------------------------------------------------
	' Datei: MOVE_FILES
	' -------------------------------------------------------------------

	Public Function MOVE_FILES(ByVal sourceDir As String,
							   ByVal extension As String,
							   ByVal targetDir As String,
							   Optional ByVal overwrite As Boolean = False) As Boolean
		' Moves the files of one directory, without recursion, that match the extension into
		' targetDir, creating it if needed. Existing targets are skipped unless overwrite is set,
		' in which case they are deleted first. Returns False when the source is missing, the
		' target is blank, nothing matches or a step throws; files moved before an exception stay
		' moved.
		Try
			' Quellpfad Prüfung
			If String.IsNullOrWhiteSpace(sourceDir) OrElse Not Directory.Exists(sourceDir) Then
				Return False
			End If
			' Zielpfad prüfen bzw. anlegen, falls nicht vorhanden
			If String.IsNullOrWhiteSpace(targetDir) Then
				Return False
			End If

			If Not Directory.Exists(targetDir) Then
				Directory.CreateDirectory(targetDir)
			End If

			' Dateien holen
			Dim sourceFiles As String()
			If String.IsNullOrWhiteSpace(extension) OrElse extension = "*" Then
				sourceFiles = Directory.GetFiles(sourceDir)
			Else
				sourceFiles = Directory.GetFiles(sourceDir, "*." & extension.TrimStart("."c))
			End If
			If sourceFiles.Length = 0 Then Return False

			'Verschieben
			For Each srcFile In sourceFiles
				Dim fileName As String = IO.Path.GetFileName(srcFile)
				Dim dstFile As String = IO.Path.Combine(targetDir, fileName)

				' Wenn Zieldatei existiert und kein Überschreiben erlaubt, überspringen
				If File.Exists(dstFile) Then
					If Not overwrite Then
						Continue For
					Else
						' File.Move does not replace an existing file, so the old target is
						' deleted before the move.
						File.Delete(dstFile)
					End If
				End If

				File.Move(srcFile, dstFile)
			Next

			Return True
		Catch ex As Exception
			Return False
		End Try
	End Function

	' -------------------------------------------------------------------
	' Datei: DIALOG-Box 
	' -------------------------------------------------------------------

	Public Function SHOW_DIALOG(ByVal Titel As String,
								ByVal Beschreibung As String,
								ByVal arr() As String,
								ByVal typ As String,
								ByVal sorted As Boolean,
								ByVal controlHeight As Integer,
								ByVal fontsize As Single,
								ByVal formWidth As Integer,
								ByVal formHeight As Integer,
								ByVal formatCase As String,
								ByVal formatType As String,
								ByVal allowedChars As String,
								ByVal maxLen As Integer,
								ByVal listMin As Integer,
								ByVal listMax As Integer,
								ByVal multiline As Boolean,
								ByVal backColorParam As String,
								ByVal foreColorParam As String) As String

		' Builds a borderless, top-most form in code and shows it modally: an optional title and
		' description, one input control chosen by typ ("text", "combo" or "list"), and OK and
		' Abbruch buttons. Controls are stacked downward through yPos while the buttons sit at the
		' bottom right, so formHeight must leave room for both. RetVal, captured by the handlers,
		' carries the trimmed text, the selected combo item or the checked list items joined by
		' ";"; Abbruch returns "".
		Dim myForm As Form

		Dim myControl As Control
		Dim myText As RichTextBox
		Dim buttonHeight As Integer
		Dim RetVal As String = ""		' ich kann über return nicht mehr als EIN Wert übergeben, also Multiselect in durch ";" getrennten Items übergeben...!
		Dim _formatCase As String = formatCase
		Dim _formatType As String = formatType
		Dim _maxLen As Integer = maxLen
		Dim _listMin As Integer = listMin
		Dim _listMax As Integer = listMax
		Dim _allowedChars As String

		' === Formularfarben bestimmen ===
		Dim backColor As Color = ParseColor(backColorParam, Color.AliceBlue) ' Defaults: "AliceBlue"
		Dim foreColor As Color = ParseColor(foreColorParam, Color.FromArgb(80, 96, 143)) ' Defaults: "Klassikblau"

		' === Formular vorbereiten ===
		myForm = New Form With {
			.BackColor = backColor,
			.FormBorderStyle = FormBorderStyle.None,		' ohne Rahmen
			.StartPosition = FormStartPosition.CenterScreen,
			.TopMost = True,
			.Width = formWidth,								' pixel
			.Height = formHeight
		}
		Dim yPos As Integer = 15
		Dim ButtonWidth As Integer

		' ----- Titel -----
		If Titel <> "" Then
			Dim titelLabel As New Label With {
				.Text = Titel,
				.Font = New Font("Segoe UI", fontsize + 4, FontStyle.Bold),	' +4 bold ist nur die Titel-Schriftart
				.ForeColor = foreColor,
				.Left = 15,
				.Top = yPos,
				.AutoSize = True
			}
			myForm.Controls.Add(titelLabel)
			' The next control goes 6 px below the title; every added control advances yPos the
			' same way.
			yPos += titelLabel.Height + 6
		End If

		' ----- Beschreibung -----
		If Beschreibung <> "" Then
			Dim beschreibungText As New RichTextBox With {
				.Text = Beschreibung,
				.Font = New Font("Segoe UI", fontsize),
				.ReadOnly = True,
				.Left = 15,
				.Top = yPos,
				.Width = myForm.ClientSize.Width - 30,
				.BackColor = backColor,
				.ForeColor = foreColor,
				.BorderStyle = BorderStyle.None, ' kein Rahmen, kein Tab!
				.ScrollBars = RichTextBoxScrollBars.Vertical
			}
			' Dynamische Höhe nach Font-Höhe
			Dim lineHeightPx = beschreibungText.Font.Height + 4 ' Puffer
			Dim minHeight = lineHeightPx * 2 ' Mind. 2 Zeilen hoch
			Dim maxHeight = lineHeightPx * 3 ' Max. 3 sichtbare Zeilen
			Dim neededHeight = beschreibungText.PreferredHeight
			' With a Font.Height of 17, each line takes 21 px, so PreferredHeight is clamped into
			' 42 to 63 px and longer text scrolls.
			beschreibungText.Height = Math.Max(minHeight, Math.Min(maxHeight, neededHeight))

			myForm.Controls.Add(beschreibungText)
			yPos += beschreibungText.Height + 6
		End If

		' --- CONTROL ---
		myControl = Nothing

		If typ = "text" Then
			' At font size 10 the box is 10 * 2 + 12 = 32 px high, with the Single result rounded
			' to Integer.
			myText = New RichTextBox With {
				.Left = 15,
				.Top = yPos,
				.Width = myForm.ClientSize.Width - 30,
				.Height = fontsize * 2 + 12,
				.Font = New Font("Segoe UI", fontsize),
				.BorderStyle = BorderStyle.None,			' kein Rand
				.BackColor = Color.White,					'Textfeld weiß hinterlegt
				.ForeColor = Color.Black
			}
			myControl = myText
			_allowedChars = allowedChars
			' Number and date inputs get a default character whitelist only when the caller passed
			' none.
			If _formatType = "zahl" Or _formatType = "number" Or _formatType = "numeric" Then
				If _allowedChars = "" Then _allowedChars = "0123456789.,-"
			End If
			If _formatType = "datum" Or _formatType = "date" Then
				If _allowedChars = "" Then _allowedChars = "0123456789."
			End If

			AddHandler myText.KeyPress, Sub(s, e)
											' Date input accepts only digits, dots and Backspace
											' and bypasses the whitelist and maxLen. Other input
											' checks the whitelist first and then maxLen, with
											' Backspace always allowed.
											If _formatType = "date" Or _formatType = "datum" Then
												' Nur Ziffern und Punkt erlauben, sonst abbrechen
												If e.KeyChar <> ControlChars.Back AndAlso
												   e.KeyChar <> "."c AndAlso
												   Not Char.IsDigit(e.KeyChar) Then
													e.Handled = True
												End If
											Else
												' Ganz normales Verhalten:
												If e.KeyChar <> ControlChars.Back Then
													' Whitelist: nur erlaubte Zeichen (wenn noch Platz ist)
													If _allowedChars <> "" AndAlso Not _allowedChars.Contains(e.KeyChar) Then
														e.Handled = True
													ElseIf _maxLen > 0 AndAlso myText.Text.Length >= _maxLen Then
														e.Handled = True
													End If
												End If
											End If
										End Sub
			' Automatisch Punkt bzw. Format einfügen
			AddHandler myText.TextChanged, Sub(s, e)
											   ' Date text is rebuilt from its digits alone as two,
											   ' two and four digits with dots, dropping digits
											   ' after the eighth, so typing "12345678" shows
											   ' "12.34.5678". Setting Text raises TextChanged
											   ' again, where the already formatted text rebuilds
											   ' to itself.
											   If _formatType = "date" Or _formatType = "datum" Then


												   Dim tmp As String = myText.Text
												   ' Filtere nur Ziffern
												   Dim onlyDigits As String = New String(tmp.Where(Function(c) Char.IsDigit(c)).ToArray())

												   Dim formatted As String = ""
												   If onlyDigits.Length >= 1 Then formatted = onlyDigits.Substring(0, Math.Min(2, onlyDigits.Length))
												   If onlyDigits.Length > 2 Then formatted &= "." & onlyDigits.Substring(2, Math.Min(2, onlyDigits.Length - 2))
												   If onlyDigits.Length > 4 Then formatted &= "." & onlyDigits.Substring(4, Math.Min(4, onlyDigits.Length - 4))

												   Dim pos As Integer = myText.SelectionStart
												   myText.Text = formatted
												   ' Cursor hinter die Eingabe weitersetzen
												   myText.SelectionStart = Math.Min(pos + 1, myText.Text.Length)
											   Else
												   ' Case conversion replaces the whole text, so the
												   ' caret position is saved and restored around it.
												   If _formatCase = "lcase" Then
													   Dim tmp As Integer = myText.SelectionStart
													   myText.Text = myText.Text.ToLower
													   myText.SelectionStart = tmp
												   Else
													   If _formatCase = "ucase" Then
														   Dim tmp As Integer = myText.SelectionStart
														   myText.Text = myText.Text.ToUpper
														   myText.SelectionStart = tmp
													   End If
												   End If
											   End If

										   End Sub
			' The height changes only when controlHeight is positive; otherwise the single-line
			' height stays even though the box accepts several lines.
			If multiline Then
				myText.Multiline = True
				myText.ScrollBars = RichTextBoxScrollBars.Vertical
				If controlHeight > 0 Then myText.Height = controlHeight ' überschreibe die Höhe, wie gewünscht.
			End If


		End If

		' DropDownList allows only listed items, and the first item is preselected, so OK returns
		' a value whenever items exist.
		If typ = "combo" Then
			Dim myCombo As New ComboBox With {
				.Left = 15,
				.Top = yPos,
				.Width = myForm.ClientSize.Width - 30,
				.Font = New Font("Segoe UI", fontsize),
				.DropDownStyle = ComboBoxStyle.DropDownList,
				.FlatStyle = FlatStyle.Flat
			}
			If sorted Then
				myCombo.Sorted = True
			End If
			' Combo-Items
			myCombo.Items.AddRange(arr)
			If myCombo.Items.Count > 0 Then myCombo.SelectedIndex = 0
			myControl = myCombo
		End If

		If typ = "list" Then
			Dim myList2 As New CheckedListBox With {
				.Left = 15,
				.Top = yPos,
				.Width = myForm.ClientSize.Width - 30,
				.Font = New Font("Segoe UI", fontsize),
				.CheckOnClick = True,
				.BorderStyle = BorderStyle.None
			}
			If sorted Then
				myList2.Sorted = True
			End If
			' CheckedListBox-Items
			For Each item In arr
				myList2.Items.Add(item)
			Next
			' The default height shows about six lines of the list font.
			myList2.Height = If(controlHeight > 0, controlHeight, myList2.Font.Height * 6)

			' --- Klick-Handler, wenn Einfach-Auswahl gewünscht ---
			If _listMin = 1 AndAlso _listMax = 1 Then
				' Single choice when both limits are 1: checking one item unchecks all the others.
				AddHandler myList2.ItemCheck, Sub(sender, e)
												  If e.NewValue = CheckState.Checked Then
													  ' Nur den gerade angeklickten Eintrag wirklich aktiv lassen
													  For i As Integer = 0 To myList2.Items.Count - 1
														  If i <> e.Index Then
															  myList2.SetItemChecked(i, False)
														  End If
													  Next
												  End If
											  End Sub
			End If

			' HorizontalExtent is set below to the widest item plus 30 px, so long entries can be
			' scrolled sideways.
			myList2.HorizontalScrollbar = True
			' Berechnen der maximalen Breite
			Dim maxWidth As Integer = 0
			' Graphics nötig, um Textbreite zu messen
			Using g As Graphics = myList2.CreateGraphics()
				For Each item In myList2.Items
					Dim itemWidth As Integer = TextRenderer.MeasureText(g, item.ToString, myList2.Font).Width + 30 ' zusätzlich etwaigen Rand berücksichtigen
					If itemWidth > maxWidth Then maxWidth = itemWidth
				Next
			End Using
			myList2.HorizontalExtent = maxWidth
			myControl = myList2
		End If

		myForm.Controls.Add(myControl)
		yPos += myControl.Height + 8

		' ----- „Alle markieren"-Switch für Liste bei Mehrfach-Auswahl -----
		If TypeOf myControl Is CheckedListBox Then
			Dim myList As CheckedListBox = DirectCast(myControl, CheckedListBox)
			' Toggling this box checks or unchecks every item, and its label shows the total item
			' count.
			Dim selectAllCheckbox As New CheckBox With {
				.Text = "Alle markieren / demarkieren (Gesamt: " & myList.Items.Count & ")",
				.Left = 15,
				.Top = yPos,
				.AutoSize = True,
				.Font = New Font("Segoe UI", fontsize),
				.ForeColor = foreColor
			}
			myForm.Controls.Add(selectAllCheckbox)
			yPos += selectAllCheckbox.Height + 12

			AddHandler selectAllCheckbox.CheckedChanged, Sub(s, e)
															 For i As Integer = 0 To myList.Items.Count - 1
																 myList.SetItemChecked(i, selectAllCheckbox.Checked)
															 Next
														 End Sub
		End If

		' Buttons abhängig von der Schriftgröße
		buttonHeight = fontsize * 2.6
		' Buttons scale with the font size: 10 gives 26 px high and 75 px wide, with the Single
		' results rounded to Integer.
		ButtonWidth = fontsize * 7.5

		' ----- OK-Button -----
		Dim btnOk As New Button With {
			.Text = "OK",
			.Width = ButtonWidth,
			.Height = buttonHeight,
			.BackColor = Color.White,
			.FlatStyle = FlatStyle.Flat,
			.Font = New Font("Segoe UI", fontsize)
		}
		btnOk.FlatAppearance.BorderSize = 0

		' ----- Abbrechen-Button -----
		Dim btnCancel As New Button With {
			.Text = "Abbruch",
			.Width = ButtonWidth,
			.Height = buttonHeight,
			.BackColor = Color.White,
			.FlatStyle = FlatStyle.Flat,
			.Font = New Font("Segoe UI", fontsize)
		}
		btnCancel.FlatAppearance.BorderSize = 0
		' Positionierung unten rechts
		Dim margin As Integer = 20
		Dim buttonSpace As Integer = 10
		' The buttons are placed from the form's client size, independently of yPos.
		btnOk.Top = myForm.ClientSize.Height - btnOk.Height - margin
		btnCancel.Top = btnOk.Top
		btnOk.Left = myForm.ClientSize.Width - btnOk.Width - margin
		btnCancel.Left = btnOk.Left - btnCancel.Width - buttonSpace

		myForm.Controls.Add(btnOk)
		myForm.Controls.Add(btnCancel)

		' ----- Events -----
		AddHandler btnCancel.Click, Sub()
										RetVal = ""
										myForm.Close()
									End Sub

		' A failed check shows a message and leaves with Exit Sub, which keeps the dialog open;
		' only a passing value closes it.
		AddHandler btnOk.Click, Sub()
									' Prüfe gleich hier, ob Wert eingeben wurde bzw. der richtige..
									If TypeOf myControl Is RichTextBox Then
										Dim tb As RichTextBox = DirectCast(myControl, RichTextBox)
										Dim valueText As String = tb.Text.Trim()

										' formatCase anwenden!
										If _formatCase = "lcase" Then valueText = valueText.ToLower
										If _formatCase = "ucase" Then valueText = valueText.ToUpper

										Select Case _formatType
											Case "zahl", "number", "numeric"
												' Zahl prüfen!
												Dim valueAsDouble As Double
												' The number check uses the current culture with
												' NumberStyles.Any, so in a German culture "1.234,5"
												' passes as 1234.5.
												If Not Double.TryParse(valueText, Globalization.NumberStyles.Any, Globalization.CultureInfo.CurrentCulture, valueAsDouble) Then
													MessageBox.Show("Bitte eine gültige Zahl eingeben!", "Fehler", MessageBoxButtons.OK, MessageBoxIcon.Warning)
													tb.Focus()
													tb.SelectAll()
													Exit Sub
												End If

											Case "string", "", "egal"
												' Alles ist erlaubt, nichts zu prüfen
											Case "datum", "date"
												Dim dt As DateTime
												' Zulässige Datumsformate (deutsch)
												Dim parseFormats() As String = {"dd.MM.yyyy", "d.M.yyyy", "dd.MM.yy", "d.M.yy", "ddMMyyyy", "ddMMyy"}
												' Only the listed exact shapes pass, such as
												' dd.MM.yyyy or d.M.yy; a yyyy-MM-dd text is
												' rejected.
												If Not DateTime.TryParseExact(valueText, parseFormats, Globalization.CultureInfo.CurrentCulture, Globalization.DateTimeStyles.None, dt) Then
													MessageBox.Show("Bitte ein gültiges Datum eingeben (z.B. 01.01.2025)!", "Eingabe prüfen", MessageBoxButtons.OK, MessageBoxIcon.Warning)
													tb.Focus()
													tb.SelectAll()
													Exit Sub
												End If
										End Select

										RetVal = valueText
									End If
									If TypeOf myControl Is ComboBox Then
										Dim cb As ComboBox = DirectCast(myControl, ComboBox)
										' Prüfe, ob Auswahl getroffen
										If cb.SelectedItem IsNot Nothing Then
											RetVal = cb.SelectedItem.ToString()
										End If
									End If
									If TypeOf myControl Is CheckedListBox Then
										Dim chk As CheckedListBox = DirectCast(myControl, CheckedListBox)
										' A limit of 0 means that limit is not checked; otherwise
										' the number of checked items must lie between listMin and
										' listMax.
										Dim selectedList As New List(Of String)
										For Each item In chk.CheckedItems
											selectedList.Add(item.ToString())
										Next

										' Anzahl Auswahlen prüfen
										If _listMin > 0 AndAlso selectedList.Count < _listMin Then
											MessageBox.Show($"Bitte mindestens {_listMin} Einträge auswählen!", "Auswahl unvollständig", MessageBoxButtons.OK, MessageBoxIcon.Warning)
											Exit Sub
										End If
										If _listMax > 0 AndAlso selectedList.Count > _listMax Then
											MessageBox.Show($"Es dürfen maximal {_listMax} Einträge ausgewählt werden!", "Zu viele Einträge", MessageBoxButtons.OK, MessageBoxIcon.Warning)
											Exit Sub
										End If
										RetVal = String.Join(";", selectedList)
									End If
									myForm.Close()
								End Sub

		' ---- Damit nichts markiert startet
		AddHandler myForm.Shown, Sub()
									 myForm.ActiveControl = Nothing
								 End Sub

		' ---- Runde Ecken! -----
		RundeEcken(myForm, 10)


		' ShowDialog blocks until a handler closes the form, and RetVal is read only after that.
		myForm.ShowDialog()
		myForm.Dispose()

		Return RetVal
	End Function
	''' <summary>
	''' Clips the form to a rounded rectangle. Each corner is an arc of an ellipse inscribed in a
	''' radius-by-radius square, so radius 10 rounds each corner with a 5 px curve. The size is read
	''' once, so the form must already have its final size, and later resizing keeps the old
	''' outline.
	''' </summary>
	Private Sub RundeEcken(f As Form, radius As Integer)
		Dim roundPath As New GraphicsPath()
		roundPath.StartFigure()
		roundPath.AddArc(New Rectangle(0, 0, radius, radius), 180, 90)
		roundPath.AddArc(New Rectangle(f.Width - radius - 1, 0, radius, radius), 270, 90)
		roundPath.AddArc(New Rectangle(f.Width - radius - 1, f.Height - radius - 1, radius, radius), 0, 90)
		roundPath.AddArc(New Rectangle(0, f.Height - radius - 1, radius, radius), 90, 90)
		roundPath.CloseFigure()
		f.Region = New Region(roundPath)
	End Sub

	Private Function ParseColor(value As String,
								defaultColor As System.Drawing.Color) As System.Drawing.Color
		' Unterstützt #RRGGBB, #AARRGGBB und gängige Farbnamen. Gibt im Fehlerfalle defaultColor zurück.
		If value Is Nothing OrElse value.Trim() = "" Then Return defaultColor
		' Names are matched after trimming and lower-casing, and "lightred" is the only name built
		' from RGB values. For hex, "#ff8000" gives 255, 128, 0 and "#80ff8000" gives the same
		' color at alpha 128. Any other length, such as "#fff", and any unknown name fall through
		' to the default.
		Dim s = value.Trim().ToLower()

		' Wenn klassische Namen eingesetzt werden
		Select Case s
			Case "black" : Return Color.Black
			Case "white" : Return Color.White
			Case "grey", "gray" : Return Color.Gray
			Case "darkgrey", "darkgray" : Return Color.DarkGray
			Case "lightgrey", "lightgray" : Return Color.LightGray
			Case "blue" : Return Color.Blue
			Case "lightblue" : Return Color.LightBlue
			Case "darkblue" : Return Color.DarkBlue
			Case "navy" : Return Color.Navy
			Case "red" : Return Color.Red
			Case "darkred" : Return Color.DarkRed
			Case "lightred" : Return Color.FromArgb(255, 150, 150)
			Case "green" : Return Color.Green
			Case "darkgreen" : Return Color.DarkGreen
			Case "lightgreen" : Return Color.LightGreen
			Case "yellow" : Return Color.Yellow
			Case "gold" : Return Color.Gold
			Case "orange" : Return Color.Orange
			Case "purple" : Return Color.Purple
			Case "violet" : Return Color.Violet
			Case "pink" : Return Color.Pink
			Case "brown" : Return Color.Brown
			Case "beige" : Return Color.Beige
		End Select

		If s.StartsWith("#") Then
			Try
				If s.Length = 7 Then
					' RRGGBB
					Return Color.FromArgb(
						Convert.ToInt32(s.Substring(1, 2), 16),
						Convert.ToInt32(s.Substring(3, 2), 16),
						Convert.ToInt32(s.Substring(5, 2), 16))
				ElseIf s.Length = 9 Then
					' AARRGGBB
					Return Color.FromArgb(
						Convert.ToInt32(s.Substring(1, 2), 16),
						Convert.ToInt32(s.Substring(3, 2), 16),
						Convert.ToInt32(s.Substring(5, 2), 16),
						Convert.ToInt32(s.Substring(7, 2), 16))
				End If
			Catch
				Return defaultColor
			End Try
		End If

		Return defaultColor
	End Function

	''' <summary>
	''' Shows a grid of 70 fixed color tiles. Clicking one closes the form and returns its hex text
	''' exactly as listed, while Abbrechen, Escape or closing the window returns "".
	''' </summary>
	Public Function SHOW_COLOR_DIALOG() As String
		' --- Farben als Kacheln ---
		Dim farbenArray As String() = {
			"#7F0000", "#B71C1C", "#C62828", "#D32F2F", "#E57373", "#EF9A9A", "#FFCDD2", "#FFEBEE", "#FF8A80", "#FF5252",
			"#4A148C", "#6A1B9A", "#8E24AA", "#9C27B0", "#AB47BC", "#BA68C8", "#CE93D8", "#E1BEE7", "#F3E5F5", "#EA80FC",
			"#0D47A1", "#1565C0", "#1976D2", "#1E88E5", "#42A5F5", "#64B5F6", "#90CAF9", "#BBDEFB", "#E3F2FD", "#82B1FF",
			"#004D40", "#00695C", "#00796B", "#00897B", "#009688", "#26A69A", "#4DB6AC", "#80CBC4", "#B2DFDB", "#E0F2F1",
			"#1B5E20", "#2E7D32", "#388E3C", "#43A047", "#4CAF50", "#66BB6A", "#81C784", "#A5D6A7", "#C8E6C9", "#E8F5E9",
			"#F57F17", "#F9A825", "#FBC02D", "#FDD835", "#FFEB3B", "#FFF176", "#FFF59D", "#FFF9C4", "#FFFDE7", "#FFF8E1",
			"#212121", "#424242", "#616161", "#757575", "#9E9E9E", "#BDBDBD", "#D7CCC8", "#F5F5F5", "#000000", "#FFFFFF"
		}
		' Rückgabe-Variable
		Dim RetVal As String = ""

		Dim myForm As New Form() With {
			.Width = 330,
			.Height = 420,
			.FormBorderStyle = FormBorderStyle.FixedSingle,
			.StartPosition = FormStartPosition.CenterScreen,
			.BackColor = Color.White,
			.TopMost = True
		}
		' KeyPreview lets the form receive Escape even when a tile or the button has focus.
		myForm.KeyPreview = True
		AddHandler myForm.KeyDown, Sub(sender, e)
									   If e.KeyCode = Keys.Escape Then
										   RetVal = "" ' Ergebnis leeren
										   myForm.Close()
									   End If
								   End Sub

		' Panel für die Farbkacheln
		Dim colorPanel As New FlowLayoutPanel() With {
			.Left = 10,
			.Top = 10,
			.Width = 300,
			.Height = 330,
			.Padding = New Padding(5),
			.AutoScroll = True
		}
		myForm.Controls.Add(colorPanel)

		For Each colorHex As String In farbenArray
			' A copy made per iteration, so each Click handler returns its own tile's color.
			Dim colorCode As String = colorHex
			Dim colorPanelKlick As New Panel() With {
				.Width = 28,
				.Height = 28,
				.BackColor = System.Drawing.ColorTranslator.FromHtml(colorCode),
				.Margin = New Padding(4),
				.Cursor = Cursors.Hand
			}
			' Hover-Effekt/Kachel-Rahmen, gezeichnet: ein BorderStyle-Wechsel erzeugt das Fenster unter Mono neu
			Dim hover As Boolean = False
			' hover is declared inside the loop, so each tile's handlers share a flag of their
			' own; Invalidate repaints the tile, so Paint draws the black border or leaves it out.
			AddHandler colorPanelKlick.MouseEnter, Sub()
															   hover = True
															   colorPanelKlick.Invalidate()
														   End Sub
			AddHandler colorPanelKlick.MouseLeave, Sub()
															   hover = False
															   colorPanelKlick.Invalidate()
														   End Sub
			AddHandler colorPanelKlick.Paint, Sub(sender, e) If hover Then ControlPaint.DrawBorder(e.Graphics, colorPanelKlick.ClientRectangle, Color.Black, ButtonBorderStyle.Solid)

			' Auswahl übernehmen und beenden
			AddHandler colorPanelKlick.Click, Sub()
												  RetVal = colorCode
												  myForm.Close()
											  End Sub
			colorPanel.Controls.Add(colorPanelKlick)
		Next

		' Abbrechen-Button
		Dim cancelButton As New Button() With {
			.Text = "Abbrechen",
			.Width = 120,
			.Height = 32,
			.Left = (myForm.ClientSize.Width - 120) \ 2,
			.Top = myForm.ClientSize.Height - 45
		}
		AddHandler cancelButton.Click, Sub()
										   RetVal = ""
										   myForm.Close()
									   End Sub
		myForm.Controls.Add(cancelButton)

		' Dialog anzeigen und Wert zurückgeben
		myForm.ShowDialog()
		Return RetVal
	End Function

	' === Hex zu OLE (Integer) für CustomColors ===
	Private Function ConvertHexColorsToOle(colors() As String) As Integer()
		' ToOle packs a color with red in the low byte, then green, then blue, the layout
		' CustomColors expects, so "#FF8000" becomes 0x0080FF, which is 33023. Entries that do not
		' parse are skipped, so the result can be shorter than the input.
		Dim oleColors As New List(Of Integer)
		For Each hex As String In colors
			Try
				Dim clr As System.Drawing.Color = System.Drawing.ColorTranslator.FromHtml(hex)
				oleColors.Add(System.Drawing.ColorTranslator.ToOle(clr))
			Catch
				' Fehlerhafte Einträge ignorieren
			End Try
		Next
		Return oleColors.ToArray()
	End Function

	'Einlesen einer Sektion aus Ini-Datei als Key-Value-Dictionary
	Private Function ReadIniSection(iniPath As String, section As String) As Dictionary(Of String, String)
		' Returns the key and value pairs of one section. Section and key names compare
		' case-insensitively, each line splits at its first "=", values are trimmed and lose
		' surrounding double quotes, and a repeated key keeps its last value. Lines outside the
		' section or without "=" are skipped, and a missing file throws to the caller.
		Dim result As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
		Dim lines = IO.File.ReadAllLines(iniPath)
		Dim inSection As Boolean = False

		For Each line In lines
			Dim l = line.Trim()
			If l.StartsWith("[") AndAlso l.EndsWith("]") Then
				' Every header line re-evaluates inSection, so collecting stops at the next
				' section header.
				inSection = l.Trim("[]".ToCharArray()).Equals(section, StringComparison.OrdinalIgnoreCase)
			ElseIf inSection AndAlso l.Contains("=") Then
				Dim parts = l.Split({"="c}, 2)
				Dim key = parts(0).Trim()
				Dim value = parts(1).Trim().Trim(""""c)
				result(key) = value
			End If
		Next
		Return result
	End Function

End Class
