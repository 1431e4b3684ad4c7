' Reads file-based MCAI queue requests, answers them, and hands prompt recordings to a transcript
' window. A request is an INI-style file whose [AI] section carries a 32-hex-digit REQUESTID.
' Reading checks the protocol, the user mode, the configuration path and the text model before it
' builds a request object, and every answer write first re-checks that the file still carries the
' same REQUESTID. Answers go to a temporary file that is moved into place while the request file
' is held open with read-only sharing, and failures also produce a sibling .ERROR file. The
' launcher finds a window of a given process by its exact title and posts it a message that
' carries the trigger key.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Security.Principal
Imports System.Text
Imports System.Windows.Forms
Imports Microsoft.Win32
Imports System.Security.Cryptography
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace AI_Hotkey
''' <summary>
''' Instances are built only by ReadCore. The shared members make up the read and answer cycle:
''' callers clear old answers with ClearResponse, then read, then answer with WriteSuccess or
''' WriteFailure, always passing the same REQUESTID.
''' </summary>
Public NotInheritable Class MCAIQueueRequest
    ''' <summary>
    ''' Compared without regard to case against the trimmed [AI] PROTOCOL value.
    ''' </summary>
    Public Const ProtocolName As String = "LMASPI-1"

    ''' <summary>
    ''' The trimmed REQUESTID as found in the file, with its case kept; every comparison against it
    ''' ignores case.
    ''' </summary>
    Public Property RequestId As String
    ''' <summary>
    ''' Stored as an absolute path through Path.GetFullPath.
    ''' </summary>
    Public Property RequestPath As String
    Public Property SelectedModel As BeltaNor.LMModelDefinition
    ''' <summary>
    ''' Pipe characters in ANFRAGE become LF only. Empty for model-name requests.
    ''' </summary>
    Public Property Prompt As String
    ''' <summary>
    ''' Pipe characters in ROLE become CRLF, unlike Prompt. Empty for model-name requests.
    ''' </summary>
    Public Property SystemPrompt As String
    ''' <summary>
    ''' The flags use Val(...) &lt;&gt; 0, so "1" gives True, while "0", "", "ja" or a missing key
    ''' give False. All three are False for model-name requests.
    ''' </summary>
    Public Property CopyToClipboard As Boolean
    Public Property ShowToolTip As Boolean
    ''' <summary>
    ''' Taken from [AI] DIREKTTOAPP, or from [RUN] DIREKTTOAPP when the [AI] value is blank.
    ''' </summary>
    Public Property DirectToApp As Boolean

    ''' <summary>
    ''' Full request: the prompt text must not be blank.
    ''' </summary>
    Public Shared Function Read(requestPath As String, isIxdelix As Boolean, activeConfigurationPath As String, userConfigurationPath As String) As MCAIQueueRequest
        Return ReadCore(requestPath, isIxdelix, activeConfigurationPath, userConfigurationPath, False)
    End Function

    ''' <summary>
    ''' Same checks as Read, except that OPERATION must be GETMODELLNAME, MODEL must be empty, and
    ''' no prompt is needed.
    ''' </summary>
    Public Shared Function ReadModelNameRequest(requestPath As String, isIxdelix As Boolean, activeConfigurationPath As String, userConfigurationPath As String) As MCAIQueueRequest
        Return ReadCore(requestPath, isIxdelix, activeConfigurationPath, userConfigurationPath, True)
    End Function

    ''' <summary>
    ''' Answers with the SectionName of the model that the default chain resolves. Returns False
    ''' when nothing was written, either because a newer request replaced the file or because the
    ''' error could not be recorded.
    ''' </summary>
    Public Shared Function ProcessModelNameRequest(requestPath As String, answerPath As String, isIxdelix As Boolean, activeConfigurationPath As String, userConfigurationPath As String) As Boolean
        Dim requestId As String = Nothing

        Try
            ' If the ID is invalid, the exception is caught below while requestId is still
            ' Nothing, so WriteFailure writes nothing and returns False.
            requestId = ReadRequestId(requestPath)
            ' Old answer and .ERROR files are removed before any work, so a reader never sees a
            ' result left from an earlier request.
            If Not ClearResponse(answerPath, requestPath, requestId) Then
                Return False
            End If

            Dim request As MCAIQueueRequest = ReadModelNameRequest(requestPath, isIxdelix, activeConfigurationPath, userConfigurationPath)
            ' The file is read again inside ReadModelNameRequest. A different ID there means
            ' another request overwrote the file in between, so this one gives way silently.
            If Not request.RequestId.Equals(requestId, StringComparison.OrdinalIgnoreCase) Then
                Return False
            End If

            Return WriteSuccess(answerPath, request.SelectedModel.SectionName, requestPath, requestId)
        Catch ex As Exception
            ' The error is written only if the file still holds this requestId. A failing write is
            ' turned into False instead of escaping.
            Try
                Return WriteFailure(answerPath, ex.Message, requestPath, requestId)
            Catch
                Return False
            End Try
        End Try
    End Function

    ''' <summary>
    ''' Checks run in this order: file present, valid REQUESTID, protocol, user mode, GETMODELLNAME
    ''' rules, matching LMASPI path, model resolution, prompt, and finally a currency check. The
    ''' first failure throws.
    ''' </summary>
    Private Shared Function ReadCore(requestPath As String, isIxdelix As Boolean, activeConfigurationPath As String, userConfigurationPath As String, modelNameOnly As Boolean) As MCAIQueueRequest
        If Not File.Exists(requestPath) Then Throw New FileNotFoundException("Die MCAI-Anfragedatei fehlt.", requestPath)

        Dim fields As Dictionary(Of String, Dictionary(Of String, String)) = ReadFields(requestPath)
        Dim requestId As String = ReadRequestId(fields)
        If Not Field(fields, "AI", "PROTOCOL").Trim.Equals(ProtocolName, StringComparison.OrdinalIgnoreCase) Then
            Throw New InvalidDataException("Unbekanntes MCAI-Protokoll. Erwartet wird LMASPI-1.")
        End If
        If Not isIxdelix Then Throw New InvalidOperationException("MCAI benötigt AI-HOTKEY im IXDELIX-Benutzermodus (/USER).")
        If modelNameOnly Then
            If Not Field(fields, "AI", "OPERATION").Trim.Equals("GETMODELLNAME", StringComparison.OrdinalIgnoreCase) Then
                Throw New InvalidDataException("Für diese MCAI-Abfrage wird OPERATION=GETMODELLNAME erwartet.")
            End If
            ' A model-name query may not name a model, so its answer always reflects the
            ' configured fallback chain.
            If Not String.IsNullOrWhiteSpace(Field(fields, "AI", "MODEL")) Then
                Throw New InvalidDataException("GETMODELLNAME erlaubt keine abweichende Modellvorgabe.")
            End If
        End If

        ' Both sides pass through NormalizeModelPath, so quoting or relative segments cannot cause
        ' a false mismatch. The active path must itself be absolute, or this throws as well.
        Dim expectedPath As String = NormalizeModelPath(activeConfigurationPath)
        Dim requestedPath As String = NormalizeModelPath(Field(fields, "AI", "LMASPI"))
        If Not expectedPath.Equals(requestedPath, StringComparison.OrdinalIgnoreCase) Then
            Throw New InvalidDataException("Die MCAI-Anfrage verweist auf eine andere LMASPI.INI als der aktive IXDELIX-Benutzermodus.")
        End If

        Dim catalog As BeltaNor.LMModelCatalog = New BeltaNor.LMModelConfigurationService().Load(expectedPath)
        Dim selectedReference As String = Field(fields, "AI", "MODEL").Trim
        Dim selectedModel As BeltaNor.LMModelDefinition
        ' A MODEL given explicitly is resolved strictly and throws on a disabled or ambiguous
        ' reference. Without one, the lenient chain tries the [RUN] MODEL of the user
        ' configuration, then the catalog default, then the first enabled text model that passes
        ' IsAvailableTextModel.
        If selectedReference.Length > 0 Then
            selectedModel = ResolveReference(catalog, selectedReference, True)
            If selectedModel Is Nothing Then
                Throw New InvalidDataException("Das angeforderte Textprofil ist nicht verfügbar: " & selectedReference)
            End If
        Else
            If Not File.Exists(userConfigurationPath) Then Throw New FileNotFoundException("Die aktive IXDELIX-Benutzerkonfiguration fehlt.", userConfigurationPath)
            selectedModel = ResolveReference(catalog, IniFile.ReadIni(userConfigurationPath, "RUN", "MODEL"), False)
            If selectedModel Is Nothing Then selectedModel = ResolveReference(catalog, catalog.DefaultModel, False)
            If selectedModel Is Nothing Then selectedModel = catalog.EnabledTextModels().FirstOrDefault(AddressOf IsAvailableTextModel)
            If selectedModel Is Nothing Then Throw New InvalidDataException("Es ist kein freigegebenes Textprofil vorhanden.")
        End If

        ' For example, "Hallo|Welt" becomes "Hallo" LF "Welt".
        Dim prompt As String = Field(fields, "AI", "ANFRAGE").Replace("|", vbLf)
        If Not modelNameOnly AndAlso String.IsNullOrWhiteSpace(prompt) Then Throw New InvalidDataException("Die MCAI-Anfrage enthält keinen Text.")

        Dim directRaw As String = Field(fields, "AI", "DIREKTTOAPP")
        If String.IsNullOrWhiteSpace(directRaw) Then directRaw = Field(fields, "RUN", "DIREKTTOAPP")
        Dim request As New MCAIQueueRequest With {
            .RequestId = requestId,
            .RequestPath = Path.GetFullPath(requestPath),
            .SelectedModel = selectedModel
            }
        request.Prompt = If(modelNameOnly, String.Empty, prompt)
        request.SystemPrompt = If(modelNameOnly, String.Empty, Field(fields, "AI", "ROLE").Replace("|", vbCrLf))
        request.CopyToClipboard = Not modelNameOnly AndAlso Val(Field(fields, "AI", "CLIPBOARD")) <> 0
        request.ShowToolTip = Not modelNameOnly AndAlso Val(Field(fields, "AI", "SHOWTOOLTIP")) <> 0
        request.DirectToApp = Not modelNameOnly AndAlso Val(directRaw) <> 0
        ' The file was parsed at the start. If another request replaced it while the catalog
        ' loaded, this result belongs to the old ID and is discarded by throwing.
        If Not IsCurrentRequest(requestPath, requestId) Then
            Throw New InvalidOperationException("Die MCAI-Anfrage ist nicht mehr aktuell.")
        End If
        Return request
    End Function

    ''' <summary>
    ''' Throws InvalidDataException for a missing or malformed ID. I/O errors from reading the file
    ''' propagate.
    ''' </summary>
    Public Shared Function ReadRequestId(requestPath As String) As String
        Return ReadRequestId(ReadFields(requestPath))
    End Function

    Private Shared Function ReadRequestId(fields As Dictionary(Of String, Dictionary(Of String, String))) As String
        Dim requestId As String = Field(fields, "AI", "REQUESTID").Trim
        If Not IsValidRequestId(requestId) Then Throw New InvalidDataException("MCAI benötigt eine REQUESTID mit genau 32 Hexadezimalzeichen.")
        Return requestId
    End Function

    ''' <summary>
    ''' Never throws for a missing file, an invalid ID or an IOException while reading; each of
    ''' these gives False. A file without REQUESTID yields an empty string and so also gives False.
    ''' </summary>
    Public Shared Function IsCurrentRequest(requestPath As String, requestId As String) As Boolean
        If Not IsValidRequestId(requestId) OrElse Not File.Exists(requestPath) Then Return False
        Try
            Return Field(ReadFields(requestPath), "AI", "REQUESTID").Trim.Equals(requestId, StringComparison.OrdinalIgnoreCase)
        Catch ex As IOException
            Return False
        End Try
    End Function

    Private Shared Function ReadFields(requestPath As String) As Dictionary(Of String, Dictionary(Of String, String))
        ' The StreamReader follows a byte-order mark if one is present and otherwise reads UTF-8.
        Using reader As New StreamReader(requestPath, Encoding.UTF8, True)
            Return ReadFields(reader)
        End Using
    End Function

    ''' <summary>
    ''' Lines are trimmed, and empty lines or lines starting with ";" or "#" are skipped. "[name]"
    ''' opens a section, and a repeated section merges into the earlier one. Key lines before the
    ''' first section are ignored, and a later duplicate key overwrites the earlier one. Keys are
    ''' trimmed but values are not: "Model = gpt " gives key "Model" and value " gpt ".
    ''' </summary>
    Private Shared Function ReadFields(reader As TextReader) As Dictionary(Of String, Dictionary(Of String, String))
        Dim result As New Dictionary(Of String, Dictionary(Of String, String))(StringComparer.OrdinalIgnoreCase)
        Dim currentSection As Dictionary(Of String, String) = Nothing
        Dim currentLine As String = reader.ReadLine()
        Do Until currentLine Is Nothing
            Dim line As String = currentLine.Trim
            If line.Length > 0 AndAlso Not line.StartsWith(";") AndAlso Not line.StartsWith("#") Then
                If line.StartsWith("[") AndAlso line.EndsWith("]") Then
                    Dim sectionName As String = line.Substring(1, line.Length - 2).Trim
                    If Not result.TryGetValue(sectionName, currentSection) Then
                        currentSection = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                        result.Add(sectionName, currentSection)
                    End If
                ElseIf currentSection IsNot Nothing Then
                    Dim separator As Integer = currentLine.IndexOf("="c)
                    ' A line without "=" is dropped; the separator is searched in the untrimmed
                    ' line.
                    If separator > 0 Then
                        currentSection(currentLine.Substring(0, separator).Trim) = currentLine.Substring(separator + 1)
                    End If
                End If
            End If
            currentLine = reader.ReadLine()
        Loop
        Return result
    End Function

    ''' <summary>
    ''' A missing section or key yields an empty string and never Nothing, so callers can call Trim
    ''' directly.
    ''' </summary>
    Private Shared Function Field(fields As Dictionary(Of String, Dictionary(Of String, String)), sectionName As String, key As String) As String
        Dim section As Dictionary(Of String, String) = Nothing
        Dim result As String = Nothing
        If fields.TryGetValue(sectionName, section) AndAlso section.TryGetValue(key, result) Then Return result
        Return String.Empty
    End Function

    Private Shared Function IsValidRequestId(requestId As String) As Boolean
        ' Needs exactly 32 characters, each 0-9, a-f or A-F; for example, a Guid formatted with
        ' "N" passes.
        Return requestId IsNot Nothing AndAlso requestId.Length = 32 AndAlso requestId.All(Function(character As Char) Uri.IsHexDigit(character))
    End Function

    ''' <summary>
    ''' Strips whitespace and surrounding double quotes, then rejects empty values and values
    ''' containing NUL, CR or LF. Only absolute roots pass: "C:\x.ini" and "\\server\share\x.ini"
    ''' are accepted, while "C:x.ini" (root "C:"), "\x.ini" (root "\") and "\\server" (one segment
    ''' after trimming) throw.
    ''' </summary>
    Private Shared Function NormalizeModelPath(value As String) As String
        Dim modelPath As String = If(value, String.Empty).Trim().Trim(""""c)
        If modelPath.Length = 0 OrElse modelPath.IndexOfAny(New Char() {ControlChars.NullChar, ControlChars.Lf, ControlChars.Cr}) >= 0 Then
            Throw New InvalidDataException("Die MCAI-Anfrage enthält keinen gültigen LMASPI-Pfad.")
        End If
        Dim root As String = Path.GetPathRoot(modelPath)
        Dim hasDriveRoot As Boolean = root.Length = 3 AndAlso root(1) = ":"c AndAlso (root(2) = Path.DirectorySeparatorChar OrElse root(2) = Path.AltDirectorySeparatorChar)
        ' GetPathRoot of "\\srv\share\a.ini" is "\\srv\share"; trimming backslashes and splitting
        ' gives two parts, so the UNC check passes.
        Dim hasUncRoot As Boolean = root.StartsWith("\\", StringComparison.Ordinal) AndAlso root.Trim("\"c).Split("\"c).Length >= 2
        If Not hasDriveRoot AndAlso Not hasUncRoot AndAlso Not (Path.DirectorySeparatorChar = "/"c AndAlso root = "/") Then Throw New InvalidDataException("Für MCAI ist ein absoluter LMASPI-Pfad erforderlich.")
        Return System.IO.Path.GetFullPath(modelPath)
    End Function

    ''' <summary>
    ''' Blank references give Nothing. An exact section name is tried first across all catalog
    ''' models. If that section is not an available text model, it throws for explicit requests and
    ''' otherwise gives Nothing. Only then is the reference matched by ModelId among enabled,
    ''' available text models: one match is returned, and several matches throw when explicit and
    ''' otherwise give Nothing.
    ''' </summary>
    Private Shared Function ResolveReference(catalog As BeltaNor.LMModelCatalog, reference As String, explicitRequest As Boolean) As BeltaNor.LMModelDefinition
        Dim wanted As String = If(reference, String.Empty).Trim()
        If wanted.Length = 0 Then Return Nothing
        Dim exactSection As BeltaNor.LMModelDefinition = catalog.Models.FirstOrDefault(Function(item As BeltaNor.LMModelDefinition) item.SectionName.Equals(wanted, StringComparison.OrdinalIgnoreCase))
        If exactSection IsNot Nothing Then
            If IsAvailableTextModel(exactSection) Then Return exactSection
            If explicitRequest Then Throw New InvalidDataException("Das angeforderte Profil ist kein freigegebenes Textprofil: " & wanted)
            Return Nothing
        End If
        Dim matches As List(Of BeltaNor.LMModelDefinition) = catalog.EnabledTextModels().Where(Function(item As BeltaNor.LMModelDefinition) IsAvailableTextModel(item) AndAlso item.ModelId.Equals(wanted, StringComparison.OrdinalIgnoreCase)).ToList()
        If matches.Count = 1 Then Return matches(0)
        If matches.Count > 1 AndAlso explicitRequest Then Throw New InvalidDataException("Die Modell-ID ist mehrdeutig. Bitte den eindeutigen LMASPI-Profilnamen angeben: " & wanted)
        Return Nothing
    End Function

    Private Shared Function IsAvailableTextModel(model As BeltaNor.LMModelDefinition) As Boolean
        If Not model.IsAvailable OrElse model.IsTranscription Then Return False
        ' The type is normalized by trimming, removing "-", "_" and spaces, and uppercasing.
        ' "chat_completion" becomes CHATCOMPLETION and "Open AI-Responses" becomes
        ' OPENAIRESPONSES, and both are accepted. A null type becomes empty and is rejected.
        Select Case (If(model.ModelType, String.Empty)).Trim().Replace("-", String.Empty).Replace("_", String.Empty).Replace(" ", String.Empty).ToUpperInvariant()
            Case "TEXTGENERATION", "TEXT", "CHAT", "CHATCOMPLETION", "CHATCOMPLETIONS", "RESPONSE", "RESPONSES", "OPENAIRESPONSES", "COMPLETION", "COMPLETIONS"
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Returns False and deletes nothing unless the request file still holds requestId. While both
    ''' deletes run, the file stays open with FileShare.Read, so it cannot be rewritten or deleted.
    ''' File.Delete does nothing for files that do not exist.
    ''' </summary>
    Public Shared Function ClearResponse(answerPath As String, requestPath As String, requestId As String) As Boolean
        Using currentRequest As FileStream = OpenCurrentRequest(requestPath, requestId)
            If currentRequest Is Nothing Then Return False
            File.Delete(answerPath)
            File.Delete(Path.ChangeExtension(answerPath, "ERROR"))
            Return True
        End Using
    End Function

    ''' <summary>
    ''' Passes clearError, so a stale .ERROR file beside the answer is removed when the answer is
    ''' moved in.
    ''' </summary>
    Public Shared Function WriteSuccess(answerPath As String, text As String, requestPath As String, requestId As String) As Boolean
        If Not IsCurrentRequest(requestPath, requestId) Then Return False
        Return WriteResponseFile(answerPath, text, requestPath, requestId, True)
    End Function

    ''' <summary>
    ''' A blank message gets a fixed German text. The .ERROR file is written first, and only if that
    ''' succeeds does the answer file get the same text prefixed with "FEHLER: ". With answerPath
    ''' "C:\q\answer.txt", the first file written is "C:\q\answer.ERROR".
    ''' </summary>
    Public Shared Function WriteFailure(answerPath As String, message As String, requestPath As String, requestId As String) As Boolean
        If Not IsCurrentRequest(requestPath, requestId) Then Return False
        Dim errorText As String = If(String.IsNullOrWhiteSpace(message), "Die MCAI-Anfrage konnte nicht verarbeitet werden.", message)
        If Not WriteResponseFile(Path.ChangeExtension(answerPath, "ERROR"), errorText, requestPath, requestId) Then Return False
        Return WriteResponseFile(answerPath, "FEHLER: " & errorText, requestPath, requestId)
    End Function

    ''' <summary>
    ''' Returns an open stream that the caller must dispose, and holding it keeps others from
    ''' writing to or deleting the request. The reader is created with leaveOpen True, so disposing
    ''' it leaves the stream usable. On an ID mismatch or an IOException the stream is disposed and
    ''' Nothing is returned.
    ''' </summary>
    Private Shared Function OpenCurrentRequest(requestPath As String, requestId As String) As FileStream
        If Not IsValidRequestId(requestId) OrElse Not File.Exists(requestPath) Then Return Nothing
        Dim stream As FileStream = Nothing
        Try
            stream = New FileStream(requestPath, FileMode.Open, FileAccess.Read, FileShare.Read)
            Using reader As New StreamReader(stream, Encoding.UTF8, True, 1024, True)
                If Field(ReadFields(reader), "AI", "REQUESTID").Trim.Equals(requestId, StringComparison.OrdinalIgnoreCase) Then Return stream
            End Using
        Catch ex As IOException
        End Try
        If stream IsNot Nothing Then stream.Dispose()
        Return Nothing
    End Function

    ''' <summary>
    ''' The temporary file sits in the target's directory, named destination plus "." plus 32 hex
    ''' digits plus ".tmp", so the move stays in one directory. CreateNew makes creation fail
    ''' instead of overwriting any existing file.
    ''' </summary>
    Private Shared Function WriteResponseFile(targetPath As String, text As String, requestPath As String, requestId As String, Optional clearError As Boolean = False) As Boolean
        Dim destination As String = Path.GetFullPath(targetPath)
        Dim temporaryPath As String = destination & "." & Guid.NewGuid().ToString("N") & ".tmp"
        ' Mixed line endings all become CRLF, so "a" CR "b" LF "c" is written as "a" CRLF "b" CRLF
        ' "c". WriteLine then appends one more CRLF, and the encoding writes UTF-8 without a
        ' byte-order mark.
        Dim normalizedText As String = If(text, String.Empty).Replace(vbCrLf, ControlChars.Lf).Replace(ControlChars.Cr, ControlChars.Lf).Replace(ControlChars.Lf, vbCrLf)
        Try
            Using temporary As New FileStream(temporaryPath, FileMode.CreateNew, FileAccess.Write, FileShare.None)
                Using writer As New StreamWriter(temporary, New UTF8Encoding(False))
                    writer.WriteLine(normalizedText)
                End Using
            End Using
            ' Currency is checked only after the slow write. The handle held from here until the
            ' move closes the gap between the check and the replacement.
            Using currentRequest As FileStream = OpenCurrentRequest(requestPath, requestId)
                If currentRequest Is Nothing Then
                    Return False
                End If
                If clearError Then
                    File.Delete(Path.ChangeExtension(destination, "ERROR"))
                End If
                ' The old target is deleted first because File.Move does not overwrite an existing
                ' destination.
                File.Delete(destination)
                File.Move(temporaryPath, destination)
                Return True
            End Using
        Finally
            ' Runs on every path, including a failed currency check or an exception. After a
            ' successful move the temporary file no longer exists, so nothing is removed.
            If File.Exists(temporaryPath) Then File.Delete(temporaryPath)
        End Try
    End Function
End Class

''' <summary>
''' Holds only shared members; the private constructor blocks instances.
''' </summary>
Friend NotInheritable Class TranscriptPromptLauncher
    ''' <summary>
    ''' Passed unchanged as the message number, together with PromptRecording as wParam.
    ''' </summary>
    Private Const TranscriptMessage As Integer = &H401
    Private Const PromptRecording As Integer = 2000
    ''' <summary>
    ''' Signature for the EnumWindows callback; returning False stops the enumeration.
    ''' </summary>
    Private Delegate Function EnumWindowsCallback(window As IntPtr, state As IntPtr) As Boolean

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Plugs the real window lookup and PostMessage into PostPromptRequestCore, which takes both as
    ''' delegates so it can be driven with substitutes.
    ''' </summary>
    Public Shared Sub StartPromptRecording(triggerVirtualKey As Integer, processId As Integer)
        PostPromptRequestCore(triggerVirtualKey, Function() FindTranscriptWindow(processId), AddressOf PostMessage)
    End Sub

    ''' <summary>
    ''' Returns IntPtr.Zero for a non-positive process ID or when no window matches. Otherwise it
    ''' returns the first top-level window of that process whose title is exactly "AI-TRANSKRIPT",
    ''' compared case-sensitively.
    ''' </summary>
    Private Shared Function FindTranscriptWindow(processId As Integer) As IntPtr
        If processId <= 0 Then Return IntPtr.Zero
        Dim result As IntPtr = IntPtr.Zero
        EnumWindows(Function(window As IntPtr, unused As IntPtr)
                        Dim windowProcessId As UInteger
                        GetWindowThreadProcessId(window, windowProcessId)
                        ' The CUInt conversion cannot fail here because processId was checked to
                        ' be positive above.
                        If windowProcessId = CUInt(processId) Then
                            Dim title As New StringBuilder(256)
                            ' The title is read into a 256-character buffer, which is ample for
                            ' the 13-character title being compared.
                            GetWindowText(window, title, title.Capacity)
                            If title.ToString().Equals("AI-TRANSKRIPT", StringComparison.Ordinal) Then
                                result = window
                                Return False
                            End If
                        End If
                        Return True
                    End Function, IntPtr.Zero)
        Return result
    End Function

    ''' <summary>
    ''' Checks run in order: the key must lie in 0 to 255, both delegates must be non-null, and a
    ''' window must be found. The key then travels as lParam. A False result from postMessage
    ''' becomes an InvalidOperationException, whose text points to differing user rights as a cause.
    ''' Because PostMessage only queues the message, success means delivery to the queue, not that
    ''' recording has started.
    ''' </summary>
    Public Shared Sub PostPromptRequestCore(triggerVirtualKey As Integer, findWindow As Func(Of IntPtr), postMessage As Func(Of IntPtr, Integer, IntPtr, IntPtr, Boolean))
        If triggerVirtualKey < 0 OrElse triggerVirtualKey > &HFF Then Throw New ArgumentOutOfRangeException(NameOf(triggerVirtualKey))
        If findWindow Is Nothing Then Throw New ArgumentNullException(NameOf(findWindow))
        If postMessage Is Nothing Then Throw New ArgumentNullException(NameOf(postMessage))
        Dim transcriptWindow As IntPtr = findWindow.Invoke()
        If transcriptWindow = IntPtr.Zero Then Throw New InvalidOperationException("AI-TRANSCRIPT ist nicht bereit. Bitte ein freigegebenes Transkriptionsmodell auswählen und die AI-HOTKEY-Einstellungen erneut übernehmen.")
        If Not postMessage.Invoke(transcriptWindow, TranscriptMessage, New IntPtr(PromptRecording), New IntPtr(triggerVirtualKey)) Then Throw New InvalidOperationException("Die Frage-Aufnahme konnte nicht an AI-TRANSCRIPT übergeben werden. Bitte AI-HOTKEY und AI-TRANSCRIPT mit denselben Benutzerrechten starten.")
    End Sub
End Class
End Namespace
