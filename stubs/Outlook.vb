' Plain stand-in for the Outlook application (COM, ProgId "Outlook.Application"), which Mono does
' not have. Linked into 010; ComObjects.CreateObject finds it by its ProgId, and GetObject attaches
' only to one that CreateObject made earlier in the same process. It holds only what 010 calls:
' CreateItem(0) gives a mail item with To, Subject, Body, Attachments.Add and Display.
' Display opens no window: it writes the draft as a UTF-8 text file, "To: ...", "Subject: ...", one
' "Attachment: <full path>" line per file, an empty line, then the body, into the folder named by
' the environment variable OUTLOOK_DRAFTS (else <temp>/Outlook/Drafts), as
' Entwurf-<yyyyMMdd-HHmmss-fff>-<n>.txt.
Imports System.Collections.Generic
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Threading

<ProgId("Outlook.Application")>
Public Class OutlookApplication

    Public Function CreateItem(ByVal itemType As Integer) As OutlookMailItem
        Return New OutlookMailItem()
    End Function

End Class

Public Class OutlookMailItem

    Private Shared draftCount As Integer = 0

    Public Property [To] As String = ""
    Public Property Subject As String = ""
    Public Property Body As String = ""
    Public ReadOnly Property Attachments As New OutlookAttachments()

    ''' <summary>Writes the draft file and returns.</summary>
    Public Sub Display()
        Dim folder As String = Environment.GetEnvironmentVariable("OUTLOOK_DRAFTS")
        If String.IsNullOrEmpty(folder) Then folder = Path.Combine(Path.GetTempPath(), "Outlook", "Drafts")
        Directory.CreateDirectory(folder)
        Dim text As New StringBuilder()
        text.AppendLine("To: " & [To])
        text.AppendLine("Subject: " & Subject)
        For Each file As String In Attachments.Files
            text.AppendLine("Attachment: " & file)
        Next
        text.AppendLine()
        text.Append(Body)
        Dim draftFile As String = Path.Combine(folder, "Entwurf-" & Date.Now.ToString("yyyyMMdd-HHmmss-fff") & "-" & Interlocked.Increment(draftCount) & ".txt")
        File.WriteAllText(draftFile, text.ToString(), New UTF8Encoding(False))
    End Sub

End Class

Public Class OutlookAttachments

    Friend ReadOnly Files As New List(Of String)()

    Public Sub Add(ByVal source As String)
        Files.Add(Path.GetFullPath(source))
    End Sub

End Class
