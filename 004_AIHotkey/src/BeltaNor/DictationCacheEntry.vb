' Property bag for one cached dictation: audio file, duration, mode, status, transcription, result
' or error text, the profiles used and the selected text. Strings start empty rather than Nothing.
Namespace BeltaNor
Public Class DictationCacheEntry
    Public Property Id As String = String.Empty
    Public Property CreatedUtc As DateTime
    Public Property AudioFilePath As String = String.Empty
    Public Property DurationSeconds As Double
    Public Property Mode As String = String.Empty
    Public Property Status As String = String.Empty
    Public Property Transcription As String = String.Empty
    Public Property ResultText As String = String.Empty
    Public Property ErrorMessage As String = String.Empty
    Public Property TranscriptionProfile As String = String.Empty
    Public Property TextProfile As String = String.Empty
    Public Property SelectedText As String = String.Empty
End Class
End Namespace
