' Reads an INI file into case-insensitive sections and builds an LMModelCatalog from the [General]
' section and from every section whose name starts with "Model:". For each profile it fills
' defaults, checks the required keys and picks response and usage paths by model kind. Small
' parsers turn raw strings into booleans, numbers or JSON tokens and throw InvalidDataException on
' bad input. LMOutputTokenPolicy chooses the request field name for the output token limit and
' removes unwanted limit fields from a JSON body. Two plain result classes carry response text
' with token counts and connection test outcomes.
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json.Linq

Namespace BeltaNor
''' <summary>Liest LMASPI.INI und validiert aktivierte textgenerative Modelle.</summary>
Public NotInheritable Class LMModelConfigurationService

    ''' <summary>
    ''' Checks the path, parses the file and reads DefaultModel from [General]. It then reads each
    ''' "Model:" section in dictionary order. It throws on a blank path, a missing file, any invalid
    ''' profile value, or when no enabled text model remains.
    ''' </summary>
    Public Function Load(path As String) As LMModelCatalog
        If String.IsNullOrWhiteSpace(path) Then Throw New ArgumentException("Kein Pfad zur LMASPI.INI angegeben.")
        If Not File.Exists(path) Then Throw New FileNotFoundException("Die zentrale LMASPI.INI wurde nicht gefunden.", path)

        Dim sections = ParseIni(File.ReadAllLines(path, Encoding.UTF8))
        Dim catalog = New LMModelCatalog With {.SourcePath = IO.Path.GetFullPath(path)}

        Dim generalSection As Dictionary(Of String, String) = Nothing
        ' Without a [General] section, DefaultModel is not assigned here.
        If sections.TryGetValue("General", generalSection) Then catalog.DefaultModel = Value(generalSection, "DefaultModel", String.Empty)

        For Each sectionPair In sections
            ' The prefix match ignores case, and the name after it is trimmed, so "[model: fast ]"
            ' yields the profile name "fast".
            If sectionPair.Key.StartsWith("Model:", StringComparison.OrdinalIgnoreCase) Then
                catalog.Models.Add(ReadModel(sectionPair.Key.Substring("Model:".Length).Trim(), sectionPair.Value))
            End If
        Next

        ' This check runs only after every profile has been read, so a malformed value in any
        ' profile throws first.
        If catalog.EnabledTextModels().Count = 0 Then Throw New InvalidDataException("Die LMASPI.INI enthält kein freigegebenes Textmodell (Enabled=True).")
        Return catalog
    End Function

    Private Shared Function ReadModel(sectionName As String, values As Dictionary(Of String, String)) As LMModelDefinition
        ' ModelType comes from the first non-blank value among the four keys, in that order. If
        ' none is set, an endpoint containing "/audio/transcriptions" gives "Transcription"; any
        ' other endpoint gives "TextGeneration".
        Dim modelType = FirstValue(values, "ModelType", "MODTYPE", "Capability", "Purpose")
        Dim endpoint = Value(values, "Endpoint", String.Empty)
        If String.IsNullOrWhiteSpace(modelType) Then modelType = If(endpoint.IndexOf("/audio/transcriptions", StringComparison.OrdinalIgnoreCase) >= 0, "Transcription", "TextGeneration")
        ' The stored value is handed to LMSecretService.UnprotectStoredWeldenorKiKey below, or an
        ' empty string if the key is absent.
        Dim codedKey As String = Value(values, "WeldenorKiKey", String.Empty)

        ' Enabled and Tested default to True, Temperature to 0.7, MaxOutputTokens to 1024 (minimum
        ' 0) and TimeoutSeconds to 120 (minimum 1). Tested stops at the first present key among
        ' Tested, Verified and Usable, and a present but blank key falls back to True instead of
        ' trying the next one.
        Dim model = New LMModelDefinition With {
            .SectionName = sectionName, .DisplayName = Value(values, "DisplayName", sectionName), .Enabled = BooleanValue(values, "Enabled", True), .Tested = FirstBooleanValue(values, True, "Tested", "Verified", "Usable"), .Provider = Value(values, "Provider", "OpenAICompatible"), .ModelType = modelType, .Endpoint = endpoint,
            .ModelId = Value(values, "Model", String.Empty), .Language = Value(values, "Language", String.Empty), .ApiKey = Value(values, "ApiKey", String.Empty), .ApiKeyEnvironment = Value(values, "ApiKeyEnvironment", String.Empty),
            .WeldenorKiKey = LMSecretService.UnprotectStoredWeldenorKiKey(codedKey), .AuthHeader = Value(values, "AuthHeader", "Authorization"), .AuthScheme = Value(values, "AuthScheme", "Bearer"),
            .SystemPrompt = Unescape(Value(values, "SystemPrompt", String.Empty)), .Temperature = NullableDouble(values, "Temperature", 0.7), .TopP = NullableDouble(values, "TopP", Nothing), .TopK = NullableInteger(values, "TopK", Nothing),
            .FrequencyPenalty = NullableDouble(values, "FrequencyPenalty", Nothing), .PresencePenalty = NullableDouble(values, "PresencePenalty", Nothing), .MaxOutputTokens = IntegerValue(values, "MaxOutputTokens", 1024, 0),
            .MaxTokensParameter = Value(values, "MaxTokensParameter", "max_tokens"), .TimeoutSeconds = IntegerValue(values, "TimeoutSeconds", 120, 1), .ResponseTextPath = Value(values, "ResponseTextPath", String.Empty),
            .UsagePromptTokensPath = Value(values, "UsagePromptTokensPath", String.Empty), .UsageCompletionTokensPath = Value(values, "UsageCompletionTokensPath", String.Empty)}

        ' Endpoint and Model are required. Malformed booleans or numbers have already thrown while
        ' the object was built.
        If String.IsNullOrWhiteSpace(model.Endpoint) Then Throw New InvalidDataException("Im Profil [Model:" & sectionName & "] fehlt Endpoint.")
        If String.IsNullOrWhiteSpace(model.ModelId) Then Throw New InvalidDataException("Im Profil [Model:" & sectionName & "] fehlt Model.")
        ' This runs after the ModelId check, so the policy sees a real model id and may rename the
        ' limit parameter.
        model.MaxTokensParameter = LMOutputTokenPolicy.ResolveChatParameter(model.Endpoint, model.ModelId, model.MaxTokensParameter)
        ' Only blank paths receive defaults, so configured paths are kept. Because IsTranscription
        ' is tested first, it wins if IsGemini would also hold.
        If model.IsTranscription Then
            If String.IsNullOrWhiteSpace(model.ResponseTextPath) Then model.ResponseTextPath = "text"
            If String.IsNullOrWhiteSpace(model.UsagePromptTokensPath) Then model.UsagePromptTokensPath = "usage.prompt_tokens"
            If String.IsNullOrWhiteSpace(model.UsageCompletionTokensPath) Then model.UsageCompletionTokensPath = "usage.completion_tokens"
        ElseIf model.IsGemini Then
            ' A dotted path with indexes, here the text of the first part of the first candidate.
            If String.IsNullOrWhiteSpace(model.ResponseTextPath) Then model.ResponseTextPath = "candidates[0].content.parts[0].text"
            If String.IsNullOrWhiteSpace(model.UsagePromptTokensPath) Then model.UsagePromptTokensPath = "usageMetadata.promptTokenCount"
            If String.IsNullOrWhiteSpace(model.UsageCompletionTokensPath) Then model.UsageCompletionTokensPath = "usageMetadata.candidatesTokenCount"
        Else
            ' Every other profile gets the chat-completions response shape.
            If String.IsNullOrWhiteSpace(model.ResponseTextPath) Then model.ResponseTextPath = "choices[0].message.content"
            If String.IsNullOrWhiteSpace(model.UsagePromptTokensPath) Then model.UsagePromptTokensPath = "usage.prompt_tokens"
            If String.IsNullOrWhiteSpace(model.UsageCompletionTokensPath) Then model.UsageCompletionTokensPath = "usage.completion_tokens"
        End If

        Dim fallbackPaths As String = Value(values, "ResponseTextFallbackPaths", String.Empty)
        ' Fallback paths are separated by "||", so "a.b || c" adds "a.b" and "c".
        If Not String.IsNullOrWhiteSpace(fallbackPaths) Then model.ResponseTextFallbackPaths.AddRange(fallbackPaths.Split({"||"}, StringSplitOptions.RemoveEmptyEntries).Select(Function(item) item.Trim()))
        ' "Header.X" keys become extra headers with \n and \t unescaped. "Body.X" keys become
        ' typed JSON values. The part after the prefix keeps its original case.
        For Each item In values
            If item.Key.StartsWith("Header.", StringComparison.OrdinalIgnoreCase) Then
                model.ExtraHeaders(item.Key.Substring("Header.".Length)) = Unescape(item.Value)
            ElseIf item.Key.StartsWith("Body.", StringComparison.OrdinalIgnoreCase) Then
                model.ExtraBody(item.Key.Substring("Body.".Length)) = TypedToken(item.Value)
            End If

        Next

        Return model
    End Function

    ''' <summary>
    ''' Each line is trimmed, and blank lines or lines starting with ";" or "#" are skipped. A
    ''' repeated section merges into the earlier one, and a repeated key keeps its last value.
    ''' Key=value lines before the first section are ignored.
    ''' </summary>
    Private Shared Function ParseIni(lines As IEnumerable(Of String)) As Dictionary(Of String, Dictionary(Of String, String))
        Dim sections As New Dictionary(Of String, Dictionary(Of String, String))(StringComparer.OrdinalIgnoreCase)
        Dim current As Dictionary(Of String, String) = Nothing

        For Each rawLine In lines
            Dim line = rawLine.Trim()
            If line.Length = 0 OrElse line.StartsWith(";") OrElse line.StartsWith("#") Then Continue For
            If line.StartsWith("[") AndAlso line.EndsWith("]") Then
                Dim sectionName = line.Substring(1, line.Length - 2).Trim()
                ' Reuses an existing section, so two [Model:x] blocks end up as one profile.
                If Not sections.TryGetValue(sectionName, current) Then
                    current = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                    sections.Add(sectionName, current)
                End If
            ElseIf current IsNot Nothing Then
                Dim separatorIndex = line.IndexOf("="c)
                ' The line splits at the first "=", so "Body.stop=a=b" gives the value "a=b".
                ' Lines without "=", or starting with "=", are dropped.
                If separatorIndex > 0 Then current(line.Substring(0, separatorIndex).Trim()) = line.Substring(separatorIndex + 1).Trim()
            End If
        Next

        Return sections
    End Function

    ''' <summary>
    ''' Returns the stored string even when it is blank; callers decide what blank means.
    ''' </summary>
    Private Shared Function Value(values As Dictionary(Of String, String), key As String, fallback As String) As String
        Dim result As String = Nothing
        If Not values.TryGetValue(key, result) Then Return fallback
        Return result
    End Function

    ''' <summary>
    ''' Keys that are present but blank are skipped, not returned.
    ''' </summary>
    Private Shared Function FirstValue(values As Dictionary(Of String, String), ParamArray keys() As String) As String
        For Each key As String In keys
            Dim result As String = Value(values, key, String.Empty)
            If Not String.IsNullOrWhiteSpace(result) Then Return result
        Next

        Return String.Empty
    End Function

    ''' <summary>
    ''' Accepts True/False in any case, 1/0, yes/no and ja/nein. A blank value gives the fallback,
    ''' and anything else throws naming the key.
    ''' </summary>
    Private Shared Function BooleanValue(values As Dictionary(Of String, String), key As String, fallback As Boolean) As Boolean
        Dim rawValue = Value(values, key, String.Empty)
        If String.IsNullOrWhiteSpace(rawValue) Then Return fallback
        Dim parsed As Boolean
        If Boolean.TryParse(rawValue, parsed) Then Return parsed
        If rawValue = "1" OrElse rawValue.Equals("yes", StringComparison.OrdinalIgnoreCase) OrElse rawValue.Equals("ja", StringComparison.OrdinalIgnoreCase) Then Return True
        If rawValue = "0" OrElse rawValue.Equals("no", StringComparison.OrdinalIgnoreCase) OrElse rawValue.Equals("nein", StringComparison.OrdinalIgnoreCase) Then Return False
        Throw New InvalidDataException(key & " muss True oder False sein.")
    End Function

    ''' <summary>
    ''' Stops at the first key that exists, even if its value is blank.
    ''' </summary>
    Private Shared Function FirstBooleanValue(values As Dictionary(Of String, String), fallback As Boolean, ParamArray keys() As String) As Boolean
        For Each key As String In keys
            If values.ContainsKey(key) Then Return BooleanValue(values, key, fallback)
        Next

        Return fallback
    End Function

    ''' <summary>
    ''' Blank uses the fallback. "null" yields no value and so throws, as does anything below the
    ''' minimum; for example MaxOutputTokens=-5 throws while 0 passes.
    ''' </summary>
    Private Shared Function IntegerValue(values As Dictionary(Of String, String), key As String, fallback As Integer, minimum As Integer) As Integer
        Dim number = NullableInteger(values, key, fallback)
        If Not number.HasValue OrElse number.Value < minimum Then Throw New InvalidDataException(key & " ist ungültig.")
        Return number.Value
    End Function

    ''' <summary>
    ''' The literal "null" means explicitly unset: TopK=null gives Nothing, while TopK= gives the
    ''' fallback. Invariant parsing rejects group separators, so "1,000" throws.
    ''' </summary>
    Private Shared Function NullableInteger(values As Dictionary(Of String, String), key As String, fallback As Integer?) As Integer?
        Dim rawValue = Value(values, key, String.Empty)
        If String.IsNullOrWhiteSpace(rawValue) Then Return fallback
        If rawValue.Equals("null", StringComparison.OrdinalIgnoreCase) Then Return Nothing
        Dim result As Integer
        If Integer.TryParse(rawValue, NumberStyles.Integer, CultureInfo.InvariantCulture, result) Then Return result
        Throw New InvalidDataException(key & " ist keine gültige Ganzzahl.")
    End Function

    ''' <summary>
    ''' NumberStyles.Float with the invariant culture requires "." as the decimal mark, so "0,7"
    ''' throws while "0.7" parses.
    ''' </summary>
    Private Shared Function NullableDouble(values As Dictionary(Of String, String), key As String, fallback As Double?) As Double?
        Dim rawValue = Value(values, key, String.Empty)
        If String.IsNullOrWhiteSpace(rawValue) Then Return fallback
        If rawValue.Equals("null", StringComparison.OrdinalIgnoreCase) Then Return Nothing
        Dim result As Double
        If Double.TryParse(rawValue, NumberStyles.Float, CultureInfo.InvariantCulture, result) Then Return result
        Throw New InvalidDataException(key & " ist keine gültige Dezimalzahl.")
    End Function

    ''' <summary>
    ''' Tries null, boolean, Long, Double, then a JSON object or array, and otherwise keeps the text
    ''' as a string. For example "42" becomes an integer, "1e3" fails Long and becomes the double
    ''' 1000, and "abc" stays a string. Bracketed text that is not valid JSON throws from
    ''' JToken.Parse.
    ''' </summary>
    Private Shared Function TypedToken(raw As String) As JToken
        Dim text = Unescape(raw).Trim()
        If text.Equals("null", StringComparison.OrdinalIgnoreCase) Then Return JValue.CreateNull()
        Dim [boolean] As Boolean : If Boolean.TryParse(text, [boolean]) Then Return New JValue([boolean])
        Dim [integer] As Long : If Long.TryParse(text, NumberStyles.Integer, CultureInfo.InvariantCulture, [integer]) Then Return New JValue([integer])
        Dim decimalNumber As Double : If Double.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, decimalNumber) Then Return New JValue(decimalNumber)
        If (text.StartsWith("{") AndAlso text.EndsWith("}")) OrElse (text.StartsWith("[") AndAlso text.EndsWith("]")) Then Return JToken.Parse(text)
        Return New JValue(text)
    End Function

    ''' <summary>
    ''' Replaces only the two-character sequences backslash-n and backslash-t; Nothing becomes an
    ''' empty string.
    ''' </summary>
    Private Shared Function Unescape(text As String) As String
        Return If(text, String.Empty).Replace("\n", Environment.NewLine).Replace("\t", vbTab)
    End Function

End Class

''' <summary>Ergebnis einer abgesetzten Modellanfrage inklusive Token-Zählung.</summary>
Public NotInheritable Class LMModelResponse
    Public Property Text As String = String.Empty
    Public Property PromptTokens As Integer
    Public Property CompletionTokens As Integer

    ''' <summary>
    ''' Computed on each read, never stored: 120 prompt plus 30 completion tokens gives 150.
    ''' </summary>
    Public ReadOnly Property TotalTokens As Integer
        Get
            Return PromptTokens + CompletionTokens
        End Get
    End Property
End Class

''' <summary>Ergebnis einer Modell-Verbindungsprüfung.</summary>
Public NotInheritable Class LMModelConnectionTestResult
    Public Property Succeeded As Boolean
    Public Property Message As String = String.Empty
    Public Property ElapsedMilliseconds As Long
End Class

''' <summary>
''' Holds only shared helpers; the private constructor prevents instances.
''' </summary>
Friend NotInheritable Class LMOutputTokenPolicy

    Private Sub New()
    End Sub

    Public Shared Function ResolveChatParameter(endpoint As String, modelId As String, configured As String) As String
        Dim value As String = If(configured, String.Empty).Trim()
        If value.Length = 0 Then value = "max_tokens"
        If IsOfficialReasoningChat(endpoint, modelId) AndAlso
            (value.Equals("max_tokens", StringComparison.OrdinalIgnoreCase) OrElse
             value.Equals("max_output_tokens", StringComparison.OrdinalIgnoreCase) OrElse
             value.Equals("max_completion_tokens", StringComparison.OrdinalIgnoreCase)) Then
            Return "max_completion_tokens"
        End If
        Return value
    End Function

    ''' <summary>
    ''' The model id must start with gpt-5 or gpt-6 followed by ".", "-" or the end, or with o1, o3
    ''' or o4 followed by "-" or the end. So "gpt-5.1" and "o4-mini" match but "gpt-50" and "o2" do
    ''' not. The endpoint must be absolute, on api.openai.com, with path /v1, /v1/chat/completions
    ''' or the root; a relative or invalid endpoint returns False.
    ''' </summary>
    Public Shared Function IsOfficialReasoningChat(endpoint As String, modelId As String) As Boolean
        Dim uri As Uri = Nothing
        Return Regex.IsMatch(If(modelId, String.Empty).Trim(), "^(gpt-(5|6)([.\-]|$)|o[134](-|$))", RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant) AndAlso
            Uri.TryCreate(endpoint, UriKind.Absolute, uri) AndAlso uri.Host.Equals("api.openai.com", StringComparison.OrdinalIgnoreCase) AndAlso
            (uri.AbsolutePath.TrimEnd("/"c).Equals("/v1", StringComparison.OrdinalIgnoreCase) OrElse
             uri.AbsolutePath.TrimEnd("/"c).Equals("/v1/chat/completions", StringComparison.OrdinalIgnoreCase) OrElse
             uri.AbsolutePath.TrimEnd("/"c).Length = 0)
    End Function

    Public Shared Sub AddLimit(body As JObject, name As String, maximum As Integer)
        ' A zero or negative maximum writes nothing, so MaxOutputTokens=0 sends no limit field.
        If maximum > 0 Then body(name) = maximum
    End Sub

    ''' <summary>
    ''' With no positive maximum, it removes every known limit name and the configured name, both as
    ''' top-level properties and as dotted paths, plus generationConfig.maxOutputTokens. Otherwise,
    ''' in bodies with "messages" whose resolved name is max_completion_tokens, it drops the other
    ''' two variants; it never adds a limit itself.
    ''' </summary>
    Public Shared Sub FinalizeBody(body As JObject, maximum As Integer, endpoint As String, modelId As String, configured As String)
        If maximum <= 0 Then
            For Each name In {"max_tokens", "max_completion_tokens", "max_output_tokens", "maxOutputTokens", configured}
                If Not String.IsNullOrWhiteSpace(name) Then
                    body.Remove(name.Trim())
                    RemovePath(body, name.Trim())
                End If
            Next

            RemovePath(body, "generationConfig.maxOutputTokens")
        ElseIf body("messages") IsNot Nothing AndAlso ResolveChatParameter(endpoint, modelId, configured).Equals("max_completion_tokens", StringComparison.OrdinalIgnoreCase) Then
            body.Remove("max_tokens")
            body.Remove("max_output_tokens")
        End If
    End Sub

    Private Shared Sub RemovePath(body As JObject, path As String)
        ' Walks every segment except the last through nested objects. It returns silently if a
        ' segment is missing or is not an object, such as an array;
        ' "generationConfig.maxOutputTokens" removes maxOutputTokens inside generationConfig.
        Dim parts = path.Split("."c)
        Dim current = body
        For i = 0 To parts.Length - 2
            current = TryCast(current(parts(i)), JObject)
            If current Is Nothing Then Return
        Next

        current.Remove(parts(parts.Length - 1))
    End Sub

End Class

End Namespace
