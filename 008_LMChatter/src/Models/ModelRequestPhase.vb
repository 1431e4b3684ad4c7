' Enumerates the stages of one model request, from Preparing to Completed.
Namespace Models
    Public Enum ModelRequestPhase
        Preparing
        WaitingForResponse
        Receiving
        Parsing
        DownloadingFiles
        Completed
    End Enum
End Namespace
