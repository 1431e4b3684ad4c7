' Loads, validates and writes the shared INI model file, and keeps a model catalog file beside the
' executable. PrepareForStartup drives startup: an existing file is loaded, catalog profiles it
' lacks are imported disabled, and the file is saved only if any were added. A missing file is
' created only for an explicit path after confirmation, from the catalog with every profile
' disabled, through a temporary file. EnsureModelCatalog normalizes an existing catalog, copies
' the legacy-named one, or writes the embedded template. ParseIni and ReadModel read the file,
' applying defaults, range checks and legacy upgrades; BuildConfigurationContent and
' AppendModelSettings write its mirror image.
Imports System.IO
Imports System.Reflection
Imports System.Globalization
Imports System.Text
Imports System.Web.Script.Serialization
Imports LMSetup.Models

Namespace Services
    Public NotInheritable Class ConfigurationService
        ''' <summary>
        ''' The catalog file is looked up in the executable's directory; the alternate name below is
        ''' only read and copied from, never written.
        ''' </summary>
        Private Const ModelCatalogFileName As String = "LMModels.cfg"
        Private Const LegacyModelCatalogFileName As String = "LMModells.cfg"
        Private ReadOnly _configurationPath As String
        ''' <summary>
        ''' True only when the path text equals LMASPI.INI inside the suite storage directory,
        ''' compared case-insensitively without further normalization. It triggers
        ''' SuiteStorageService.EnsureDirectory before a new file is created.
        ''' </summary>
        Private ReadOnly _usesCommonConfigurationPath As Boolean
        ''' <summary>
        ''' Set only by the constructor that takes a path; PrepareForStartup creates a missing file
        ''' only when this is True.
        ''' </summary>
        Private ReadOnly _hasExplicitConfigurationPath As Boolean

        ''' <summary>
        ''' Uses the suite's common path. No path was passed explicitly, so PrepareForStartup throws
        ''' instead of creating the file when it is missing.
        ''' </summary>
        Public Sub New()
            _configurationPath = GetCommonConfigurationPath()
            _usesCommonConfigurationPath = IsLocalConfigurationPath(_configurationPath)
        End Sub

        ''' <summary>
        ''' Blank arguments are rejected before resolution. The resolved path marks the instance as
        ''' explicit, and only explicit instances may create a missing file.
        ''' </summary>
        Public Sub New(configurationPath As String)
            If String.IsNullOrWhiteSpace(configurationPath) Then
                Throw New ArgumentException("Der angegebene INI-Pfad ist leer.", NameOf(configurationPath))
            End If

            _configurationPath = ResolveConfigurationPath(configurationPath)
            _hasExplicitConfigurationPath = True
            _usesCommonConfigurationPath = IsLocalConfigurationPath(_configurationPath)
        End Sub

        Public ReadOnly Property ConfigurationPath As String
            Get
                Return _configurationPath
            End Get
        End Property

        Public Shared Function GetCommonConfigurationPath() As String
            Return SuiteStorageService.GetModelConfigurationPath()
        End Function

        Private Shared Function IsLocalConfigurationPath(configurationPath As String) As Boolean
            Return String.Equals(configurationPath, Path.Combine(SuiteStorageService.GetDirectoryPath(), "LMASPI.INI"), StringComparison.OrdinalIgnoreCase)
        End Function

        Public Shared Function ResolveConfigurationPath(pathArgument As String) As String
            ' Keep the command-line argument independent of its own current directory.
            Return ModelConfigurationPathResolver.ResolveExplicitPath(pathArgument)
        End Function

        ''' <summary>
        ''' Uses the directory of the executing assembly. When Location is empty, as for an assembly
        ''' loaded from bytes, the AppDomain base directory is used instead.
        ''' </summary>
        Public Shared Function GetModelCatalogPath() As String
            Dim assemblyLocation = Assembly.GetExecutingAssembly().Location
            Dim executionDirectory = If(String.IsNullOrWhiteSpace(assemblyLocation),
                AppDomain.CurrentDomain.BaseDirectory,
                Path.GetDirectoryName(Path.GetFullPath(assemblyLocation)))

            Return Path.Combine(executionDirectory, ModelCatalogFileName)
        End Function

        ''' <summary>
        ''' Loads only to prove that the file exists and parses; the configuration is discarded, and
        ''' any read or format error propagates to the caller.
        ''' </summary>
        Public Function EnsureCommonConfiguration() As String
            Load(_configurationPath)
            Return _configurationPath
        End Function

        ''' <summary>
        ''' Prepares the exclusive local model file and creates it only after
        ''' explicit confirmation. Reuse of an already selected file never
        ''' requires confirmation; the missing-file flow never enumerates or
        ''' auto-discovers alternatives.
        ''' </summary>
        Public Function PrepareForStartup(confirmCreation As Func(Of String, Boolean)) As Boolean
            ' Existing-file branch. A path that names a directory throws from
            ' ConfigurationFileExists and never reaches Load.
            If ConfigurationFileExists() Then
                ' Catalog profiles missing from the file are imported at start, disabled.
                Dim configuration = Load(_configurationPath)
                ' Save runs only when at least one profile was imported, so an up-to-date file is
                ' not rewritten on every start.
                If ImportMissingCatalogModels(configuration, LoadAvailableModelCatalog()) > 0 Then Save(configuration, _configurationPath)
                Return True
            End If

            ' Without an explicit path a missing file is an error; the default location is never
            ' created implicitly.
            If Not _hasExplicitConfigurationPath Then
                Throw New FileNotFoundException(
                    "Die Modelldatei existiert noch nicht: " & _configurationPath & Environment.NewLine &
                    "Zum Anlegen den gewünschten INI-Pfad ausdrücklich an LMSetup.exe übergeben.",
                    _configurationPath)
            End If

            If confirmCreation Is Nothing Then
                Throw New ArgumentNullException(NameOf(confirmCreation))
            End If

            ' A declined confirmation returns False without touching the disk.
            If Not confirmCreation(_configurationPath) Then Return False
            CreateMissingConfiguration()
            Return True
        End Function

        ''' <summary>
        ''' Uses GetAttributes as the existence test. A missing file or missing folder returns
        ''' False, a directory at the path raises IOException, and other failures such as denied
        ''' access propagate.
        ''' </summary>
        Private Function ConfigurationFileExists() As Boolean
            Try
                If (File.GetAttributes(_configurationPath) And FileAttributes.Directory) <> 0 Then
                    Throw New IOException("Der INI-Pfad bezeichnet ein Verzeichnis: " & _configurationPath)
                End If
                Return True
            Catch ex As FileNotFoundException
                Return False
            Catch ex As DirectoryNotFoundException
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Builds the new file in memory from the catalog, disables every profile and clears the
        ''' defaults, then publishes the file through a temporary file in the same folder.
        ''' </summary>
        Private Sub CreateMissingConfiguration()
            Dim configuration As New ApplicationConfiguration With {.SourcePath = _configurationPath}
            configuration.Models.AddRange(LoadAvailableModelCatalog())
            ApplyInitialActivationPolicy(configuration)

            ' Validate and serialize the complete model file before any file is published.
            Dim content = BuildConfigurationContent(configuration)
            ' Suite storage setup runs only for the common path; the generic CreateDirectory below
            ' covers any other folder.
            If _usesCommonConfigurationPath Then SuiteStorageService.EnsureDirectory()

            Dim directoryPath = Path.GetDirectoryName(_configurationPath)
            If Not String.IsNullOrWhiteSpace(directoryPath) Then
                Directory.CreateDirectory(directoryPath)
            End If

            ' Publishing through File.Move is atomic within the local volume and
            ' avoids leaving a partially written model file after capacity loss
            ' or process loss. FileMode.CreateNew also rejects a race where
            ' another process creates the target concurrently.
            Dim temporaryPath = _configurationPath & ".creating-" & Guid.NewGuid().ToString("N") & ".tmp"
            Try
                ' CreateNew fails if the random temporary name already exists, and FileShare.None
                ' keeps other readers off the half-written file.
                Using stream As New FileStream(
                        temporaryPath,
                        FileMode.CreateNew,
                        FileAccess.Write,
                        FileShare.None)
                    ' UTF-8 without a byte order mark, matching what Save writes.
                    Dim payload = New UTF8Encoding(False).GetBytes(content)
                    stream.Write(payload, 0, payload.Length)
                    ' Flush(True) also flushes operating-system buffers, so the content is on disk
                    ' before the rename makes it visible.
                    stream.Flush(True)
                End Using
                ' File.Move fails when the target already exists, so a file created concurrently
                ' elsewhere is left untouched and the error reaches the caller.
                File.Move(temporaryPath, _configurationPath)
            Finally
                ' After a successful move the temporary file no longer exists; after a failure it
                ' is removed here. Cleanup errors are swallowed so they cannot replace the
                ' original exception.
                Try
                    If File.Exists(temporaryPath) Then File.Delete(temporaryPath)
                Catch ex As IOException
                    ' The primary file creation error is authoritative.
                Catch ex As UnauthorizedAccessException
                    ' The primary file creation error is authoritative.
                End Try
            End Try
        End Sub

        ''' <summary>
        ''' Returns a usable catalog path or Nothing. An existing catalog is normalized in place and
        ''' returned; otherwise the legacy-named file is copied and normalized; otherwise the
        ''' embedded template is written through a temporary file. Nothing means the folder could
        ''' not be written, and the caller then falls back to the embedded template.
        ''' </summary>
        Private Function EnsureModelCatalog() As String
            Dim target = GetModelCatalogPath()
            If File.Exists(target) Then
                Try
                    ' Access and I/O failures while normalizing are ignored, and the existing file
                    ' is still returned as it is.
                    NormalizeModelCatalogFile(target)
                Catch ex As UnauthorizedAccessException
                Catch ex As System.Security.SecurityException
                Catch ex As IOException
                End Try
                Return target
            End If

            ' The legacy file is looked for in the same folder as the target name.
            Dim legacyPath = Path.Combine(Path.GetDirectoryName(target), LegacyModelCatalogFileName)
            If File.Exists(legacyPath) Then
                Try
                    ' overwrite:=False keeps a target that appeared in the meantime; that
                    ' collision surfaces as IOException and is handled below.
                    File.Copy(legacyPath, target, overwrite:=False)
                    NormalizeModelCatalogFile(target)
                    Return target
                Catch ex As UnauthorizedAccessException
                    ' Without write access the legacy file is read directly.
                    Return legacyPath
                Catch ex As System.Security.SecurityException
                    Return legacyPath
                Catch ex As IOException
                    ' Another process may have created the target between the checks. If so it is
                    ' used; otherwise the legacy file is.
                    If File.Exists(target) Then Return target
                    Return legacyPath
                End Try
            End If

            ' Neither file exists, so the embedded template becomes the catalog.
            Dim modelCatalog = LoadEmbeddedModelCatalog()
            Dim temporaryTarget = target & ".tmp-" & Guid.NewGuid().ToString("N")
            Try
                ' The catalog is written under a unique temporary name first, so the catalog name
                ' never holds a partial file.
                SaveModelCatalog(modelCatalog, temporaryTarget)
                File.Move(temporaryTarget, target)
                Return target
            Catch ex As UnauthorizedAccessException
                Return Nothing
            Catch ex As System.Security.SecurityException
                Return Nothing
            Catch ex As IOException
                ' A concurrent creator may have won the rename; its file is used.
                If File.Exists(target) Then Return target
                Return Nothing
            Finally
                Try
                    ' Cleanup runs after success or failure, and any error here is ignored.
                    If File.Exists(temporaryTarget) Then File.Delete(temporaryTarget)
                Catch ex As Exception
                End Try
            End Try
        End Function

        ''' <summary>
        ''' Prefers the catalog file and tops it up in memory with the standard profiles it lacks,
        ''' which covers catalogs that could not be appended to. Falls back to the embedded template
        ''' only when EnsureModelCatalog returned Nothing.
        ''' </summary>
        Private Function LoadAvailableModelCatalog() As List(Of ModelConfiguration)
            Dim catalogPath = EnsureModelCatalog()
            If Not String.IsNullOrWhiteSpace(catalogPath) Then
                Dim catalog = LoadModelCatalog(catalogPath)
                catalog.AddRange(GetMissingStandardCatalogModels(catalog))
                Return catalog
            End If

            ' Use the embedded template only if the application folder
            ' is not writable.
            Return LoadEmbeddedModelCatalog()
        End Function

        ''' <summary>
        ''' Takes the first manifest resource whose name ends in "LMASPI.default.ini" and reads it
        ''' with BOM detection. CRLF and lone CR are converted to LF before splitting, so every
        ''' line-ending style yields the same lines.
        ''' </summary>
        Private Shared Function LoadEmbeddedModelCatalog() As List(Of ModelConfiguration)
            Dim resourceName = Assembly.GetExecutingAssembly().GetManifestResourceNames().FirstOrDefault(Function(name) name.EndsWith("LMASPI.default.ini", StringComparison.OrdinalIgnoreCase))
            If String.IsNullOrWhiteSpace(resourceName) Then Throw New InvalidOperationException("Die eingebettete Standard-Modellliste wurde nicht gefunden.")
            Using resourceStream = Assembly.GetExecutingAssembly().GetManifestResourceStream(resourceName)
                If resourceStream Is Nothing Then Throw New InvalidOperationException("Die eingebettete Standard-Modellliste konnte nicht geöffnet werden.")
                Using reader As New StreamReader(resourceStream, Encoding.UTF8, detectEncodingFromByteOrderMarks:=True)
                    Dim content = reader.ReadToEnd().Replace(vbCrLf, vbLf).Replace(vbCr, vbLf)
                    Return LoadModelCatalogLines(content.Split({vbLf}, StringSplitOptions.None), "eingebetteter Standardkatalog")
                End Using
            End Using
        End Function

        ''' <summary>
        ''' Rewrites the catalog when it contains [General], [Agent] or [IXDELIX] sections, or
        ''' section names with the old local prefixes. The rewrite keeps only model profiles,
        ''' because LoadModelCatalog reads only [Model:...] sections, and it stores their normalized
        ''' section names. Standard profiles are appended afterwards in either case.
        ''' </summary>
        Private Shared Sub NormalizeModelCatalogFile(path As String)
            Dim source = File.ReadAllText(path, Encoding.UTF8)
            Dim catalog = LoadModelCatalog(path)
            Dim containsForeignMetadata = source.IndexOf("[General]", StringComparison.OrdinalIgnoreCase) >= 0 _
                OrElse source.IndexOf("[Agent]", StringComparison.OrdinalIgnoreCase) >= 0 _
                OrElse source.IndexOf("[IXDELIX]", StringComparison.OrdinalIgnoreCase) >= 0
            Dim containsOldModelNames = source.IndexOf("[Model:LM Studio", StringComparison.OrdinalIgnoreCase) >= 0 _
                OrElse source.IndexOf("[Model:LM-Studio", StringComparison.OrdinalIgnoreCase) >= 0
            If containsForeignMetadata OrElse containsOldModelNames Then
                SaveModelCatalog(catalog, path)
            End If
            AppendMissingStandardCatalogModels(path)
        End Sub

        ''' <summary>
        ''' Selects from the embedded template only the profile with model id "gpt-6-astra" and the
        ''' transcription profiles, then drops those whose section name already appears among the
        ''' given models, compared case-insensitively. Example: a catalog that already holds a
        ''' section with the same name as a template transcription profile gets nothing added for
        ''' it.
        ''' </summary>
        Private Shared Function GetMissingStandardCatalogModels(models As IEnumerable(Of ModelConfiguration)) As List(Of ModelConfiguration)
            Dim existingSections = New HashSet(Of String)(models.Select(Function(model) model.SectionName), StringComparer.OrdinalIgnoreCase)

            Return LoadEmbeddedModelCatalog().
                Where(Function(model) model.Model.Equals("gpt-6-astra", StringComparison.OrdinalIgnoreCase) OrElse model.IsTranscription).
                Where(Function(model) Not existingSections.Contains(model.SectionName)).
                ToList()
        End Function

        ''' <summary>
        ''' Appends newly introduced standard profiles to an existing writable
        ''' model file without rewriting or normalizing the rest of that file.
        ''' </summary>
        Private Shared Sub AppendMissingStandardCatalogModels(path As String)
            ' The stream stays open from the read to the append, so the file cannot be replaced
            ' between the two; other processes may still read it meanwhile.
            Dim source As String
            ' The detected encoding is reused for the appended text, so the file keeps a single
            ' encoding.
            Dim detectedEncoding As Encoding

            Using stream As New FileStream(path, FileMode.Open, FileAccess.ReadWrite, FileShare.Read)
                ' leaveOpen:=True keeps the FileStream usable for the append after the reader is
                ' disposed.
                Using reader As New StreamReader(stream, Encoding.UTF8, detectEncodingFromByteOrderMarks:=True, bufferSize:=4096, leaveOpen:=True)
                    source = reader.ReadToEnd()
                    detectedEncoding = reader.CurrentEncoding
                End Using

                ' Parses the same text that was just read, so the check reflects the file's
                ' current content.
                Dim missingModels = GetMissingStandardCatalogModels(
                    LoadModelCatalogLines(source.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Split(ControlChars.Lf), path))
                ' When nothing is missing, the file is left byte-for-byte unchanged.
                If missingModels.Count = 0 Then Return

                Dim builder As New StringBuilder()
                builder.AppendLine()
                builder.AppendLine("; Neue Standardprofile aus der eingebetteten LMSetup-Vorlage")
                For Each missingModel In missingModels
                    ' Appended profiles are disabled and written without secrets.
                    missingModel.Enabled = False
                    AppendModelSettings(builder, missingModel, includeSecrets:=False)
                Next

                ' The reader may have buffered any amount of the stream, so the position is moved
                ' to the end explicitly before writing.
                stream.Seek(0, SeekOrigin.End)
                ' A StreamWriter created on a stream positioned past 0 emits no byte order mark,
                ' so no BOM lands in the middle of the file.
                Using writer As New StreamWriter(stream, detectedEncoding, bufferSize:=4096, leaveOpen:=True)
                    writer.Write(builder.ToString())
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' A missing or blank path throws FileNotFoundException; parsing errors come from
        ''' LoadModelCatalogLines.
        ''' </summary>
        Private Shared Function LoadModelCatalog(path As String) As List(Of ModelConfiguration)
            If String.IsNullOrWhiteSpace(path) OrElse Not File.Exists(path) Then
                Throw New FileNotFoundException("Der Modellkatalog wurde nicht gefunden.", path)
            End If

            ' ReadAllLines honours a BOM if present and otherwise decodes UTF-8.
            Return LoadModelCatalogLines(File.ReadAllLines(path, Encoding.UTF8), path)
        End Function

        ''' <summary>
        ''' Collects [Model:...] header names from the raw text before parsing, because ParseIni
        ''' merges repeated sections and would hide duplicates. The catalog needs at least one
        ''' header, no header twice (case-insensitive), at least one readable profile, and no two
        ''' profiles sharing a section name after ReadModel's normalization. Example: a section with
        ''' an old local prefix and suffix " X" next to [Model:Local X] both become "Local X" and
        ''' are rejected. Header names with no parsed section are skipped.
        ''' </summary>
        Private Shared Function LoadModelCatalogLines(lines As IEnumerable(Of String), sourceDescription As String) As List(Of ModelConfiguration)
            Dim sourceLines = If(lines, Enumerable.Empty(Of String)()).ToArray()
            ' Example: the line "  [Model: Foo ]  " trims to "[Model: Foo ]" and yields the name
            ' "Foo".
            Dim catalogModelNames = sourceLines.Select(Function(line) line.Trim()).
                Where(Function(line) line.StartsWith("[Model:", StringComparison.OrdinalIgnoreCase) AndAlso line.EndsWith("]", StringComparison.Ordinal)).
                Select(Function(line) line.Substring("[Model:".Length, line.Length - "[Model:".Length - 1).Trim()).
                ToList()
            If catalogModelNames.Count = 0 Then Throw New InvalidDataException("LMModels.cfg enthält keine [Model:...] Profile: " & sourceDescription)
            Dim duplicateCatalogModel = catalogModelNames.GroupBy(Function(name) name, StringComparer.OrdinalIgnoreCase).FirstOrDefault(Function(group) group.Count() > 1)
            If duplicateCatalogModel IsNot Nothing Then Throw New InvalidDataException("Der Modellkatalog enthält das Profil mehrfach: " & duplicateCatalogModel.Key)

            Dim sections = ParseIni(sourceLines)
            Dim catalogModels As New List(Of ModelConfiguration)()
            ' Profiles are built in header order, so the catalog list follows the file.
            For Each catalogModelName In catalogModelNames
                Dim values As Dictionary(Of String, String) = Nothing
                If sections.TryGetValue("Model:" & catalogModelName, values) Then
                    catalogModels.Add(ReadModel(catalogModelName, values))
                End If
            Next
            If catalogModels.Count = 0 Then Throw New InvalidDataException("LMModels.cfg enthält keine lesbaren Modellprofile.")
            Dim duplicateLocalLabel = catalogModels.GroupBy(Function(model) model.SectionName, StringComparer.OrdinalIgnoreCase).FirstOrDefault(Function(group) group.Count() > 1)
            If duplicateLocalLabel IsNot Nothing Then Throw New InvalidDataException("Der Modellkatalog enthält ein altes und neues Profil mit derselben lokalen Bezeichnung: " & duplicateLocalLabel.Key)
            Return catalogModels
        End Function

        ''' <summary>
        ''' Adds each catalog profile whose section name matches neither an existing SectionName nor
        ''' any PreviousSectionNames entry, case-insensitively, and returns how many were added. The
        ''' catalog objects themselves are disabled and added, not copies.
        ''' </summary>
        Private Shared Function ImportMissingCatalogModels(configuration As ApplicationConfiguration, catalogModels As IEnumerable(Of ModelConfiguration)) As Integer
            If configuration Is Nothing Then Throw New ArgumentNullException(NameOf(configuration))

            Dim importedCount = 0
            For Each catalogModel In If(catalogModels, Enumerable.Empty(Of ModelConfiguration)())
                ' Existing user profiles win over template entries. The starter
                ' template remains separate and unactivated because importing a
                ' catalog row never grants an explicit user consent.
                If Not configuration.Models.Any(Function(existing) existing.SectionName.Equals(catalogModel.SectionName, StringComparison.OrdinalIgnoreCase) OrElse
                    existing.PreviousSectionNames.Contains(catalogModel.SectionName, StringComparer.OrdinalIgnoreCase)) Then
                    catalogModel.Enabled = False
                    configuration.Models.Add(catalogModel)
                    importedCount += 1
                End If
            Next
            Return importedCount
        End Function

        ''' <summary>
        ''' Enforces the product rule for a newly bootstrapped file: an embedded
        ''' template remains available for later selection but is never runnable
        ''' until a user explicitly enables it. Defaults are cleared so startup
        ''' can offer the first manual activation when no runnable profile exists.
        ''' </summary>
        Friend Shared Sub ApplyInitialActivationPolicy(configuration As ApplicationConfiguration)
            If configuration Is Nothing Then Throw New ArgumentNullException(NameOf(configuration))
            ' An empty template is rejected here, before any file is written.
            If configuration.Models Is Nothing OrElse configuration.Models.Count = 0 Then
                Throw New InvalidDataException("Die LMASPI-Vorlage enthält keine Modellprofile.")
            End If

            For Each model In configuration.Models
                model.Enabled = False
            Next
            configuration.General.DefaultModel = String.Empty
            configuration.Agent.DefaultModel = String.Empty
        End Sub

        ''' <summary>
        ''' Parses the whole file, then fills the three fixed sections and builds one profile per
        ''' [Model:...] section; section names are looked up case-insensitively. A missing [General]
        ''' keeps the class defaults, and a missing [Agent] makes the agent default follow the
        ''' general default. At least one profile must load.
        ''' </summary>
        Public Function Load(path As String) As ApplicationConfiguration
            If String.IsNullOrWhiteSpace(path) Then
                Throw New ArgumentException("Kein Konfigurationspfad angegeben.", NameOf(path))
            End If

            ' The path is used as given, so a relative path resolves against the current directory
            ' here, while SourcePath stores the full form.
            Dim sections = ParseIni(File.ReadAllLines(path, Encoding.UTF8))
            Dim configuration As New ApplicationConfiguration With {.SourcePath = IO.Path.GetFullPath(path)}

            Dim general As Dictionary(Of String, String) = Nothing
            If sections.TryGetValue("General", general) Then
                ' Stored defaults are normalized like labels, so an old local prefix in
                ' DefaultModel maps to its Local form before any profile is read.
                configuration.General.DefaultModel = NormalizeLocalModelLabel(GetValue(general, "DefaultModel", String.Empty))
                configuration.General.SendOnEnter = GetBoolean(general, "SendOnEnter", True)
                configuration.General.ShowWelcomeMessage = GetBoolean(general, "ShowWelcomeMessage", True)
                configuration.General.WelcomeMessage = Unescape(GetValue(general, "WelcomeMessage", configuration.General.WelcomeMessage))
            End If

            Dim agent As Dictionary(Of String, String) = Nothing
            If sections.TryGetValue("Agent", agent) Then
                configuration.Agent.DefaultModel = NormalizeLocalModelLabel(GetValue(agent, "DefaultModel", configuration.General.DefaultModel))
                configuration.Agent.ProjectsRoot = GetValue(agent, "ProjectsRoot", "Projects")
            Else
                configuration.Agent.DefaultModel = configuration.General.DefaultModel
            End If

            Dim ixdelixValues As Dictionary(Of String, String) = Nothing
            If sections.TryGetValue("IXDELIX", ixdelixValues) Then
                configuration.Ixdelix.InitPath = GetValue(ixdelixValues, "InitPath", String.Empty)
                configuration.Ixdelix.LoginName = GetValue(ixdelixValues, "LoginName", "INTERNAL")
                configuration.Ixdelix.Password = GetValue(ixdelixValues, "Password", String.Empty)
                configuration.Ixdelix.SetDialogLogin = GetBoolean(ixdelixValues, "SetDialogLogin", True)
            End If

            ' Raw section names after "Model:", used to detect collisions when ReadModel
            ' normalizes a name.
            Dim modelSectionNames = New HashSet(Of String)(
                sections.Keys.Where(Function(name) name.StartsWith("Model:", StringComparison.OrdinalIgnoreCase)).Select(Function(name) name.Substring("Model:".Length).Trim()),
                StringComparer.OrdinalIgnoreCase)
            Dim loadedSectionNames = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

            For Each item In sections
                If item.Key.StartsWith("Model:", StringComparison.OrdinalIgnoreCase) Then
                    Dim sectionName = item.Key.Substring("Model:".Length).Trim()
                    ' ReadModel may rename the section, for example from an old local prefix to
                    ' "Local".
                    Dim model = ReadModel(sectionName, item.Value)
                    ' A normalized name is dropped in favour of the raw one when it would collide
                    ' with another raw section or with a profile already loaded. Example: a
                    ' section with an old prefix and suffix " X" exists next to "Local X"; it
                    ' normalizes to "Local X", which is taken, so it keeps its raw name.
                    If Not model.SectionName.Equals(sectionName, StringComparison.OrdinalIgnoreCase) _
                        AndAlso (modelSectionNames.Contains(model.SectionName) OrElse loadedSectionNames.Contains(model.SectionName)) Then
                        model.SectionName = sectionName
                    End If
                    loadedSectionNames.Add(model.SectionName)
                    configuration.Models.Add(model)
                    ' A default stored under the raw section name is redirected to the profile's
                    ' final name.
                    If general IsNot Nothing AndAlso String.Equals(GetValue(general, "DefaultModel", String.Empty), sectionName, StringComparison.OrdinalIgnoreCase) Then
                        configuration.General.DefaultModel = model.SectionName
                    End If

                    ' The [Agent] lookup repeats for each profile. Without that section the agent
                    ' default keeps tracking the general default, which may just have changed.
                    Dim agentValues As Dictionary(Of String, String) = Nothing
                    If sections.TryGetValue("Agent", agentValues) Then
                        If String.Equals(GetValue(agentValues, "DefaultModel", String.Empty), sectionName, StringComparison.OrdinalIgnoreCase) Then
                            configuration.Agent.DefaultModel = model.SectionName
                        End If
                    Else
                        configuration.Agent.DefaultModel = configuration.General.DefaultModel
                    End If
                End If
            Next

            ' Reached only when the file has no [Model:...] section at all, since every such
            ' section either loads or throws.
            If configuration.Models.Count = 0 Then
                Throw New InvalidDataException("Die Modelldatei enthält keine lesbaren [Model:...] Profile: " & path)
            End If

            Return configuration
        End Function

        ''' <summary>
        ''' Validates and serializes before touching the disk, prepares the folder, then overwrites
        ''' the file with one WriteAllText call as UTF-8 without BOM.
        ''' </summary>
        Public Sub Save(configuration As ApplicationConfiguration, path As String)
            If String.IsNullOrWhiteSpace(path) Then
                Throw New ArgumentException("Kein Konfigurationspfad angegeben.", NameOf(path))
            End If

            ' Serialize first so validation errors do not create or truncate a
            ' user's existing model file.
            Dim content = BuildConfigurationContent(configuration)

            Dim configurationPath = IO.Path.GetFullPath(path)
            Dim directoryPath = IO.Path.GetDirectoryName(configurationPath)
            ' The directory comparison is by text; only the suite storage folder gets
            ' EnsureDirectory.
            If String.Equals(directoryPath, SuiteStorageService.GetDirectoryPath(), StringComparison.OrdinalIgnoreCase) Then SuiteStorageService.EnsureDirectory()

            If Not String.IsNullOrWhiteSpace(directoryPath) Then
                Directory.CreateDirectory(directoryPath)
            End If

            File.WriteAllText(configurationPath, content, New UTF8Encoding(False))
            ' SourcePath is updated only after the write succeeded.
            configuration.SourcePath = configurationPath
        End Sub

        ''' <summary>
        ''' Profile names are compared after Trim and case-insensitively, matching how ParseIni
        ''' reads the section names back. Output order is General, Agent, IXDELIX, then models in list
        ''' order.
        ''' </summary>
        Private Shared Function BuildConfigurationContent(configuration As ApplicationConfiguration) As String
            ' Validation lives here so that Save and CreateMissingConfiguration both reject bad
            ' input before any file work.
            If configuration Is Nothing Then Throw New ArgumentNullException(NameOf(configuration))
            If configuration.Models Is Nothing OrElse configuration.Models.Count = 0 Then
                Throw New InvalidDataException("Mindestens ein Modellprofil ist erforderlich.")
            End If

            ' Profile names are also INI section names. Duplicate sections would
            ' let a later profile silently overwrite an earlier user's API key,
            ' endpoint and runtime settings while shortcuts still target the name.
            Dim duplicateProfileGroup = configuration.Models _
                .GroupBy(Function(model) model.SectionName.Trim(), StringComparer.OrdinalIgnoreCase) _
                .FirstOrDefault(Function(group) group.Count() > 1)
            ' Example: "Cloud " and "cloud" compare equal after Trim, so the save fails and
            ' reports that name.
            If duplicateProfileGroup IsNot Nothing Then
                Throw New InvalidDataException($"Der Profilname '{duplicateProfileGroup.Key}' ist mehrfach vorhanden.")
            End If

            ' The header lines start with ";" and are skipped by ParseIni when the file is read
            ' back.
            Dim builder As New StringBuilder()
            builder.AppendLine("; Gemeinsame WELDENOR-Konfiguration für LMChatter und LM-WORKER")
            builder.AppendLine("; Bearbeitet mit LMSetup.exe.")
            builder.AppendLine("; API-Schlüssel möglichst über ApiKeyEnvironment bereitstellen. WELDENOR KI Keys werden portabel und verschlüsselt gespeichert.")
            builder.AppendLine()
            builder.AppendLine("[General]")
            AppendSetting(builder, "DefaultModel", configuration.General.DefaultModel)
            AppendSetting(builder, "SendOnEnter", configuration.General.SendOnEnter)
            AppendSetting(builder, "ShowWelcomeMessage", configuration.General.ShowWelcomeMessage)
            AppendSetting(builder, "WelcomeMessage", Escape(configuration.General.WelcomeMessage))
            builder.AppendLine()
            builder.AppendLine("[Agent]")
            AppendSetting(builder, "DefaultModel", configuration.Agent.DefaultModel)
            AppendSetting(builder, "ProjectsRoot", configuration.Agent.ProjectsRoot)
            builder.AppendLine()
            builder.AppendLine("[IXDELIX]")
            AppendSetting(builder, "InitPath", configuration.Ixdelix.InitPath)
            AppendSetting(builder, "LoginName", configuration.Ixdelix.LoginName)
            AppendSetting(builder, "Password", configuration.Ixdelix.Password)
            AppendSetting(builder, "SetDialogLogin", configuration.Ixdelix.SetDialogLogin)

            ' In the user file, secrets and PreviousSectionNamesJson are included, unlike catalog
            ' output.
            For Each model In configuration.Models
                AppendModelSettings(builder, model, includeSecrets:=True)
            Next

            Return builder.ToString()
        End Function

        ''' <summary>
        ''' Writes a catalog with the same profile layout but without API keys, stored keys or
        ''' previous names. An empty list or a duplicate section name (case-insensitive) is rejected
        ''' before writing, and the file is overwritten directly.
        ''' </summary>
        Private Shared Sub SaveModelCatalog(models As IEnumerable(Of ModelConfiguration), path As String)
            Dim catalogModels = If(models, Enumerable.Empty(Of ModelConfiguration)()).ToList()
            If catalogModels.Count = 0 Then
                Throw New InvalidDataException("Der Modellkatalog muss mindestens ein Modellprofil enthalten.")
            End If

            Dim duplicateCatalogModel = catalogModels.GroupBy(Function(model) model.SectionName, StringComparer.OrdinalIgnoreCase).FirstOrDefault(Function(group) group.Count() > 1)
            If duplicateCatalogModel IsNot Nothing Then Throw New InvalidDataException("Der Modellkatalog enthält das Profil mehrfach: " & duplicateCatalogModel.Key)

            Dim builder As New StringBuilder()
            builder.AppendLine("; Modellkatalog für LMSetup.exe")
            builder.AppendLine("; Fehlende Profile werden beim Start von LMSetup in die jeweils geöffnete INI-Datei importiert.")
            builder.AppendLine("; Vorhandene Kundenprofile, Aktivierungen, Endpunkte und Schlüssel werden nicht überschrieben.")

            For Each model In catalogModels
                AppendModelSettings(builder, model, includeSecrets:=False)
            Next

            File.WriteAllText(IO.Path.GetFullPath(path), builder.ToString(), New UTF8Encoding(False))
        End Sub

        ''' <summary>
        ''' Writes one profile as a [Model:name] section with keys in a fixed order. Free text is
        ''' escaped so it stays on one line, list values are joined with "||", nullable numbers use
        ''' "null", and extra headers and body entries follow, sorted by key. With includeSecrets
        ''' False the ApiKey and WeldenorKiKey keys are written empty and PreviousSectionNamesJson
        ''' is left out.
        ''' </summary>
        Private Shared Sub AppendModelSettings(builder As StringBuilder, model As ModelConfiguration, includeSecrets As Boolean)
            builder.AppendLine()
            builder.AppendLine($"[Model:{model.SectionName.Trim()}]")
            ' Display names are normalized on write as well as on read, so stripped PDF suffixes
            ' do not come back.
            AppendSetting(builder, "DisplayName", NormalizeModelDisplayName(model.DisplayName))
            If includeSecrets AndAlso model.PreviousSectionNames.Count > 0 Then
                ' A JSON array of strings, which ReadModel reads back with JavaScriptSerializer.
                AppendSetting(builder, "PreviousSectionNamesJson", New JavaScriptSerializer().Serialize(model.PreviousSectionNames))
            End If
            AppendSetting(builder, "Enabled", model.Enabled)
            AppendSetting(builder, "Provider", model.Provider)
            AppendSetting(builder, "ModelType", model.ModelType)
            AppendSetting(builder, "Endpoint", model.Endpoint)
            AppendSetting(builder, "VoicesEndpoint", model.VoicesEndpoint)
            AppendSetting(builder, "Model", model.Model)
            AppendSetting(builder, "Language", model.Language)
            AppendSetting(builder, "ApiKey", If(includeSecrets, model.ApiKey, String.Empty))
            AppendSetting(builder, "ApiKeyEnvironment", model.ApiKeyEnvironment)
            ' WeldenorKiKeyService combines the three key fields into the single stored value.
            AppendSetting(builder, "WeldenorKiKey", If(includeSecrets, WeldenorKiKeyService.SerializeForStorage(model.WeldenorKiKey, model.WeldenorKiKeyUnavailable, model.WeldenorKiKeyProtectedValue), String.Empty))
            AppendSetting(builder, "AuthHeader", model.AuthHeader)
            AppendSetting(builder, "AuthScheme", model.AuthScheme)
            AppendSetting(builder, "SystemPrompt", Escape(model.SystemPrompt))
            AppendSetting(builder, "ReasoningSelectionEnabled", model.ReasoningSelectionEnabled)
            AppendSetting(builder, "ReasoningMode", model.ReasoningMode)
            AppendSetting(builder, "ReasoningParameterPath", model.ReasoningParameterPath)
            AppendSetting(builder, "ReasoningValues", String.Join("||", model.ReasoningValues.Select(Function(value) Escape(value))))
            AppendSetting(builder, "ReasoningDefault", model.ReasoningDefault)
            AppendSetting(builder, "ReasoningSystemPromptTemplate", Escape(model.ReasoningSystemPromptTemplate))
            AppendSetting(builder, "StreamingMode", model.StreamingMode)
            ' Written through FormatNullable, so a cleared value reloads as Nothing instead of the
            ' default.
            AppendSetting(builder, "Temperature", FormatNullable(model.Temperature))
            AppendSetting(builder, "TopP", FormatNullable(model.TopP))
            AppendSetting(builder, "TopK", FormatNullable(model.TopK))
            AppendSetting(builder, "FrequencyPenalty", FormatNullable(model.FrequencyPenalty))
            AppendSetting(builder, "PresencePenalty", FormatNullable(model.PresencePenalty))
            AppendSetting(builder, "MaxOutputTokens", model.MaxOutputTokens)
            AppendSetting(builder, "MaxTokensParameter", model.MaxTokensParameter)
            AppendSetting(builder, "ContextWindow", model.ContextWindow)
            ' "R" keeps enough digits for the text to parse back to the same Double.
            AppendSetting(builder, "ContextWarningPercent", model.ContextWarningPercent.ToString("R", CultureInfo.InvariantCulture))
            AppendSetting(builder, "TimeoutSeconds", model.TimeoutSeconds)
            AppendSetting(builder, "StopSequences", String.Join("||", model.StopSequences.Select(Function(value) Escape(value))))
            AppendSetting(builder, "ResponseTextPath", model.ResponseTextPath)
            ' Fallback paths are joined without escaping, unlike the stop sequences above.
            AppendSetting(builder, "ResponseTextFallbackPaths", String.Join("||", model.ResponseTextFallbackPaths))
            AppendSetting(builder, "UsagePromptTokensPath", model.UsagePromptTokensPath)
            AppendSetting(builder, "UsageCompletionTokensPath", model.UsageCompletionTokensPath)
            AppendSetting(builder, "SupportsFileInput", model.SupportsFileInput)
            AppendSetting(builder, "SupportsPdfInput", model.SupportsPdfInput)
            AppendSetting(builder, "FileInputNotes", Escape(model.FileInputNotes))
            AppendSetting(builder, "AttachmentMode", model.AttachmentMode)
            AppendSetting(builder, "MaxFileBytes", model.MaxFileBytes)
            AppendSetting(builder, "ResponseFilesPath", model.ResponseFilesPath)
            AppendSetting(builder, "ResponseFileNamePath", model.ResponseFileNamePath)
            AppendSetting(builder, "ResponseFileMimeTypePath", model.ResponseFileMimeTypePath)
            AppendSetting(builder, "ResponseFileDataPath", model.ResponseFileDataPath)
            AppendSetting(builder, "ResponseFileUrlPath", model.ResponseFileUrlPath)
            AppendSetting(builder, "SupportsWebSearch", model.SupportsWebSearch)
            AppendSetting(builder, "WebSearchMode", model.WebSearchMode)
            AppendSetting(builder, "WebSearchEndpoint", model.WebSearchEndpoint)
            AppendSetting(builder, "WebSearchTool", Escape(model.WebSearchTool))
            AppendSetting(builder, "WebSearchContextLength", model.WebSearchContextLength)

            ' Sorted so the file layout does not depend on dictionary order.
            For Each kvp In model.ExtraHeaders.OrderBy(Function(item) item.Key, StringComparer.OrdinalIgnoreCase)
                AppendSetting(builder, "Header." & kvp.Key, Escape(kvp.Value))
            Next

            For Each kvp In model.ExtraBody.OrderBy(Function(item) item.Key, StringComparer.OrdinalIgnoreCase)
                ' SerializeTypedValue chooses a text form that ParseTypedValue reads back on load.
                AppendSetting(builder, "Body." & kvp.Key, SerializeTypedValue(kvp.Value))
            Next
        End Sub

        ''' <summary>
        ''' Returns the common path only if a file exists there, otherwise Nothing; no other folder
        ''' is tried.
        ''' </summary>
        Public Shared Function FindConfigurationPath() As String
            ' LMSetup intentionally uses one model file for the whole suite.
            ' Never guess or search in further folders such as Projects. The
            ' configuration editor owns all later path selections explicitly.
            Dim commonPath = GetCommonConfigurationPath()
            If Not File.Exists(commonPath) Then Return Nothing
            Return commonPath
        End Function

        ''' <summary>
        ''' Builds one profile from a section's key/value map. Each absent key falls back to a
        ''' default, and Endpoint and Model must be non-blank. Then, in order: file capabilities,
        ''' response paths by kind (transcription first, then Gemini, then generic chat), stop
        ''' sequences, extra headers and body values, reasoning values and their legacy upgrade,
        ''' previous names, and finally the output-token parameter. The order matters because
        ''' classification and the reasoning upgrade read fields set earlier.
        ''' </summary>
        Private Shared Function ReadModel(sectionName As String, values As Dictionary(Of String, String)) As ModelConfiguration
            Dim weldenorKiKey = GetValue(values, "WeldenorKiKey", String.Empty)
            Dim weldenorKiKeyUnavailable = False
            Dim weldenorKiKeyProtectedValue = String.Empty
            ' Splits the stored key value into the runtime key, the unavailable flag and the
            ' protected value through ByRef outputs.
            Dim runtimeWeldenorKiKey = WeldenorKiKeyService.DeserializeFromStorage(weldenorKiKey, weldenorKiKeyUnavailable, weldenorKiKeyProtectedValue)

            ' DisplayName defaults to the raw section name. ModelType, when absent, becomes
            ' Transcription if the endpoint contains /audio/transcriptions and TextGeneration
            ' otherwise. GetInteger and GetDouble check numeric keys against their floors and
            ' ranges.
            Dim model As New ModelConfiguration With {
                .SectionName = NormalizeLocalSectionName(sectionName),
                .DisplayName = NormalizeModelDisplayName(NormalizeLocalModelLabel(GetValue(values, "DisplayName", sectionName))),
                .Enabled = GetBoolean(values, "Enabled", True),
                .Provider = GetValue(values, "Provider", "OpenAICompatible"),
                .ModelType = GetValue(values, "ModelType", If(GetValue(values, "Endpoint", String.Empty).IndexOf("/audio/transcriptions", StringComparison.OrdinalIgnoreCase) >= 0, "Transcription", "TextGeneration")),
                .Endpoint = GetValue(values, "Endpoint", String.Empty),
                .VoicesEndpoint = GetValue(values, "VoicesEndpoint", String.Empty),
                .Model = GetValue(values, "Model", String.Empty),
                .Language = GetValue(values, "Language", String.Empty),
                .ApiKey = GetValue(values, "ApiKey", String.Empty),
                .ApiKeyEnvironment = GetValue(values, "ApiKeyEnvironment", String.Empty),
                .WeldenorKiKey = runtimeWeldenorKiKey,
                .WeldenorKiKeyUnavailable = weldenorKiKeyUnavailable,
                .WeldenorKiKeyProtectedValue = weldenorKiKeyProtectedValue,
                .AuthHeader = GetValue(values, "AuthHeader", "Authorization"),
                .AuthScheme = GetValue(values, "AuthScheme", "Bearer"),
                .SystemPrompt = Unescape(GetValue(values, "SystemPrompt", String.Empty)),
                .ReasoningSelectionEnabled = GetBoolean(values, "ReasoningSelectionEnabled", False),
                .ReasoningMode = GetValue(values, "ReasoningMode", "Body"),
                .ReasoningParameterPath = GetValue(values, "ReasoningParameterPath", "reasoning_effort"),
                .ReasoningDefault = GetValue(values, "ReasoningDefault", String.Empty),
                .ReasoningSystemPromptTemplate = Unescape(GetValue(values, "ReasoningSystemPromptTemplate", "Reasoning: {value}.")),
                .StreamingMode = NormalizeStreamingMode(GetValue(values, "StreamingMode", "Auto")),
                .Temperature = GetNullableDouble(values, "Temperature", 0.7R),
                .TopP = GetNullableDouble(values, "TopP", Nothing),
                .TopK = GetNullableInteger(values, "TopK", Nothing),
                .FrequencyPenalty = GetNullableDouble(values, "FrequencyPenalty", Nothing),
                .PresencePenalty = GetNullableDouble(values, "PresencePenalty", Nothing),
                .MaxOutputTokens = GetInteger(values, "MaxOutputTokens", 1024, 0),
                .ContextWindow = GetInteger(values, "ContextWindow", 8192, 128),
                .ContextWarningPercent = GetDouble(values, "ContextWarningPercent", 0.85R, 0.1R, 1.0R),
                .TimeoutSeconds = GetInteger(values, "TimeoutSeconds", 120, 1),
                .MaxTokensParameter = GetValue(values, "MaxTokensParameter", "max_tokens"),
                .AttachmentMode = GetValue(values, "AttachmentMode", "Auto"),
                .MaxFileBytes = GetInteger(values, "MaxFileBytes", 20 * 1024 * 1024, 1),
                .ResponseFilesPath = GetValue(values, "ResponseFilesPath", String.Empty),
                .ResponseFileNamePath = GetValue(values, "ResponseFileNamePath", "filename"),
                .ResponseFileMimeTypePath = GetValue(values, "ResponseFileMimeTypePath", "mime_type"),
                .ResponseFileDataPath = GetValue(values, "ResponseFileDataPath", "data"),
                .ResponseFileUrlPath = GetValue(values, "ResponseFileUrlPath", "url"),
                .SupportsWebSearch = GetBoolean(values, "SupportsWebSearch", False),
                .WebSearchMode = GetValue(values, "WebSearchMode", "LMStudioIntegrations"),
                .WebSearchEndpoint = GetValue(values, "WebSearchEndpoint", String.Empty),
                .WebSearchTool = Unescape(GetValue(values, "WebSearchTool", "mcp/web-search")),
                .WebSearchContextLength = GetInteger(values, "WebSearchContextLength", 16384, 128)
            }

            ' Checked after the initializer, so "Endpoint=" with an empty value fails here just
            ' like a missing key.
            If String.IsNullOrWhiteSpace(model.Endpoint) Then
                Throw New InvalidDataException($"Im Profil [Model:{sectionName}] fehlt Endpoint.")
            End If

            If String.IsNullOrWhiteSpace(model.Model) Then
                Throw New InvalidDataException($"Im Profil [Model:{sectionName}] fehlt Model.")
            End If

            ' Uses the model id, endpoint and Gemini classification set above to choose defaults
            ' for the capability keys the file omits.
            ApplyLegacyFileCapabilityDefaults(model, values)

            ' Transcription is tested before Gemini, so a transcription profile whose descriptor
            ' mentions Gemini still gets transcription paths, with "result.text" and "transcript"
            ' as default fallbacks.
            If model.IsTranscription Then
                model.ResponseTextPath = GetValue(values, "ResponseTextPath", "text")
                ReadFallbackPaths(values, model, "result.text||transcript")
                model.UsagePromptTokensPath = GetValue(values, "UsagePromptTokensPath", "usage.prompt_tokens")
                model.UsageCompletionTokensPath = GetValue(values, "UsageCompletionTokensPath", "usage.completion_tokens")
            ElseIf model.IsGemini Then
                ' Each Gemini file-path default applies only when the key is absent; a key that is
                ' present but empty keeps its empty value.
                If Not values.ContainsKey("ResponseFilesPath") Then
                    model.ResponseFilesPath = "candidates[0].content.parts"
                End If
                If Not values.ContainsKey("ResponseFileNamePath") Then
                    model.ResponseFileNamePath = String.Empty
                End If
                If Not values.ContainsKey("ResponseFileMimeTypePath") Then
                    model.ResponseFileMimeTypePath = "inlineData.mimeType"
                End If
                If Not values.ContainsKey("ResponseFileDataPath") Then
                    model.ResponseFileDataPath = "inlineData.data"
                End If
                If Not values.ContainsKey("ResponseFileUrlPath") Then
                    model.ResponseFileUrlPath = String.Empty
                End If
                model.ResponseTextPath = GetValue(values, "ResponseTextPath", "candidates[0].content.parts[0].text")
                ReadFallbackPaths(values, model, "candidates[0].content.parts||text||output_text")
                model.UsagePromptTokensPath = GetValue(values, "UsagePromptTokensPath", "usageMetadata.promptTokenCount")
                model.UsageCompletionTokensPath = GetValue(values, "UsageCompletionTokensPath", "usageMetadata.candidatesTokenCount")
            Else
                model.ResponseTextPath = GetValue(values, "ResponseTextPath", "choices[0].message.content")
                ReadFallbackPaths(values, model, "choices[0].text||output_text||response||choices[0].message.reasoning_content||choices[0].message.reasoning")
                model.UsagePromptTokensPath = GetValue(values, "UsagePromptTokensPath", "usage.prompt_tokens")
                model.UsageCompletionTokensPath = GetValue(values, "UsageCompletionTokensPath", "usage.completion_tokens")
            End If

            ' Stop sequences are split on "||", empty parts are dropped, and the rest are trimmed
            ' and then unescaped.
            Dim stops = GetValue(values, "StopSequences", String.Empty)
            If Not String.IsNullOrWhiteSpace(stops) Then
                model.StopSequences.AddRange(stops.Split({"||"}, StringSplitOptions.RemoveEmptyEntries).Select(Function(value) Unescape(value.Trim())))
            End If

            ' Keys that start with Header. or Body. in any case go into the extra dictionaries
            ' with the prefix removed; header values are unescaped and body values typed.
            For Each item In values
                If item.Key.StartsWith("Header.", StringComparison.OrdinalIgnoreCase) Then
                    model.ExtraHeaders(item.Key.Substring("Header.".Length)) = Unescape(item.Value)
                ElseIf item.Key.StartsWith("Body.", StringComparison.OrdinalIgnoreCase) Then
                    model.ExtraBody(item.Key.Substring("Body.".Length)) = ParseTypedValue(item.Value)
                End If
            Next

            Dim reasoningValues = GetValue(values, "ReasoningValues", String.Empty)
            If Not String.IsNullOrWhiteSpace(reasoningValues) Then
                model.ReasoningValues.AddRange(reasoningValues.Split({"||"}, StringSplitOptions.RemoveEmptyEntries).Select(Function(value) Unescape(value.Trim())))
            End If

            ' Runs after the Body.* entries are read, because it takes an existing
            ' reasoning_effort body value as its default.
            ApplyLegacyReasoningDefaults(model, values)

            ' Names are trimmed, blanks are dropped and duplicates are removed case-insensitively;
            ' malformed JSON propagates as the serializer's exception.
            Dim previousSectionNamesJson = GetValue(values, "PreviousSectionNamesJson", String.Empty)
            If Not String.IsNullOrWhiteSpace(previousSectionNamesJson) Then
                Dim previousSectionNames = New JavaScriptSerializer().Deserialize(Of List(Of String))(previousSectionNamesJson)
                If previousSectionNames IsNot Nothing Then
                    model.PreviousSectionNames.AddRange(previousSectionNames.Where(Function(name) Not String.IsNullOrWhiteSpace(name)).Select(Function(name) name.Trim()).Distinct(StringComparer.OrdinalIgnoreCase))
                End If
            End If

            ' Align stored values with provider-specific runtime contract before
            ' LMChatter or LM-WORKER receives the selected model.
            model.MaxTokensParameter = OutputTokenPolicy.ResolveChatParameter(model.Endpoint, model.Model, model.MaxTokensParameter)

            Return model
        End Function

        ''' <summary>
        ''' Example: " ON " lower-cases to "on" and yields "Enabled", and "aus" yields "Disabled";
        ''' anything unrecognized, including blank, yields "Auto".
        ''' </summary>
        Private Shared Function NormalizeStreamingMode(value As String) As String
            Select Case (If(value, String.Empty)).Trim().ToLowerInvariant()
                Case "enabled", "ein", "on", "true"
                    Return "Enabled"
                Case "disabled", "aus", "off", "false"
                    Return "Disabled"
                Case Else
                    Return "Auto"
            End Select
        End Function

        Private Shared Sub ApplyLegacyReasoningDefaults(model As ModelConfiguration, values As Dictionary(Of String, String))
            ' The first LMSetup build initialized the OpenAI-compatible GPT OSS
            ' model with this disabled reasoning policy. Preserve an explicit
            ' future setting, but upgrade the old default because the UI and
            ' runtime cannot send a pre-selected reasoning value otherwise.
            If values.ContainsKey("ReasoningSelectionEnabled") Then Return
            ' Only model ids starting with openai/gpt-oss- are upgraded.
            If Not (If(model.Model, String.Empty)).StartsWith("openai/gpt-oss-", StringComparison.OrdinalIgnoreCase) Then Return

            Dim legacyValue As Object = Nothing
            Dim legacyDefault = "low"
            ' Example: Body.reasoning_effort=medium makes "medium" the default; a missing or blank
            ' value leaves "low".
            If model.ExtraBody.TryGetValue("reasoning_effort", legacyValue) AndAlso legacyValue IsNot Nothing Then
                legacyDefault = Convert.ToString(legacyValue, CultureInfo.InvariantCulture).Trim()
            End If

            model.ReasoningSelectionEnabled = True
            model.ReasoningMode = "BodyAndSystemPrompt"
            model.ReasoningParameterPath = "reasoning_effort"
            model.ReasoningValues.Clear()
            model.ReasoningValues.AddRange({"low", "medium", "high"})
            model.ReasoningDefault = If(String.IsNullOrWhiteSpace(legacyDefault), "low", legacyDefault)
            model.ReasoningSystemPromptTemplate = "Reasoning: {value}."
        End Sub

        ''' <summary>
        ''' Rewrites the two old local prefixes, written with a space or a hyphen, to "Local" and
        ''' keeps the rest. Example: a prefix followed by " GPT 20B" gives "Local GPT 20B", a bare
        ''' prefix gives "Local", and the suffix "lokal" gives a fixed German label. Other labels
        ''' are only trimmed.
        ''' </summary>
        Private Shared Function NormalizeLocalModelLabel(value As String) As String
            Dim label = (If(value, String.Empty)).Trim()
            For Each oldPrefix In {"LM Studio", "LM-Studio"}
                If label.StartsWith(oldPrefix, StringComparison.OrdinalIgnoreCase) Then
                    Dim suffix = label.Substring(oldPrefix.Length).TrimStart()
                    If suffix.Equals("lokal", StringComparison.OrdinalIgnoreCase) Then Return "Local · Benutzerdefiniertes Modell"
                    Return "Local" & If(suffix.Length = 0, String.Empty, " " & suffix)
                End If
            Next
            Return label
        End Function

        ''' <summary>
        ''' Same prefix rule for section names, except that a bare prefix and the suffix "lokal"
        ''' both map to "Local". Such a section therefore collides with a plain [Model:Local], which
        ''' Load and the catalog check treat as a collision.
        ''' </summary>
        Private Shared Function NormalizeLocalSectionName(value As String) As String
            Dim sectionName = (If(value, String.Empty)).Trim()
            For Each oldPrefix In {"LM Studio", "LM-Studio"}
                If sectionName.StartsWith(oldPrefix, StringComparison.OrdinalIgnoreCase) Then
                    Dim suffix = sectionName.Substring(oldPrefix.Length).TrimStart()
                    If suffix.Equals("lokal", StringComparison.OrdinalIgnoreCase) OrElse suffix.Length = 0 Then Return "Local"
                    Return "Local " & suffix
                End If
            Next
            Return sectionName
        End Function

        ''' <summary>
        ''' Removes only the first matching suffix in the list and trims what remains. Example:
        ''' "Vision · PDF" becomes "Vision", and "Vision-PDF-PDF" loses a single "-PDF".
        ''' </summary>
        Private Shared Function NormalizeModelDisplayName(value As String) As String
            Dim displayName = (If(value, String.Empty)).Trim()
            For Each oldSuffix In {"-PDF", "–PDF", "—PDF", " · PDF", " (PDF)"}
                If displayName.EndsWith(oldSuffix, StringComparison.OrdinalIgnoreCase) Then
                    Return displayName.Substring(0, displayName.Length - oldSuffix.Length).TrimEnd()
                End If
            Next
            Return displayName
        End Function

        ''' <summary>
        ''' Computes defaults from the model, then lets explicit SupportsFileInput, SupportsPdfInput
        ''' and FileInputNotes keys override them.
        ''' </summary>
        Private Shared Sub ApplyLegacyFileCapabilityDefaults(model As ModelConfiguration, values As Dictionary(Of String, String))
            Dim defaultSupportsFiles As Boolean
            Dim defaultSupportsPdf As Boolean
            Dim defaultNotes As String = String.Empty
            DetermineKnownFileCapabilities(model, defaultSupportsFiles, defaultSupportsPdf, defaultNotes)

            model.SupportsFileInput = GetBoolean(values, "SupportsFileInput", defaultSupportsFiles)
            model.SupportsPdfInput = GetBoolean(values, "SupportsPdfInput", defaultSupportsPdf)
            ' Older files only knew eine gemeinsame SupportsFileInput capability.
            ' Keep a PDF profile operational after upgrade, while image-only models
            ' explicitly default to neither native files nor PDFs.
            If model.SupportsPdfInput Then model.SupportsFileInput = True
            ' Notes are unescaped, so stored \n sequences become line breaks.
            model.FileInputNotes = Unescape(GetValue(values, "FileInputNotes", defaultNotes))
        End Sub

        ''' <summary>
        ''' Decides the defaults in a fixed order and returns at the first match. A gpt-oss id is
        ''' text-only with both flags off. Gemini gets files on, with PDF off for ids containing
        ''' image or banana. The OpenAI endpoint with a gpt-4o, gpt-4.1, gpt-5 or o3 id that is not
        ''' a codex id gets both on. Anything else gets both off, with a different note for the
        ''' Anthropic endpoint. Example: gpt-5-mini at api.openai.com gets both, and gpt-5-codex
        ''' gets neither.
        ''' </summary>
        Private Shared Sub DetermineKnownFileCapabilities(model As ModelConfiguration,
                                                          ByRef supportsFiles As Boolean,
                                                          ByRef supportsPdf As Boolean,
                                                          ByRef notes As String)
            supportsFiles = False
            supportsPdf = False
            notes = "Nicht automatisch freigegeben. Für lokale oder kompatible Endpunkte nach einem erfolgreichen Test manuell aktivieren."

            ' Lower-cased and trimmed once; the comparisons below are case-insensitive as well.
            Dim modelId = (If(model.Model, String.Empty)).Trim().ToLowerInvariant()
            ' GPT-OSS is text-only. Keep local experiments from inheriting the
            ' native file/PDF capability of OpenAI or Gemini cloud defaults.
            If modelId.IndexOf("gpt-oss", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
                modelId.IndexOf("gpt oss", StringComparison.OrdinalIgnoreCase) >= 0 Then
                notes = "GPT-OSS ist ein reines Textmodell. Native Bild-, Datei- und PDF-Eingaben sind nicht unterstützt; PDF-Inhalte vorher per OCR oder Textextraktion aufbereiten."
                Return
            End If

            If model.IsGemini Then
                supportsFiles = True
                ' Existing Gemini profiles were intentionally released for PDF
                ' testing. Imagen and Nano Banana are image models and must stay
                ' image-only; their image payload never permits a PDF payload.
                supportsPdf = modelId.IndexOf("image", StringComparison.OrdinalIgnoreCase) < 0 AndAlso
                    modelId.IndexOf("banana", StringComparison.OrdinalIgnoreCase) < 0
                notes = If(supportsPdf,
                    "Gemini-Dateieingabe über inline_data; PDF-Analyse ist für dieses Standardprofil freigegeben.",
                    "Bildmodell: Dateieingabe ist freigegeben, PDF-Analyse jedoch nicht.")
                Return
            End If

            Dim endpoint = (If(model.Endpoint, String.Empty)).Trim().ToLowerInvariant()
            Dim isOpenAiChat = endpoint.IndexOf("api.openai.com", StringComparison.OrdinalIgnoreCase) >= 0
            Dim supportsOpenAiMultimodalChat =
                modelId.StartsWith("gpt-4o", StringComparison.OrdinalIgnoreCase) OrElse
                modelId.StartsWith("gpt-4.1", StringComparison.OrdinalIgnoreCase) OrElse
                modelId.StartsWith("gpt-5", StringComparison.OrdinalIgnoreCase) OrElse
                modelId.StartsWith("o3", StringComparison.OrdinalIgnoreCase)

            If isOpenAiChat AndAlso supportsOpenAiMultimodalChat AndAlso
                modelId.IndexOf("codex", StringComparison.OrdinalIgnoreCase) < 0 Then
                supportsFiles = True
                supportsPdf = True
                notes = "OpenAI-Dateieingabe; PDF-Analyse ist für dieses Standardprofil freigegeben."
                Return
            End If

            If endpoint.IndexOf("anthropic.com", StringComparison.OrdinalIgnoreCase) >= 0 Then
                ' Anthropic's native Messages API supports PDF documents; this
                ' OpenAI-compatible profile should not receive unproven PDFs.
                notes = "Über den OpenAI-Kompatibilitätsendpunkt nicht automatisch freigegeben; native Claude-Dateiübertragung separat prüfen."
            End If
        End Sub

        ''' <summary>
        ''' An absent key uses the kind-specific default list, while a key present but empty yields
        ''' no fallback paths at all. Parts are split on "||", trimmed, and dropped when empty.
        ''' </summary>
        Private Shared Sub ReadFallbackPaths(values As Dictionary(Of String, String), model As ModelConfiguration, defaultPaths As String)
            Dim fallbackPaths = GetValue(values, "ResponseTextFallbackPaths", defaultPaths)
            If String.IsNullOrWhiteSpace(fallbackPaths) Then Return
            model.ResponseTextFallbackPaths.AddRange(
                fallbackPaths.Split({"||"}, StringSplitOptions.RemoveEmptyEntries).
                    Select(Function(path) path.Trim()).
                    Where(Function(path) path.Length > 0))
        End Sub

        ''' <summary>
        ''' Minimal INI reader. Blank lines and lines starting with ";" or "#" are skipped, and
        ''' "[name]" opens or reopens a section (case-insensitive, so repeated headers merge).
        ''' "key=value" splits at the first "=" with both sides trimmed, and a later duplicate key
        ''' wins. Example: "Body.stop = a=b" stores key "Body.stop" with value "a=b". A line before
        ''' any section, a line without "=", or a line starting with "=" throws, citing its 1-based
        ''' position in the input.
        ''' </summary>
        Private Shared Function ParseIni(lines As IEnumerable(Of String)) As Dictionary(Of String, Dictionary(Of String, String))
            Dim sections As New Dictionary(Of String, Dictionary(Of String, String))(StringComparer.OrdinalIgnoreCase)
            Dim current As Dictionary(Of String, String) = Nothing
            For lineNumber = 1 To lines.Count()
                Dim rawLine = lines.ElementAt(lineNumber - 1)
                Dim line = rawLine.Trim()
                If line.Length = 0 OrElse line.StartsWith(";", StringComparison.Ordinal) OrElse line.StartsWith("#", StringComparison.Ordinal) Then
                    Continue For
                End If

                If line.StartsWith("[", StringComparison.Ordinal) AndAlso line.EndsWith("]", StringComparison.Ordinal) Then
                    Dim name = line.Substring(1, line.Length - 2).Trim()
                    If name.Length = 0 Then Throw New InvalidDataException($"Leerer Abschnittsname in Zeile {lineNumber}.")
                    If Not sections.TryGetValue(name, current) Then
                        current = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                        sections.Add(name, current)
                    End If
                Else
                    If current Is Nothing Then Throw New InvalidDataException($"Wert außerhalb eines Abschnitts in Zeile {lineNumber}.")
                    Dim separator = line.IndexOf("="c)
                    If separator <= 0 Then Throw New InvalidDataException($"Ungültiger INI-Eintrag in Zeile {lineNumber}: {rawLine}")
                    Dim key = line.Substring(0, separator).Trim()
                    Dim value = line.Substring(separator + 1).Trim()
                    current(key) = value
                End If
            Next
            Return sections
        End Function

        ''' <summary>
        ''' Returns the stored text even when it is empty; only an absent key yields the fallback.
        ''' </summary>
        Private Shared Function GetValue(values As Dictionary(Of String, String), key As String, fallback As String) As String
            Dim value As String = Nothing
            If values.TryGetValue(key, value) Then Return value
            Return fallback
        End Function

        ''' <summary>
        ''' An empty or absent value yields the fallback. True or False in any case, 1/yes/ja and
        ''' 0/no/nein are accepted; anything else throws and names the key.
        ''' </summary>
        Private Shared Function GetBoolean(values As Dictionary(Of String, String), key As String, fallback As Boolean) As Boolean
            Dim value = GetValue(values, key, String.Empty)
            If value.Length = 0 Then Return fallback
            Dim result As Boolean
            If Boolean.TryParse(value, result) Then Return result
            If value = "1" OrElse value.Equals("yes", StringComparison.OrdinalIgnoreCase) OrElse value.Equals("ja", StringComparison.OrdinalIgnoreCase) Then Return True
            If value = "0" OrElse value.Equals("no", StringComparison.OrdinalIgnoreCase) OrElse value.Equals("nein", StringComparison.OrdinalIgnoreCase) Then Return False
            Throw New InvalidDataException($"{key} muss True oder False sein (aktuell: {value}).")
        End Function

        ''' <summary>
        ''' The floor applies to the fallback too, and a stored "null" throws because these settings
        ''' cannot be empty. Example: ContextWindow=64 fails the 128 minimum.
        ''' </summary>
        Private Shared Function GetInteger(values As Dictionary(Of String, String), key As String, fallback As Integer, minimum As Integer) As Integer
            Dim value = GetNullableInteger(values, key, fallback)
            If Not value.HasValue OrElse value.Value < minimum Then Throw New InvalidDataException($"{key} muss mindestens {minimum} sein.")
            Return value.Value
        End Function

        ''' <summary>
        ''' Empty or absent gives the fallback, the literal "null" in any case gives Nothing, and
        ''' anything else is parsed as an invariant-culture integer with an optional sign, so "1.5"
        ''' or "1,000" throws.
        ''' </summary>
        Private Shared Function GetNullableInteger(values As Dictionary(Of String, String), key As String, fallback As Integer?) As Integer?
            Dim raw = GetValue(values, key, String.Empty)
            If raw.Length = 0 Then Return fallback
            If raw.Equals("null", StringComparison.OrdinalIgnoreCase) Then Return Nothing
            Dim result As Integer
            If Integer.TryParse(raw, NumberStyles.Integer, CultureInfo.InvariantCulture, result) Then Return result
            Throw New InvalidDataException($"{key} ist keine gültige Ganzzahl (aktuell: {raw}).")
        End Function

        ''' <summary>
        ''' The range is inclusive. Example: ContextWarningPercent=85 exceeds 1.0 and throws, while
        ''' 0.85 passes.
        ''' </summary>
        Private Shared Function GetDouble(values As Dictionary(Of String, String), key As String, fallback As Double, minimum As Double, maximum As Double) As Double
            Dim result = GetNullableDouble(values, key, fallback)
            If Not result.HasValue OrElse result.Value < minimum OrElse result.Value > maximum Then
                Throw New InvalidDataException($"{key} muss zwischen {minimum} und {maximum} liegen.")
            End If
            Return result.Value
        End Function

        ''' <summary>
        ''' Same rules as the integer variant, but with invariant-culture decimals; "0,7" is
        ''' rejected because the comma is not the decimal separator there.
        ''' </summary>
        Private Shared Function GetNullableDouble(values As Dictionary(Of String, String), key As String, fallback As Double?) As Double?
            Dim raw = GetValue(values, key, String.Empty)
            If raw.Length = 0 Then Return fallback
            If raw.Equals("null", StringComparison.OrdinalIgnoreCase) Then Return Nothing
            Dim result As Double
            If Double.TryParse(raw, NumberStyles.Float, CultureInfo.InvariantCulture, result) Then Return result
            Throw New InvalidDataException($"{key} ist keine gültige Dezimalzahl. Bitte einen Punkt verwenden (aktuell: {raw}).")
        End Function

        ''' <summary>
        ''' Turns stored \n into Environment.NewLine and \t into a tab; every other backslash
        ''' sequence stays as written.
        ''' </summary>
        Private Shared Function Unescape(value As String) As String
            Return (If(value, String.Empty)).Replace("\n", Environment.NewLine).Replace("\t", vbTab)
        End Function

        ''' <summary>
        ''' CRLF is replaced before lone CR and LF, so a Windows line break becomes one \n rather
        ''' than two.
        ''' </summary>
        Private Shared Function Escape(value As String) As String
            Return (If(value, String.Empty)).Replace(vbCrLf, "\n").Replace(vbCr, "\n").Replace(vbLf, "\n").Replace(vbTab, "\t")
        End Function

        ''' <summary>
        ''' Nothing becomes an empty value. Convert.ToString with the invariant culture writes
        ''' Booleans as True/False and numbers with a dot.
        ''' </summary>
        Private Shared Sub AppendSetting(builder As StringBuilder, key As String, value As Object)
            builder.Append(key).Append("=").AppendLine(If(value Is Nothing, String.Empty, Convert.ToString(value, CultureInfo.InvariantCulture)))
        End Sub

        ''' <summary>
        ''' "null" marks an explicitly cleared value, and GetNullableDouble and GetNullableInteger
        ''' map it back to Nothing.
        ''' </summary>
        Private Shared Function FormatNullable(value As Double?) As String
            Return If(value.HasValue, value.Value.ToString("R", CultureInfo.InvariantCulture), "null")
        End Function

        Private Shared Function FormatNullable(value As Integer?) As String
            Return If(value.HasValue, value.Value.ToString(CultureInfo.InvariantCulture), "null")
        End Function

        ''' <summary>
        ''' Booleans are written in lower case and strings are escaped. Numbers and other
        ''' IFormattable values are formatted with the invariant culture, and anything else, such as
        ''' arrays or dictionaries, becomes JSON.
        ''' </summary>
        Private Shared Function SerializeTypedValue(value As Object) As String
            If value Is Nothing Then Return "null"
            If TypeOf value Is Boolean Then Return CStr(value).ToLowerInvariant()
            If TypeOf value Is String Then Return Escape(CStr(value))
            If TypeOf value Is IFormattable AndAlso Not TypeOf value Is IDictionary(Of String, Object) Then
                Return CType(value, IFormattable).ToString(Nothing, CultureInfo.InvariantCulture)
            End If
            Return New JavaScriptSerializer().Serialize(value)
        End Function

        ''' <summary>
        ''' Tries, in order: "null", Boolean, 32-bit integer, Double, then JSON when the text is
        ''' wrapped in braces or brackets; anything else stays a string. Example: "8" gives Integer
        ''' 8, "3000000000" overflows Integer and becomes Double, and "[1,2]" gives a deserialized
        ''' array. A string body value that looks numeric is therefore read back as a number.
        ''' Invalid JSON raises InvalidDataException.
        ''' </summary>
        Friend Shared Function ParseTypedValue(raw As String) As Object
            Dim value = Unescape(raw).Trim()
            If value.Equals("null", StringComparison.OrdinalIgnoreCase) Then Return Nothing
            Dim boolResult As Boolean
            If Boolean.TryParse(value, boolResult) Then Return boolResult
            Dim intResult As Integer
            If Integer.TryParse(value, NumberStyles.Integer, CultureInfo.InvariantCulture, intResult) Then Return intResult
            Dim doubleResult As Double
            If Double.TryParse(value, NumberStyles.Float, CultureInfo.InvariantCulture, doubleResult) Then Return doubleResult
            If (value.StartsWith("{", StringComparison.Ordinal) AndAlso value.EndsWith("}", StringComparison.Ordinal)) OrElse
                (value.StartsWith("[", StringComparison.Ordinal) AndAlso value.EndsWith("]", StringComparison.Ordinal)) Then
                Try
                    Return New JavaScriptSerializer().DeserializeObject(value)
                Catch ex As ArgumentException
                    Throw New InvalidDataException($"Ungültiges JSON in Body.*: {value}", ex)
                End Try
            End If
            Return value
        End Function
    End Class
End Namespace
