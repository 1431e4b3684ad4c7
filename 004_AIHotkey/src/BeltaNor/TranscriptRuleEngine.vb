' Applies user-defined transcript rules to dictated text. Text-replacement rules rewrite the
' transcript using literal matching and, optionally, fuzzy matching. Command rules are matched
' against the whole normalized utterance to start programs, run scripts, send key sequences or run
' text-block scripts. The constructor filters null rules out of the list once and stores a path
' and a patient id, which later feed the {APPPATH} and {PATIENTID} placeholders. Every replacement
' passes through ResolveTextReplacement, which expands control tokens, carries over the letter
' case of the matched text and then resolves {APPPATH}. Program and script targets come from a
' rule's Replacement and Arguments after environment-variable expansion and placeholder
' resolution.
Imports System.IO
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions

Namespace BeltaNor
Public NotInheritable Class TranscriptRuleEngine
    ''' <summary>
    ''' A word is a run of letters, combining marks, digits and hyphens. The fuzzy pass uses this
    ''' both to split the input into words and to test whether a pattern is one single word.
    ''' </summary>
    Private Shared ReadOnly WordPattern As New Regex("[\p{L}\p{M}\p{N}-]+", RegexOptions.Compiled Or RegexOptions.CultureInvariant)
    Private Shared ReadOnly WhiteSpacePattern As New Regex("\s+", RegexOptions.Compiled Or RegexOptions.CultureInvariant)
    ''' <summary>
    ''' The optional separator group swallows any slashes right after the placeholder, so
    ''' "{APPPATH}\\\cfg" still yields exactly one separator before "cfg".
    ''' </summary>
    Private Shared ReadOnly AppPathPattern As New Regex("\{APPPATH\}(?<separator>[\\/]+)?", RegexOptions.IgnoreCase Or RegexOptions.Compiled Or RegexOptions.CultureInvariant)
    Private Shared ReadOnly PatientIdPattern As New Regex("\{PATIENTID\}", RegexOptions.IgnoreCase Or RegexOptions.Compiled Or RegexOptions.CultureInvariant)
    ''' <summary>
    ''' Covers every control token, while StandaloneReturnPattern below covers only the line-break
    ''' tokens; ResolveStandaloneReturnCommand relies on the difference between the two.
    ''' </summary>
    Private Shared ReadOnly TextControlPattern As New Regex("\{(?:RET|RETURN|ENTER|CRLF|NEWLINE|TAB|CR|LF|SPACE)\}", RegexOptions.IgnoreCase Or RegexOptions.Compiled Or RegexOptions.CultureInvariant)
    Private Shared ReadOnly StandaloneReturnPattern As New Regex("\{(?:RET|RETURN|ENTER|CRLF|NEWLINE)\}", RegexOptions.IgnoreCase Or RegexOptions.Compiled Or RegexOptions.CultureInvariant)

    ''' <summary>
    ''' Mixed also stands for "no letters at all", which tells ApplyReplacementCase to leave the
    ''' replacement as written.
    ''' </summary>
    Private Enum LetterCaseKind
        Mixed
        Lower
        Upper
        Title
    End Enum

    ''' <summary>
    ''' Uses the same semicolon-separated format that SplitPatterns reads.
    ''' </summary>
    Public Const DefaultTextBlockPatterns As String = "Einfügen Textbaustein;Textbaustein;Insert Textbaustein"

    ''' <summary>
    ''' Never contains Nothing, because the constructor filters null entries out; rule order here is
    ''' the order in which rules are tried and applied.
    ''' </summary>
    Private ReadOnly _rules As List(Of TranscriptRule)
    Private ReadOnly _mcPath As String
    ''' <summary>
    ''' Zero or less means no patient id; this is rejected only when a {PATIENTID} placeholder
    ''' actually has to be resolved.
    ''' </summary>
    Private ReadOnly _patientId As Integer

    Public Sub New(rules As IEnumerable(Of TranscriptRule))
        Me.New(rules, String.Empty)
    End Sub

    Public Sub New(rules As IEnumerable(Of TranscriptRule), mcPath As String)
        Me.New(rules, mcPath, 0)
    End Sub

    ''' <summary>
    ''' A null rule sequence becomes an empty list and a null path becomes empty, so later methods
    ''' never need to check these fields for Nothing.
    ''' </summary>
    Public Sub New(rules As IEnumerable(Of TranscriptRule), mcPath As String, patientId As Integer)
        If rules Is Nothing Then rules = Enumerable.Empty(Of TranscriptRule)()
        Me._rules = rules.Where(Function(rule) rule IsNot Nothing).ToList()
        Me._mcPath = If(mcPath, String.Empty)
        Me._patientId = patientId
    End Sub

    ''' <summary>
    ''' Engines built here have an empty path and patient id 0, so resolving any {APPPATH} or
    ''' {PATIENTID} placeholder through them throws.
    ''' </summary>
    Public Shared Function Load(path As String) As TranscriptRuleEngine
        Return New TranscriptRuleEngine(TranscriptRuleStore.Load(path).Rules)
    End Function

    Public Shared Function Load(path As String, mcPath As String) As TranscriptRuleEngine
        Return New TranscriptRuleEngine(TranscriptRuleStore.Load(path).Rules, mcPath)
    End Function

    ''' <summary>
    ''' Input without the placeholder is returned unchanged (null becomes empty), so an unset path
    ''' only fails when {APPPATH} is really used.
    ''' </summary>
    Public Function ResolveVariables(value As String) As String
        If String.IsNullOrEmpty(value) OrElse Not AppPathPattern.IsMatch(value) Then Return If(value, String.Empty)

        Dim mcPath = _mcPath.Trim().Trim(ControlChars.Quote).Replace("/"c, Path.DirectorySeparatorChar)
        If String.IsNullOrWhiteSpace(mcPath) Then
            Throw New InvalidOperationException("Der Platzhalter {APPPATH} benötigt einen gesetzten MCPATH (IXDELIX-Verzeichnis).")
        End If
        ' Accepts only drive-absolute paths like "C:\x" or UNC paths like "\\server\share"; device
        ' prefixes are rejected, and a rooted "/" path passes only on platforms whose separator is
        ' "/".
        If mcPath.StartsWith("\\?\", StringComparison.Ordinal) OrElse mcPath.StartsWith("\\.\", StringComparison.Ordinal) OrElse Not (Regex.IsMatch(mcPath, "\A(?:[A-Za-z]:\\|\\\\[^\\]+\\[^\\]+(?:\\|$))", RegexOptions.CultureInvariant) OrElse Path.DirectorySeparatorChar = "/"c AndAlso mcPath.StartsWith("/", StringComparison.Ordinal)) Then
            Throw New InvalidDataException("MCPATH muss für {APPPATH} ein absoluter Laufwerks- oder UNC-Pfad sein.")
        End If
        mcPath = Path.GetFullPath(mcPath)
        ' The root is left alone because trimming "C:\" would give "C:", which is a drive-relative
        ' path.
        If mcPath.Length > Path.GetPathRoot(mcPath).Length Then mcPath = mcPath.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)

        ' With the path "C:\App", "{APPPATH}\cfg" becomes "C:\App\cfg" and "{APPPATH}cfg" becomes
        ' "C:\Appcfg"; with the root "C:\", the separator case trims to "C:" and re-adds the
        ' separator, giving "C:\cfg".
        Return AppPathPattern.Replace(value, Function(match) If(match.Groups("separator").Success, mcPath.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar, mcPath))
    End Function

    ''' <summary>
    ''' Substitutes the patient id as invariant-culture digits first and then hands the result to
    ''' ResolveVariables for {APPPATH}.
    ''' </summary>
    Public Function ResolveStartVariables(value As String) As String
        Dim resolvedValue = If(value, String.Empty)
        If PatientIdPattern.IsMatch(resolvedValue) Then
            If _patientId <= 0 Then
                Throw New InvalidOperationException("Der Platzhalter {PATIENTID} benötigt eine gültige aktuelle PATID aus der IXDELIX-Benutzer-INI.")
            End If
            resolvedValue = PatientIdPattern.Replace(resolvedValue, _patientId.ToString(CultureInfo.InvariantCulture))
        End If
        Return ResolveVariables(resolvedValue)
    End Function

    ''' <summary>
    ''' Expands environment variables first, so a placeholder that arrives through a variable also
    ''' counts. Arguments are checked only for StartProgram, because CreateProgramStartInfo is the
    ''' only place that resolves them.
    ''' </summary>
    Public Shared Function RequiresPatientId(rule As TranscriptRule) As Boolean
        If rule Is Nothing Then Throw New ArgumentNullException(NameOf(rule))
        If rule.Action <> TranscriptRuleAction.StartProgram AndAlso rule.Action <> TranscriptRuleAction.RunScript AndAlso rule.Action <> TranscriptRuleAction.RunTextBlockScript Then Return False
        If PatientIdPattern.IsMatch(Environment.ExpandEnvironmentVariables(If(rule.Replacement, String.Empty))) Then Return True
        Return rule.Action = TranscriptRuleAction.StartProgram AndAlso PatientIdPattern.IsMatch(Environment.ExpandEnvironmentVariables(If(rule.Arguments, String.Empty)))
    End Function

    ''' <summary>
    ''' Returns the expanded whitespace only when the whole utterance equals a text-replacement
    ''' pattern whose replacement consists solely of control tokens, at least one of them a line
    ''' break. The first rule with a matching pattern decides the result; later rules are not
    ''' consulted.
    ''' </summary>
    Public Function ResolveStandaloneReturnCommand(inputText As String) As String
        Dim normalizedCommand = NormalizeCommand(inputText)
        If normalizedCommand.Length = 0 Then Return Nothing
        For Each rule In _rules.Where(Function(item) item.Enabled AndAlso item.Action = TranscriptRuleAction.TextReplacement)
            Dim matchedPattern = SplitPatterns(rule.Patterns).FirstOrDefault(Function(value) NormalizeCommand(value).Equals(normalizedCommand, StringComparison.OrdinalIgnoreCase))
            If matchedPattern Is Nothing Then Continue For

            Dim replacement = If(rule.Replacement, String.Empty)
            ' For example, "{RET}{RET}" passes this check, "{TAB}" alone fails for lacking a
            ' line-break token, and "{RET}x" fails because "x" remains after the tokens are
            ' removed.
            If Not StandaloneReturnPattern.IsMatch(replacement) OrElse
                    Not String.IsNullOrWhiteSpace(TextControlPattern.Replace(replacement, String.Empty)) Then
                Return Nothing
            End If

            ' For the pattern "neue Zeile", the input "Neue Zeile." normalizes to the same
            ' command, and the replacement "{RET}{RET}" resolves to two CRLF pairs.
            Dim resolvedReplacement = ResolveTextReplacement(inputText, matchedPattern, replacement)
            If resolvedReplacement.Any(Function(value) value <> ControlChars.Cr AndAlso value <> ControlChars.Lf AndAlso
                    value <> ControlChars.Tab AndAlso value <> " "c) Then Return Nothing

            ' A result such as "{RET}{SPACE}" qualifies because it contains a line break; a result
            ' made only of spaces and tabs does not.
            If resolvedReplacement.Any(Function(value) value = ControlChars.Cr OrElse value = ControlChars.Lf) Then
                Return resolvedReplacement
            End If
            Return Nothing
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Rules run in list order, and each one works on the previous rule's output, so text inserted
    ''' by an earlier rule can be matched by a later one.
    ''' </summary>
    Public Function ApplyText(inputText As String) As String
        If String.IsNullOrEmpty(inputText) Then Return If(inputText, String.Empty)

        Dim result = inputText
        For Each rule In _rules.Where(Function(item) item.Enabled AndAlso item.Action = TranscriptRuleAction.TextReplacement)
            If String.IsNullOrWhiteSpace(rule.Patterns) Then Continue For

            Dim replacement = If(rule.Replacement, String.Empty)
            ' Longer patterns go first so that, with "neue Zeile;Zeile", the shorter pattern
            ' cannot consume the tail of the longer phrase before that phrase is replaced.
            Dim orderedPatterns = SplitPatterns(rule.Patterns).OrderByDescending(Function(item) item.Length).ToArray()
            For Each pattern In orderedPatterns
                result = ReplaceLiteral(result, pattern, replacement, rule.MatchInsideWords)
            Next

            ' Tolerance is clamped to 0..2, and 0 turns fuzzy matching off. The fuzzy pass runs on
            ' the text as it stands after the literal replacements.
            Dim tolerance = Math.Max(0, Math.Min(2, rule.Tolerance))
            If tolerance = 0 Then Continue For

            ' Only single-word patterns of at least five characters take part in fuzzy matching.
            For Each pattern In orderedPatterns.Where(AddressOf IsFuzzyWordCandidate)
                result = ReplaceFuzzyWord(result, pattern, replacement, tolerance, rule.MatchInsideWords)
            Next
        Next
        Return result
    End Function

    ''' <summary>Findet die Regel eines passenden Sprachbefehls.</summary>
    Public Function FindCommandRule(inputText As String) As TranscriptRule
        Dim match = FindCommandMatch(inputText)
        Return If(match Is Nothing, Nothing, match.Rule)
    End Function

    ''' <summary>
    ''' Rules are tried in list order and the first hit wins. Text-block rules match by spoken
    ''' prefix plus a name; every other command kind needs the whole normalized utterance to equal a
    ''' normalized pattern, so "Programm starten!" matches "programm  starten".
    ''' </summary>
    Public Function FindCommandMatch(inputText As String) As TranscriptCommandMatch
        Dim normalizedCommand = NormalizeCommand(inputText)
        If normalizedCommand.Length = 0 Then Return Nothing

        For Each rule In _rules.Where(Function(item) item.Enabled AndAlso
            (item.Action = TranscriptRuleAction.StartProgram OrElse item.Action = TranscriptRuleAction.RunScript OrElse item.Action = TranscriptRuleAction.RunTextBlockScript OrElse item.Action = TranscriptRuleAction.SendKeySequence))
            If rule.Action = TranscriptRuleAction.RunTextBlockScript Then
                ' Longer normalized prefixes are tried first, so a prefix that extends a shorter
                ' one gets the chance to match before the shorter prefix can claim the extra
                ' words.
                For Each prefix In SplitPatterns(rule.Patterns).OrderByDescending(Function(item) NormalizeCommand(item).Length)
                    Dim textBlockName = ExtractTextBlockName(inputText, prefix)
                    If textBlockName IsNot Nothing Then Return New TranscriptCommandMatch(rule, inputText, textBlockName)
                Next
                ' Text-block rules never fall through to exact-pattern matching.
                Continue For
            End If

            For Each pattern In SplitPatterns(rule.Patterns)
                If NormalizeCommand(pattern).Equals(normalizedCommand, StringComparison.OrdinalIgnoreCase) Then
                    Return New TranscriptCommandMatch(rule, inputText, String.Empty)
                End If
            Next
        Next
        Return Nothing
    End Function

    ''' <summary>Führt einen passenden Programmstart-Befehl aus und meldet, ob ein Programm gestartet wurde.</summary>
    Public Function TryExecuteCommand(inputText As String, ByRef matchedRule As TranscriptRule) As Boolean
        ' Only StartProgram rules are executed here. For the other command kinds matchedRule is
        ' still set while the method returns False, so the caller can dispatch them. The process
        ' handle is disposed at once, which does not end the started program.
        matchedRule = FindCommandRule(inputText)
        If matchedRule Is Nothing OrElse matchedRule.Action <> TranscriptRuleAction.StartProgram Then Return False
        Using startedProcess = Process.Start(CreateProgramStartInfo(matchedRule))
        End Using
        Return True
    End Function

    ''' <summary>
    ''' The steps are: trim, expand environment variables, resolve placeholders, trim again, then
    ''' strip one pair of surrounding quotes. With UseShellExecute the target may be anything the
    ''' shell can open. The working directory is set to the program's folder only when the path is
    ''' rooted.
    ''' </summary>
    Public Function CreateProgramStartInfo(rule As TranscriptRule) As ProcessStartInfo
        If rule Is Nothing Then Throw New ArgumentNullException(NameOf(rule))
        If rule.Action <> TranscriptRuleAction.StartProgram Then Throw New ArgumentException("Die Regel ist kein Programmstart-Befehl.", NameOf(rule))

        Dim programPath = ResolveStartVariables(Environment.ExpandEnvironmentVariables(If(rule.Replacement, String.Empty).Trim())).Trim()
        If programPath.Length >= 2 AndAlso programPath(0) = ControlChars.Quote AndAlso programPath(programPath.Length - 1) = ControlChars.Quote Then
            programPath = programPath.Substring(1, programPath.Length - 2)
        End If
        If programPath.Length = 0 Then Throw New InvalidDataException("Beim erkannten Sprachbefehl fehlt das zu startende Programm.")

        Dim startInfo As New ProcessStartInfo With {
            .FileName = programPath,
            .Arguments = ResolveStartVariables(Environment.ExpandEnvironmentVariables(If(rule.Arguments, String.Empty))),
            .UseShellExecute = True
        }
        If Path.IsPathRooted(programPath) Then
            Dim workingDirectory = Path.GetDirectoryName(Path.GetFullPath(programPath))
            If Not String.IsNullOrWhiteSpace(workingDirectory) Then startInfo.WorkingDirectory = workingDirectory
        End If
        Return startInfo
    End Function

    ''' <summary>Validiert und normalisiert einen IXDELIX-Scriptpfad ausschließlich lexikalisch.</summary>
    Public Function ResolveScriptPath(rule As TranscriptRule) As String
        If rule Is Nothing Then Throw New ArgumentNullException(NameOf(rule))
        If rule.Action <> TranscriptRuleAction.RunScript AndAlso rule.Action <> TranscriptRuleAction.RunTextBlockScript Then Throw New ArgumentException("Die Regel ist kein Script-Befehl.", NameOf(rule))
        If Not String.IsNullOrWhiteSpace(rule.Arguments) Then Throw New InvalidDataException("IXDELIX-Scripts verwenden keine Programmargumente.")

        Dim scriptPath = ResolveStartVariables(Environment.ExpandEnvironmentVariables(If(rule.Replacement, String.Empty).Trim())).Trim()
        If scriptPath.Length >= 2 AndAlso scriptPath(0) = ControlChars.Quote AndAlso scriptPath(scriptPath.Length - 1) = ControlChars.Quote Then
            scriptPath = scriptPath.Substring(1, scriptPath.Length - 2)
        End If
        If String.IsNullOrWhiteSpace(scriptPath) Then Throw New InvalidDataException("Beim erkannten Sprachbefehl fehlt das auszuführende Script.")
        scriptPath = scriptPath.Replace("/"c, Path.DirectorySeparatorChar)
        ' A relative name without a colon is placed under "{APPPATH}\CONFIG\SCRIPTS", so "a.txt"
        ' with the path "D:\App" becomes "D:\App\CONFIG\SCRIPTS\a.txt". A drive-relative "C:a.txt"
        ' keeps its colon and then fails the absolute-path check below.
        If Not Path.IsPathRooted(scriptPath) AndAlso scriptPath.IndexOf(":"c) < 0 Then scriptPath = Path.Combine(ResolveVariables("{APPPATH}\CONFIG\SCRIPTS"), scriptPath)
        ' The colon search starts at index 2 when the second character is the drive colon, so
        ' "C:\x:y" is rejected while "C:\x\y" passes.
        If scriptPath.StartsWith("\\?\", StringComparison.Ordinal) OrElse scriptPath.StartsWith("\\.\", StringComparison.Ordinal) OrElse Not (Regex.IsMatch(scriptPath, "\A(?:[A-Za-z]:\\|\\\\[^\\]+\\[^\\]+(?:\\|$))", RegexOptions.CultureInvariant) OrElse Path.DirectorySeparatorChar = "/"c AndAlso scriptPath.StartsWith("/", StringComparison.Ordinal)) OrElse scriptPath.IndexOf(":"c, If(scriptPath.Length > 1 AndAlso scriptPath(1) = ":"c, 2, 0)) >= 0 Then Throw New InvalidDataException("Das Script muss einen absoluten Laufwerks- oder UNC-Dateipfad verwenden.")

        Dim fileName = Path.GetFileName(scriptPath)
        Dim normalizedPath = Path.GetFullPath(scriptPath)
        ' Paths that end in a separator, name "." or "..", or normalize to the root are rejected;
        ' for example, "C:\scripts\.." normalizes to "C:\".
        If scriptPath.EndsWith("\", StringComparison.Ordinal) OrElse String.IsNullOrEmpty(fileName) OrElse fileName = "." OrElse fileName = ".." OrElse normalizedPath.TrimEnd("\"c).Equals(Path.GetPathRoot(normalizedPath).TrimEnd("\"c), StringComparison.OrdinalIgnoreCase) Then
            Throw New InvalidDataException("Bitte eine Scriptdatei und kein Verzeichnis auswählen.")
        End If
        Return normalizedPath
    End Function

    ''' <summary>Extrahiert den Textbaustein-Namen nach dem gesprochenen Präfix.</summary>
    Private Shared Function ExtractTextBlockName(inputText As String, prefix As String) As String
        Dim normalizedPrefix = NormalizeCommand(prefix)
        If normalizedPrefix.Length = 0 Then Return Nothing

        Dim prefixPattern = String.Join("\s+", Regex.Split(normalizedPrefix, "\s+").Select(Function(part) Regex.Escape(part)))
        Dim match = Regex.Match(inputText, "\A\s*" & prefixPattern & "(?:\s*[:,]\s*|\s+)(?<name>.+?)\s*\z", RegexOptions.IgnoreCase Or RegexOptions.Singleline Or RegexOptions.CultureInvariant)
        If Not match.Success Then Return Nothing

        Dim name = match.Groups("name").Value.Trim().TrimEnd("."c, ","c, ";"c, ":"c, "!"c, "?"c).Trim()
        If name.Length >= 2 Then
            Dim firstCharacter = name(0)
            Dim lastCharacter = name(name.Length - 1)
            ' Straight double quotes, apostrophes and two further opening/closing quotation-mark
            ' pairs given by code point are recognised as enclosing pairs.
            If firstCharacter = ControlChars.Quote AndAlso lastCharacter = ControlChars.Quote OrElse
                    firstCharacter = "'"c AndAlso lastCharacter = "'"c OrElse
                    firstCharacter = ChrW(8222) AndAlso lastCharacter = ChrW(8220) OrElse
                    firstCharacter = ChrW(8220) AndAlso lastCharacter = ChrW(8221) Then
                name = name.Substring(1, name.Length - 2).Trim()
            End If
        End If
        ' Spelled-out single characters are joined together, so "b 1 2" becomes "b12"; any other
        ' name that contains spaces fails the next check and gives Nothing.
        If Regex.IsMatch(name, "\A[\p{L}\p{N}](?:\s+[\p{L}\p{N}])+\z", RegexOptions.CultureInvariant) Then name = WhiteSpacePattern.Replace(name, String.Empty)
        If Not Regex.IsMatch(name, "\A[\p{L}\p{N}][\p{L}\p{M}\p{N}_-]*\z", RegexOptions.CultureInvariant) Then Return Nothing
        Return name
    End Function

    ''' <summary>
    ''' Splits on semicolons and line breaks, trims each entry, drops empty ones and removes
    ''' case-insensitive duplicates, keeping the first spelling.
    ''' </summary>
    Public Shared Function SplitPatterns(value As String) As IEnumerable(Of String)
        Return (If(value, String.Empty)).Split(New Char() {";"c, ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries).Select(Function(item) item.Trim()).Where(Function(item) item.Length > 0).Distinct(StringComparer.OrdinalIgnoreCase)
    End Function

    Private Function ReplaceLiteral(inputText As String, sourcePattern As String, replacement As String, matchInsideWords As Boolean) As String
        If String.IsNullOrWhiteSpace(sourcePattern) Then Return inputText

        Dim normalizedSource = sourcePattern.Trim()
        ' The pattern's words are joined with \s+ so that any whitespace run in the input matches,
        ' such as a line break between two dictated words.
        Dim pattern = String.Join("\s+", Regex.Split(normalizedSource, "\s+").Select(Function(part) Regex.Escape(part)))
        If Not matchInsideWords Then
            Dim first = normalizedSource(0)
            Dim last = normalizedSource(normalizedSource.Length - 1)
            ' Word-boundary lookarounds are added only at edges where the pattern has a letter or
            ' digit, so a pattern that ends in punctuation can still match right before a letter.
            If Char.IsLetterOrDigit(first) Then pattern = "(?<![\p{L}\p{M}\p{N}])" & pattern
            If Char.IsLetterOrDigit(last) Then pattern &= "(?![\p{L}\p{M}\p{N}])"
        End If
        ' The replacement comes from an evaluator, so "$" in the rule text is inserted literally
        ' rather than read as a group reference, and each match gets its own case-adapted
        ' replacement.
        Return Regex.Replace(inputText, pattern, Function(match) ResolveTextReplacement(match.Value, normalizedSource, replacement), RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant)
    End Function

    ''' <summary>
    ''' Each input word is compared in lowercase against the pattern. The length check skips the
    ''' distance computation when the lengths alone exceed the tolerance; for example, "Zeille" is
    ''' within tolerance 1 of "zeile" and gets replaced.
    ''' </summary>
    Private Function ReplaceFuzzyWord(inputText As String, sourcePattern As String, replacement As String, tolerance As Integer, matchInsideWords As Boolean) As String
        Dim normalizedSource = sourcePattern.ToLowerInvariant()
        Return WordPattern.Replace(inputText, Function(match)
                                                  If matchInsideWords Then
                                                      Return ReplaceFuzzySubstrings(match.Value, sourcePattern, normalizedSource, replacement, tolerance)
                                                  End If

                                                  Dim word = match.Value.ToLowerInvariant()
                                                  If Math.Abs(word.Length - normalizedSource.Length) <= tolerance AndAlso LevenshteinDistance(word, normalizedSource, tolerance) <= tolerance Then
                                                      Return ResolveTextReplacement(match.Value, sourcePattern, replacement)
                                                  End If
                                                  Return match.Value
                                              End Function)
    End Function

    ''' <summary>
    ''' Tries every substring whose length is within ±tolerance of the pattern (at least 1) and
    ''' keeps those within tolerance. It then greedily picks non-overlapping spans: lowest distance
    ''' first, then length closest to the pattern, then leftmost. A word shorter than the minimum
    ''' length is returned unchanged.
    ''' </summary>
    Private Function ReplaceFuzzySubstrings(word As String, sourcePattern As String, normalizedSource As String, replacement As String, tolerance As Integer) As String
        Dim candidates As New List(Of FuzzySegment)()
        Dim minimumLength = Math.Max(1, normalizedSource.Length - tolerance)
        Dim maximumLength = normalizedSource.Length + tolerance

        For startIndex = 0 To word.Length - minimumLength
            For length = minimumLength To Math.Min(maximumLength, word.Length - startIndex)
                Dim distance = LevenshteinDistance(word.Substring(startIndex, length).ToLowerInvariant(), normalizedSource, tolerance)
                If distance <= tolerance Then candidates.Add(New FuzzySegment() With {.StartIndex = startIndex, .Length = length, .Distance = distance})
            Next
        Next

        Dim selected As New List(Of FuzzySegment)()
        For Each candidate In candidates.OrderBy(Function(item) item.Distance).ThenBy(Function(item) Math.Abs(item.Length - normalizedSource.Length)).ThenBy(Function(item) item.StartIndex)
            ' Treats both spans as half-open ranges; spans that only touch end to start do not
            ' overlap.
            If selected.Any(Function(existing) candidate.StartIndex < existing.StartIndex + existing.Length AndAlso existing.StartIndex < candidate.StartIndex + candidate.Length) Then Continue For
            selected.Add(candidate)
        Next

        If selected.Count = 0 Then Return word

        Dim result As New StringBuilder()
        Dim destinationIndex As Integer = 0
        ' Rebuilds the word left to right, copying the untouched gaps and inserting a replacement
        ' for each chosen span.
        For Each segment In selected.OrderBy(Function(item) item.StartIndex)
            result.Append(word, destinationIndex, segment.StartIndex - destinationIndex)
            Dim matchedText = word.Substring(segment.StartIndex, segment.Length)
            result.Append(ResolveTextReplacement(matchedText, sourcePattern, replacement))
            destinationIndex = segment.StartIndex + segment.Length
        Next
        result.Append(word, destinationIndex, word.Length - destinationIndex)
        Return result.ToString()
    End Function

    ''' <summary>
    ''' Expands control tokens first, then adapts the case, then resolves {APPPATH}. Because
    ''' AppPathPattern ignores case, a placeholder that was lowercased or uppercased still resolves,
    ''' and the inserted path keeps its own case.
    ''' </summary>
    Private Function ResolveTextReplacement(matchedText As String, sourcePattern As String, replacement As String) As String
        Dim resolvedReplacement = TextControlPattern.Replace(If(replacement, String.Empty), Function(match)
                                                                                                Select Case match.Value.ToUpperInvariant()
                                                                                                    Case "{TAB}" : Return ControlChars.Tab
                                                                                                    Case "{CR}" : Return ControlChars.Cr
                                                                                                    Case "{LF}" : Return ControlChars.Lf
                                                                                                    Case "{SPACE}" : Return " "
                                                                                                    ' Covers RET, RETURN, ENTER, CRLF and NEWLINE, all
                                                                                                    ' of which become CRLF.
                                                                                                    Case Else : Return ControlChars.CrLf
                                                                                                End Select
                                                                                            End Function)
        Return ResolveVariables(ApplyReplacementCase(matchedText, sourcePattern, resolvedReplacement))
    End Function

    ''' <summary>
    ''' The case is adapted only when the spoken text's case differs from the pattern's. For the
    ''' pattern "zeile" and the replacement "Neue Zeile": "ZEILE" gives "NEUE ZEILE", "Zeile" gives
    ''' "Neue zeile", and "zeile" leaves "Neue Zeile" unchanged.
    ''' </summary>
    Private Shared Function ApplyReplacementCase(matchedText As String, sourcePattern As String, replacement As String) As String
        Dim sourceCase = DetectLetterCase(matchedText)
        Dim patternCase = DetectLetterCase(sourcePattern)

        If sourceCase = LetterCaseKind.Mixed OrElse sourceCase = patternCase Then Return replacement
        Select Case sourceCase
            Case LetterCaseKind.Lower : Return replacement.ToLowerInvariant()
            Case LetterCaseKind.Upper : Return replacement.ToUpperInvariant()
            Case LetterCaseKind.Title
                Dim normalized = replacement.ToLowerInvariant()
                For index = 0 To normalized.Length - 1
                    If Char.IsLetter(normalized(index)) Then Return normalized.Substring(0, index) & Char.ToUpperInvariant(normalized(index)) & normalized.Substring(index + 1)
                Next
                Return normalized
            Case Else : Return replacement
        End Select
    End Function

    ''' <summary>
    ''' Only letters are considered, so "A1" counts as Upper. A single capital letter such as "A" is
    ''' Upper, not Title, because the Upper test comes first.
    ''' </summary>
    Private Shared Function DetectLetterCase(value As String) As LetterCaseKind
        Dim letters = New String((If(value, String.Empty)).Where(Function(character) Char.IsLetter(character)).ToArray())
        If letters.Length = 0 Then Return LetterCaseKind.Mixed
        If letters.All(Function(character) Char.IsLower(character)) Then Return LetterCaseKind.Lower
        If letters.All(Function(character) Char.IsUpper(character)) Then Return LetterCaseKind.Upper
        If Char.IsUpper(letters(0)) AndAlso letters.Skip(1).All(Function(character) Char.IsLower(character)) Then Return LetterCaseKind.Title
        Return LetterCaseKind.Mixed
    End Function

    Private Shared Function IsFuzzyWordCandidate(value As String) As Boolean
        ' The first word match must cover the whole string, which excludes patterns that contain
        ' spaces or punctuation.
        Return value.Length >= 5 AndAlso WordPattern.Match(value).Value.Length = value.Length
    End Function

    ''' <summary>
    ''' For example, "  Neue   Zeile. " becomes "neue zeile". Only trailing punctuation is removed;
    ''' punctuation inside the text stays.
    ''' </summary>
    Private Shared Function NormalizeCommand(value As String) As String
        Return WhiteSpacePattern.Replace((If(value, String.Empty)).Trim(), " ").TrimEnd("."c, ","c, ";"c, ":"c, "!"c, "?"c).Trim().ToLowerInvariant()
    End Function

    ''' <summary>
    ''' Uses two rolling rows. Any result above maximumDistance is reported as maximumDistance + 1
    ''' rather than its exact value, which is enough for the callers' "&lt;= tolerance" tests.
    ''' </summary>
    Private Shared Function LevenshteinDistance(left As String, right As String, maximumDistance As Integer) As Integer
        If Math.Abs(left.Length - right.Length) > maximumDistance Then Return maximumDistance + 1

        Dim previous(right.Length) As Integer
        Dim current(right.Length) As Integer
        For index = 0 To right.Length : previous(index) = index : Next
        For leftIndex = 1 To left.Length
            current(0) = leftIndex
            Dim rowMinimum = current(0)
            For rightIndex = 1 To right.Length
                Dim substitutionCost = If(left(leftIndex - 1) = right(rightIndex - 1), 0, 1)
                current(rightIndex) = Math.Min(Math.Min(current(rightIndex - 1) + 1, previous(rightIndex) + 1), previous(rightIndex - 1) + substitutionCost)
                rowMinimum = Math.Min(rowMinimum, current(rightIndex))
            Next
            ' Row minima never decrease from one row to the next, so once a whole row exceeds the
            ' bound, the final distance cannot come back within it.
            If rowMinimum > maximumDistance Then Return maximumDistance + 1
            Dim swap = previous : previous = current : current = swap
        Next
        Return previous(right.Length)
    End Function

    ''' <summary>
    ''' One candidate span inside a word for ReplaceFuzzySubstrings, together with its edit distance
    ''' from the pattern.
    ''' </summary>
    Private NotInheritable Class FuzzySegment
        Public Property StartIndex As Integer
        Public Property Length As Integer
        Public Property Distance As Integer
    End Class
End Class
End Namespace
