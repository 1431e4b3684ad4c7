' General settings with defaults: no preset model, Enter sends, and a German welcome text enabled.
Namespace Models

    Public NotInheritable Class GeneralConfiguration
        Public Property DefaultModel As String = String.Empty
        Public Property SendOnEnter As Boolean = True
        Public Property ShowWelcomeMessage As Boolean = True
        Public Property WelcomeMessage As String = "Bereit. Wähle ein Modell und beginne die Unterhaltung."

    End Class
End Namespace
