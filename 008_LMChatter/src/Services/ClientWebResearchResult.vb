' Holds the chat turns produced by a client-side web research step together with the number of
' sources used.
Imports LMChatter.Models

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
