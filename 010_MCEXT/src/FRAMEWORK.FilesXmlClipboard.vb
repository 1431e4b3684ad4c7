' Partial FRAMEWORK members that count patient interruption rows and compact Access databases
' through DAO, write and read text files, convert Base64, validate and tab-indent XML, use the
' clipboard, split street addresses, and list, merge and move files in one folder. The XML
' validator passes each schema message through SimplifyErrorMessage, which in turn strips URLs
' with RemoveNamespace. GetStrasse and GetHausnummer both re-run SplitStrasseHausnummer and each
' pick one key from its dictionary. Most functions catch their own exceptions and report failure
' through the return value instead: an empty string, text starting with "ERROR:" or "FEHLER", or
' False. Callers must therefore inspect the returned value rather than rely on exceptions.
Imports System.Data.OleDb
Imports System.Xml.Schema
Imports System.Drawing.Printing
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml

Partial Public Class FRAMEWORK

#Region "GETSET"
    ''' <summary>
    ''' Counts the rows in the unterbrechungen table whose PatientID equals ID. It opens its own
    ''' DBEngine and database for each call. On any error it shows the message in a message box and
    ''' returns 0, because lRet is never assigned before the jump.
    ''' </summary>
    Private Function getBreakDayCount(ByVal dbname As String, ByVal ID As Long) As Integer

        Dim lRet As Integer
        Dim db As DAO.Database = Nothing
        Try

            Dim DBEngine As New DAO.DBEngine
            Dim rs As DAO.Recordset
            Dim sql As String
            Dim tmpBreakDay As Integer = 0

            db = DBEngine.OpenDatabase(dbname)

            ' ID is a Long, so the concatenated value is always a plain number in the SQL text.
            sql = "select * from unterbrechungen WHERE PatientID=" & ID

            rs = db.OpenRecordset(sql)

            'Reine Übergabe von RecordCount geht nicht.
            'Deshalb muss Anzahl ermittelt werden.
            If rs.EOF Then

                tmpBreakDay = 0

            Else

                ' DAO only counts the records it has visited so far. MoveLast walks to the end so
                ' that RecordCount holds the full total; an empty set is handled above, because
                ' MoveLast on EOF would throw.
                rs.MoveLast()
                tmpBreakDay = rs.RecordCount
            End If

            rs.Close()
            db.Close()

            lRet = tmpBreakDay
        Catch ex As Exception
            ' db can still be Nothing if OpenDatabase itself failed, so it is closed only when it
            ' was opened.
            If db IsNot Nothing Then db.Close()
            MsgBox(ex.Message)
            GoTo funcExit

        End Try

funcExit:
        getBreakDayCount = lRet

    End Function
#End Region

#Region "TestMSG"
    Public Function testMSG(ByVal test As String) As String
        MsgBox(test)
    End Function
#End Region

    Public Sub INITPath(ByVal Path As String)
        MCAppPath = Path
    End Sub

#Region "Funktionen"

    ''' <summary>
    ''' Writes or appends tmpInhalt to tmpDateiname. It returns the text "True" on success and "" on
    ''' any failure, so callers compare strings rather than Booleans.
    ''' </summary>
    Private Function FILESAVE(ByRef tmpDateiname As String, ByRef tmpInhalt As String, ByRef tmpAppend As Boolean, Optional ByRef tmpFormat As String = "") As String
        Try
            '2025-08-06: Format-Handling erweitert, um verschiedene Textencoding-Formate zu unterstützen (Encoding übergeben z.B. Ansi, Unicode, UTF-8 etc.)
            Dim enc As System.Text.Encoding

            ' A Nothing format is treated as "". Matching is case- and space-insensitive, so "
            ' UTF8-BOM " selects UTF-8 with a BOM. Unlisted names, including "utf-8" written with
            ' a hyphen, fall to Case Else and give code page 1252.
            Dim f = (If(tmpFormat, "")).Trim().ToLowerInvariant()

            Select Case f

                Case "", "default", "ansi" : enc = System.Text.Encoding.GetEncoding(1252) ' ANSI

                Case "ascii" : enc = System.Text.Encoding.ASCII ' 7-Bit
                Case "unicode" : enc = System.Text.Encoding.Unicode ' UTF-16LE
                Case "utf7" : enc = System.Text.Encoding.UTF7
                Case "utf8" : enc = New System.Text.UTF8Encoding(False) ' ohne BOM
                Case "utf8-bom", "utf8bom" : enc = System.Text.Encoding.UTF8 ' mit BOM
                Case "utf32" : enc = System.Text.Encoding.UTF32
                Case Else : enc = System.Text.Encoding.GetEncoding(1252)
            End Select

            Using sw As New System.IO.StreamWriter(tmpDateiname, tmpAppend, enc)
                sw.Write(tmpInhalt)
            End Using
            Return "True"
        Catch

            Return ""

        End Try

    End Function

    ''' <summary>
    ''' Reads the whole file with the system default ANSI code page. If reading throws, Exit
    ''' Function returns the unassigned result, which is Nothing.
    ''' </summary>
    Public Function READFILE(ByRef tmpDateiname As String) As String

        Try

            READFILE = My.Computer.FileSystem.ReadAllText(tmpDateiname, System.Text.Encoding.Default)
            Return READFILE

        Catch Ex As Exception
            Exit Function
        End Try

    End Function

    ''' <summary>
    ''' Encodes tmpString's bytes in the default ANSI code page. For example, "Ab" gives the bytes
    ''' 41 62 and the result "QWI=". On error the exception message is returned in place of the
    ''' Base64 text.
    ''' </summary>
    Public Function BASE64SET(tmpString As String) As String

        Try
            Dim plainTextBytes As Byte()
            plainTextBytes = System.Text.Encoding.Default.GetBytes(tmpString)
            Return Convert.ToBase64String(plainTextBytes)

        Catch ex As Exception
            Return ex.Message
        End Try

    End Function
    ''' <summary>
    ''' Reverses BASE64SET, using the same default code page, so "QWI=" yields "Ab" again. Invalid
    ''' Base64 returns the FormatException message, which a caller cannot tell apart from decoded
    ''' text.
    ''' </summary>
    Public Function BASE64GET(tmpString As String) As String

        Try
            Dim base64EncodedBytes As Byte()
            base64EncodedBytes = Convert.FromBase64String(tmpString)
            Return System.Text.Encoding.Default.GetString(base64EncodedBytes)

        Catch ex As Exception
            Return ex.Message
        End Try

    End Function
    ''' <summary>
    ''' Compacts an Access file by writing the compacted copy to DB &amp; "1" and then replacing the
    ''' original with it; for example, a.mdb is compacted into a.mdb1. It returns the backup folder
    ''' with a trailing backslash, "" when Backup is False, or "ERROR: number|description".
    ''' </summary>
    Public Function dbCompress(DB As String, Backup As Boolean) As String

        Dim DBEngine As New DAO.DBEngine
        Dim backuppath As String

        backuppath = ""

        Try

            Dim CDB As String = DB
            Dim TDB As String = DB & "1"

            If Backup Then

                backuppath = My.Computer.FileSystem.GetParentPath(DB)

                Dim db_name As String = ""

                db_name = Path.GetFileName(DB)

                If Not My.Computer.FileSystem.DirectoryExists(backuppath & "\BCK") Then
                    My.Computer.FileSystem.CreateDirectory(backuppath & "\BCK")
                End If

                backuppath = backuppath & "\BCK\"

                ' Date, time without colons, and milliseconds are combined so that repeated
                ' backups of the same database get distinct names in the BCK folder beside it.
                Dim backupfilename As String = backuppath & Now.ToShortDateString & "_" & Replace(Now.ToShortTimeString, ":", "") & "_" & Now.Millisecond.ToString & "_" & db_name

                My.Computer.FileSystem.CopyFile(DB, backupfilename)

            End If

            If File.Exists(CDB) Then
                DBEngine.CompactDatabase(CDB, TDB)
            End If
            ' The original is deleted only after a compacted copy exists, so a failed compaction
            ' leaves the source file in place.
            If File.Exists(TDB) Then
                File.Delete(CDB)
                File.Move(TDB, CDB)
            End If

        Catch ex As Exception

            DBEngine = Nothing
            Return "ERROR: " & Err.Number & "|" & Err.Description

        End Try

        Return backuppath

    End Function

#Region "Clipboard"
    ''' <summary>
    ''' Validates XML, given either as text or as a file path, against one or more XSD files
    ''' separated by ";". It returns every collected message, so an empty list means the document
    ''' passed. Errors while loading a schema are reported as "Allgemeiner Fehler".
    ''' </summary>
    Private Function ValidateXml(ByVal xmlInput As String, ByVal xsdFiles As String, ByVal isXmlString As Boolean) As List(Of String)

        Dim errors As New List(Of String)()

        Dim settings As New XmlReaderSettings()

        Try

            ' Mehrere XSDs durch ; getrennt

            Dim schemas As String() = xsdFiles.Split(";"c)

            For Each xsdPath In schemas

                If xsdPath.Trim().Length > 0 Then
                    ' Passing Nothing as the namespace makes the schema set take the target
                    ' namespace from the XSD itself.
                    settings.Schemas.Add(Nothing, xsdPath.Trim())
                End If
            Next

            settings.ValidationType = ValidationType.Schema

            ' Event für Validierungsfehler

            AddHandler settings.ValidationEventHandler,
                Sub(sender As Object, e As ValidationEventArgs)
                    ' Because a handler is attached, schema violations are collected here and
                    ' reading continues. Without it, the first violation would throw and end
                    ' validation.
                    errors.Add(SimplifyErrorMessage(e.Message))
                End Sub

            ' XML lesen (vom String oder File)

            If isXmlString Then

                Using sr As New StringReader(xmlInput)

                    Using xr As XmlReader = XmlReader.Create(sr, settings)

                        While xr.Read()
                            ' Nur lesen, Validierung passiert automatisch
                        End While
                    End Using
                End Using

            Else

                Using xr As XmlReader = XmlReader.Create(xmlInput, settings)

                    While xr.Read()
                        ' Nur lesen, Validierung passiert automatisch
                    End While
                End Using
            End If

        Catch ex As XmlException

            ' Well-formedness errors stop reading at the first problem, so only that one is
            ' reported, with its line and column.
            errors.Add($"XML-Fehler: {ex.Message} (Zeile {ex.LineNumber}, Spalte {ex.LinePosition})")

        Catch ex As Exception
            errors.Add($"Allgemeiner Fehler: {ex.Message}")
        End Try

        Return errors

    End Function

    ''' <summary>
    ''' The result is the message with http URLs removed, cut before the first "--" and trimmed. For
    ''' example, "Wert ungültig -- Details" becomes "Wert ungültig".
    ''' </summary>
    Private Function SimplifyErrorMessage(originalMessage As String) As String

        ' Entfernt Namespace-Teile und kürzt Fehlermeldung für Übersichtlichkeit

        Dim msg As String = originalMessage

        ' Entferne Namespace-URLs
        msg = RemoveNamespace(msg)

        ' Kürze auf die wichtigsten Infos

        ' (zeige nur bis zur ersten Klammer oder endgültiger Fehlermeldung)

        If msg.Contains("--") Then
            msg = msg.Substring(0, msg.IndexOf("--")).Trim()
        End If

        Return msg

    End Function

    Private Function RemoveNamespace(message As String) As String

        ' Entfernt Namespace-URLs wie "http://tempuri.org/Abbrechung.xsd:"
        Dim pattern As String = "http://[^\s]+:"

        Return Regex.Replace(message, pattern, String.Empty)

    End Function

    ''' <summary>
    ''' Formatiert XML-Text (string) mit Tabs
    ''' </summary>
    Private Function FormatXmlString(xmlRaw As String) As String

        ' Parse errors are returned as text starting with "FEHLER beim Formatieren", so the caller
        ' cannot tell them from formatted XML except by that prefix.
        Try

            ' XML-Daten parsen
            Dim xDoc As XDocument = XDocument.Parse(xmlRaw)

            ' XmlWriterSettings vorbereiten
            Dim settings As New XmlWriterSettings() With {
                .Indent = True,
                .IndentChars = vbTab,
                .NewLineOnAttributes = False,
                .OmitXmlDeclaration = True
            }

            ' Schreiben in einen String mithilfe von StringWriter und XmlWriter
            Using sw As New StringWriter()
                Using xmlWriter As XmlWriter = XmlWriter.Create(sw, settings)
                    xDoc.Save(xmlWriter)
                End Using

                Return sw.ToString()
            End Using

        Catch ex As Exception
            Return "FEHLER beim Formatieren: " & ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Formatiert XML aus Datei oder direkt vom String mit Tabs
    ''' </summary>
    Private Function FormatXmlInput(xmlInput As String, isXmlString As Boolean) As String

        Try

            'XML-Inhalt bestimmen (aus Datei oder direkt)

            Dim xmlRaw As String

            If isXmlString Then

                xmlRaw = xmlInput

            Else

                ' File.ReadAllText detects a BOM and otherwise reads the file as UTF-8 before the
                ' same tab formatting as FormatXmlString is applied.
                xmlRaw = System.IO.File.ReadAllText(xmlInput)

            End If

            'XML laden
            Dim xDoc As XDocument = XDocument.Parse(xmlRaw)

            'Einstellungen für das Schreiben
            Dim settings As New XmlWriterSettings() With {
                .Indent = True,
                .IndentChars = vbTab,
                .NewLineOnAttributes = False,
                .OmitXmlDeclaration = True
            }

            'In String schreiben
            Using sw As New StringWriter()

                Using xmlWriter As XmlWriter = XmlWriter.Create(sw, settings)
                    xDoc.Save(xmlWriter)
                End Using

                Return sw.ToString()

            End Using

        Catch ex As Exception
            Return "FEHLER beim Formatieren: " & ex.Message
        End Try

    End Function
    Private Function FormatXmlStringUTF8(xmlRaw As String) As String

        Try
            ' XML formatieren
            Dim xDoc As XDocument = XDocument.Parse(xmlRaw)
            ' The XML declaration is kept here. Writing to a MemoryStream with UTF-8, rather than
            ' to a StringWriter, makes the declaration state UTF-8 instead of UTF-16.
            Dim settings As New XmlWriterSettings() With {
            .Indent = True,
            .IndentChars = vbTab,
            .Encoding = New System.Text.UTF8Encoding(False), ' KEIN BOM
            .OmitXmlDeclaration = False
        }

            Using ms As New MemoryStream()

                Using xmlWriter As XmlWriter = XmlWriter.Create(ms, settings)
                    xDoc.Save(xmlWriter)
                End Using

                ' Since the encoder writes no BOM, the decoded string does not start with a
                ' byte-order mark character.
                Return System.Text.Encoding.UTF8.GetString(ms.ToArray())
            End Using

        Catch ex As Exception
            Return "FEHLER beim Formatieren: " & ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Each clipboard function returns "" on success and a "FEHLER" text on failure. Clipboard
    ''' access raises exceptions, for example when it is called off an STA thread or while another
    ''' process holds the clipboard, and those end up in the returned text.
    ''' </summary>
    Public Function CLIPBOARD_CLEAR() As String

        Try

            My.Computer.Clipboard.Clear()
            Return ""

        Catch ex As Exception
            Return "FEHLER beim Clipboard-Löschen: " & ex.Message

        End Try

    End Function

    Public Function CLIPBOARD_SET_TEXT(inhalt As String, append As Boolean) As String

        Try

            ' Bestehenden Text holen, falls append true und Text vorhanden ist

            If append AndAlso My.Computer.Clipboard.ContainsText() Then

                Dim currentText As String = My.Computer.Clipboard.GetText()

                My.Computer.Clipboard.SetText(currentText & inhalt)

            Else

                ' SetText rejects an empty string, so an empty inhalt without append comes back as
                ' a "FEHLER" text.
                My.Computer.Clipboard.SetText(inhalt)

            End If

            Return ""
        Catch ex As Exception

            Return "FEHLER beim Setzen des Clipboard-Texts: " & ex.Message

        End Try

    End Function

    Public Function CLIPBOARD_GET_TEXT() As String

        Try

            ' Returns "" both for an empty clipboard and for non-text content, such as an image.
            If My.Computer.Clipboard.ContainsText() Then

                Return My.Computer.Clipboard.GetText()

            Else

                Return ""

            End If

        Catch ex As Exception

            Return "FEHLER beim Lesen des Clipboard-Texts: " & ex.Message

        End Try

    End Function

    ''' <summary>
    ''' Calls the full split and keeps only the street part; the key is always present because
    ''' SplitStrasseHausnummer pre-fills both keys.
    ''' </summary>
    Private Function GetStrasse(fullAddress As String) As String

        Dim addressParts As Dictionary(Of String, String) = SplitStrasseHausnummer(fullAddress)

        Return addressParts("Strasse")

    End Function
    Private Function GetHausnummer(fullAddress As String) As String

        Dim addressParts As Dictionary(Of String, String) = SplitStrasseHausnummer(fullAddress)

        Return addressParts("Hausnummer")

    End Function

    ''' <summary>
    ''' Splits an address into street and house number. Both keys always exist, set to "" for null
    ''' or blank input. Input with no matching number goes whole into Strasse.
    ''' </summary>
    Private Function SplitStrasseHausnummer(eingabe As String) As Dictionary(Of String, String)

        Dim result As New Dictionary(Of String, String) From {
            {"Strasse", ""},
            {"Hausnummer", ""}
        }

        If String.IsNullOrWhiteSpace(eingabe) Then Return result

        ' Group 1 lazily takes the text up to the first whitespace-preceded number. Group 2 is
        ' that number with an optional letter and an optional -/ range, and \b requires it to end
        ' at a word boundary. Anything after that is matched but discarded. For example, "Am Weg
        ' 3-5 Hinterhaus" gives Strasse "Am Weg" and Hausnummer "3-5".
        Dim pattern As String = "^(.*?)(\s+\d+[a-zA-Z]?([-/]\d+[a-zA-Z]?)?)\b(.*)?$"

        Dim match = Regex.Match(eingabe.Trim(), pattern)

        If match.Success Then

            result("Strasse") = match.Groups(1).Value.Trim()
            result("Hausnummer") = match.Groups(2).Value.Trim()

        Else

            result("Strasse") = eingabe.Trim()

        End If

        Return result

    End Function
#End Region
#Region "Funktionen zum Verschieben"
    ''' <summary>
    ''' Returns the files under pfad as one ";"-separated list of paths relative to pfad. It returns
    ''' "" for a missing folder, when no files match, or on any exception.
    ''' </summary>
    Private Function GET_FILES_IN_PATH(pfad As String, extension As String, Optional rekursiv As Boolean = False) As String

        Try

            If String.IsNullOrWhiteSpace(pfad) OrElse Not Directory.Exists(pfad) Then

                Return ""

            End If

            'abschließende Trennzeichen entfernen

            Dim basePath As String = pfad.TrimEnd("\"c, "/"c)

            ' With rekursiv set, files in all subfolders are included; otherwise only files
            ' directly in pfad are listed.
            Dim searchOpt As SearchOption = If(rekursiv, SearchOption.AllDirectories, SearchOption.TopDirectoryOnly)

            Dim files As IEnumerable(Of String)

            If String.IsNullOrWhiteSpace(extension) OrElse extension.Trim() = "*" Then

                'Alle Dateien

                files = Directory.EnumerateFiles(basePath, "*", searchOpt)

            Else
                'Extensions normalisieren ( z. B "txt, .log" -> .txt, .log)

                Dim AllowedExtensions As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

                ' Both "," and ";" separate extensions, and a missing dot is added, so "txt; .LOG"
                ' allows ".txt" and ".log". Comparison ignores case. Files without an extension
                ' never match, because GetExtension returns "" for them.
                For Each e In extension.Split({","c, ";"c}, StringSplitOptions.RemoveEmptyEntries)

                    Dim ee = e.Trim()

                    If ee <> "" Then

                        If Not ee.StartsWith(".") Then

                            ee = "." & ee

                        End If

                        AllowedExtensions.Add(ee)

                    End If

                Next

                files = Directory.EnumerateFiles(basePath, "*", searchOpt).Where(
                    Function(f)
                        Return AllowedExtensions.Contains(Path.GetExtension(f))
                    End Function)
            End If

            'Relative Pfade erzeugen

            Dim relPaths As New List(Of String)

            For Each file In files
                'relativ zu Basispfad
                Dim rel As String = file.Substring(basePath.Length)
                rel = rel.TrimStart("\"c, "/"c)

                'Dateien in Unterordnern mit "\" kennzeichnen
                Dim rel2 As String
                If rel.Contains("\") OrElse rel.Contains("/") Then
                    ' A leading "\" marks files in subfolders. For example, "sub\a.txt" becomes
                    ' "\sub\a.txt", which the sort uses to place it after top-level files.
                    rel2 = "\" & rel
                Else
                    rel2 = rel
                End If

                If rel2.Contains(";") Then

                    ' ";" separates entries in the result, so a file name that contains it would
                    ' split wrongly; the whole call returns this error instead.
                    Return "ERROR: Dateien mit 'Semikolon' im Dateinamen gefunden"

                End If

                relPaths.Add(rel2)
            Next

            'Sortieren: Haupt- und Unterordner getrennt, Unterordner hinten
            Dim sorted = relPaths.
                           OrderBy(Function(x) If(x.StartsWith("\"), 2, 1)).
                           ThenBy(Function(x) x, StringComparer.InvariantCultureIgnoreCase).
                           ToList()

            Return String.Join(";", sorted)

        Catch
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Concatenates the text of every file directly in directoryPath (optionally filtered by one
    ''' extension) into outputFileName. The output file itself is excluded from the inputs. It
    ''' returns False for bad arguments, when no input files exist, or on any exception.
    ''' </summary>
    Public Function WRITE_ONE_FILE_FROMEXTENSION(directoryPath As String, extension As String, outputFileName As String, Optional append As Boolean = False, Optional format As String = "utf-8 mit bom") As Boolean


        Try

            If String.IsNullOrWhiteSpace(directoryPath) OrElse Not Directory.Exists(directoryPath) Then

                Return False

            End If
            If String.IsNullOrWhiteSpace(outputFileName) Then

                Return False

            End If

            ' A relative outputFileName is placed inside directoryPath; a rooted one is used as
            ' given.
            Dim outputPath As String = If(Path.IsPathRooted(outputFileName),
                                      outputFileName,
                                      Path.Combine(directoryPath, outputFileName))

            Dim files As String()

            If Not String.IsNullOrWhiteSpace(extension) AndAlso extension <> "*" Then

                files = Directory.GetFiles(directoryPath, "*." & extension.TrimStart("."c))

            Else

                files = Directory.GetFiles(directoryPath)

            End If

            ' The output may live in the scanned folder; comparing full paths keeps it from being
            ' read back into itself.
            Dim ExcludedPath = Path.GetFullPath(outputPath)

            files = files.
                    Where(Function(f) Not f.Equals(ExcludedPath, StringComparison.OrdinalIgnoreCase)).
                    OrderBy(Function(f) f) _
                    .ToArray()

            If files.Length = 0 Then
                Return False
            End If

            ' --- Encoding & BOM bestimmen
            Dim enc As System.Text.Encoding
            ' A Nothing format throws here and is reported as False by the Catch. Unknown names
            ' fall back to UTF-8 with a BOM, as does the default.
            Dim fmt = format.Trim().ToLowerInvariant()

            Select Case fmt

                Case "utf-8 mit bom", "utf8 mit bom", "utf-8-bom"
                    enc = New System.Text.UTF8Encoding(encoderShouldEmitUTF8Identifier:=True)
                Case "utf-8", "utf8"
                    enc = New System.Text.UTF8Encoding(encoderShouldEmitUTF8Identifier:=False)

                Case "ansi"
                    enc = System.Text.Encoding.GetEncoding(1252)

                Case Else
                    enc = New System.Text.UTF8Encoding(encoderShouldEmitUTF8Identifier:=True)


            End Select

            Dim fileExists As Boolean = System.IO.File.Exists(outputPath)
            Dim writePreamble As Boolean = False
            Dim preamble As Byte() = enc.GetPreamble()
            If preamble IsNot Nothing AndAlso preamble.Length > 0 Then
                ' A BOM is written only when the file starts empty, that is on overwrite or when
                ' appending to a file that did not exist. Appending to an existing file must not
                ' insert a second BOM in the middle.
                writePreamble = (Not append) OrElse (Not fileExists)
            End If

            Using fs As New System.IO.FileStream(outputPath,
                                                 If(append AndAlso fileExists,
                                                    System.IO.FileMode.Append,
                                                    System.IO.FileMode.Create),
                                                 System.IO.FileAccess.Write,
                                                 System.IO.FileShare.Read)
                ' The preamble is written to the stream by hand. The StreamWriter then starts at a
                ' non-zero position and does not add its own, and in Append mode it starts at the
                ' end.
                If writePreamble Then fs.Write(preamble, 0, preamble.Length)

                Using sw As New System.IO.StreamWriter(fs, enc)
                    For Each file In files
                        ' Each input is decoded with the output encoding; a BOM in an input file
                        ' still overrides this during detection. Every file is followed by its own
                        ' line break plus one blank line.
                        Dim content As String = System.IO.File.ReadAllText(file, enc)
                        sw.WriteLine(content)
                        sw.WriteLine()
                    Next
                End Using
            End Using

            Return True
        Catch
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Moves files directly in sourceDir, optionally filtered by one extension, into targetDir,
    ''' creating it if needed. It returns False when no files match, for invalid arguments, or on an
    ''' exception. Moves completed before an exception are not undone.
    ''' </summary>
    Public Function MOVE_FILES(sourceDir As String, extension As String, targetDir As String, Optional overwrite As Boolean = False) As Boolean
        Try
            If String.IsNullOrWhiteSpace(sourceDir) OrElse Not Directory.Exists(sourceDir) Then
                Return False
            End If

            If String.IsNullOrWhiteSpace(targetDir) Then
                Return False
            End If

            If Not Directory.Exists(targetDir) Then
                Directory.CreateDirectory(targetDir)
            End If

            Dim files As String()
            If Not String.IsNullOrWhiteSpace(extension) AndAlso extension <> "*" Then
                files = Directory.GetFiles(sourceDir, "*." & extension.TrimStart("."c))
            Else
                files = Directory.GetFiles(sourceDir)
            End If

            If files.Length = 0 Then Return False

            For Each file In files
                Dim filename As String = Path.GetFileName(file)
                Dim targetPath As String = Path.Combine(targetDir, filename)

                ' Existing targets are deleted first only when overwrite is set; otherwise those
                ' files stay in sourceDir and the result is still True.
                If System.IO.File.Exists(targetPath) Then
                    If overwrite Then
                        System.IO.File.Delete(targetPath)
                    Else
                        ' Datei überspringen
                        Continue For
                    End If
                End If

                System.IO.File.Move(file, targetPath)
            Next

            Return True
        Catch
            Return False
        End Try
    End Function

#End Region


#End Region

End Class
