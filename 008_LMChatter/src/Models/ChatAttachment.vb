' Immutable attachment payload whose constructor replaces null arguments with an empty name, a
' generic binary MIME type and an empty byte array.
Namespace Models

    Public NotInheritable Class ChatAttachment

        Public Sub New(fileName As String, mimeType As String, data As Byte())
            Me.FileName = If(fileName, String.Empty)
            Me.MimeType = If(mimeType, "application/octet-stream")
            Me.Data = If(data, Array.Empty(Of Byte)())
        End Sub

        Public ReadOnly Property FileName As String
        Public ReadOnly Property MimeType As String
        Public ReadOnly Property Data As Byte()

    End Class
End Namespace
