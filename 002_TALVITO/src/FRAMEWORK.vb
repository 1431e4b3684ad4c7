' Two COM-visible classes expose one script command that resolves a patient case and case number
' from an expression and writes both into a caller-supplied variable object. FRAMEWORK holds
' configuration (init path, database path, patient words) and per-call result state (error code,
' message, extracted number, subject flag). ExecuteClass clears that result state first, validates
' the command and parameters, builds a PatientExpressionResolver on the database path picked by
' ResolveDatabasePath, then copies the resolver's outputs back. FRAMWORK has its own COM ids and
' forwards every member to a private FRAMEWORK instance. Results stay readable only until the next
' ExecuteClass call.
Option Explicit On
Option Infer Off

Imports System.Runtime.InteropServices
Imports System.IO

<ComClass(FRAMEWORK.ClassId, FRAMEWORK.InterfaceId, FRAMEWORK.EventsId)>
<ProgId("TALVITO.FRAMEWORK")>
Public Class FRAMEWORK

    ''' <summary>
    ''' These ids feed the ComClass attribute, so changing them changes the identity COM clients
    ''' register and bind to.
    ''' </summary>
    Public Const ClassId As String = "EEC08FA1-19DA-42A2-983C-47749A4ECAE7"
    Public Const InterfaceId As String = "FCCF1450-3412-4D5D-9FF4-FBBC7888FF91"
    Public Const EventsId As String = "C15648ED-4281-44F8-84C9-7F0664C82DAE"

    ''' <summary>
    ''' Set only through InitPath and consulted by ResolveDatabasePath only when DatabasePath is
    ''' blank.
    ''' </summary>
    Private _initPath As String
    Private _databasePath As String
    ''' <summary>
    ''' Kept as one raw string; ExecuteClass splits it on ';', '|' or ',' before handing it to the
    ''' resolver.
    ''' </summary>
    Private _patientWords As String
    ''' <summary>
    ''' Zero after ResetResult; ExecuteClass sets 1001 to 1004 for rejected input and 1099 for any
    ''' caught exception.
    ''' </summary>
    Private _lastErrorCode As Long
    Private _lastErrorMsg As String
    Private _extractedPatientFallNr As String
    Private _patientFallNrWasInSubject As Boolean
    Private _workObject As Object
    Private _varInstance As Object
    ''' <summary>
    ''' Fallback variable object for SetInterpreterVariable, used only when the call's MCVarObj is
    ''' Nothing.
    ''' </summary>
    Private _varObject As Object

    Public Sub InitPath(ByVal value As String)
        _initPath = value
    End Sub

    Public ReadOnly Property CurrentInitPath As String
        Get
            Return _initPath
        End Get
    End Property

    Public Property DatabasePath As String
        Get
            Return _databasePath
        End Get
        Set(ByVal value As String)
            _databasePath = value
        End Set
    End Property

    Public Property PatientWords As String
        Get
            Return _patientWords
        End Get
        Set(ByVal value As String)
            _patientWords = value
        End Set
    End Property

    Public Property WorkObject As Object

        Get
            Return _workObject
        End Get

        Set(ByVal value As Object)
            _workObject = value
        End Set

    End Property
    Public Property VarInstance As Object

        Get
            Return _varInstance
        End Get

        Set(ByVal value As Object)
            _varInstance = value
        End Set

    End Property

    Public Property VarObject As Object

        Get
            Return _varObject
        End Get

        Set(ByVal value As Object)
            _varObject = value
        End Set

    End Property

    Public ReadOnly Property LASTERROR As Long
        Get
            Return _lastErrorCode
        End Get
    End Property

    Public ReadOnly Property LastErrorMsg As String
        Get
            Return _lastErrorMsg
        End Get
    End Property

    Public ReadOnly Property ExtractedPatientFallNr As String
        Get
            Return _extractedPatientFallNr
        End Get
    End Property

    Public ReadOnly Property PatientFallNrWasInSubject As Boolean
        Get
            Return _patientFallNrWasInSubject
        End Get
    End Property

    ''' <summary>
    ''' Returns an invariant-culture string: "-1" for validation failures and exceptions, an empty
    ''' string for an unknown command, otherwise the resolver's Long. Example: " extractedPat " is
    ''' trimmed and upper-cased to "EXTRACTEDPAT" and matches.
    ''' </summary>
    Public Function ExecuteClass(ByRef ScriptCommand As String, ByRef ParamList() As String, ByRef MCVarObj As Object) As String

        ResetResult()

        ' Declared outside the Try so the Catch can blank outputs already named; they stay empty
        ' if the failure came before ParamList was read, and TrySetInterpreterVariable then skips
        ' them.
        Dim patientFallVarName As String = String.Empty
        Dim patientFallNrVarName As String = String.Empty

        Try
            If String.IsNullOrWhiteSpace(ScriptCommand) Then
                SetTechnicalError(1001, "ScriptCommand ist leer.")
                Return (-1L).ToString(System.Globalization.CultureInfo.InvariantCulture)
            End If

            Select Case ScriptCommand.Trim().ToUpperInvariant()

                Case "EXTRACTEDPAT"
                    ' Entries 0, 1, 4 and 5 go to the resolver, while 2 and 3 name the two output
                    ' variables.
                    If ParamList Is Nothing OrElse ParamList.Length < 6 Then
                        SetTechnicalError(1002, "ExtractedPat benötigt ParamList(0) bis ParamList(5).")
                        Return (-1L).ToString(System.Globalization.CultureInfo.InvariantCulture)
                    End If

                    ' A Nothing entry becomes an empty name and is rejected below with code 1003.
                    patientFallVarName = (If(ParamList(2), String.Empty)).Trim()
                    patientFallNrVarName = (If(ParamList(3), String.Empty)).Trim()

                    If patientFallVarName.Length = 0 OrElse patientFallNrVarName.Length = 0 Then
                        SetTechnicalError(1003, "ParamList(2) und ParamList(3) müssen gültige Variablennamen enthalten.")
                        Return (-1L).ToString(System.Globalization.CultureInfo.InvariantCulture)
                    End If

                    Dim resolver As New PatientExpressionResolver(ResolveDatabasePath())

                    If Not String.IsNullOrWhiteSpace(_patientWords) Then
                        ' Example: "Patient;Pat||Pt" yields {"Patient","Pat","Pt"}, because empty
                        ' entries are removed. When the setting is blank, the resolver keeps its
                        ' own PatientWords.
                        resolver.PatientWords = _patientWords.Split(New Char() {";"c, "|"c, ","c}, StringSplitOptions.RemoveEmptyEntries)
                    End If

                    Dim patientFallValue As String = String.Empty
                    Dim patientFallNrValue As String = String.Empty

                    Dim result As Long =
                        resolver.GetPatientFromExpression(
                            ParamList(0),
                            ParamList(1),
                            patientFallValue,
                            patientFallNrValue,
                            ParamList(4),
                            ParamList(5))

                    ' Both outputs are written whatever result reports, so a failed resolution
                    ' still overwrites the caller's variables.
                    SetInterpreterVariable(MCVarObj, patientFallVarName, patientFallValue)
                    SetInterpreterVariable(MCVarObj, patientFallNrVarName, patientFallNrValue)

                    _extractedPatientFallNr = resolver.ExtractedPatientFallNr
                    _patientFallNrWasInSubject = resolver.PatientFallNrWasInSubject
                    ' The resolver's failure reason replaces the message while the error code
                    ' stays 0, so callers must use the return value and message to spot resolver
                    ' failures.
                    _lastErrorMsg = resolver.LastFailureReason

                    Return result.ToString(System.Globalization.CultureInfo.InvariantCulture)

                ' Unlike the other failures, this returns an empty string rather than "-1".
                Case Else
                    SetTechnicalError(1004, "Unbekannter ScriptCommand: " & ScriptCommand)
                    Return String.Empty

            End Select

        Catch ex As Exception
            ' Also reached when SetInterpreterVariable throws; clearing both outputs keeps values
            ' written earlier in this call from surviving the failure.
            TrySetInterpreterVariable(MCVarObj, patientFallVarName, String.Empty)
            TrySetInterpreterVariable(MCVarObj, patientFallNrVarName, String.Empty)
            SetTechnicalError(1099, ex.Message)
            Return (-1L).ToString(System.Globalization.CultureInfo.InvariantCulture)
        End Try

    End Function

    ''' <summary>
    ''' Touches only result state; configuration and object properties persist across calls.
    ''' </summary>
    Private Sub ResetResult()
        _lastErrorCode = 0
        _lastErrorMsg = String.Empty
        _extractedPatientFallNr = String.Empty
        _patientFallNrWasInSubject = False
    End Sub

    Private Sub SetTechnicalError(ByVal errorCode As Long, ByVal message As String)
        _lastErrorCode = errorCode
        _lastErrorMsg = If(message, String.Empty)
    End Sub

    ''' <summary>
    ''' Throws on a blank name or a missing variable object; ExecuteClass's Catch turns either into
    ''' code 1099.
    ''' </summary>
    Private Sub SetInterpreterVariable(ByVal callVariableObject As Object, ByVal variableName As String, ByVal value As String)

        If String.IsNullOrWhiteSpace(variableName) Then
            Throw New InvalidOperationException("Der Name einer Ausgabevariable ist leer.")
        End If

        ' The per-call object wins, and VarObject is used only when MCVarObj is Nothing.
        Dim varObj As Object = If(callVariableObject, _varObject)

        If varObj Is Nothing Then
            Throw New InvalidOperationException("MCVarObj beziehungsweise VarObject wurde nicht übergeben.")
        End If

        ' Late-bound assignment to an indexed Value property; an object without it raises a
        ' runtime exception that ExecuteClass catches.
        varObj.Value(variableName) = If(value, String.Empty)

    End Sub

    ''' <summary>
    ''' Swallows every exception so that clearing outputs inside the Catch cannot replace the
    ''' original error.
    ''' </summary>
    Private Sub TrySetInterpreterVariable(ByVal callVariableObject As Object, ByVal variableName As String, ByVal value As String)
        If String.IsNullOrWhiteSpace(variableName) Then
            Return
        End If

        Try
            SetInterpreterVariable(callVariableObject, variableName, value)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Order of precedence: DatabasePath, then InitPath\DATABASE\STAMMDAT.MDB, then Stammdat.MDB
    ''' beside the executing assembly if that file exists. Otherwise it falls back to Stammdat.MDB
    ''' in the AppDomain base directory without checking existence.
    ''' </summary>
    Private Function ResolveDatabasePath() As String

        If Not String.IsNullOrWhiteSpace(_databasePath) Then
            Return ResolvePathOrDatabase(_databasePath)
        End If

        If Not String.IsNullOrWhiteSpace(_initPath) Then
            ' Environment variables are expanded, so an init path such as "%ProgramData%\X"
            ' resolves to a concrete folder before the fixed subpath is appended.
            Dim initRoot As String = Environment.ExpandEnvironmentVariables(_initPath.Trim())
            Return Path.GetFullPath(Path.Combine(initRoot, "DATABASE", "STAMMDAT.MDB"))
        End If

        ' The assembly folder can differ from BaseDirectory when a host process loads this DLL
        ' from elsewhere, hence two candidate folders.
        Dim assemblyFolder As String = Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)

        Dim dllPath As String = Path.Combine(assemblyFolder, "Stammdat.MDB")
        If File.Exists(dllPath) Then
            Return dllPath
        End If

        Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Stammdat.MDB")

    End Function

    ''' <summary>
    ''' Example: "D:\data" becomes "D:\data\Stammdat.MDB", while "D:\data\x.MDB" is kept as a file
    ''' because the extension test ignores case. Relative input is made absolute against the current
    ''' directory.
    ''' </summary>
    Private Shared Function ResolvePathOrDatabase(ByVal value As String) As String

        Dim expandedPath As String = Environment.ExpandEnvironmentVariables(value.Trim())

        If String.Equals(Path.GetExtension(expandedPath), ".mdb", StringComparison.OrdinalIgnoreCase) Then
            Return Path.GetFullPath(expandedPath)
        End If

        Return Path.GetFullPath(Path.Combine(expandedPath, "Stammdat.MDB"))

    End Function

End Class


''' <summary>
''' Separate COM class with its own ids and ProgId; each instance owns a distinct FRAMEWORK, so two
''' objects never share configuration or results.
''' </summary>
<ComClass(FRAMWORK.ClassId, FRAMWORK.InterfaceId, FRAMWORK.EventsId)>
<ProgId("TALVITO.FRAMWORK")>
Public Class FRAMWORK

    Public Const ClassId As String = "799F82C7-124B-4F91-890E-9F804E14D32E"
    Public Const InterfaceId As String = "2995E49A-E24D-4838-ADA6-435329BD5D10"
    Public Const EventsId As String = "74194C79-E699-4FAA-AC25-AFFA73A4E2FF"

    ''' <summary>
    ''' All configuration and result state lives here, and this wrapper holds no fields of its own.
    ''' </summary>
    Private ReadOnly _inner As New FRAMEWORK

    Public Sub InitPath(ByVal value As String)
        _inner.InitPath(value)
    End Sub

    Public ReadOnly Property CurrentInitPath As String
        Get
            Return _inner.CurrentInitPath
        End Get
    End Property

    Public Property DatabasePath As String
        Get
            Return _inner.DatabasePath
        End Get
        Set(ByVal value As String)
            _inner.DatabasePath = value
        End Set
    End Property

    Public Property PatientWords As String
        Get
            Return _inner.PatientWords
        End Get
        Set(ByVal value As String)
            _inner.PatientWords = value
        End Set
    End Property
    Public Property WorkObject As Object

        Get
            Return _inner.WorkObject
        End Get

        Set(ByVal value As Object)
            _inner.WorkObject = value
        End Set

    End Property
    Public Property VarInstance As Object

        Get
            Return _inner.VarInstance
        End Get

        Set(ByVal value As Object)
            _inner.VarInstance = value
        End Set

    End Property

    Public Property VarObject As Object

        Get
            Return _inner.VarObject
        End Get

        Set(ByVal value As Object)
            _inner.VarObject = value
        End Set

    End Property

    Public ReadOnly Property LASTERROR As Long
        Get
            Return _inner.LASTERROR
        End Get
    End Property

    Public ReadOnly Property LastErrorMsg As String
        Get
            Return _inner.LastErrorMsg
        End Get
    End Property

    Public ReadOnly Property ExtractedPatientFallNr As String
        Get
            Return _inner.ExtractedPatientFallNr
        End Get
    End Property

    Public ReadOnly Property PatientFallNrWasInSubject As Boolean
        Get
            Return _inner.PatientFallNrWasInSubject
        End Get
    End Property

    ''' <summary>
    ''' ByRef arguments are passed straight through, and the inner method never reassigns them.
    ''' </summary>
    Public Function ExecuteClass(ByRef ScriptCommand As String, ByRef ParamList() As String, ByRef MCVarObj As Object) As String
        Return _inner.ExecuteClass(ScriptCommand, ParamList, MCVarObj)
    End Function

End Class
