' Displays a text summary of one model profile and, on the dialog's first Shown event, runs a
' single connection test through LMModelClient, then appends the result. The parameterized
' constructor stores the model and temperature override and fills the details box through
' BuildModelDetails; the Shown handler later reads those fields to start the test. The handler and
' OnFormClosing share _cancellation, so closing the form cancels a running test, and the _closing
' flag stops UI updates once the awaited call returns.
Imports System.Globalization
Imports BeltaNor

Namespace AI_Hotkey
''' <summary>
''' Shows the resolved model configuration and runs an explicit, timeout-bounded
''' connection test.
''' </summary>
Public Class ModelConnectionForm
    ''' <summary>
    ''' Stays Nothing when the parameterless constructor is used, in which case the Shown handler
    ''' starts no test.
    ''' </summary>
    Private ReadOnly _model As LMModelDefinition
    Private ReadOnly _temperature As Double?
    ''' <summary>
    ''' Holds a source only while a test is running; the Shown handler clears it in Finally before
    ''' disposing it.
    ''' </summary>
    Private _cancellation As Threading.CancellationTokenSource
    ''' <summary>
    ''' Ensures at most one test per form instance, even if Shown is raised again.
    ''' </summary>
    Private _started As Boolean
    Private _closing As Boolean

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Sub New(model As LMModelDefinition, configurationPath As String,
                   temperature As Double?, creativity As String)
        ' Chaining to New() runs InitializeComponent first, so DetailsTextBox exists before its
        ' Text is set.
        Me.New()
        _model = model
        _temperature = temperature
        DetailsTextBox.Text = BuildModelDetails(model, configurationPath, temperature, creativity)
    End Sub

    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        MyBase.OnFormClosing(e)
        ' If another handler cancelled the close, the form stays open and the test keeps running.
        If Not e.Cancel Then
            _closing = True
            If _cancellation IsNot Nothing Then _cancellation.Cancel()
        End If
    End Sub

    Private Sub CloseTestButton_Click(sender As Object, e As EventArgs) Handles CloseTestButton.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Maps a creativity index to a temperature, so index 2 gives 0.7. A negative index or one
    ''' above 4 returns Nothing, meaning no override.
    ''' </summary>
    Friend Shared Function CreativityTemperature(ByVal index As Integer) As Double?
        Select Case index
            Case 0 : Return 0.0
            Case 1 : Return 0.5
            Case 2 : Return 0.7
            Case 3 : Return 1.0
            Case 4 : Return 1.5
            Case Else : Return Nothing
        End Select
    End Function

    Friend Shared Function BuildModelDetails(model As LMModelDefinition, configurationPath As String,
                                                    temperature As Double?, creativity As String) As String
        ' A missing model yields a fixed message instead of a null dereference further down.
        If model Is Nothing Then Return "Kein Modell ausgewählt."

        Dim sb As New Text.StringBuilder()
        sb.AppendLine("Konfiguration: " + configurationPath)
        sb.AppendLine("Profil: [Model:" + model.SectionName + "]")
        sb.AppendLine("Name: " + model.DisplayName)
        sb.AppendLine("Anbieter: " + model.Provider)
        sb.AppendLine("Typ: " + If(model.IsTranscription, "Transkription", "Textmodell"))
        sb.AppendLine("Modell-ID: " + model.ModelId)
        sb.AppendLine("Endpunkt: " + SafeEndpoint(model))
        sb.AppendLine("Authentifizierung: " + If(String.IsNullOrWhiteSpace(model.AuthHeader),
            "kein Auth-Header",
            model.AuthHeader + " / " + model.AuthScheme))
        ' Reports only where the key comes from, never its value. The profile key field wins, then
        ' an environment variable name, then the plain ApiKey.
        sb.AppendLine("Schlüsselquelle: " + If(Not String.IsNullOrWhiteSpace(model.WeldenorKiKey),
            "WELDENOR-Key aus dem Modellprofil",
            If(Not String.IsNullOrWhiteSpace(model.ApiKeyEnvironment),
                "Umgebungsvariable (ggf. API-Key aus dem Modellprofil)",
                If(Not String.IsNullOrWhiteSpace(model.ApiKey), "API-Key aus dem Modellprofil", "kein API-Key hinterlegt"))))
        ' Clamps the timeout to 1..30 for display: 0 shows 1, 120 shows 30, and 15 stays 15.
        sb.AppendLine("Zeitlimit der Prüfung: maximal " + Math.Min(Math.Max(model.TimeoutSeconds, 1), 30).ToString(CultureInfo.InvariantCulture) + " Sekunden")

        If model.IsTranscription Then
            sb.AppendLine("Sprache: " + If(String.IsNullOrWhiteSpace(model.Language), "automatisch", model.Language))
            sb.AppendLine("Test: künstliche Stille als WAV; kein Mikrofon und keine vorhandene Aufnahme.")
        Else
            ' An empty result is shown as the provider default instead of a number.
            Dim sampling = LMModelClient.ResolveSamplingValue(model, model.Temperature, temperature)
            sb.AppendLine("Temperatur (aktuelle Einstellung): " + _
                If(sampling.HasValue, sampling.Value.ToString(CultureInfo.CurrentCulture), "Anbietervorgabe"))
            sb.AppendLine("Test: kurze feste Textfrage; kein markierter Text und kein Clipboard-Inhalt.")
            If Not String.IsNullOrWhiteSpace(creativity) Then
                sb.AppendLine()
                sb.AppendLine("Kreativität: " + creativity)
                sb.AppendLine("Ein höherer Temperaturwert erlaubt variablere Antworten. Nicht jedes Modell unterstützt diesen Parameter; zusätzliche Modellparameter aus LMASPI.INI haben wie im normalen Betrieb Vorrang.")
                ' The disabled-temperature note takes precedence; the reasoning-model note is
                ' checked only when a profile temperature exists.
                If Not model.Temperature.HasValue Then
                    sb.AppendLine("Die Temperatur ist im Modellprofil deaktiviert; die Kreativitätseinstellung fügt keinen Temperaturparameter hinzu.")
                ElseIf Not model.IsGemini AndAlso LMOutputTokenPolicy.IsOfficialReasoningChat(model.Endpoint, model.ModelId) Then
                    sb.AppendLine("Für dieses OpenAI-Reasoning-Modell gilt der in LM-Setup konfigurierte Temperaturwert anstelle der lokalen Kreativitätseinstellung.")
                End If
            End If
        End If

        sb.AppendLine()
        sb.Append("API-Schlüssel und Zusatzheader werden nicht angezeigt. Die Prüfung ändert keine Einstellungen oder Modellfreigaben.")
        Return sb.ToString()
    End Function

    Private Shared Function SafeEndpoint(model As LMModelDefinition) As String
        Dim endpoint = If(model.Endpoint, String.Empty)
        Dim queryIndex = endpoint.IndexOfAny({"?"c, "#"c})
        If queryIndex >= 0 Then endpoint = endpoint.Substring(0, queryIndex)

        Dim parsedUri As Uri = Nothing
        ' A relative or unparsable URL, or any scheme other than http or https, returns a fixed
        ' message instead of the raw value.
        If Not Uri.TryCreate(endpoint, UriKind.Absolute, parsedUri) OrElse
           (Not parsedUri.Scheme = Uri.UriSchemeHttp AndAlso Not parsedUri.Scheme = Uri.UriSchemeHttps) Then
            Return "Ungültiger oder fehlender HTTP(S)-Endpunkt"
        End If

        ' Clearing user name and password removes inline credentials; GetLeftPart(Path) keeps only
        ' scheme, host, port and path.
        endpoint = (New UriBuilder(parsedUri) With {
            .UserName = String.Empty,
            .Password = String.Empty,
            .Query = String.Empty,
            .Fragment = String.Empty
        }).Uri.GetLeftPart(UriPartial.Path)

        Try
            ' Masks any key that appears in the path, both raw and URL-escaped. An exception while
            ' reading or replacing keys returns a generic message, not the endpoint.
            For Each secret In {model.ApiKey, model.WeldenorKiKey, model.EffectiveApiKey}
                If Not String.IsNullOrEmpty(secret) Then
                    endpoint = endpoint.Replace(secret, "[verborgen]") _
                                       .Replace(Uri.EscapeDataString(secret), "[verborgen]")
                End If
            Next
        Catch ex As Exception
            Return "Endpunkt hinterlegt; Schlüsselkonfiguration ist ungültig."
        End Try

        Return endpoint + If(queryIndex >= 0, " (URL-Parameter ausgeblendet)", String.Empty)
    End Function

    ''' <summary>
    ''' An Async Sub is required for an event handler, so every exception is caught inside it.
    ''' </summary>
    Private Async Sub ModelConnectionForm_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        If _started OrElse _model Is Nothing Then Return
        _started = True
        ' The local copy lets Finally dispose this exact source after the field is cleared.
        Dim cancellation = New Threading.CancellationTokenSource()
        _cancellation = cancellation

        Try
            Dim result = Await New LMModelClient().TestConnectionAsync(_model, cancellation.Token, _temperature)
            ' The form may have closed during the await, so controls are touched only while it is
            ' still alive.
            If _closing OrElse IsDisposed OrElse Disposing Then Return
            StatusLabel.Text = If(result.Succeeded, "Erfolgreich: ", "Prüfung fehlgeschlagen: ") +
                result.Message + Environment.NewLine +
                "Dauer: " + (result.ElapsedMilliseconds / 1000.0).ToString("0.0", CultureInfo.CurrentCulture) + " Sekunden"
            StatusLabel.ForeColor = If(result.Succeeded, Color.LightGreen, Color.LightSalmon)
            DetailsTextBox.AppendText(Environment.NewLine + Environment.NewLine + StatusLabel.Text)
        Catch ex As OperationCanceledException
            If Not _closing AndAlso Not IsDisposed AndAlso Not Disposing Then StatusLabel.Text = "Prüfung abgebrochen."
        Catch ex As Exception
            If Not _closing AndAlso Not IsDisposed AndAlso Not Disposing Then
                StatusLabel.Text = "Die Modellprüfung konnte nicht durchgeführt werden. Bitte prüfen Sie die Konfiguration in LM-Setup."
                StatusLabel.ForeColor = Color.LightSalmon
                DetailsTextBox.AppendText(Environment.NewLine + Environment.NewLine + StatusLabel.Text)
            End If
        Finally
            ' The field is cleared before Dispose, so a later OnFormClosing never calls Cancel on
            ' a disposed source.
            _cancellation = Nothing
            cancellation.Dispose()
            If Not _closing AndAlso Not IsDisposed AndAlso Not Disposing Then CloseTestButton.Text = "Schließen"
        End Try
    End Sub
End Class
End Namespace
