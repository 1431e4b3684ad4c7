' Immutable reasoning choice that pairs the raw Value with a label, which ToString returns, and a
' flag marking the model's default.
Namespace Models
Public NotInheritable Class ModelReasoningOption
    Public Sub New(value As String, displayName As String, isModelDefault As Boolean)
        Me.Value = If(value, String.Empty)
        ' A Nothing label falls back to the already null-checked Value.
        Me.DisplayName = If(displayName, Me.Value)
        Me.IsModelDefault = isModelDefault
    End Sub

    Public ReadOnly Property Value As String
    Public ReadOnly Property DisplayName As String
    Public ReadOnly Property IsModelDefault As Boolean

    Public Overrides Function ToString() As String
        Return DisplayName
    End Function
End Class
End Namespace
