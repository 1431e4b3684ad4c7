''' <summary>
''' Holt fuer eine Prompt-Aufnahme den markierten Text der aktiven Anwendung und baut daraus die
''' Anfrage an das Textmodell, im selben Aufbau wie die erneute Verarbeitung im Diktatverlauf.
''' </summary>
Friend NotInheritable Class TranscriptPromptContext
    Private Const KeyReleaseTimeoutMilliseconds As Integer = 5000
    Private Const CopyTimeoutMilliseconds As Integer = 1500
    Private Const PollMilliseconds As Integer = 15

    ''' <summary>
    ''' Only shared members are used, so instances cannot be created.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Waits until the trigger key and the modifiers are released, sends Ctrl+C and waits until the
    ''' clipboard changes. Returns the copied text, or "" when nothing new arrives within 1500 ms
    ''' (no selection). triggerVirtualKey is the key AI-HOTKEY reported (message 2000); 0 means the
    ''' own recording key. isCancelled ends the wait with OperationCanceledException.
    ''' </summary>
    Public Shared Async Function CaptureSelectionAsync(
            recordingVirtualKey As Integer,
            isCancelled As Func(Of Boolean),
            Optional triggerVirtualKey As Integer = 0) As Task(Of String)

        Dim triggerKey = If(triggerVirtualKey > 0, triggerVirtualKey, recordingVirtualKey)
        Dim watch = Stopwatch.StartNew()
        ' Ctrl+C mit noch gedrueckter Umschalttaste wuerde als Strg+Umschalt+C ankommen.
        Do While {triggerKey, KeyboardSim.VK_SHIFT, KeyboardSim.VK_CONTROL, KeyboardSim.VK_MENU, KeyboardSim.VK_LWIN, 92}.
                Any(Function(key) key > 0 AndAlso GetAsyncKeyState(key) < 0)
            If isCancelled() Then Throw New OperationCanceledException()
            If watch.ElapsedMilliseconds > KeyReleaseTimeoutMilliseconds Then Throw New InvalidOperationException(
                "Die Aufnahmetaste und die Umschalt-, Strg-, Alt- und Windows-Tasten wurden nicht losgelassen.")
            Await Task.Delay(PollMilliseconds)
        Loop
        If isCancelled() Then Throw New OperationCanceledException()

        ' The sequence number is read before Ctrl+C, so any later change counts as the copy.
        Dim previousSequence = GetClipboardSequenceNumber()
        If previousSequence = 0UI Then Throw New InvalidOperationException(
            "Der Kopierstatus der Zwischenablage konnte nicht ermittelt werden.")
        KeyboardSim.CtrlTap(KeyboardSim.VK_C)

        watch.Restart()
        Do While watch.ElapsedMilliseconds < CopyTimeoutMilliseconds
            Await Task.Delay(PollMilliseconds)
            If isCancelled() Then Throw New OperationCanceledException()
            Dim sequence = GetClipboardSequenceNumber()
            If sequence <> 0UI AndAlso sequence <> previousSequence Then
                Return If(Clipboard.GetText(), String.Empty)
            End If
        Loop
        Return String.Empty
    End Function

    ''' <summary>
    ''' The spoken request, then, when text was selected, a blank line, "Markierter Text:" and the
    ''' selection on its own lines.
    ''' </summary>
    Public Shared Function BuildPrompt(request As String, selectedText As String) As String
        Dim prompt = If(request, String.Empty)
        If Not String.IsNullOrEmpty(selectedText) Then
            prompt &= Environment.NewLine & Environment.NewLine & "Markierter Text:" &
                Environment.NewLine & selectedText
        End If
        Return prompt
    End Function
End Class
