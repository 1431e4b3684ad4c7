' Sends synthetic key presses through keybd_event using standard Windows virtual-key codes. TapKey
' is the core: it presses every given modifier in order, taps the main key, then releases the
' modifiers in reverse order, with an optional pause between events. CtrlTap is a Ctrl shortcut on
' top of TapKey, and VkFromLetter turns a letter string into the matching letter key code for it.
Option Strict On
Option Explicit On

Imports System.Runtime.InteropServices
Imports System.Threading

''' <summary>
''' Sendet synthetische Tastendruecke an das Windows-Eingabesystem.
''' </summary>
Friend Module KeyboardSim

    ''' <summary>
    ''' Flag for keybd_event that marks the event as a key release; 0 means key press.
    ''' </summary>
    Private Const KEYEVENTF_KEYUP As Integer = &H2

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

    Public Const VK_MEDIA_PLAY_PAUSE As Byte = &HB3 ' 179
    Public Const VK_INSERT As Byte = &H2D ' 45

    ''' <summary>
    ''' Letter codes match the upper-case ASCII values, which VkFromLetter relies on.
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

    ''' <summary>
    ''' Drückt die Modifier (optional) und die Taste und lässt die Modifier in umgekehrter Reihenfolge wieder los.
    ''' </summary>
    Public Sub TapKey(vk As Byte, Optional modifiers As Byte() = Nothing, Optional delayMs As Integer = 0)
        ' Modifier drücken
        If modifiers IsNot Nothing Then
            ' Modifiers go down in array order, so {VK_CONTROL, VK_SHIFT} sends Ctrl down, then
            ' Shift down.
            For Each mvk In modifiers
                keybd_event(mvk, 0, 0, IntPtr.Zero)
                If delayMs > 0 Then Thread.Sleep(delayMs)
            Next
        End If

        ' Hauptreihenfolge: drücken…
        keybd_event(vk, 0, 0, IntPtr.Zero)
        ' The pause between press and release gives slower target applications time to register
        ' the key; 0 or negative sends the events back to back.
        If delayMs > 0 Then Thread.Sleep(delayMs)

        ' …und loslassen
        keybd_event(vk, 0, KEYEVENTF_KEYUP, IntPtr.Zero)
        If modifiers IsNot Nothing Then
            ' Releasing in reverse order undoes the stack cleanly: Shift up first, then Ctrl, so
            ' the target never sees Shift held without Ctrl.
            For i = modifiers.Length - 1 To 0 Step -1
                If delayMs > 0 Then Thread.Sleep(delayMs)
                keybd_event(modifiers(i), 0, KEYEVENTF_KEYUP, IntPtr.Zero)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Example: CtrlTap(VK_V) sends Ctrl down, V down, V up, Ctrl up.
    ''' </summary>
    Public Sub CtrlTap(vk As Byte, Optional delayMs As Integer = 0)
        TapKey(vk, {VK_CONTROL}, delayMs)
    End Sub

    ''' <summary>
    ''' Mapping für einzelne Buchstabenkürzel wie "T" oder "F" auf den passenden Virtual-Key-Code.
    ''' </summary>
    Public Function VkFromLetter(letter As String) As Byte
        ' Null, empty and whitespace-only input are rejected before the first character is read.
        If String.IsNullOrWhiteSpace(letter) Then Throw New ArgumentException("letter darf nicht leer sein.")
        ' Only the first character counts, so "t" and "Tab" both give 'T'.
        Dim ch As Char = Char.ToUpperInvariant(letter(0))
        If ch < "A"c OrElse ch > "Z"c Then Throw New ArgumentOutOfRangeException(NameOf(letter), "Nur A-Z sind erlaubt.")
        ' The character code is the key code: 'T' is 84, which is VK_T (&H54).
        Return CType(AscW(ch), Byte)
    End Function

End Module
