' One streamed update carrying answer text and reasoning text, with null arguments stored as empty
' strings.
Namespace Models

    Public NotInheritable Class ModelStreamUpdate

        Public Sub New(text As String, reasoningText As String)
            Me.Text = If(text, String.Empty)
            Me.ReasoningText = If(reasoningText, String.Empty)
        End Sub

        Public ReadOnly Property Text As String
        Public ReadOnly Property ReasoningText As String

    End Class
End Namespace
