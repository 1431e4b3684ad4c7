' Builds synthetic keyboard input and injects it through the Win32 SendInput call, for three kinds
' of request: single key taps with modifiers, hotkey sequences parsed from transcript text, and
' commands made only of line breaks, tabs and spaces. Each request is first turned into an array
' of INPUT structures by CreateKeyboardInput or CreateUnicodeInput, and SendKeyboardInputs then
' submits that array. SendKeyboardInputs throws if the OS accepted fewer events than it was given.
' The sequence and return-formatting paths also refuse to start while Shift, Ctrl, Alt or Windows
' is physically held. SendKeySequence splits a sequence into chunks at wait steps and after
' Ctrl+C, so later keys fire only once the clipboard has visibly received new text within 1500 ms.
' All module-level fields are constants, so the only shared state is the system keyboard and
' clipboard.
Imports System.Runtime.InteropServices

Module KeyboardSim
    ''' <summary>
    ''' InputType value marking the union as holding a KEYBDINPUT;
    ''' CreateIncompleteInputReleaseInputs skips entries with any other type.
    ''' </summary>
    Private Const INPUT_KEYBOARD As UInteger = 1UI

    ''' <summary>
    ''' These bits are OR-ed into KEYBDINPUT.Flags, and a missing KEYUP bit means a key press.
    ''' EXTENDEDKEY is added by IsExtendedKey, and UNICODE makes ScanCode carry a character instead
    ''' of VirtualKey.
    ''' </summary>
    Private Const KEYEVENTF_EXTENDEDKEY As UInteger = &H1UI
    Private Const KEYEVENTF_KEYUP As UInteger = &H2UI
    Private Const KEYEVENTF_UNICODE As UInteger = &H4UI
    Public Const VK_RETURN As Byte = &HD

    Public Const VK_SHIFT As Byte = &H10

    Public Const VK_CONTROL As Byte = &H11

    Public Const VK_MENU As Byte = &H12 ' ALT

    Public Const VK_LWIN As Byte = &H5B

    Public Const VK_F5 As Byte = &H74

    Public Const VK_F6 As Byte = &H75
    Public Const VK_F7 As Byte = &H76
    Public Const VK_F8 As Byte = &H77
    Public Const VK_F9 As Byte = &H78
    Public Const VK_F10 As Byte = &H79
    Public Const VK_F11 As Byte = &H7A

    Public Const VK_F12 As Byte = &H7B

    Public Const VK_MEDIA_PLAY_PAUSE As Byte = &HB3

    Public Const VK_INSERT As Byte = &H2D

    Public Const VK_UP As Byte = &H26

    ''' <summary>
    ''' The letter codes equal the character codes of "A" to "Z", and VkFromLetter relies on this.
    ''' </summary>
    Public Const VK_A As Byte = &H41
    Public Const VK_B As Byte = &H42
    Public Const VK_C As Byte = &H43
    Public Const VK_D As Byte = &H44
    Public Const VK_E As Byte = &H45
    Public Const VK_F As Byte = &H46
    Public Const VK_G As Byte = &H47
    Public Const VK_H As Byte = &H48
    Public Const VK_I As Byte = &H49
    Public Const VK_J As Byte = &H4A
    Public Const VK_K As Byte = &H4B
    Public Const VK_L As Byte = &H4C
    Public Const VK_M As Byte = &H4D
    Public Const VK_N As Byte = &H4E
    Public Const VK_O As Byte = &H4F
    Public Const VK_P As Byte = &H50
    Public Const VK_Q As Byte = &H51
    Public Const VK_R As Byte = &H52
    Public Const VK_S As Byte = &H53
    Public Const VK_T As Byte = &H54
    Public Const VK_U As Byte = &H55
    Public Const VK_V As Byte = &H56
    Public Const VK_W As Byte = &H57
    Public Const VK_X As Byte = &H58
    Public Const VK_Y As Byte = &H59
    Public Const VK_Z As Byte = &H5A

    ' Hilfsfunktion TapKey, die Modifikator + Taste kapselt
    Public Sub TapKey(vk As Byte, Optional modifiers As Byte() = Nothing, Optional delayMs As Integer = 0)
        ' The whole chord goes into one array so that a single SendInput call submits it. For
        ' example, TapKey(VK_S, {VK_CONTROL, VK_SHIFT}) yields six events: Ctrl down, Shift down,
        ' S down, S up, Shift up, Ctrl up. With modifiers Nothing or empty, only the two key
        ' events are sent.
        Dim inputsList As New List(Of INPUT)()

        ' 1. Alle Modifikatoren drücken
        If modifiers IsNot Nothing Then
            ' Modifiers are pressed in array order. A duplicate entry is pressed twice and also
            ' released twice.
            For Each [mod] In modifiers
                inputsList.Add(CreateKeyboardInput([mod], False))  ' Mod down
            Next
        End If

        ' 2. Haupttaste drücken
        inputsList.Add(CreateKeyboardInput(vk, False))      ' Taste down

        ' 3. Haupttaste loslassen
        inputsList.Add(CreateKeyboardInput(vk, True))       ' Taste up

        ' 4. Alle Modifikatoren loslassen (umgekehrte Reihenfolge)
        If modifiers IsNot Nothing Then
            ' Releasing in reverse order mirrors the press order, so the first modifier pressed is
            ' the last released.
            For i = modifiers.Length - 1 To 0 Step -1
                inputsList.Add(CreateKeyboardInput(modifiers(i), True)) ' Mod up
            Next
        End If

        ' SendInput an OS senden
        SendKeyboardInputs(inputsList.ToArray(), delayMs)  ' optional delayMs nach dem Senden
    End Sub

    ''' <summary>
    ''' Submits the events, throws on a partial send, and sleeps delayMs only after every event was
    ''' accepted.
    ''' </summary>
    Private Sub SendKeyboardInputs(inputArray() As INPUT, delayMs As Integer, Optional cleanupOnFailure As Boolean = False)
        ' SendInput needs the managed size of INPUT, which changes with pointer width because
        ' KEYBDINPUT and MOUSEINPUT end in a UIntPtr.
        Dim inputSize As Integer = Marshal.SizeOf(GetType(INPUT))
        ' SendInput returns the number of events it actually inserted, so any value below the
        ' array length means the batch was cut short.
        Dim sentCount As UInteger = SendInput(CUInt(inputArray.Length), inputArray, inputSize)

        If sentCount <> CUInt(inputArray.Length) Then
            ' The Win32 error is read straight after the failed call, before the cleanup SendInput
            ' can change it.
            Dim win32Error = New ComponentModel.Win32Exception(Marshal.GetLastWin32Error())

            ' Cleanup runs only on a partial send. With 0 sent no key is held down, and it stays
            ' off for callers that pass False.
            If cleanupOnFailure AndAlso sentCount > 0 AndAlso sentCount < CUInt(inputArray.Length) Then
                Try
                    Dim cleanupInputs = CreateIncompleteInputReleaseInputs(inputArray, sentCount)
                    If cleanupInputs.Length > 0 Then
                        ' The result of this second SendInput is deliberately not checked, so the
                        ' throw below always reports the original failure.
                        SendInput(CUInt(cleanupInputs.Length), cleanupInputs, inputSize)
                    End If
                Catch
                    ' Originalfehler nicht mit Bereinigungsproblemen verdecken.
                End Try
            End If

            ' The Win32Exception becomes the inner exception, so callers keep the native error
            ' code.
            Throw New InvalidOperationException(
                $"SendInput konnte nur {sentCount} von {inputArray.Length} Tastaturereignissen senden: {win32Error.Message}",
                win32Error)
        End If

        ' A delay of 0 or below skips the sleep entirely.
        If delayMs > 0 Then Threading.Thread.Sleep(delayMs)
    End Sub

    ''' <summary>
    ''' Replays the first sentCount events as a stack of still-pressed keys and returns key-up
    ''' events for them in reverse order. For example, with Ctrl down, C down, C up, Ctrl up and
    ''' sentCount 2, the pressed list is [Ctrl, C] and the result is [C up, Ctrl up].
    ''' </summary>
    Private Function CreateIncompleteInputReleaseInputs(inputArray() As INPUT, sentCount As UInteger) As INPUT()
        If sentCount > CUInt(inputArray.Length) Then
            Throw New ArgumentOutOfRangeException(NameOf(sentCount))
        End If

        Dim pressedInputs As New List(Of INPUT)()

        For index = 0 To CInt(sentCount) - 1
            Dim currentInput = inputArray(index)
            If currentInput.InputType <> INPUT_KEYBOARD Then Continue For

            Dim currentKeyboardInput = currentInput.Data.Keyboard
            If (currentKeyboardInput.Flags And KEYEVENTF_KEYUP) = 0UI Then
                pressedInputs.Add(currentInput)
            Else
                ' Searches from the newest press backwards and removes only one match. If a key is
                ' pressed twice and released once, one press stays pending.
                For pressedIndex = pressedInputs.Count - 1 To 0 Step -1
                    Dim pressedKeyboardInput = pressedInputs(pressedIndex).Data.Keyboard
                    If pressedKeyboardInput.VirtualKey = currentKeyboardInput.VirtualKey AndAlso
                       pressedKeyboardInput.ScanCode = currentKeyboardInput.ScanCode AndAlso
                       (pressedKeyboardInput.Flags And KEYEVENTF_UNICODE) = (currentKeyboardInput.Flags And KEYEVENTF_UNICODE) Then
                        pressedInputs.RemoveAt(pressedIndex)
                        Exit For
                    End If
                Next
            End If
        Next

        Dim releaseInputs As New List(Of INPUT)()
        For releaseIndex = pressedInputs.Count - 1 To 0 Step -1
            Dim releaseInput = pressedInputs(releaseIndex)
            ' The element is a structure copy, so setting KEYUP here leaves inputArray unchanged.
            ' EXTENDEDKEY and UNICODE bits are kept, so the release matches the original press.
            releaseInput.Data.Keyboard.Flags = releaseInput.Data.Keyboard.Flags Or KEYEVENTF_KEYUP
            releaseInputs.Add(releaseInput)
        Next

        Return releaseInputs.ToArray()
    End Function

    ''' <summary>
    ''' Sequential layout mirrors the native INPUT record: a type field followed by the union.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Private Structure INPUT
        Public InputType As UInteger
        Public Data As INPUTUNION
    End Structure

    ''' <summary>
    ''' All three members overlap at offset 0, so the union is as large as its biggest member. This
    ''' sets what Marshal.SizeOf reports. Only Keyboard is ever written in this module.
    ''' </summary>
    <StructLayout(LayoutKind.Explicit)>
    Private Structure INPUTUNION
        <FieldOffset(0)> Public Keyboard As KEYBDINPUT
        <FieldOffset(0)> Public Mouse As MOUSEINPUT
        <FieldOffset(0)> Public Hardware As HARDWAREINPUT
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Private Structure KEYBDINPUT
        Public VirtualKey As UShort
        Public ScanCode As UShort
        Public Flags As UInteger
        Public Time As UInteger
        Public ExtraInfo As UIntPtr
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Private Structure MOUSEINPUT
        Public X As Integer
        Public Y As Integer
        Public MouseData As UInteger
        Public Flags As UInteger
        Public Time As UInteger
        Public ExtraInfo As UIntPtr
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Private Structure HARDWAREINPUT
        Public Message As UInteger
        Public ParameterLow As UShort
        Public ParameterHigh As UShort
    End Structure

    ''' <summary>
    ''' A chunk is either a pause with WaitMilliseconds above 0 and no Inputs, or an input batch,
    ''' optionally followed by waiting for the clipboard.
    ''' </summary>
    Private NotInheritable Class KeySequenceChunk
        Public Property Inputs As INPUT()
        Public Property WaitForCopy As Boolean
        Public Property WaitMilliseconds As Integer
    End Class

    ' Returnbefehle enthalten Zeilenschaltungen, Tabs und Leerzeichen.
    ' Zeilenschaltungen werden als Return-Taste gesendet.
    Public Sub SendReturnFormattingText(value As String)
        ' Der komplette Befehl wird vorab validiert, bevor Eingaben gesendet werden.
        Dim inputs = CreateReturnFormattingInputs(value)
        ' The command is validated before the modifier check, so invalid text fails even while
        ' keys are held down.
        EnsureModifiersReleased()
        ' A partial send here throws without releasing keys; this path only emits Return, tab and
        ' space events.
        SendKeyboardInputs(inputs, 10, cleanupOnFailure:=False)
    End Sub

    ' Sendet eine Tastenfolge aus ggf. mehreren Hotkeys hintereinander als Tastatureingaben.
    Public Sub SendKeySequence(value As String)
        ' The stopwatch gives WaitForCopiedText a monotonic clock for its 1500 ms budget.
        Dim elapsedTimer = System.Diagnostics.Stopwatch.StartNew()
        ' Real SendInput, clipboard, clock and sleep are passed in as delegates. Clipboard.GetText
        ' from Windows Forms needs an STA thread. The DirectCast is needed because the send
        ' delegate is typed on Array.
        ExecuteKeySequenceCore(value,
            Sub(inputs) SendKeyboardInputs(DirectCast(inputs, INPUT()), 10, cleanupOnFailure:=True),
            AddressOf GetClipboardSequenceNumber,
            Function() System.Windows.Forms.Clipboard.GetText(),
            AddressOf EnsureModifiersReleased,
            Function() elapsedTimer.ElapsedMilliseconds,
            Sub(milliseconds) Threading.Thread.Sleep(milliseconds))
    End Sub

    ' Fuehrt eine Transcript-Tastenfolge so aus, dass nach Kopierschritten
    ' erst weitergemacht wird, wenn sich die Zwischenablage erkennbar
    ' geändert hat. Senden, Zwischenablage, Zeitmessung und Warten werden
    ' als Delegaten uebergeben.
    Private Sub ExecuteKeySequenceCore(value As String,
                                       sendInputs As Action(Of Array),
                                       getSequence As Func(Of UInteger),
                                       getText As Func(Of String),
                                       ensureReleased As Action,
                                       getMilliseconds As Func(Of Long),
                                       delay As Action(Of Integer))
        ' The whole sequence is parsed and chunked before anything is sent, so a parse error
        ' aborts without any keystroke.
        Dim chunks = PrepareKeySequenceChunks(value)

        ' Die physische Tastatur wird kurz vor dem ersten Hotkey auf
        ' gedrückte Modifikatoren geprüft.
        ensureReleased.Invoke()

        For chunkIndex = 0 To chunks.Count - 1
            Dim chunk = chunks(chunkIndex)

            ' A wait chunk only pauses; it neither checks modifiers nor sends anything.
            If chunk.WaitMilliseconds > 0 Then
                delay.Invoke(chunk.WaitMilliseconds)
                Continue For
            End If

            ' Beim zweiten und allen weiteren Hotkeys wird erneut sichergestellt,
            ' dass der Anwender seine Modifikatoren zwischendurch losgelassen hat.
            If chunkIndex > 0 Then
                ensureReleased.Invoke()
            End If

            ' The sequence number is captured before Ctrl+C is sent, so that any later change can
            ' be attributed to this copy.
            Dim previousSequence As UInteger = 0UI
            If chunk.WaitForCopy Then
                previousSequence = getSequence.Invoke()
                ' A sequence number of 0 is treated as unreadable, and the run stops before the
                ' copy keys are sent.
                If previousSequence = 0UI Then
                    Throw New InvalidOperationException("Der Kopierstatus der Zwischenablage konnte nicht ermittelt werden. Der Kopierschritt und die restliche Tastenfolge wurden nicht ausgeführt.")
                End If
            End If

            sendInputs.Invoke(chunk.Inputs)

            If chunk.WaitForCopy Then
                ' Blocks until new text has appeared, or throws, which also skips every remaining
                ' chunk.
                WaitForCopiedText(previousSequence, getSequence, getText, getMilliseconds, delay)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Consecutive hotkeys share one input chunk, and a wait step flushes the pending inputs before
    ''' adding a pause chunk. For example, steps Ctrl+C, Wait 200, Ctrl+V give three chunks: [Ctrl+C
    ''' with WaitForCopy], [pause 200], [Ctrl+V].
    ''' </summary>
    Private Function PrepareKeySequenceChunks(value As String) As List(Of KeySequenceChunk)
        Dim steps = BeltaNor.TranscriptKeySequence.ParseSteps(value)
        Dim chunks As New List(Of KeySequenceChunk)()
        Dim currentInputs As New List(Of INPUT)()

        For stepIndex = 0 To steps.Count - 1
            Dim currentStep = steps(stepIndex)

            If currentStep.IsWait Then
                If currentInputs.Count > 0 Then
                    chunks.Add(New KeySequenceChunk With {.Inputs = currentInputs.ToArray()})
                    currentInputs.Clear()
                End If
                chunks.Add(New KeySequenceChunk With {.WaitMilliseconds = currentStep.WaitMilliseconds})
                Continue For
            End If

            Dim chord = currentStep.Hotkey
            AppendChordInputs(currentInputs, chord)

            ' Ein Kopierschritt darf erst feuern, wenn das Quellprogramm den
            ' Auswahlinhalt bereitstellen kann. Dadurch wird eine vage Wartezeit durch
            ' ein Warten auf Zwischenablagen-Sequenznummern ersetzt.
            If chord.VirtualKeyCode = VK_C AndAlso chord.RegisterModifiers = 2UI AndAlso
               steps.Skip(stepIndex + 1).Any(Function(following) Not following.IsWait) Then
                chunks.Add(New KeySequenceChunk With {.Inputs = currentInputs.ToArray(), .WaitForCopy = True})
                currentInputs.Clear()
            End If
        Next

        ' Hotkeys left after the last wait or copy step form the final chunk.
        If currentInputs.Count > 0 Then
            chunks.Add(New KeySequenceChunk With {.Inputs = currentInputs.ToArray()})
        End If

        Return chunks
    End Function

    ''' <summary>
    ''' Polls the clipboard about every 15 ms until four conditions hold: the sequence number is
    ''' non-zero and different from previousSequence, the text is non-empty, the sequence did not
    ''' change during the read, and less than 1500 ms have passed.
    ''' </summary>
    Private Sub WaitForCopiedText(previousSequence As UInteger,
                                  getSequence As Func(Of UInteger),
                                  getText As Func(Of String),
                                  getMilliseconds As Func(Of Long),
                                  delay As Action(Of Integer))
        Dim copyStartMilliseconds = getMilliseconds.Invoke()
        Dim textAvailable = False
        Dim lastReadException As ExternalException = Nothing

        ' Einige Windows-Anwendungen stellen die Clipboard-Daten erst
        ' verzögert bereit, nachdem die Sequenznummer bereits hochgezogen
        ' wurde. Den Lesezugriff daher innerhalb von 1500 ms solange
        ' wiederholen, bis Text erkennbar wird und die Sequenz stabil bleibt.
        While getMilliseconds.Invoke() - copyStartMilliseconds < 1500
            Dim sequence = getSequence.Invoke()
            If sequence <> 0UI AndAlso sequence <> previousSequence Then
                Try
                    Dim copiedText = getText.Invoke()
                    ' Re-reading the sequence rejects text that another copy may have replaced
                    ' while getText ran.
                    If sequence = getSequence.Invoke() AndAlso
                       Not String.IsNullOrEmpty(copiedText) Then
                        ' A read that finished after the deadline is treated as a timeout, even
                        ' though it succeeded.
                        If getMilliseconds.Invoke() - copyStartMilliseconds < 1500 Then
                            textAvailable = True
                            Exit While
                        End If
                    End If
                Catch ex As ExternalException
                    ' Die Zwischenablage kann vorübergehend durch eine andere
                    ' Anwendung geöffnet und damit gesperrt sein.
                    lastReadException = ex
                End Try
            End If

            ' The sleep is capped at the remaining budget. For example, at 1490 ms elapsed it
            ' sleeps 10 ms instead of 15 ms.
            Dim remainingWaitMilliseconds = 1500 - (getMilliseconds.Invoke() - copyStartMilliseconds)
            If remainingWaitMilliseconds > 0 Then
                delay.Invoke(CInt(Math.Min(15, remainingWaitMilliseconds)))
            End If
        End While

        If Not textAvailable Then
            ' lastReadException is Nothing unless a clipboard read threw during polling.
            Throw New InvalidOperationException("Nach Strg+C wurde innerhalb von 1500 ms kein neuer lesbarer Text in der Zwischenablage verfügbar. Die restliche Tastenfolge wurde nicht ausgeführt.", lastReadException)
        End If
    End Sub

    ''' <summary>
    ''' GetAsyncKeyState returns a negative value while the key's high bit is set, meaning it is
    ''' currently held down. The method throws instead of waiting for the key to be released.
    ''' </summary>
    Private Sub EnsureModifiersReleased()
        For Each modifier In {VK_SHIFT, VK_CONTROL, VK_MENU, VK_LWIN, 92}
            If GetAsyncKeyState(modifier) < 0 Then
                Throw New InvalidOperationException("Bitte Umschalt-, Strg-, Alt- und Windows-Tasten loslassen und den Sprachbefehl wiederholen.")
            End If
        Next
    End Sub

    ' Baut die Eingaben aller Hotkeys einer Tastenfolge in einer
    ' gemeinsamen INPUT-Liste zusammen.
    Private Function CreateKeySequenceInputs(value As String) As INPUT()
        ' Die Transcript-Tastenfolge kann mehrere Hotkeys enthalten. Jede
        ' Tastenkombination wird nacheinander angehaengt.
        Dim chords = BeltaNor.TranscriptKeySequence.Parse(value)
        ' Unlike PrepareKeySequenceChunks, this puts all chords into one flat list, with no pauses
        ' and no clipboard waits.
        Dim inputs As New List(Of INPUT)()

        For Each chord In chords
            AppendChordInputs(inputs, chord)
        Next

        Return inputs.ToArray()
    End Function


    ''' <summary>
    ''' Modifier bits map as 2 to Ctrl, 1 to Alt, 4 to Shift and 8 to Windows; other bits are
    ''' ignored. Press order is always Ctrl, Alt, Shift, Windows. For example, value 6 gives Ctrl
    ''' down, Shift down, key down, key up, Shift up, Ctrl up.
    ''' </summary>
    Private Sub AppendChordInputs(inputs As List(Of INPUT), chord As BeltaNor.TranscriptionHotkeyDefinition)
        ' Erst alle Modifikatoren drücken.
        Dim pressedModifiers As New List(Of Byte)()

        Dim registerModifiers = chord.RegisterModifiers
        If (registerModifiers And &H2UI) <> 0 Then pressedModifiers.Add(VK_CONTROL)
        If (registerModifiers And &H1UI) <> 0 Then pressedModifiers.Add(VK_MENU)
        If (registerModifiers And &H4UI) <> 0 Then pressedModifiers.Add(VK_SHIFT)
        If (registerModifiers And &H8UI) <> 0 Then pressedModifiers.Add(VK_LWIN)

        For Each modifier In pressedModifiers
            inputs.Add(CreateKeyboardInput(modifier, False))
        Next

        ' Dann die Haupttaste drücken und lösen.
        inputs.Add(CreateKeyboardInput(CByte(chord.VirtualKeyCode), False))
        inputs.Add(CreateKeyboardInput(CByte(chord.VirtualKeyCode), True))

        ' Zum Schluss alle Modifikatoren wieder lösen.
        For index = pressedModifiers.Count - 1 To 0 Step -1
            inputs.Add(CreateKeyboardInput(pressedModifiers(index), True))
        Next
    End Sub

    ''' <summary>
    ''' Only CR, LF, tab and space are accepted, and at least one line break is required. For
    ''' example, CR LF, tab, LF gives Return, tab, Return, which is six events. A lone CR or LF
    ''' counts as one Return each, while LF followed by CR gives two.
    ''' </summary>
    Private Function CreateReturnFormattingInputs(value As String) As INPUT()
        If String.IsNullOrEmpty(value) Then
            Throw New ArgumentException("Der Return-Befehl ist leer.", NameOf(value))
        End If

        Dim inputs As New List(Of INPUT)()
        Dim containsLineBreak = False

        For index = 0 To value.Length - 1
            Dim character = value(index)

            Select Case character
                Case ControlChars.Cr, ControlChars.Lf
                    inputs.Add(CreateKeyboardInput(VK_RETURN, False))
                    inputs.Add(CreateKeyboardInput(VK_RETURN, True))
                    containsLineBreak = True
                    ' Ein Windows-Zeilenumbruch wird nur einmal als Return formatiert.
                    If character = ControlChars.Cr AndAlso index + 1 < value.Length AndAlso value(index + 1) = ControlChars.Lf Then
                        ' Changing the For variable in VB moves the loop forward, so the LF is
                        ' skipped.
                        index += 1
                    End If
                Case ControlChars.Tab, " "c
                    ' Tab und Leerzeichen bleiben bei den Return-Befehlen erhalten.
                    inputs.Add(CreateUnicodeInput(character, False))
                    inputs.Add(CreateUnicodeInput(character, True))
                Case Else
                    Throw New ArgumentException("Der Return-Befehl darf nur Zeilenumbrüche, Tabs und Leerzeichen enthalten.", NameOf(value))
            End Select
        Next

        ' Whitespace without any line break, such as two spaces, is rejected here after the full
        ' scan.
        If Not containsLineBreak Then
            Throw New ArgumentException("Der Befehl enthält keine Zeilenschaltung.", NameOf(value))
        End If

        Return inputs.ToArray()
    End Function

    ''' <summary>
    ''' ScanCode stays 0 and only the virtual key identifies the key.
    ''' </summary>
    Private Function CreateKeyboardInput(vk As Byte, keyUp As Boolean) As INPUT
        ' Baut eine einzelne Tastatureingabe ueber den virtuellen Tastencode.
        Dim flags As UInteger = If(keyUp, KEYEVENTF_KEYUP, 0)
        ' Keys in the IsExtendedKey list also carry the EXTENDEDKEY flag on both press and
        ' release.
        If IsExtendedKey(vk) Then flags = flags Or KEYEVENTF_EXTENDEDKEY

        Dim kb = New KEYBDINPUT() With {
            .VirtualKey = vk,
            .ScanCode = 0,
            .Flags = flags,
            .Time = 0,
            .ExtraInfo = UIntPtr.Zero
        }

        Dim data = New INPUTUNION() With {
            .Keyboard = kb
        }

        Return New INPUT() With {
            .InputType = INPUT_KEYBOARD,
            .Data = data
        }
    End Function

    ''' <summary>
    ''' AscW gives the UTF-16 code unit that goes into ScanCode. VirtualKey must be 0 when the
    ''' UNICODE flag is set.
    ''' </summary>
    Private Function CreateUnicodeInput(character As Char, keyUp As Boolean) As INPUT
        ' Konvertiert ein Return-Formatierungszeichen in eine Unicode-Eingabe.
        Dim keyboardInput As New KEYBDINPUT() With {
            .VirtualKey = 0,
            .ScanCode = CUShort(AscW(character)),
            .Flags = KEYEVENTF_UNICODE Or If(keyUp, KEYEVENTF_KEYUP, 0UI),
            .Time = 0,
            .ExtraInfo = UIntPtr.Zero
        }

        Return New INPUT() With {
            .InputType = INPUT_KEYBOARD,
            .Data = New INPUTUNION() With {
                .Keyboard = keyboardInput
            }
        }
    End Function

    ''' <summary>
    ''' The list includes the values of VK_UP, VK_INSERT, VK_LWIN and VK_MEDIA_PLAY_PAUSE from this
    ''' module, so taps of those keys carry EXTENDEDKEY.
    ''' </summary>
    Private Function IsExtendedKey(vk As Byte) As Boolean
        ' Markiert alle erweiterten Tasten, damit sie korrekt an SendInput uebergeben werden.
        Select Case vk
            Case &H25, &H26, &H27, &H28,
                 &H21, &H22, &H23, &H24,
                 &H2D, &H2E,
                 &H5B, &H5C, &H5D,
                 &H6F,
                 &H90, &HA3, &HA5,
                 &HB3
                Return True
            Case Else
                Return False
        End Select
    End Function

    'Hilfsfunktion speziell für Strg + X, S
    Public Sub CtrlTap(vk As Byte, Optional delayMs As Integer = 0)
        ' Delegates to TapKey with Ctrl as the only modifier, producing four events.
        TapKey(vk, New Byte() {VK_CONTROL}, delayMs)
    End Sub

    ''' <summary>
    ''' Only the first character counts: "xyz" gives 0x58 (VK_X). Input " a" passes the blank check
    ''' but fails the range check, because the first character is a space.
    ''' </summary>
    Public Function VkFromLetter(letter As String) As Byte
        ' Nimmt nur das erste Zeichen, macht es gross und liefert das VK_... (A-Z => 0x41-0x5A)
        If String.IsNullOrWhiteSpace(letter) Then Throw New ArgumentException("letter darf nicht leer sein.")
        Dim c As Char = Char.ToUpperInvariant(letter(0))
        If c < "A"c OrElse c > "Z"c Then Throw New ArgumentOutOfRangeException(NameOf(letter), "Nur A-Z sind erlaubt.")
        ' After the range check the character code always fits in a Byte.
        Return CByte(AscW(c)) ' A-Z mappt direkt auf 0x41-0x5A
    End Function
End Module
