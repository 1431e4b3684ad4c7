' Converts between the German action labels shown in the rule editor and TranscriptRuleAction
' values, copies rules, and builds checked rules from raw editor text. CreateRule trims and checks
' the inputs and resolves the action through GetAction. It then clears settings that only text
' replacement uses before returning a new rule. Bad input raises InvalidDataException with a
' German message that names the editor row when one is given.
Option Strict On
Option Explicit On

Imports System.IO

Namespace AI_Hotkey
''' <summary>
''' Translates German transcript-rule texts into shared rule objects and validates them.
''' </summary>
Friend NotInheritable Class TranscriptRuleEditorSupport

    ''' <summary>
    ''' The private constructor blocks instances, so all members are called as shared functions.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Shared Function GetAction(ByVal actionText As String) As BeltaNor.TranscriptRuleAction
        ' Matching ignores case through ToUpperInvariant, so "programm starten" gives
        ' StartProgram; Nothing, "Text ersetzen" and any unknown label all fall through to
        ' TextReplacement.
        Select Case If(actionText, String.Empty).ToUpperInvariant()
            Case "PROGRAMM STARTEN" : Return BeltaNor.TranscriptRuleAction.StartProgram
            Case "SCRIPT AUSFÜHREN" : Return BeltaNor.TranscriptRuleAction.RunScript
            Case "TEXTBAUSTEIN-SCRIPT" : Return BeltaNor.TranscriptRuleAction.RunTextBlockScript
            Case "TASTENFOLGE SENDEN" : Return BeltaNor.TranscriptRuleAction.SendKeySequence
            Case Else : Return BeltaNor.TranscriptRuleAction.TextReplacement
        End Select
    End Function

    ''' <summary>
    ''' Each returned label maps back to the same action through GetAction, so labels round-trip
    ''' between the editor and the rule objects.
    ''' </summary>
    Public Shared Function GetActionText(ByVal action As BeltaNor.TranscriptRuleAction) As String
        Select Case action
            Case BeltaNor.TranscriptRuleAction.StartProgram : Return "Programm starten"
            Case BeltaNor.TranscriptRuleAction.RunScript : Return "Script ausführen"
            Case BeltaNor.TranscriptRuleAction.RunTextBlockScript : Return "Textbaustein-Script"
            Case BeltaNor.TranscriptRuleAction.SendKeySequence : Return "Tastenfolge senden"
            Case Else : Return "Text ersetzen"
        End Select
    End Function

    ''' <summary>
    ''' Properties are assigned straight from the source rule without the trimming or checks that
    ''' CreateRule applies.
    ''' </summary>
    Public Shared Function CloneRule(ByVal rule As BeltaNor.TranscriptRule) As BeltaNor.TranscriptRule
        If rule Is Nothing Then Throw New ArgumentNullException(NameOf(rule))
        Return New BeltaNor.TranscriptRule() With {
            .Enabled = rule.Enabled, .Action = rule.Action,
            .Patterns = rule.Patterns, .Replacement = rule.Replacement,
            .Arguments = rule.Arguments, .Tolerance = rule.Tolerance,
            .MatchInsideWords = rule.MatchInsideWords, .Description = rule.Description
        }
    End Function

    ''' <summary>
    ''' A rowNumber above 0 makes messages name the row, as in "In Zeile 3"; the default 0 gives
    ''' prompts for editing a single rule.
    ''' </summary>
    Public Shared Function CreateRule(ByVal enabled As Boolean, ByVal actionText As String, ByVal patterns As String, ByVal replacement As String, ByVal arguments As String, ByVal matchInsideWords As Boolean, ByVal toleranceText As String, Optional ByVal rowNumber As Integer = 0, Optional ByVal description As String = "") As BeltaNor.TranscriptRule
        Dim trimmedPatterns As String = If(patterns, String.Empty).Trim()
        Dim trimmedReplacement As String = If(replacement, String.Empty).Trim()
        ' Arguments are not trimmed, unlike patterns and replacement.
        Dim normalizedArguments As String = If(arguments, String.Empty)
        Dim rowPrefix As String = If(rowNumber > 0, "In Zeile " & rowNumber.ToString() & " ", String.Empty)

        If trimmedPatterns.Length = 0 Then
            Throw New InvalidDataException(If(rowNumber > 0, rowPrefix & "fehlt der erkannte Text bzw. Sprachbefehl.", "Bitte den erkannten Text bzw. Sprachbefehl eingeben."))
        End If
        If trimmedReplacement.Length = 0 Then
            Throw New InvalidDataException(If(rowNumber > 0, rowPrefix & "fehlt die Ersetzung, der Programm-/Scriptpfad bzw. die Tastenfolge.", "Bitte die Ersetzung, den Programm-/Scriptpfad bzw. die Tastenfolge eingeben."))
        End If

        Dim tolerance As Integer
        ' Empty, non-numeric or out-of-range text such as "3" or "-1" fails here, so only 0, 1 or
        ' 2 get through.
        If Not Integer.TryParse(toleranceText, tolerance) OrElse tolerance < 0 OrElse tolerance > 2 Then
            Dim rowDetail As String = If(rowNumber > 0, " in Zeile " & rowNumber.ToString(), String.Empty)
            Throw New InvalidDataException("Die Toleranz" & rowDetail & " muss 0, 1 oder 2 sein.")
        End If

        Dim action As BeltaNor.TranscriptRuleAction = GetAction(actionText)
        ' Non-replacement actions always get tolerance 0 and whole-word matching, even if the
        ' editor sent a tolerance of 2.
        If action <> BeltaNor.TranscriptRuleAction.TextReplacement Then
            tolerance = 0
            matchInsideWords = False
        End If
        ' After this line, arguments survive only for TextReplacement and StartProgram.
        If action = BeltaNor.TranscriptRuleAction.RunScript OrElse action = BeltaNor.TranscriptRuleAction.RunTextBlockScript OrElse action = BeltaNor.TranscriptRuleAction.SendKeySequence Then normalizedArguments = String.Empty
        ' The parsed steps are discarded; any exception ParseSteps raises reaches the caller
        ' before a rule is created.
        If action = BeltaNor.TranscriptRuleAction.SendKeySequence Then BeltaNor.TranscriptKeySequence.ParseSteps(trimmedReplacement)

        ' A description of Nothing is stored as an empty string.
        Return New BeltaNor.TranscriptRule() With {
            .Enabled = enabled, .Action = action, .Patterns = trimmedPatterns,
            .Replacement = trimmedReplacement, .Arguments = normalizedArguments,
            .Tolerance = tolerance, .MatchInsideWords = matchInsideWords,
            .Description = If(description, String.Empty)
        }
    End Function

End Class
End Namespace
