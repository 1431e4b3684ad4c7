' Checks whether speech recognition can run for a recording hotkey, and merges recognized phrases
' into a semicolon-separated variant list. The context is built once from user and model
' configuration paths, a model reference, hotkey text and a caller-supplied probe delegate.
' CheckAsync validates the hotkey and the user path, resolves the model through ResolveModel, then
' awaits the probe for a live connection test. Every failure becomes a result without a model,
' whose IsAvailable is False, and carries a message; only cancellation is raised as an exception.
Imports System.Threading
Imports BeltaNor

Namespace AI_Hotkey
Public NotInheritable Class SpeechRuleModelCheckResult
    Public Property Model As LMModelDefinition
    Public Property Message As String = String.Empty

    Public ReadOnly Property IsAvailable As Boolean
        Get
            Return Model IsNot Nothing
        End Get
    End Property
End Class

Public NotInheritable Class SpeechRuleRecognitionContext
    Private ReadOnly _userIni As String
    Private ReadOnly _modelIni As String
    Private ReadOnly _reference As String
    Private ReadOnly _hotkey As TranscriptionHotkeyDefinition
    ''' <summary>
    ''' Caller-supplied connection test, awaited once per CheckAsync call; the constructor rejects
    ''' Nothing so CheckAsync can call it without a null check.
    ''' </summary>
    Private ReadOnly _probe As Func(Of LMModelDefinition, CancellationToken, Task(Of LMModelConnectionTestResult))

    Friend Sub New(userIni As String, modelIni As String, reference As String, hotkeyText As String, probe As Func(Of LMModelDefinition, CancellationToken, Task(Of LMModelConnectionTestResult)))
        If probe Is Nothing Then Throw New ArgumentNullException(NameOf(probe))
        _userIni = If(userIni, String.Empty)
        _modelIni = If(modelIni, String.Empty)
        _reference = If(reference, String.Empty)
        Dim parsed As TranscriptionHotkeyDefinition = Nothing
        ' The hotkey is stored only when the text parses and the combination does not use Shift;
        ' otherwise it stays Nothing and CheckAsync reports it as unusable.
        If TranscriptionHotkey.TryParse(hotkeyText, parsed) AndAlso Not TranscriptionHotkey.UsesShift(parsed) Then _hotkey = parsed
        _probe = probe
    End Sub

    Public ReadOnly Property UserIni As String
        Get
            Return _userIni
        End Get
    End Property

    Public ReadOnly Property Hotkey As TranscriptionHotkeyDefinition
        Get
            Return _hotkey
        End Get
    End Property

    Public Function ResolveModel() As LMModelDefinition
        ' A blank reference returns Nothing without loading the model configuration at all.
        If String.IsNullOrWhiteSpace(_reference) Then Return Nothing
        Return (New LMModelConfigurationService()).Load(_modelIni).ResolveTranscriptionModel(_reference, False)
    End Function

    Private Shared Function Unavailable(message As String) As SpeechRuleModelCheckResult
        Return New SpeechRuleModelCheckResult() With {.Message = message}
    End Function

    ''' <summary>
    ''' Example: existing "a; b" and recognized "B;c" give "a; b; c", because "B" matches "b"
    ''' ignoring case; existing "a;" and recognized "c" give "a; c".
    ''' </summary>
    Public Shared Function AppendVariant(existing As String, recognized As String) As String
        Dim result = If(existing, String.Empty)
        Dim separators = New Char() {";"c, ControlChars.Cr, ControlChars.Lf}
        Dim knownVariants As HashSet(Of String) = New HashSet(Of String)(result.Split(separators, StringSplitOptions.RemoveEmptyEntries).Select(Function(item) item.Trim()), StringComparer.OrdinalIgnoreCase)
        Dim recognizedVariant As String
        For Each parts As String In If(recognized, String.Empty).Split(separators, StringSplitOptions.RemoveEmptyEntries)
            recognizedVariant = parts.Trim()
            ' Each new variant goes into the set too, so repeats inside the recognized text are
            ' also added only once.
            If recognizedVariant.Length = 0 OrElse Not knownVariants.Add(recognizedVariant) Then Continue For
            If String.IsNullOrWhiteSpace(result) Then
                result = recognizedVariant
            Else
                ' A single space is used when the text already ends with a semicolon, so no
                ' doubled separator appears.
                result &= If(result.TrimEnd().EndsWith(";", StringComparison.Ordinal), " ", "; ") & recognizedVariant
            End If
        Next
        Return result
    End Function

    Public Async Function CheckAsync(cancellationToken As CancellationToken) As Task(Of SpeechRuleModelCheckResult)
        cancellationToken.ThrowIfCancellationRequested()
        ' The cheap local checks run before model resolution and the probe, so a bad hotkey or
        ' user path never triggers a network test.
        If _hotkey Is Nothing Then Return Unavailable("Bitte zuerst eine gültige Aufnahmetaste in den Einstellungen wählen.")
        If String.IsNullOrWhiteSpace(_userIni) OrElse Not IO.Path.IsPathRooted(_userIni) Then Return Unavailable("Der Benutzerkontext für die Aufnahme fehlt.")

        Dim model As LMModelDefinition
        Dim connectionResult As LMModelConnectionTestResult
        Try
            model = ResolveModel()
            If model Is Nothing Then Return Unavailable("Kein freigegebenes Transkriptionsmodell ausgewählt. Bitte die Einstellungen und LM-Setup prüfen.")
            connectionResult = Await _probe(model, cancellationToken).ConfigureAwait(False)
            ' Checked again after the await so a probe that finishes despite cancellation does not
            ' produce a result.
            cancellationToken.ThrowIfCancellationRequested()
            If connectionResult Is Nothing Then Return Unavailable("Die Modellprüfung hat kein Ergebnis geliefert.")
            If Not connectionResult.Succeeded Then Return Unavailable(connectionResult.Message)
            Return New SpeechRuleModelCheckResult() With {.Model = model, .Message = "Spracherkennung bereit: " & model.DisplayName}
        Catch ex As OperationCanceledException
            Throw
        Catch ex As Exception
            ' If cancellation was requested, any other error is reported as cancellation rather
            ' than as a failed check.
            cancellationToken.ThrowIfCancellationRequested()
            Return Unavailable("Das Transkriptionsmodell konnte nicht geprüft werden. Bitte Konfiguration und Erreichbarkeit in LM-Setup prüfen.")
        End Try
    End Function
End Class
End Namespace
