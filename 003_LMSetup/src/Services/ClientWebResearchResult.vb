' Carries the outcome of a client-side web research step: the chat turns produced and how many
' sources were used.
Imports LMSetup.Models

Namespace Services
    Public NotInheritable Class ClientWebResearchResult
        Public Sub New(turns As List(Of ChatTurn), sourceCount As Integer)
            Me.Turns = turns
            Me.SourceCount = sourceCount
        End Sub

        Public ReadOnly Property Turns As List(Of ChatTurn)
        Public ReadOnly Property SourceCount As Integer
    End Class

End Namespace
