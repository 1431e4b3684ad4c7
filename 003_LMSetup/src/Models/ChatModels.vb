Namespace Models
''' <summary>
'''   Ergebnis einer Provider-Invokation: Antworttext, Token-Zahlen,
'''   das rohe JSON und die vom Modell erzeugten Dateien.
''' </summary>
Public NotInheritable Class ModelResponse
    Public Property Text As String = String.Empty
    ''' <summary>
    ''' Nothing means no count is known, which is different from a count of 0.
    ''' </summary>
    Public Property PromptTokens As Integer?
    Public Property CompletionTokens As Integer?
    Public Property RawJson As String = String.Empty
    ''' <summary>
    ''' Starts as an empty list so files can be added without a null check. The setter is public, so
    ''' a caller can still replace the list.
    ''' </summary>
    Public Property Files As List(Of ModelGeneratedFile) = New List(Of ModelGeneratedFile)
End Class

#Region "(2) Engine- und Agenten-Optionen (Config-Tab)"

''' <summary>
'''   Allgemeine Optionen für die Chat-Seite.
''' </summary>
Public NotInheritable Class GeneralConfiguration
    ''' <summary>Default-Modell für die Chat-Seite.</summary>
    Public Property DefaultModel As String = String.Empty
    ''' <summary>Enter-Taste sendet die aktive Nachricht.</summary>
    Public Property SendOnEnter As Boolean = True
    ''' <summary>Legt fest, ob die Begrüßungsnachricht angezeigt wird.</summary>
    Public Property ShowWelcomeMessage As Boolean = True
    ''' <summary>Text der Begrüßungsnachricht.</summary>
    Public Property WelcomeMessage As String = "Bereit. Wähle ein Modell und beginne die Unterhaltung."
End Class

''' <summary>
'''   Optionen für die Agenten.
''' </summary>
Public NotInheritable Class AgentConfiguration
    ''' <summary>Default-Modell für die Agenten.</summary>
    Public Property DefaultModel As String = String.Empty
    ''' <summary>Root-Pfad, unter dem die Agenten
    ''' ihre Projekt-Unterverzeichnisse erstellen.</summary>
    Public Property ProjectsRoot As String = "Projects"
End Class

''' <summary>
'''   Zugangsdaten für die DMS-Anbindung.
''' </summary>
Public NotInheritable Class IxdelixConfiguration
    ''' <summary>Installationspfad.</summary>
    Public Property InitPath As String = String.Empty
    ''' <summary>Anmeldename.</summary>
    Public Property LoginName As String = "INTERNAL"
    ''' <summary>Passwort.</summary>
    Public Property Password As String = String.Empty
    ''' <summary>Legt fest, ob der Anmeldedialog angezeigt wird.</summary>
    Public Property SetDialogLogin As Boolean = True
End Class

#End Region

End Namespace
