' Plain stand-in for the user32 functions the parts call, which Mono does not have. Linked into
' each part that calls them; the part's own DllImport is removed, so the call binds here.
' Each answers as Windows does on success and does nothing else: no hotkey is delivered, no
' message reaches another window, no key is sent, no other top-level window is found.
Imports System.Drawing
Imports System.Text

Friend Module User32

    Friend Delegate Function EnumWindowsProc(ByVal window As IntPtr, ByVal state As IntPtr) As Boolean

    Friend Function SendMessage(ByVal hWnd As IntPtr, ByVal msg As Object, ByVal wParam As Object, ByVal lParam As Object) As IntPtr
        Return IntPtr.Zero
    End Function

    Friend Function PostMessage(ByVal hWnd As IntPtr, ByVal msg As Object, ByVal wParam As Object, ByVal lParam As Object) As Boolean
        Return True
    End Function

    Friend Function ReleaseCapture() As Boolean
        Return True
    End Function

    Friend Function GetForegroundWindow() As IntPtr
        Return IntPtr.Zero
    End Function

    Friend Function GetFocus() As IntPtr
        Return IntPtr.Zero
    End Function

    Friend Function GetCaretPos(ByRef lpPoint As Point) As Boolean
        lpPoint = Point.Empty
        Return True
    End Function

    Friend Function RegisterHotKey(ByVal hWnd As IntPtr, ByVal id As Integer, ByVal fsModifiers As Object, ByVal vk As Object) As Boolean
        Return True
    End Function

    Friend Function UnregisterHotKey(ByVal hWnd As IntPtr, ByVal id As Integer) As Boolean
        Return True
    End Function

    Private ReadOnly RegisteredMessages As New System.Collections.Generic.List(Of String)()

    ''' <summary>Like Windows: one number per message name, from &HC000 on.</summary>
    Friend Function RegisterWindowMessage(ByVal message As String) As UInteger
        SyncLock RegisteredMessages
            Dim index As Integer = RegisteredMessages.FindIndex(Function(name) String.Equals(name, message, StringComparison.OrdinalIgnoreCase))
            If index < 0 Then
                RegisteredMessages.Add(message)
                index = RegisteredMessages.Count - 1
            End If
            Return CUInt(&HC000 + index)
        End SyncLock
    End Function

    Friend Function EnumWindows(ByVal callback As EnumWindowsProc, ByVal state As IntPtr) As Boolean
        Return True
    End Function

    Friend Function FindWindow(ByVal lpClassName As String, ByVal lpWindowName As String) As IntPtr
        Return IntPtr.Zero
    End Function

    Friend Function GetWindowThreadProcessId(ByVal hWnd As IntPtr, ByRef processId As UInteger) As UInteger
        processId = 0
        Return 0
    End Function

    Friend Function GetWindowText(ByVal hWnd As IntPtr, ByVal text As StringBuilder, ByVal maximum As Integer) As Integer
        text.Length = 0
        Return 0
    End Function

    Friend Sub keybd_event(ByVal bVk As Byte, ByVal bScan As Byte, ByVal dwFlags As Integer, ByVal dwExtraInfo As IntPtr)
    End Sub

    Friend Function SendInput(Of T)(ByVal inputCount As UInteger, ByVal inputs() As T, ByVal inputSize As Integer) As UInteger
        Return inputCount
    End Function

    Friend Function GetAsyncKeyState(ByVal virtualKey As Integer) As Short
        Return 0
    End Function

    Private _clipboardSequence As UInteger = 1UI
    Private _clipboardText As String

    ''' <summary>Like Windows, a number that changes when the clipboard changes: here, when its text differs
    ''' from the text seen at the call before (read on the caller's thread, which must be STA, as for Windows
    ''' Forms clipboard access; elsewhere the number stays).</summary>
    Friend Function GetClipboardSequenceNumber() As UInteger
        Dim text As String
        Try
            text = System.Windows.Forms.Clipboard.GetText()
        Catch
            Return _clipboardSequence
        End Try
        If _clipboardText IsNot Nothing AndAlso Not String.Equals(text, _clipboardText, StringComparison.Ordinal) Then _clipboardSequence += 1UI
        _clipboardText = text
        Return _clipboardSequence
    End Function

End Module
