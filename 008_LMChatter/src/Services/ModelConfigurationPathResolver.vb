' Determines the absolute path of the shared model INI. An explicit path passed to
' GetConfigurationPath wins. Next comes a process-wide path set through
' RequestedConfigurationPath, for instance from ReadConfigurationArgument. Next is a data
' directory read from the current user's registry with CONFIG\LMASPI.INI appended. Last is a fixed
' folder under the common application data directory. Every explicit path passes through
' ResolveExplicitPath, which expands environment variables, strips quotes and anchors relative
' names to the assembly's directory.
Imports System.IO
Imports System.Reflection
Imports Microsoft.Win32

Namespace Services
    ''' <summary>
    ''' Liest den IxdelixDataAppPath aus HKEY_CURRENT_USER und bestimmt daraus den
    ''' vollständigen Pfad zur gemeinsamen Modellkonfiguration LMASPI.INI.
    ''' </summary>
    Public NotInheritable Class ModelConfigurationPathResolver
        Public Const IxdelixRegistryPath As String = "Software\WELDENOR SOFTWARE\LOGIN"
        Public Const IxdelixRegistryValueName As String = "LAST_IXDELIX_DATA_APPPATH"
        ''' <summary>
        ''' Empty means no path was requested. Otherwise it already holds a fully resolved path,
        ''' because the setter resolves the value before storing it and throws for an unusable value
        ''' instead of keeping it.
        ''' </summary>
        Private Shared _requestedConfigurationPath As String = String.Empty

        Private Sub New()
        End Sub

        Public Shared Property RequestedConfigurationPath As String
            Get
                Return _requestedConfigurationPath
            End Get
            Set(value As String)
                _requestedConfigurationPath = If(String.IsNullOrWhiteSpace(value), String.Empty, ResolveExplicitPath(value))
            End Set
        End Property

        ''' <summary>
        ''' Liefert den absoluten Pfad zur maßgeblichen LMASPI.INI.
        ''' Ein explizit angegebener Kommandozeilenpfad hat Vorrang vor der Registry-Auflösung.
        ''' </summary>
        Public Shared Function GetConfigurationPath(Optional requestedPath As String = Nothing) As String
            If Not String.IsNullOrWhiteSpace(requestedPath) Then Return ResolveExplicitPath(requestedPath)
            If _requestedConfigurationPath.Length > 0 Then Return _requestedConfigurationPath
            Return ResolveDefaultPath(ReadIxdelixPath(), GetLocalDirectoryPath())
        End Function

        ''' <summary>
        ''' Liest einen optionalen Pfad zur LMASPI.INI aus den Kommandozeilenargumenten.
        ''' Erlaubt sind /LMASPI, /LMASPI=&lt;Pfad&gt; sowie --config=...,
        ''' --config &lt;Pfad&gt; und reines inifilepath.Ini als erstes Argument.
        ''' </summary>
        Public Shared Function ReadConfigurationArgument(arguments As String()) As String
            ' Accepts exactly one path; a second one throws. A switch without '=' takes the next
            ' argument verbatim. A bare name ending in .ini counts only in first position, and
            ' anything unrecognised is skipped. Example: {"--config", "my.ini"} resolves my.ini
            ' next to the assembly.
            Dim configuredPath As String = Nothing
            If arguments Is Nothing Then Return String.Empty

            Dim index = 0
            Do While index < arguments.Length
                Dim argument = (If(arguments(index), String.Empty)).Trim()
                Dim rawPath As String = Nothing

                If argument.Equals("/LMASPI", StringComparison.OrdinalIgnoreCase) OrElse
                   argument.Equals("--config", StringComparison.OrdinalIgnoreCase) Then
                    index += 1
                    If index >= arguments.Length Then Throw New ArgumentException("Nach " & argument & " fehlt der INI-Pfad.")
                    rawPath = arguments(index)
                ElseIf argument.StartsWith("/LMASPI=", StringComparison.OrdinalIgnoreCase) Then
                    rawPath = argument.Substring("/LMASPI=".Length)
                ElseIf argument.StartsWith("--config=", StringComparison.OrdinalIgnoreCase) Then
                    rawPath = argument.Substring("--config=".Length)
                ElseIf index = 0 AndAlso argument.Trim(""""c).EndsWith(".ini", StringComparison.OrdinalIgnoreCase) Then
                    rawPath = argument
                End If

                If rawPath IsNot Nothing Then
                    If configuredPath IsNot Nothing Then Throw New ArgumentException("Es darf nur eine Modell-INI angegeben werden.")
                    configuredPath = ResolveExplicitPath(rawPath)
                End If
                index += 1
            Loop

            Return If(configuredPath, String.Empty)
        End Function

        Public Shared Function ReadIxdelixPath() As String
            ' Opened read-only. A missing key or value yields an empty string, which
            ' ResolveDefaultPath treats as having no data directory.
            Using key = Registry.CurrentUser.OpenSubKey(IxdelixRegistryPath, False)
                If key Is Nothing Then Return String.Empty
                Return NormalizePathText(Convert.ToString(key.GetValue(IxdelixRegistryValueName, String.Empty)))
            End Using
        End Function

        ''' <summary>
        ''' Builds the same folder as SuiteStorageService.GetDirectoryPath.
        ''' </summary>
        Public Shared Function GetLocalDirectoryPath() As String
            Return Path.Combine(
                Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData),
                "WELDENOR Software",
                "LM-SUITE")
        End Function

        ''' <summary>
        ''' Example: "D:\Data" gives "D:\Data\CONFIG\LMASPI.INI". An empty value falls back to
        ''' LMASPI.INI in the local directory. A relative value throws InvalidDataException instead
        ''' of resolving against the working directory.
        ''' </summary>
        Public Shared Function ResolveDefaultPath(ixdelixPath As String, localDirectory As String) As String
            Dim normalized = NormalizePathText(ixdelixPath)
            If normalized.Length = 0 Then Return Path.GetFullPath(Path.Combine(localDirectory, "LMASPI.INI"))
            If Not IsAbsolutePath(normalized) Then Throw New InvalidDataException("MCPATH in HKEY_CURRENT_USER\" & IxdelixRegistryPath & "\" & IxdelixRegistryValueName & " ist kein vollständiger Pfad: " & normalized)
            Return Path.GetFullPath(Path.Combine(normalized, "CONFIG", "LMASPI.INI"))
        End Function

        Public Shared Function ResolveExplicitPath(pathArgument As String) As String
            Dim normalized = NormalizePathText(pathArgument)
            If normalized.Length = 0 Then Throw New ArgumentException("Der angegebene INI-Pfad ist leer.", NameOf(pathArgument))

            ' Unrooted names are placed next to the executing assembly, or in the application base
            ' directory when the assembly has no location. Rooted but incomplete forms such as
            ' "\data\x.ini" or "C:x.ini" are refused.
            If Not Path.IsPathRooted(normalized) Then
                Dim assemblyLocation = Assembly.GetExecutingAssembly().Location
                normalized = Path.Combine(If(String.IsNullOrWhiteSpace(assemblyLocation), AppDomain.CurrentDomain.BaseDirectory, Path.GetDirectoryName(assemblyLocation)), normalized)
            ElseIf Not IsAbsolutePath(normalized) Then
                Throw New ArgumentException("Bitte einen vollständigen INI-Pfad oder einen relativen Dateinamen angeben: " & pathArgument)
            End If

            Dim fullPath = Path.GetFullPath(normalized)
            ' A path ending in a separator, such as "C:\Data\", has no file name and is rejected.
            If String.IsNullOrWhiteSpace(Path.GetFileName(fullPath)) Then Throw New ArgumentException("Der angegebene Pfad enthält keinen INI-Dateinamen: " & pathArgument)
            Return fullPath
        End Function


        ''' <summary>
        ''' Accepts UNC paths, a leading slash only where the platform separator is '/', and a drive
        ''' letter followed by a colon and then a slash or backslash.
        ''' </summary>
        Private Shared Function IsAbsolutePath(value As String) As Boolean
            Return value.StartsWith("\\", StringComparison.Ordinal) OrElse
                   (Path.DirectorySeparatorChar = "/"c AndAlso value.StartsWith("/", StringComparison.Ordinal)) OrElse
                   (value.Length >= 3 AndAlso Char.IsLetter(value(0)) AndAlso value(1) = ":"c AndAlso
                    (value(2) = "\"c OrElse value(2) = "/"c))
        End Function

        Private Shared Function NormalizePathText(value As String) As String
            ' Strips surrounding whitespace and then double quotes, expands %VARIABLES% and trims
            ' once more; null becomes an empty string.
            Return Environment.ExpandEnvironmentVariables(If(value, String.Empty).Trim().Trim(""""c)).Trim()
        End Function

    End Class
End Namespace
