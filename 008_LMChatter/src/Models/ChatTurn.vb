' Immutable role-and-content pair with attachments, where null content becomes an empty string.
' The attachment items are copied into a private list exposed read-only, so later changes to the
' caller's sequence do not alter the turn.
Namespace Models

    Public NotInheritable Class ChatTurn

        Private ReadOnly _attachments As List(Of ChatAttachment)

        Public Sub New(role As ChatRole, content As String, Optional attachments As IEnumerable(Of ChatAttachment) = Nothing)
            Me.Role = role
            Me.Content = If(content, String.Empty)
            _attachments = New List(Of ChatAttachment)()
            If attachments IsNot Nothing Then
                _attachments.AddRange(attachments)
            End If
        End Sub

        Public ReadOnly Property Role As ChatRole
        Public ReadOnly Property Content As String
        Public ReadOnly Property Attachments As IReadOnlyList(Of ChatAttachment)
            Get
                Return _attachments
            End Get
        End Property

    End Class
End Namespace
