' Holds what the dialogs share: wrappers around the User32 calls used for dragging, the message
' constants, the colour scheme, and ReturnValue, through which DLGCheckList passes its result back
' to the caller.
Imports System.Runtime.InteropServices

Module DLGModule
    Public Function SendMessage(hWnd As IntPtr, Msg As Integer, wParam As IntPtr, lParam As IntPtr) As IntPtr
        Return User32.SendMessage(hWnd, Msg, wParam, lParam)
    End Function

    Public Function ReleaseCapture() As Boolean
        Return User32.ReleaseCapture()
    End Function

    Public Const WM_NCLBUTTONDOWN As Integer = &HA1
    Public Const HTCAPTION As Integer = 2

    ''' <summary>
    ''' Written by DLGCheckList when its button is pressed.
    ''' </summary>
    Public ReturnValue As String


    Public DLGBackcolor As Color = Color.FromArgb(40, 40, 43)
    Public DLGFrameBackcolor As Color = Color.FromArgb(60, 60, 64)
    Public DLGTitelColor As Color = Color.LightGray
    Public DLGTExtColor As Color = Color.PowderBlue
    Public DLGButtonColor As Color = Color.FromArgb(60, 60, 64)


End Module
