''' <summary>
''' Die Schritte eines Transkriptionslaufs, nach denen TranscriptErrorMessages die Fehlermeldung benennt.
''' </summary>
Friend Enum TranscriptProcessingStage
    Preparation
    AudioTranscription
    CommandRecognition
    ScriptExecution
    KeySequence
    ProgramStart
    TextCorrection
    TextTranslation
    PromptRequest
    TextInsertion
    ConfirmationSound
    Completion
End Enum
