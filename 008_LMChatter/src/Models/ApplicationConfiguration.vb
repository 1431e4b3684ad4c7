' Holds the whole loaded configuration: general settings, the model list and the path it was read
' from.
Namespace Models
Public NotInheritable Class ApplicationConfiguration
    Public Property General As GeneralConfiguration = New GeneralConfiguration()
    Public Property Models As List(Of ModelConfiguration) = New List(Of ModelConfiguration)
    Public Property SourcePath As String = String.Empty
End Class
End Namespace
