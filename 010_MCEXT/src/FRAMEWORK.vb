Imports System.Runtime.InteropServices

<ComClass(FRAMEWORK.ClassId, FRAMEWORK.InterfaceId, FRAMEWORK.EventsId)>
Partial Public Class FRAMEWORK

    ''' <summary>
    ''' ComClass above gives the class and its interfaces these IDs. Changing any of them breaks
    ''' registration for COM clients already built against them.
    ''' </summary>
    Public Const ClassId As String = "3A5C6C7F-9C63-46F8-A4EA-4E5C5093F631"
    Public Const InterfaceId As String = "9C2A5790-3A0F-47AF-AB42-0E5B7BB4D9F4"
    Public Const EventsId As String = "5F6D9FB8-2A22-4C64-9C8C-5393FBBEF1A2"

    Private stdBackColor As Color = Color.FromArgb(230, 243, 255)
    Private stdForeColor As Color = Color.FromArgb(80, 96, 143)

    Dim MCAppPath As String

    ''' <summary>
    ''' With HTCAPTION, this message makes Windows treat a click as one on the title bar.
    ''' </summary>
    Const WM_NCLBUTTONDOWN As Integer = &HA1
    Private Const HTCAPTION As Integer = 2

    Private Const EM_SETCUEBANNER = &H1501

    Shared lastSecond As String = ""
    Shared timeCounter As Integer = 0

    Shared WeldenorStandardColors As String() = {"#54699c", "#eaedf4", "#8392ba", "#acb9d2", "#28282b", "#46464b", "#7ec8e6", "#ffc080", "#6E8299", "#df4e12", "#c8c8c8", "#142450", "#128fdc", "#e5a90a", "#ffcc40", "#1d222c"}

End Class
