' Action kinds a transcript rule can trigger, with fixed numeric values.
Namespace BeltaNor
Public Enum TranscriptRuleAction
    TextReplacement = 0
    StartProgram = 1
    RunScript = 2
    RunTextBlockScript = 3
    SendKeySequence = 4
End Enum
End Namespace
