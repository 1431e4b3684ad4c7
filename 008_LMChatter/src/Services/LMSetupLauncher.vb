' Locates the external setup executable and runs it against the resolved model INI path.
' EnsureConfiguration blocks while the tool creates a missing file in initialize mode, then
' verifies the result. OpenAsync runs the tool interactively and awaits its exit on a pool thread.
' Both go through FindSetupExecutable and CreateSetupStartInfo, which resolve the INI path the
' same way as the rest of the program.
Imports System.IO

Namespace Services
    ''' <summary>
    ''' Öffnet LMSetup.exe als externe Komponente zur Pflege der gemeinsamen
    ''' Modellkonfiguration LMASPI.INI.
    ''' </summary>
    Public NotInheritable Class LMSetupLauncher
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Returns the same path that EnsureConfiguration and CreateSetupStartInfo resolve when no
        ''' explicit path is passed.
        ''' </summary>
        Public Shared Function GetCommonConfigurationPath() As String
            Return SuiteStorageService.GetModelConfigurationPath()
        End Function

        ''' <summary>
        ''' Erzeugt die maßgebliche LMASPI.INI über LMSetup --initialize,
        ''' falls sie am aufgelösten Zielpfad noch nicht existiert.
        ''' </summary>
        Public Shared Function EnsureConfiguration(Optional requestedConfigurationPath As String = Nothing) As String
            ' Returns at once when the file already exists. Otherwise the tool must exit with code
            ' 0 and also leave the file behind. Either failure throws, so callers get a path only
            ' when the file is present.
            Dim configurationPath = ModelConfigurationPathResolver.GetConfigurationPath(requestedConfigurationPath)
            If File.Exists(configurationPath) Then Return configurationPath

            Using setupProcess = StartSetupProcess(FindSetupExecutable(), configurationPath, initializeOnly:=True)
                setupProcess.WaitForExit()
                If setupProcess.ExitCode <> 0 Then
                    Throw New InvalidOperationException($"LMSetup.exe konnte LMASPI.INI nicht erzeugen (Exitcode {setupProcess.ExitCode}).")
                End If
            End Using

            If Not File.Exists(configurationPath) Then
                Throw New FileNotFoundException("LMSetup.exe wurde ausgeführt, aber LMASPI.INI wurde nicht erzeugt.", configurationPath)
            End If

            Return configurationPath
        End Function

        Public Shared Function FindSetupExecutable() As String
            Dim baseDirectory = Path.GetDirectoryName(GetType(LMSetupLauncher).Assembly.Location)
            ' Searched in this order: next to this assembly, then the Release and the Debug build
            ' output of a sibling project four directories up, then a fixed folder under Program
            ' Files (x86). The first existing file wins, and the error names only the first
            ' location.
            Dim candidates = New String() {
                Path.Combine(baseDirectory, "LMSetup.exe"),
                Path.GetFullPath(Path.Combine(baseDirectory, "..", "..", "..", "..", "LMConfig", "LMSetup", "bin", "Release", "LMSetup.exe")),
                Path.GetFullPath(Path.Combine(baseDirectory, "..", "..", "..", "..", "LMConfig", "LMSetup", "bin", "Debug", "LMSetup.exe")),
                Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86), "WELDENOR Software Gmbh", "WELDENOR Komponenten", "LMSetup.exe")
            }
            Dim setupPath = candidates.FirstOrDefault(Function(candidate) File.Exists(candidate))
            If String.IsNullOrWhiteSpace(setupPath) Then
                Throw New FileNotFoundException("LMSetup.exe wurde nicht gefunden. Die Datei muss neben LMChatter.exe liegen.", Path.Combine(baseDirectory, "LMSetup.exe"))
            End If
            Return setupPath
        End Function

        Public Shared Function CreateSetupStartInfo(setupPath As String, configurationPath As String, initializeOnly As Boolean) As ProcessStartInfo
            Dim effectiveConfigurationPath = ModelConfigurationPathResolver.GetConfigurationPath(configurationPath)
            ' The INI path is resolved again, so Nothing falls back to the default location. It is
            ' wrapped in quotes so paths with spaces stay one argument.
            Return New ProcessStartInfo(setupPath) With {
                .Arguments = """" & effectiveConfigurationPath & """" & If(initializeOnly, " --initialize", String.Empty),
                .UseShellExecute = True,
                .WorkingDirectory = Path.GetDirectoryName(setupPath)
            }
        End Function

        Private Shared Function StartSetupProcess(setupPath As String, configurationPath As String, initializeOnly As Boolean) As Process
            ' Process.Start returns Nothing when no new process was started; that case is turned
            ' into an exception here.
            Dim setupProcess = Process.Start(CreateSetupStartInfo(setupPath, configurationPath, initializeOnly))
            If setupProcess Is Nothing Then Throw New InvalidOperationException("LMSetup.exe konnte nicht gestartet werden.")
            Return setupProcess
        End Function

        Public Shared Async Function OpenAsync(Optional configurationPath As String = Nothing) As Task(Of Integer)
            Dim setupPath = FindSetupExecutable()
            Using setupProcess = StartSetupProcess(setupPath, configurationPath, initializeOnly:=False)
                ' Waiting on a pool thread keeps the caller free while the user works in the tool.
                ' The exit code is read before the Using block disposes the process.
                Await Task.Run(Sub() setupProcess.WaitForExit())
                Return setupProcess.ExitCode
            End Using
        End Function
    End Class
End Namespace
