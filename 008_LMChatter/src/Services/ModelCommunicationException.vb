' A distinct exception type that only forwards a message, and optionally an inner exception, to
' the base Exception constructors.
Namespace Services
    Public Class ModelCommunicationException
        Inherits Exception

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub

        Public Sub New(message As String, innerException As Exception)
            MyBase.New(message, innerException)
        End Sub
    End Class
End Namespace
