' Immutable progress report pairing a request phase with a message text, where a null message
' becomes empty.
Namespace Models

    Public NotInheritable Class ModelRequestProgress

        Public Sub New(phase As ModelRequestPhase, message As String)
            Me.Phase = phase
            Me.Message = If(message, String.Empty)
        End Sub

        Public ReadOnly Property Phase As ModelRequestPhase
        Public ReadOnly Property Message As String

    End Class
End Namespace
