' Plain property bags for saving and listing chats: a document holds header fields and its
' messages, and each message holds its attachment and generated-file records. Byte content is
' carried as Base64 text and timestamps as strings. Every string and list starts initialized, so a
' newly constructed instance has no null members.
Namespace Models

    Public NotInheritable Class ChatHistoryFileData

        Public Property FileName As String = String.Empty
        Public Property MimeType As String = "application/octet-stream"
        Public Property Base64Data As String = String.Empty
        Public Property SourceUrl As String = String.Empty

    End Class

    Public NotInheritable Class ChatHistoryMessageData

        Public Property Role As String = String.Empty
        Public Property Content As String = String.Empty
        Public Property ContextContent As String = String.Empty
        Public Property Reasoning As String = String.Empty
        Public Property TimestampUtc As String = String.Empty
        Public Property IsInContext As Boolean
        ''' <summary>
        ''' Attachments and Files share one record type, so an entry's shape alone does not tell
        ''' them apart; only the list it sits in does.
        ''' </summary>
        Public Property Attachments As New List(Of ChatHistoryFileData)()
        Public Property Files As New List(Of ChatHistoryFileData)()

    End Class

    Public NotInheritable Class ChatHistoryDocument

        Public Property SchemaVersion As Integer = 1
        Public Property Id As String = String.Empty
        Public Property Title As String = String.Empty
        Public Property Source As String = String.Empty
        Public Property ModelProfile As String = String.Empty
        Public Property ModelDisplayName As String = String.Empty
        Public Property Reasoning As String = String.Empty
        Public Property CreatedUtc As String = String.Empty
        Public Property UpdatedUtc As String = String.Empty
        Public Property Messages As New List(Of ChatHistoryMessageData)()

    End Class

    ''' <summary>
    ''' Holds only listing fields: ready-made display strings and a message count, with no messages.
    ''' </summary>
    Public NotInheritable Class ChatHistorySummary

        Public Property Id As String = String.Empty
        Public Property Title As String = String.Empty
        Public Property Source As String = String.Empty
        Public Property ModelDisplayName As String = String.Empty
        Public Property UpdatedUtc As String = String.Empty
        Public Property UpdatedDisplay As String = String.Empty
        Public Property Preview As String = String.Empty
        Public Property MessageCount As Integer

    End Class

End Namespace
