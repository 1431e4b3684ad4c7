' Turns key-sequence strings into steps. Semicolons separate segments, each segment is split at
' {WAIT} markers in any case, each non-empty piece becomes a hotkey chord, and a fixed wait step
' goes between pieces. Parse keeps only the hotkeys, and Format rebuilds a normalized display
' string. Invalid input raises InvalidDataException.
Imports System.IO
Imports System.Text.RegularExpressions

Namespace BeltaNor
''' <summary>
''' A step is either a hotkey or a wait, and it is a wait exactly when Hotkey is Nothing.
''' </summary>
Public NotInheritable Class TranscriptKeySequenceStep
    Public Property Hotkey As TranscriptionHotkeyDefinition
    Public Property WaitMilliseconds As Integer

    Public ReadOnly Property IsWait As Boolean
        Get
            Return Hotkey Is Nothing
        End Get
    End Property
End Class

''' <summary>Tastenfolgen: ; trennt Schritte, + verbindet Modifikatoren und Taste, {WAIT} pausiert 100 ms.</summary>
Public NotInheritable Class TranscriptKeySequence
    Public Const WaitMilliseconds As Integer = 100
    Private Shared ReadOnly WaitPattern As New Regex("\{WAIT\}", RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant)

    Private Sub New()
    End Sub

    Public Shared Function ParseSteps(ByVal value As String) As List(Of TranscriptKeySequenceStep)
        Dim steps As New List(Of TranscriptKeySequenceStep)()
        ' Nothing, an empty string or whitespace only is rejected before any splitting.
        If String.IsNullOrWhiteSpace(value) Then Throw New InvalidDataException("Die Tastenfolge ist leer.")

        For Each segment As String In value.Split(";"c)
            ' "A;;B" or a trailing ";" is rejected here.
            If segment.Trim().Length = 0 Then Throw New InvalidDataException("Die Tastenfolge enthält einen leeren Schritt.")
            Dim parts As String() = WaitPattern.Split(segment)
            For index As Integer = 0 To parts.Length - 1
                If parts(index).Trim().Length > 0 Then steps.Add(New TranscriptKeySequenceStep With {.Hotkey = ParseChord(parts(index))})
                ' "CTRL+C{WAIT}{WAIT}V" splits into "CTRL+C", "" and "V", which gives a chord, a
                ' wait, a wait and a chord. A lone "{WAIT}" gives one wait.
                If index < parts.Length - 1 Then steps.Add(New TranscriptKeySequenceStep With {.WaitMilliseconds = WaitMilliseconds})
            Next
        Next
        Return steps
    End Function

    Public Shared Function Parse(ByVal value As String) As List(Of TranscriptionHotkeyDefinition)
        Return ParseSteps(value).Where(Function(item) Not item.IsWait).Select(Function(item) item.Hotkey).ToList()
    End Function

    Public Shared Function Format(ByVal value As String) As String
        ' Steps are joined with "; ", and waits appear as "{WAIT}".
        Return String.Join("; ", ParseSteps(value).Select(Function(item) If(item.IsWait, "{WAIT}", item.Hotkey.DisplayText)))
    End Function

    Private Shared Function ParseChord(ByVal value As String) As TranscriptionHotkeyDefinition
        ' OBEN and UNTEN map to UP and DOWN in any case. Other tokens pass on unchanged and
        ' untrimmed to TranscriptionHotkey.TryParse.
        Dim tokens As IEnumerable(Of String) = value.Split("+"c).Select(Function(token)
                                                                             Select Case token.Trim().ToUpperInvariant()
                                                                                 Case "OBEN" : Return "UP"
                                                                                 Case "UNTEN" : Return "DOWN"
                                                                                 Case Else : Return token
                                                                             End Select
                                                                         End Function)
        Dim definition As TranscriptionHotkeyDefinition = Nothing
        If Not TranscriptionHotkey.TryParse(String.Join("+", tokens), definition) Then
            Throw New InvalidDataException("Die Tastenkombination """ & value.Trim() & """ ist ungültig.")
        End If
        Return definition
    End Function
End Class
End Namespace
