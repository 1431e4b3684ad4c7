' Runs a chosen script through a late-bound COM automation framework for one patient and returns
' the script's result flags to async callers. The async entry points resolve the install path and
' script path, check the required files and the process bitness, then take a process-wide gate so
' that only one run happens at a time. Each run gets its own STA thread, which creates the
' framework, logs in, checks the patient, resets the result variables, runs the target script and
' reads the variables back. COM objects are released in finally blocks, and the first exception
' seen is kept.
Imports System.Globalization
Imports System.IO
Imports System.Threading

Namespace BeltaNor
Public NotInheritable Class IxdelixScriptRunner
    ''' <summary>
    ''' One slot shared by all instances, so concurrent ExecuteAsync calls queue here and at most
    ''' one framework session runs at a time.
    ''' </summary>
    Private Shared ReadOnly ExecutionGate As New SemaphoreSlim(1, 1)

    ''' <summary>
    ''' Called once per run, on the script thread; the parameterless constructor supplies CreateApi.
    ''' </summary>
    Private ReadOnly _apiFactory As Func(Of Object)

    Public Sub New()
        Me.New(AddressOf CreateApi)
    End Sub

    Public Sub New(apiFactory As Func(Of Object))
        If apiFactory Is Nothing Then
            Throw New ArgumentNullException(NameOf(apiFactory))
        End If

        _apiFactory = apiFactory
    End Sub

    ''' <summary>
    ''' A non-empty argument wins after trimming whitespace and surrounding quotes. Only when it is
    ''' empty is the value read from the current user's registry login key. If both sources are
    ''' empty, NormalizeAbsolutePath throws instead of returning an empty string.
    ''' </summary>
    Public Shared Function ResolveMcPath(configuredMcPath As String) As String
        Dim resolved As String = If(configuredMcPath, String.Empty).Trim.Trim(""""c)
        If resolved.Length = 0 Then
            Using loginKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\WELDENOR SOFTWARE\LOGIN", False)
                If loginKey IsNot Nothing Then
                    resolved = Convert.ToString(loginKey.GetValue("LAST_IXDELIX_DATA_APPPATH", String.Empty), CultureInfo.InvariantCulture)
                End If
            End Using
        End If

        Return NormalizeAbsolutePath(resolved, "MCPATH")
    End Function

    ''' <summary>
    ''' Reads PATID from the [PATIENT] section of CONFIG\USER\&lt;user&gt;.INI and returns 0 for
    ''' every kind of failure instead of throwing.
    ''' </summary>
    Public Shared Function ReadCurrentPatientId(mcPath As String, userName As String) As Integer
        Dim trimmedUser As String = If(userName, String.Empty).Trim
        ' The user name must name a single file inside the USER folder, so empty, "." or "..",
        ' invalid file-name characters and ';' all give 0.
        If trimmedUser.Length = 0 OrElse trimmedUser = "." OrElse trimmedUser = ".." OrElse trimmedUser.IndexOfAny(Path.GetInvalidFileNameChars) >= 0 OrElse trimmedUser.Contains(";") Then
            Return 0
        End If

        Dim configurationPath As String
        Try
            configurationPath = Path.Combine(NormalizeAbsolutePath(mcPath, "MCPATH"), "CONFIG", "USER", trimmedUser & ".INI")
            ' ReadWrite and Delete sharing lets the file be read while another process holds it
            ' open for writing.
            Using stream As New FileStream(configurationPath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete)
                ' A byte-order mark picks the encoding; without one, Encoding.Default is used.
                Using reader As New StreamReader(stream, System.Text.Encoding.Default, True)
                    Dim isPatientSection As Boolean = False

                    Do While Not reader.EndOfStream
                        Dim currentLine As String = reader.ReadLine.Trim
                        If currentLine.Length = 0 OrElse currentLine.StartsWith(";", StringComparison.Ordinal) OrElse currentLine.StartsWith("#", StringComparison.Ordinal) Then
                            Continue Do
                        End If

                        If currentLine.StartsWith("[", StringComparison.Ordinal) AndAlso currentLine.EndsWith("]", StringComparison.Ordinal) Then
                            ' A second header after [PATIENT] means the section had no PATID, so
                            ' the search ends.
                            If isPatientSection Then
                                Return 0
                            End If

                            ' The header name is trimmed and compared case-insensitively, so "[
                            ' patient ]" also matches.
                            isPatientSection = currentLine.Substring(1, currentLine.Length - 2).Trim.Equals("PATIENT", StringComparison.OrdinalIgnoreCase)
                            Continue Do
                        End If

                        If Not isPatientSection Then
                            Continue Do
                        End If

                        Dim separator As Integer = currentLine.IndexOf("="c)
                        If separator < 0 OrElse Not currentLine.Substring(0, separator).Trim.Equals("PATID", StringComparison.OrdinalIgnoreCase) Then
                            Continue Do
                        End If

                        Dim rawId As String = currentLine.Substring(separator + 1).Trim
                        ' Strips one pair of surrounding quotes, so PATID = "42" gives 42.
                        If rawId.Length >= 2 AndAlso rawId(0) = """"c AndAlso rawId(rawId.Length - 1) = """"c Then
                            rawId = rawId.Substring(1, rawId.Length - 2).Trim
                        End If

                        Dim patientId As Integer
                        ' NumberStyles.None accepts digits only: "007" gives 7, while "+5", "-3"
                        ' or an overflowing value fail. Only the first PATID line in the section
                        ' is used, and a value of 0 or an unparsable value gives 0.
                        If Integer.TryParse(rawId, NumberStyles.None, CultureInfo.InvariantCulture, patientId) AndAlso patientId > 0 Then
                            Return patientId
                        End If

                        Return 0
                    Loop
                End Using
            End Using
        Catch ex As IOException
            ' This also catches path errors from NormalizeAbsolutePath, because
            ' InvalidDataException derives from IOException.
            Return 0
        Catch ex As UnauthorizedAccessException
            Return 0
        Catch ex As ArgumentException
            Return 0
        Catch ex As NotSupportedException
            Return 0
        Catch ex As InvalidOperationException
            Return 0
        Catch ex As Security.SecurityException
            Return 0
        End Try

        ' Reached when the file ends without a PATID line in [PATIENT].
        Return 0
    End Function

    ''' <summary>
    ''' Inputs are not passed, and the main script may be the target; in that case only
    ''' initialization runs before the result variables are read.
    ''' </summary>
    Public Function ExecuteAsync(mcPath As String, scriptPath As String, patientId As Integer) As Task(Of IxdelixScriptResult)
        Return ExecuteCoreAsync(mcPath, scriptPath, patientId, String.Empty, String.Empty, False)
    End Function

    ''' <summary>
    ''' Also writes lastWhisper and bausteinName into script variables; the target must differ from
    ''' MAIN.MCFSCR.
    ''' </summary>
    Public Function ExecuteAsync(mcPath As String,
                                 scriptPath As String,
                                 patientId As Integer,
                                 lastWhisper As String,
                                 bausteinName As String) As Task(Of IxdelixScriptResult)
        Return ExecuteCoreAsync(mcPath, scriptPath, patientId, lastWhisper, bausteinName, True)
    End Function

    ''' <summary>
    ''' Runs on the dedicated STA thread. Exceptions go into failure instead of propagating, so
    ''' Logout and the COM releases still run, and the first failure is rethrown at the end with its
    ''' original stack.
    ''' </summary>
    Private Function ExecuteOnSta(mcPath As String,
                                  targetPath As String,
                                  mainPath As String,
                                  patientId As Integer,
                                  lastWhisper As String,
                                  bausteinName As String,
                                  passInputs As Boolean) As IxdelixScriptResult
        Dim framework As Object = Nothing
        Dim patientData As Object = Nothing
        Dim variables As Object = Nothing
        Dim failure As Exception = Nothing
        Dim result As IxdelixScriptResult = Nothing
        Try
            framework = _apiFactory.Invoke
            If framework Is Nothing Then
                Throw New InvalidOperationException("IXDELIX5API.Framework konnte nicht erstellt werden.")
            End If

            SetProperty(framework, "InitPath", mcPath)
            SetProperty(framework, "SetDialogLogin", False)
            ' A false Login result stops the run before any patient data is touched.
            If Not Convert.ToBoolean(CallMethod(framework, "Login", "INTERNAL", String.Empty), CultureInfo.InvariantCulture) Then
                Throw New InvalidOperationException("Die Anmeldung an IXDELIX5API ist fehlgeschlagen; das Script wurde nicht ausgeführt.")
            End If

            patientData = GetProperty(framework, "PatientData")
            ' The patient must exist in master data before InitPatient; RequirePatient throws
            ' otherwise.
            RequirePatient(patientData, patientId)
            If Not Convert.ToBoolean(CallMethod(framework, "InitPatient", patientId, String.Empty, "MAIN.MCFSCR"), CultureInfo.InvariantCulture) Then
                Throw New InvalidOperationException("Der aktuelle Patient konnte für das IXDELIX-Script nicht initialisiert werden.")
            End If

            variables = GetProperty(framework, "PatientVar")
            ' After initialization, the framework's PatientID variable must equal the requested
            ' id.
            RequireCurrentPatient(variables, patientId)

            If Not String.Equals(targetPath, mainPath, StringComparison.OrdinalIgnoreCase) Then
                ' An error left behind by the main script's initialization stops the run before
                ' the target script executes.
                ThrowScriptError(variables)
                If passInputs Then
                    SetLiteralVariable(variables, "SCRIPT_LAST_WHISPER", lastWhisper)
                    SetLiteralVariable(variables, "SCRIPT_BAUSTEINNAME", bausteinName)
                End If

                ' Resetting the results means the target script must set SCRIPT_RESULT to a true
                ' flag itself; values left over from initialization can't pass as its output.
                SetProperty(variables, "Value", "SCRIPT_RESULT", "False")
                SetProperty(variables, "Value", "SCRIPT_RESULT_TEXT", String.Empty)
                SetProperty(variables, "Value", "SCRIPT_RESULT_ABORT", "False")
                ' The patient context is checked again after the script has run.
                CallMethod(variables, "ReadScript", targetPath, patientId, True, CShort(0), False)
                RequireCurrentPatient(variables, patientId)
            End If

            ' Abort wins: when SCRIPT_RESULT_ABORT is true, Success and Text keep their defaults
            ' and no script error is raised.
            result = New IxdelixScriptResult() With {
                .ShouldAbort = IsTrueFlag(ReadVariable(variables, "SCRIPT_RESULT_ABORT"))
            }
            If Not result.ShouldAbort Then
                result.Success = IsTrueFlag(ReadVariable(variables, "SCRIPT_RESULT"))
                If result.Success Then
                    result.Text = ReadVariable(variables, "SCRIPT_RESULT_TEXT")
                Else
                    ' A result that is neither successful nor aborted throws if SCRIPT.LASTERROR
                    ' is set; otherwise the run returns with Success False.
                    ThrowScriptError(variables)
                End If
            End If
        Catch ex As Exception
            failure = ex
        Finally
            If framework IsNot Nothing Then
                Try
                    ' Logout runs even after a failure; its own exception is kept only if none was
                    ' recorded earlier.
                    CallMethod(framework, "Logout")
                Catch ex As Exception
                    If failure Is Nothing Then
                        failure = ex
                    End If
                End Try
            End If

            ' References are released innermost first, and each release clears the local variable.
            ReleaseReference(variables, failure)
            ReleaseReference(patientData, failure)
            ReleaseReference(framework, failure)
        End Try

        ' A result that already succeeded or aborted is returned even if Logout or a release
        ' failed later. For example, when SCRIPT_RESULT is True and Logout throws, the result is
        ' returned and the exception is dropped.
        If failure IsNot Nothing AndAlso
           (result Is Nothing OrElse (Not result.ShouldAbort AndAlso Not result.Success)) Then
            ' ExceptionDispatchInfo keeps the original stack trace of the captured exception.
            System.Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(failure).Throw()
        End If

        Return result
    End Function

    ''' <summary>
    ''' Requires the master-data query to return a non-EOF recordset whose PatientID field equals
    ''' the id. The recordset is closed whenever one was obtained, and errors from Close or a
    ''' release surface only if nothing failed earlier.
    ''' </summary>
    Private Shared Sub RequirePatient(patientData As Object, patientId As Integer)
        Dim recordset As Object = Nothing
        Dim fields As Object = Nothing
        Dim field As Object = Nothing
        Dim failure As Exception = Nothing
        Try
            ' Callers guarantee an id above 0, so the invariant-formatted id adds only digits to
            ' the query.
            recordset = CallMethod(patientData, "SelectPatient", "SELECT PatientID FROM Patientenstammdaten WHERE PatientID=" & patientId.ToString(CultureInfo.InvariantCulture))
            If recordset Is Nothing OrElse Convert.ToBoolean(GetProperty(recordset, "EOF"), CultureInfo.InvariantCulture) Then
                Throw New InvalidOperationException("Der aktuelle Patient wurde in IXDELIX nicht gefunden; das Script wurde nicht ausgeführt.")
            End If

            fields = GetProperty(recordset, "Fields")
            field = GetProperty(fields, "Item", "PatientID")
            ' The field value is converted to Int32 before the comparison, so a numeric value of
            ' any COM type matches.
            If Convert.ToInt32(GetProperty(field, "Value"), CultureInfo.InvariantCulture) <> patientId Then
                Throw New InvalidOperationException("Die PatientID konnte in IXDELIX nicht eindeutig geprüft werden.")
            End If
        Catch ex As Exception
            failure = ex
        Finally
            If recordset IsNot Nothing Then
                Try
                    CallMethod(recordset, "Close")
                Catch ex As Exception
                    If failure Is Nothing Then
                        failure = ex
                    End If
                End Try
            End If

            ReleaseReference(field, failure)
            ReleaseReference(fields, failure)
            ReleaseReference(recordset, failure)
        End Try

        If failure IsNot Nothing Then
            System.Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(failure).Throw()
        End If
    End Sub

    ''' <summary>
    ''' An empty code or "0" means no error. Any other code throws; for example, LASTERROR 5 gives
    ''' "IXDELIX-Scriptfehler 5: &lt;message&gt;".
    ''' </summary>
    Private Shared Sub ThrowScriptError(variables As Object)
        Dim errorCode As String = ReadVariable(variables, "SCRIPT.LASTERROR").Trim
        If errorCode.Length > 0 AndAlso errorCode <> "0" Then
            Dim errorMessage As String = ReadVariable(variables, "SCRIPT.LASTERRORMSG")
            Throw New InvalidOperationException("IXDELIX-Scriptfehler " & errorCode & ": " & errorMessage)
        End If
    End Sub

    ''' <summary>
    ''' Throws when PatientID is non-numeric or differs. NumberStyles.Integer allows surrounding
    ''' whitespace and a leading sign.
    ''' </summary>
    Private Shared Sub RequireCurrentPatient(variables As Object, patientId As Integer)
        Dim scriptPatientId As Integer
        If Not Integer.TryParse(ReadVariable(variables, "PatientID"), NumberStyles.Integer, CultureInfo.InvariantCulture, scriptPatientId) OrElse scriptPatientId <> patientId Then
            Throw New InvalidOperationException("Der Patientenkontext des IXDELIX-Scripts stimmt nicht mit der aktuellen PatientID überein.")
        End If
    End Sub

    ''' <summary>
    ''' Value is an indexed property keyed by the variable name; a null result converts to an empty
    ''' string.
    ''' </summary>
    Private Shared Function ReadVariable(variables As Object, name As String) As String
        Return Convert.ToString(GetProperty(variables, "Value", name), CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Accepts "True" in any case, "-1" (the COM VARIANT_TRUE value as text) or "1"; everything
    ''' else, including an empty string, is false.
    ''' </summary>
    Private Shared Function IsTrueFlag(value As String) As Boolean
        Dim normalized As String = If(value, String.Empty).Trim
        Return normalized.Equals("True", StringComparison.OrdinalIgnoreCase) OrElse
               normalized = "-1" OrElse
               normalized = "1"
    End Function

    ''' <summary>
    ''' Writes the value inside double quotes, then reads it back and compares it ordinally; any
    ''' difference from the original text throws.
    ''' </summary>
    Private Shared Sub SetLiteralVariable(variables As Object, name As String, value As String)
        SetProperty(variables, "Value", name, """" & value & """")
        If Not String.Equals(ReadVariable(variables, name), value, StringComparison.Ordinal) Then
            Throw New InvalidOperationException("IXDELIX5API konnte den Scriptparameter " & name & " nicht unverändert übernehmen.")
        End If
    End Sub

    ''' <summary>
    ''' GetTypeFromProgID is told to throw when the ProgID is not registered. Load failures are
    ''' wrapped in one message, and a TargetInvocationException is unwrapped to its inner cause
    ''' first.
    ''' </summary>
    Private Shared Function CreateApi() As Object
        Try
            Return Activator.CreateInstance(Type.GetTypeFromProgID("IXDELIX5API.Framework", True))
        Catch ex As Exception When TypeOf ex Is System.Runtime.InteropServices.COMException OrElse
                                   TypeOf ex Is TypeLoadException OrElse
                                   TypeOf ex Is System.Reflection.TargetInvocationException
            Dim failure As Exception = If(TypeOf ex Is System.Reflection.TargetInvocationException AndAlso ex.InnerException IsNot Nothing, ex.InnerException, ex)
            Throw New InvalidOperationException("IXDELIX5API.Framework konnte nicht geladen werden. Bitte die IXDELIX5API-DLL, ihre Abhängigkeiten und die 32-Bit-COM-Registrierung prüfen.", failure)
        End Try
    End Function

    ''' <summary>
    ''' Trims whitespace and quotes and turns '/' into the separator. Only drive-rooted or UNC paths
    ''' are accepted, plus a leading '/' where the separator is '/'. The \\?\ and \\.\ device
    ''' prefixes are rejected.
    ''' </summary>
    Private Shared Function NormalizeAbsolutePath(value As String, label As String) As String
        Dim normalized As String = If(value, String.Empty).Trim.Trim(""""c).Replace("/"c, Path.DirectorySeparatorChar)
        If normalized.Length = 0 Then
            Throw New InvalidOperationException(label & " ist für das IXDELIX-Script nicht gesetzt.")
        End If

        ' The pattern needs a drive letter plus backslash, or \\server\share followed by a
        ' backslash or the end, so "C:data" and relative paths fail.
        If normalized.StartsWith("\\?\", StringComparison.Ordinal) OrElse
           normalized.StartsWith("\\.\", StringComparison.Ordinal) OrElse
           Not (Text.RegularExpressions.Regex.IsMatch(normalized, "\A(?:[A-Za-z]:\\|\\\\[^\\]+\\[^\\]+(?:\\|$))", Text.RegularExpressions.RegexOptions.CultureInvariant) OrElse Path.DirectorySeparatorChar = "/"c AndAlso normalized.StartsWith("/", StringComparison.Ordinal)) Then
            Throw New InvalidDataException(label & " muss ein absoluter Laufwerks- oder UNC-Pfad sein.")
        End If

        Dim fullPath As String = Path.GetFullPath(normalized)
        ' Trailing separators are removed except from a bare root: "C:\data\" becomes "C:\data",
        ' while "C:\" stays.
        If fullPath.Length > Path.GetPathRoot(fullPath).Length Then
            fullPath = fullPath.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
        End If

        Return fullPath
    End Function

    Private Shared Sub RequireFile(filePath As String, label As String)
        If Not File.Exists(filePath) Then
            Throw New FileNotFoundException(label & " wurde nicht gefunden: " & filePath, filePath)
        End If
    End Sub

    ''' <summary>
    ''' These late-bound helpers pass arguments through a ParamArray; for indexed properties the
    ''' index comes first and, for setters, the new value comes last.
    ''' </summary>
    Private Shared Function CallMethod(target As Object, name As String, ParamArray arguments() As Object) As Object
        Return Invoke(target, name, System.Reflection.BindingFlags.InvokeMethod, arguments)
    End Function

    Private Shared Function GetProperty(target As Object, name As String, ParamArray arguments() As Object) As Object
        Return Invoke(target, name, System.Reflection.BindingFlags.GetProperty, arguments)
    End Function

    Private Shared Sub SetProperty(target As Object, name As String, ParamArray arguments() As Object)
        Invoke(target, name, System.Reflection.BindingFlags.SetProperty, arguments)
    End Sub

    ''' <summary>
    ''' A null target, such as a COM property that returned Nothing, throws with the member name in
    ''' the message. Errors raised inside the member arrive wrapped in TargetInvocationException and
    ''' are unwrapped with their stack kept, so callers see the real COM error.
    ''' </summary>
    Private Shared Function Invoke(target As Object,
                                   name As String,
                                   operation As System.Reflection.BindingFlags,
                                   arguments() As Object) As Object
        If target Is Nothing Then
            Throw New InvalidOperationException("IXDELIX5API hat kein gültiges Objekt für " & name & " geliefert.")
        End If

        Try
            Return target.GetType().InvokeMember(name,
                                                 operation Or
                                                 System.Reflection.BindingFlags.Public Or
                                                 System.Reflection.BindingFlags.Instance,
                                                 Nothing,
                                                 target,
                                                 arguments,
                                                 CultureInfo.InvariantCulture)
        Catch ex As System.Reflection.TargetInvocationException When ex.InnerException IsNot Nothing
            System.Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(ex.InnerException).Throw()
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Fully releases a COM wrapper and clears the caller's variable even when the release throws.
    ''' A release error becomes the failure only if none is recorded yet, and non-COM objects are
    ''' simply dropped.
    ''' </summary>
    Private Shared Sub ReleaseReference(ByRef value As Object, ByRef failure As Exception)
        Try
            If value IsNot Nothing AndAlso System.Runtime.InteropServices.Marshal.IsComObject(value) Then
                System.Runtime.InteropServices.Marshal.FinalReleaseComObject(value)
            End If
        Catch ex As Exception
            If failure Is Nothing Then
                failure = ex
            End If
        Finally
            value = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Validation runs before the gate is taken, so a bad id or path, a missing file or a 64-bit
    ''' process fails without waiting. Afterwards the run goes to a new STA thread, and the gate is
    ''' released only once that thread has completed the task.
    ''' </summary>
    Private Async Function ExecuteCoreAsync(mcPath As String,
                                            scriptPath As String,
                                            patientId As Integer,
                                            lastWhisper As String,
                                            bausteinName As String,
                                            passInputs As Boolean) As Task(Of IxdelixScriptResult)
        If patientId <= 0 Then
            Throw New ArgumentException("Für das IXDELIX-Script fehlt eine gültige aktuelle PatientID.", NameOf(patientId))
        End If

        Dim resolvedMcPath As String = ResolveMcPath(mcPath)
        Dim resolvedScriptPath As String = NormalizeAbsolutePath(scriptPath, "Scriptpfad")
        Dim mainScriptPath As String = Path.Combine(resolvedMcPath, "CONFIG", "Scripts", "MAIN.MCFSCR")
        ' When inputs are passed, the main script is refused as the target, because ExecuteOnSta
        ' skips the step that writes the inputs when the target is the main script.
        If passInputs AndAlso String.Equals(resolvedScriptPath, mainScriptPath, StringComparison.OrdinalIgnoreCase) Then
            Throw New InvalidOperationException("MAIN.MCFSCR ist das Initialisierungsscript. Bitte ein separates Zielscript auswählen, damit SCRIPT_LAST_WHISPER und SCRIPT_BAUSTEINNAME übergeben werden können.")
        End If

        RequireFile(Path.Combine(resolvedMcPath, "CONFIG", "STDCONF.INI"), "IXDELIX-Konfiguration")
        RequireFile(Path.Combine(resolvedMcPath, "DATABASE", "STAMMDAT.MDB"), "IXDELIX-Stammdatendatenbank")
        RequireFile(mainScriptPath, "IXDELIX-Hauptscript")
        RequireFile(resolvedScriptPath, "IXDELIX-Script")
        ' The framework is used as a 32-bit COM server, so a 64-bit process is refused before any
        ' COM call.
        If Environment.Is64BitProcess Then
            Throw New PlatformNotSupportedException("IXDELIX-Scripts benötigen die 32-Bit-Ausgabe dieser Anwendung.")
        End If

        Await ExecutionGate.WaitAsync.ConfigureAwait(False)
        Try
            ' RunContinuationsAsynchronously keeps the awaiting code, including the gate release,
            ' off the STA thread that completes the task.
            Dim completion As New TaskCompletionSource(Of IxdelixScriptResult)(TaskCreationOptions.RunContinuationsAsynchronously)
            Dim scriptThread As New Thread(Sub()
                                               Try
                                                   completion.TrySetResult(ExecuteOnSta(resolvedMcPath,
                                                                                        resolvedScriptPath,
                                                                                        mainScriptPath,
                                                                                        patientId,
                                                                                        If(lastWhisper, String.Empty),
                                                                                        If(bausteinName, String.Empty),
                                                                                        passInputs))
                                               Catch ex As Exception
                                                   completion.TrySetException(ex)
                                               End Try
                                           End Sub)
            ' As a background thread, a hung script doesn't keep the process alive.
            scriptThread.IsBackground = True
            scriptThread.Name = "IXDELIX script"
            ' The apartment state must be set before Start.
            scriptThread.SetApartmentState(ApartmentState.STA)
            scriptThread.Start()
            Return Await completion.Task.ConfigureAwait(False)
        Finally
            ExecutionGate.Release()
        End Try
    End Function
End Class
End Namespace
