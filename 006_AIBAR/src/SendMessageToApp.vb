' Delivers message WM_USER + 1 to another application's windows, with the caller's integer as
' wParam. One method finds a single window by exact title and sends synchronously; the other posts
' to every top-level window owned by a process ID.
Option Explicit On

Imports System.Runtime.InteropServices

Public Class SendMessageToApp
    Const WM_USER As Long = 1024 '= &H400 
    Const CUSTOM_MESSAGE = WM_USER + 1
    Private Delegate Function EnumWindowsCallback(hWnd As IntPtr, lParam As IntPtr) As Boolean

    Sub SendCustomMessageToOtherApp(titel As String, wMsg As Integer)

        Const WM_CUSTOM As UInt32 = 1024 + 1
        Dim win As IntPtr = FindWindow(Nothing, titel)
        If win <> IntPtr.Zero Then
            ' Nothing is sent when no window has that title; lParam is always 5678.
            SendMessage(win, WM_CUSTOM, New IntPtr(wMsg), New IntPtr(5678))
        End If
    End Sub

    Function PostCustomMessageToProcess(processId As Integer, wMsg As Integer) As Boolean
        ' Non-positive IDs return False without enumerating windows.
        If processId <= 0 Then
            Return False
        End If

        Const WM_CUSTOM As UInt32 = 1024 + 1
        Dim result As Boolean = False

        EnumWindows(Function(targetHwnd, unused)
                        Dim windowProcessId As UInt32
                        GetWindowThreadProcessId(targetHwnd, windowProcessId)

                        If windowProcessId = CUInt(processId) Then
                            ' PostMessage runs first, so every matching window is posted to; one
                            ' success keeps result True.
                            result = PostMessage(targetHwnd, WM_CUSTOM, New IntPtr(wMsg), IntPtr.Zero) OrElse result
                        End If

                        ' Return True oder False verändert nicht das Ergebnis von PostCustomMessageToProcess
                        Return True
                    End Function, IntPtr.Zero)

        Return result
    End Function
End Class
