' Result of a model call: final and reasoning text, nullable token counts, the raw JSON, two
' completion flags and the generated files.
Namespace Models

    Public NotInheritable Class ModelResponse

        Public Property Text As String = String.Empty
        Public Property ReasoningText As String = String.Empty
        Public Property PromptTokens As Integer?
        Public Property CompletionTokens As Integer?
        Public Property RawJson As String = String.Empty
        Public Property FinalTextMissing As Boolean
        Public Property OutputLimitReached As Boolean
        Public Property Files As New List(Of ModelGeneratedFile)()

    End Class
End Namespace
