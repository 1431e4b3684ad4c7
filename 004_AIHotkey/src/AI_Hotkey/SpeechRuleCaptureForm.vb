' Records short spoken samples from the microphone into WAV files, transcribes each one with the
' configured transcription model and collects the recognized texts as variants in one dialog.
' Configure must run before the form is shown. On Shown the form tries to register a hotkey that
' toggles recording, and the buttons do the same job. Each capture is one CaptureAsync operation:
' recorder callbacks amplify and write audio under a lock and complete a TaskCompletionSource when
' recording ends, then the file is transcribed and the cache entry is saved at each stage. The
' flags _recording, _stopRequested, _processing and _closeRequested gate the hotkey, the buttons
' and closing, and RecognizedText returns the collected text only after an OK result.
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Threading
Imports BeltaNor
Imports NAudio.Wave

Namespace AI_Hotkey
Public Class SpeechRuleCaptureForm
    ''' <summary>
    ''' The same id is used to register the hotkey, to match WParam in WndProc and to unregister it.
    ''' </summary>
    Private Const RecordingHotkeyId As Integer = &H5333
    Private Const WmHotkey As Integer = &H312
    ''' <summary>
    ''' With the no-repeat modifier, holding the key down sends one hotkey message, so a held key
    ''' does not toggle between start and stop over and over.
    ''' </summary>
    Private Const ModNoRepeat As UInteger = &H4000UI
    ''' <summary>
    ''' Shared by the recorder callback and ReleaseRecordingResources, so the writer cannot be
    ''' disposed while a buffer is being written.
    ''' </summary>
    Private ReadOnly _audioSync As New Object

    Private _model As LMModelDefinition
    Private _userIni As String
    Private _hotkey As TranscriptionHotkeyDefinition
    Private _registeredHandle As IntPtr
    Private _started As Boolean
    Private _recording As Boolean
    Private _stopRequested As Boolean
    Private _processing As Boolean
    Private _closeRequested As Boolean
    Private _allowClose As Boolean
    Private _recognizedText As String = String.Empty
    Private _operation As Task
    Private _cancellation As CancellationTokenSource
    Private _recorder As IWaveIn
    Private _writer As WaveFileWriter
    ''' <summary>
    ''' Completed once per capture with the ending exception, or Nothing for a clean stop. The
    ''' trigger can be the recorder stopping, a failed buffer write, a failed StopRecording or
    ''' DisposeCapture, and CaptureAsync awaits its task for the whole recording phase.
    ''' </summary>
    Private _stopped As TaskCompletionSource(Of Exception)
    Private _recordingFailure As Exception
    Private _recordedBytes As Long
    Private _store As DictationCacheStore
    Private _entry As DictationCacheEntry
    Private _cacheWarning As String = String.Empty
    ''' <summary>
    ''' CaptureAsync calls these delegates instead of constructing the recorder, the store and the
    ''' transcription call directly.
    ''' </summary>
    Private _createRecorder As Func(Of IWaveIn) = Function() New WaveInEvent()
    Private _createStore As Func(Of String, DictationCacheStore) = Function(path) New DictationCacheStore(path, Nothing)
    Private _transcribe As Func(Of LMModelDefinition, String, Threading.CancellationToken, Task(Of String)) = AddressOf TranscribeAsync

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Sub Configure(model As LMModelDefinition, userIni As String, hotkey As TranscriptionHotkeyDefinition)
        ' Configuration is locked once Shown has started, because Shown reads the model and hotkey
        ' only once.
        If _started Then Throw New InvalidOperationException("Die Sprachaufnahme wurde bereits gestartet.")
        If model Is Nothing OrElse Not model.IsAvailable OrElse Not model.IsTranscription Then Throw New InvalidOperationException("Kein freigegebenes Transkriptionsmodell zugewiesen.")
        If hotkey Is Nothing Then Throw New ArgumentException("Keine gültige Aufnahmetaste zugewiesen.", "hotkey")
        If String.IsNullOrWhiteSpace(userIni) OrElse Not IO.Path.IsPathRooted(userIni) Then Throw New ArgumentException("Der Pfad der Benutzerkonfiguration fehlt.", "userIni")

        _model = model
        _userIni = userIni
        _hotkey = hotkey
        ModelLabel.Text = "Transkriptionsmodell: " & model.DisplayName
        InstructionLabel.Text = "Aufnahme mit " & hotkey.DisplayText & " oder 'Aufnahme starten' beginnen. Sprechen Sie einen Begriff und drücken Sie dieselbe Taste zum Beenden. Weitere Aufnahmen werden mit ';' zur Liste ergänzt."
        UpdateButtons()
    End Sub

    Public ReadOnly Property RecognizedText As String
        Get
            Return If(DialogResult = DialogResult.OK, _recognizedText, String.Empty)
        End Get
    End Property

    Private Sub SpeechRuleCaptureForm_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown
        ' Shown can fire again or run in the designer, and the _started flag limits hotkey
        ' registration to one attempt.
        If _started OrElse DesignMode OrElse LicenseManager.UsageMode = LicenseUsageMode.Designtime Then Return
        _started = True

        If _model Is Nothing OrElse _hotkey Is Nothing Then
            ShowStatus("Es wurde kein verwendbares Transkriptionsmodell oder keine Aufnahmetaste übergeben.", True)
            Return
        End If

        If RegisterHotKey(Handle, RecordingHotkeyId, _hotkey.RegisterModifiers Or ModNoRepeat, _hotkey.VirtualKeyCode) Then
            ' The handle is kept so ReleaseHotkey unregisters with the same handle and id. A
            ' failed registration leaves it at zero, and only the buttons work then.
            _registeredHandle = Handle
        Else
            InstructionLabel.Text &= Environment.NewLine & "Die Taste ist bereits belegt. Bitte hier die Aufnahmebuttons verwenden."
        End If
        ShowStatus("Bereit. Starten Sie eine Aufnahme mit der zugewiesenen Taste oder 'Aufnahme starten'.", False)
        UpdateButtons()
    End Sub

    Protected Overrides Sub WndProc(ByRef message As Message)
        If message.Msg = WmHotkey AndAlso message.WParam.ToInt64() = RecordingHotkeyId Then
            ' Presses are ignored while a stop is pending, a transcription runs or the form is
            ' closing, so no overlapping capture can start.
            If _closeRequested OrElse _processing OrElse _stopRequested Then Return
            If _recording Then RequestStop() Else BeginCapture()
            Return
        End If
        MyBase.WndProc(message)
    End Sub

    Private Sub BeginCapture()
        ' Only one capture runs at a time, and a press during a running operation is dropped.
        If _closeRequested OrElse (_operation IsNot Nothing AndAlso Not _operation.IsCompleted) Then Return
        _operation = CaptureAsync()
    End Sub

    Private Async Function CaptureAsync() As Task
        Dim cancellation = New CancellationTokenSource()
        _cancellation = cancellation
        _cacheWarning = String.Empty
        _entry = Nothing
        ' Names the current phase for FailureSummary, so an error is reported as a recording or a
        ' transcription failure.
        Dim stage = "Aufnahme"

        Try
            If _model Is Nothing OrElse Not _model.IsAvailable OrElse Not _model.IsTranscription Then Throw New InvalidOperationException("Kein freigegebenes Transkriptionsmodell zugewiesen.")
            _store = _createStore(_userIni)
            _entry = _store.CreateEntry("Diktat", _model.SectionName, String.Empty, String.Empty)
            _recordingFailure = Nothing
            _recordedBytes = 0
            ' Continuations run asynchronously, so TrySetResult called on the recorder's callback
            ' thread does not run the rest of CaptureAsync inline on that thread.
            _stopped = New TaskCompletionSource(Of Exception)(TaskCreationOptions.RunContinuationsAsynchronously)
            _recorder = _createRecorder()
            ' Mono at 44100 Hz with NAudio's default of 16 bits, which gives the 88200 bytes per
            ' second used below.
            _recorder.WaveFormat = New WaveFormat(44100, 1)
            _writer = New WaveFileWriter(_entry.AudioFilePath, _recorder.WaveFormat)
            AddHandler _recorder.DataAvailable, AddressOf RecorderDataAvailable
            AddHandler _recorder.RecordingStopped, AddressOf RecorderStopped
            _recording = True
            _stopRequested = False
            _processing = False
            UpdateButtons()
            ShowStatus("Aufnahme läuft – sprechen Sie jetzt.", False)
            _recorder.StartRecording()

            Dim failure = Await _stopped.Task
            ' The writer is closed before the duration is computed. An exception from the recorder
            ' takes precedence over one from releasing.
            Dim closeFailure = ReleaseRecordingResources()
            If failure Is Nothing Then failure = closeFailure
            _recording = False
            ' For example, 176400 recorded bytes divided by 88200 (44100 samples × 2 bytes) gives
            ' 2 seconds.
            _entry.DurationSeconds = Interlocked.Read(_recordedBytes) / 88200
            ' Cancellation is checked before the failure, so a close during recording is saved as
            ' aborted rather than as an error.
            cancellation.Token.ThrowIfCancellationRequested()
            If failure IsNot Nothing Then Throw failure
            If _entry.DurationSeconds <= 0 Then Throw New IO.InvalidDataException("Es wurden keine Audiodaten aufgenommen.")
            SaveState("Aufgenommen", String.Empty)

            _processing = True
            UpdateButtons()
            ShowStatus("Sprachbefehl wird erkannt …", False)
            stage = "Transkription"
            Dim text = Await _transcribe(_model, _entry.AudioFilePath, cancellation.Token)
            cancellation.Token.ThrowIfCancellationRequested()
            If String.IsNullOrWhiteSpace(text) Then Throw New IO.InvalidDataException("Das Modell hat keinen Text erkannt.")
            _entry.Transcription = text
            _entry.ResultText = text
            SaveState("Sprachprobe erkannt", String.Empty)
            ' When closing, the transcription is still saved to the cache but not added to the
            ' dialog's text.
            If _closeRequested OrElse IsDisposed OrElse Disposing Then Return
            ' Merges the new text into the variants collected so far. Each successful capture
            ' extends _recognizedText instead of replacing it.
            _recognizedText = SpeechRuleRecognitionContext.AppendVariant(_recognizedText, text)
            RecognizedTextBox.Text = _recognizedText
            ShowStatus("Befehl ergänzt. Starten Sie die nächste Aufnahme oder übernehmen Sie die gesammelten Varianten.", False)
        Catch ex As OperationCanceledException When cancellation.IsCancellationRequested
            SaveState("Abgebrochen", "Die Sprachprobe wurde abgebrochen; bereits aufgezeichnetes Audio bleibt erhalten.")
        Catch ex As Exception
            Dim message = DictationReplayService.FailureSummary(stage, ex)
            SaveState("Fehler", message)
            If Not _closeRequested AndAlso Not IsDisposed AndAlso Not Disposing Then ShowStatus(message, True)
        Finally
            ' On the normal path the fields are already Nothing here, so this call only cleans up
            ' after an exception thrown before the first release.
            Dim releaseError = ReleaseRecordingResources()
            If releaseError IsNot Nothing AndAlso Not _closeRequested AndAlso Not IsDisposed AndAlso Not Disposing Then ShowStatus("Das Aufnahmegerät konnte nicht vollständig geschlossen werden: " & releaseError.Message, True)
            _recording = False
            _stopRequested = False
            _processing = False
            _stopped = Nothing
            ' The field is cleared before Dispose, so FormClosing and DisposeCapture no longer
            ' reach a disposed source.
            _cancellation = Nothing
            cancellation.Dispose()
            If Not IsDisposed AndAlso Not Disposing Then UpdateButtons()
        End Try
    End Function

    Private Sub RecorderDataAvailable(sender As Object, e As WaveInEventArgs)
        Try
            SyncLock _audioSync
                ' Buffers from an already replaced recorder, or those arriving after the writer
                ' was released, are dropped.
                If Not ReferenceEquals(sender, _recorder) OrElse _writer Is Nothing Then Return
                ' Each 16-bit little-endian sample is multiplied by 3 and clamped: 12000 becomes
                ' 36000 and is clamped to 32767, while -5000 becomes -15000. With an odd byte
                ' count, the last byte is written unchanged.
                For index = 0 To e.BytesRecorded - 2 Step 2
                    Dim amplified = CInt(BitConverter.ToInt16(e.Buffer, index)) * 3
                    Dim safeValue = BitConverter.GetBytes(CShort(Math.Max(-32768, Math.Min(32767, amplified))))
                    e.Buffer(index) = safeValue(0)
                    e.Buffer(index + 1) = safeValue(1)
                Next
                _writer.Write(e.Buffer, 0, e.BytesRecorded)
                ' Flushing after each buffer keeps the file on disk current with the recorded
                ' audio.
                _writer.Flush()
                Interlocked.Add(_recordedBytes, e.BytesRecorded)
            End SyncLock
        Catch ex As Exception
            ' Only the first failure is stored and completes _stopped. Later failures are dropped.
            If Interlocked.CompareExchange(_recordingFailure, ex, Nothing) Is Nothing Then _stopped?.TrySetResult(ex)
        End Try
    End Sub

    Private Sub RecorderStopped(sender As Object, e As StoppedEventArgs)
        ' A data-write failure takes precedence over the exception the recorder reports on
        ' stopping.
        If ReferenceEquals(sender, _recorder) Then _stopped?.TrySetResult(If(_recordingFailure, e.Exception))
    End Sub

    ''' <summary>
    ''' Runs at most once per capture. StopRecording leads to RecordingStopped, which completes
    ''' _stopped, and if it throws, that exception completes it instead.
    ''' </summary>
    Private Sub RequestStop()
        If Not _recording OrElse _stopRequested Then Return
        _stopRequested = True
        UpdateButtons()
        If Not _closeRequested Then ShowStatus("Aufnahme wird beendet …", False)
        Try
            If _recorder IsNot Nothing Then _recorder.StopRecording()
        Catch ex As Exception
            If _stopped IsNot Nothing Then _stopped.TrySetResult(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The handlers are detached first so a disposed recorder raises no more callbacks, and the
    ''' writer is then closed under the audio lock. The first exception is returned, and repeat
    ''' calls find both fields Nothing and do nothing.
    ''' </summary>
    Private Function ReleaseRecordingResources() As Exception
        Dim failure As Exception = Nothing
        Dim recorder = _recorder
        _recorder = Nothing
        If recorder IsNot Nothing Then
            RemoveHandler recorder.DataAvailable, AddressOf RecorderDataAvailable
            RemoveHandler recorder.RecordingStopped, AddressOf RecorderStopped
            Try
                recorder.Dispose()
            Catch ex As Exception
                failure = ex
            End Try
        End If
        SyncLock _audioSync
            Dim writer = _writer : _writer = Nothing
            If writer IsNot Nothing Then
                Try
                    writer.Dispose()
                Catch ex As Exception
                    If failure Is Nothing Then failure = ex
                End Try
            End If
        End SyncLock
        Return failure
    End Function

    ''' <summary>
    ''' A failed save does not fail the capture. It sets _cacheWarning, which ShowStatus appends to
    ''' every later message.
    ''' </summary>
    Private Sub SaveState(status As String, errorMessage As String)
        If _entry Is Nothing OrElse _store Is Nothing Then Return
        Try
            _entry.Status = status
            _entry.ErrorMessage = errorMessage
            _store.Save(_entry)
        Catch
            _cacheWarning = "Die Zusatzdaten der Aufnahme konnten nicht gespeichert werden. Die Audiodatei bleibt erhalten."
        End Try
    End Sub

    Private Sub UpdateButtons()
        If IsDisposed OrElse Disposing Then Return
        ' Stop is only possible during a recording with no stop pending. New recordings and
        ' accepting are blocked while a capture or transcription runs, and accepting also needs
        ' collected text.
        StopRecordingButton.Enabled = _recording AndAlso Not _stopRequested AndAlso Not _closeRequested
        RecordAgainButton.Enabled = _model IsNot Nothing AndAlso Not _recording AndAlso Not _processing AndAlso Not _closeRequested
        AcceptSpeechButton.Enabled = Not _recording AndAlso Not _processing AndAlso Not _closeRequested AndAlso Not String.IsNullOrWhiteSpace(_recognizedText)
        CancelSpeechButton.Enabled = Not _closeRequested
    End Sub

    Private Sub ShowStatus(text As String, isError As Boolean)
        If IsDisposed OrElse Disposing Then Return
        StatusLabel.Text = text & If(String.IsNullOrEmpty(_cacheWarning), String.Empty, Environment.NewLine & _cacheWarning)
        ' A pending cache warning turns even normal messages into the error color.
        StatusLabel.ForeColor = If(isError OrElse Not String.IsNullOrEmpty(_cacheWarning), Color.LightSalmon, Color.Gainsboro)
    End Sub

    Private Sub StopRecordingButton_Click(sender As Object, e As EventArgs) Handles StopRecordingButton.Click
        RequestStop()
    End Sub

    Private Sub RecordAgainButton_Click(sender As Object, e As EventArgs) Handles RecordAgainButton.Click
        BeginCapture()
    End Sub

    Private Sub AcceptSpeechButton_Click(sender As Object, e As EventArgs) Handles AcceptSpeechButton.Click
        ' Repeats the button rules, because the click can arrive before UpdateButtons disables the
        ' button.
        If _recording OrElse _processing OrElse _closeRequested OrElse String.IsNullOrWhiteSpace(_recognizedText) Then Return
        DialogResult = DialogResult.OK
        Close()
    End Sub

    Private Sub CancelSpeechButton_Click(sender As Object, e As EventArgs) Handles CancelSpeechButton.Click
        Close()
    End Sub

    Private Sub ReleaseHotkey()
        ' A zero handle means the hotkey was never registered or is already released.
        If _registeredHandle = IntPtr.Zero Then Return
        UnregisterHotKey(_registeredHandle, RecordingHotkeyId)
        _registeredHandle = IntPtr.Zero
    End Sub

    Protected Overrides Sub OnHandleDestroyed(e As EventArgs)
        ' The registration is bound to this window handle, so it is removed before the handle goes
        ' away.
        ReleaseHotkey()
        MyBase.OnHandleDestroyed(e)
    End Sub

    Private Sub DisposeCapture()
        ' Marks the form as closing, cancels the capture, forces the awaited stop with a
        ' cancellation result and releases the device even if the recorder never raises
        ' RecordingStopped.
        _closeRequested = True
        ReleaseHotkey()
        If _cancellation IsNot Nothing Then _cancellation.Cancel()
        If _stopped IsNot Nothing Then _stopped.TrySetResult(New OperationCanceledException())
        ReleaseRecordingResources()
    End Sub

    Private Shared Async Function TranscribeAsync(model As LMModelDefinition, filePath As String, cancellation As Threading.CancellationToken) As Task(Of String)
        ' Returns only the Text of the transcription result, and ConfigureAwait(False) keeps the
        ' call off the UI context.
        Return (Await New LMModelClient().TranscribeCancelableAsync(model, filePath, model.Language, cancellation).ConfigureAwait(False)).Text
    End Function

    Private Async Sub SpeechRuleCaptureForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        ' Set after a running operation finishes, so the second Close passes straight through.
        If _allowClose Then Return
        If _operation Is Nothing OrElse _operation.IsCompleted Then
            _closeRequested = True
            ' An explicit OK from Accept is kept. Any other close becomes Cancel, so
            ' RecognizedText returns empty.
            If DialogResult <> DialogResult.OK Then DialogResult = DialogResult.Cancel
            ReleaseHotkey()
            Return
        End If

        ' Must be set before the first Await, because WinForms reads e.Cancel as soon as this
        ' Async Sub returns at that await.
        e.Cancel = True
        ' Further close attempts while the operation winds down are simply refused.
        If _closeRequested Then Return
        _closeRequested = True
        If _cancellation IsNot Nothing Then _cancellation.Cancel()
        RequestStop()
        UpdateButtons()
        ShowStatus("Sprachaufnahme wird beendet …", False)

        Try
            Await _operation
        Finally
            _allowClose = True
            ReleaseHotkey()
        End Try

        ' After waiting, the close is repeated with a Cancel result unless the form was disposed
        ' meanwhile.
        If IsDisposed OrElse Disposing Then Return
        DialogResult = DialogResult.Cancel
        Close()
    End Sub
End Class
End Namespace
