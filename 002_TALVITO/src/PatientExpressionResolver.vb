' Resolves a single patient record from a free-text subject (Betreff) and returns the accompanying
' text with any leading document-type label removed. The subject is normalized, exactly one
' document type must be recognized through the alias table, and then every patient row is read
' from an Access database over OleDb. Case numbers written after configured words and complete
' names (exact first, then typo-tolerant) are matched against those rows and intersected. All
' settings and the result fields are shared instance state, written under one lock per call, so
' the read-only result properties describe only the most recent call. The return value is a
' PatientID, or -1/-2 with a German message in LastFailureReason.
Option Strict On
Option Explicit On

Imports System
Imports System.Collections.Generic
Imports System.Data
Imports System.Data.OleDb
Imports System.Globalization
Imports System.IO
Imports System.Linq
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Text.RegularExpressions

<ComVisible(False)>
Public NotInheritable Class PatientExpressionResolver
    ''' <summary>
    ''' Returned instead of a PatientID for empty input, an unrecognized or ambiguous document type,
    ''' an empty body, an unknown case number, no name or number at all, or a name/number mismatch.
    ''' </summary>
    Public Const PatientNotFound As Long = -1
    ''' <summary>
    ''' Returned only when the candidates left after name and case-number filtering still span more
    ''' than one distinct PatientID.
    ''' </summary>
    Public Const MultiplePatientsFound As Long = -2

    ''' <summary>
    ''' Both public overloads take this lock, so settings replaced by one call and the result fields
    ''' never mix between concurrent calls on one instance. Monitor locks are re-entrant, so the
    ''' six-argument overload can call the four-argument one while holding it. The result getters
    ''' read without the lock.
    ''' </summary>
    Private ReadOnly _stateLock As New Object()
    ''' <summary>
    ''' These result fields are cleared at the start of every resolve call and, except
    ''' _patientFallNrWasInSubject, are set only when exactly one patient is resolved.
    ''' </summary>
    Private _extractedPatientFallNr As String
    ''' <summary>
    ''' Set as soon as case numbers are extracted, so it stays True even when the call later fails,
    ''' for example because the number is not in the table.
    ''' </summary>
    Private _patientFallNrWasInSubject As Boolean
    Private _matchedPatientName As String
    Private _matchedPatientFirstName As String
    ''' <summary>
    ''' Empty after success; otherwise a German message naming the first check that failed.
    ''' </summary>
    Private _lastFailureReason As String

    Sub New()
        ' The default database is Stammdat.MDB in the application base directory, not in the
        ' current working directory.
        Me.New(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Stammdat.MDB"))
    End Sub

    Sub New(databasePath As String)
        Me.DatabasePath = databasePath
    End Sub

    Public Property DatabasePath As String
    ''' <summary>
    ''' When empty, OpenConnection tries its built-in provider list in order; otherwise only this
    ''' provider is tried.
    ''' </summary>
    Public Property OleDbProvider As String
    'These settings are kept instance-based. The resolver is therefore safe to use as VB6 object instance
    'or inside ASP.NET without process-wide state between concurrent requests.
    Public Property PatientWords As IList(Of String) = New List(Of String) From {"Patient", "Patientin"}
    ''' <summary>
    ''' Listing order does not matter: ExtractCaseNumberValues normalizes these words, drops
    ''' duplicates ("Patient-Nr" and "Patient Nr" both become "patient nr") and tries longer words
    ''' first.
    ''' </summary>
    Public Property CaseNumberWords As IList(Of String) = New List(Of String) From {
        "Patient Nummer", "Patient Nr", "Patient-Nr", "Patientennummer", "PatientFallNr",
        "Patient Fall Nr", "Fallnummer", "Fall Nr", "Nummer", "Nr"
    }
    ''' <summary>
    ''' Maps an alias to its canonical document type; keys are compared case-insensitively and
    ''' matched as whole words against the normalized subject.
    ''' </summary>
    Public Property ObjectNameAliases As IDictionary(Of String, String) = CreateDefaultObjectNameAliases()
    'By default the resolver processes any Betreff that contains a configured dokumentation word and a patient fall number or a complete patient name.
    'Set RequirePatientWordForName to True only when an additional patient-name lookup must also require a configured patient word such as "Patient"/"Patientin".
    Public Property RequirePatientWordForName As Boolean = False
    ''' <summary>
    ''' Subject, aliases, names, patient words and case numbers all pass through NormalizeWords, so
    ''' this switch changes every comparison at once: with True, "Müller" and "Muller" are equal.
    ''' </summary>
    Public Property IgnoreDiacritics As Boolean = True
    'If RemoveLeadingObjectNameFromText is True, an object name at the start of the text is removed, only in Extractettext.
    Public Property RemoveLeadingObjectNameFromText As Boolean = True

    ''' <summary>
    ''' Table and column names are bracket-quoted by QuoteIdentifier before they are joined into the
    ''' SELECT, so names containing spaces work.
    ''' </summary>
    Public Property TableName As String = "Patientenstammdaten"
    Public Property PatientIdColumn As String = "PatientID"
    Public Property LastNameColumn As String = "Name"
    Public Property FirstNameColumn As String = "Vorname"
    Public Property CaseNumberColumn As String = "PatientFallNr"

    ReadOnly Property ExtractedPatientFallNr() As String
        Get
            Return Me._extractedPatientFallNr
        End Get
    End Property

    ReadOnly Property PatientFallNrWasInSubject() As Boolean
        Get
            Return Me._patientFallNrWasInSubject
        End Get
    End Property

    ReadOnly Property MatchedPatientName() As String
        Get
            Return Me._matchedPatientName
        End Get
    End Property

    ReadOnly Property MatchedPatientFirstName() As String
        Get
            Return Me._matchedPatientFirstName
        End Get
    End Property

    ReadOnly Property LastFailureReason() As String
        Get
            Return Me._lastFailureReason
        End Get
    End Property

    ''' <summary>
    ''' Non-blank extra strings replace the instance settings for this and all later calls; a blank
    ''' value keeps the current setting. Case words are replaced entirely, while parsed alias
    ''' entries are layered over the built-in defaults, not over earlier custom aliases. Example:
    ''' "Arztbrief;Brief=Arztbrief" adds two aliases of the type Arztbrief.
    ''' </summary>
    Public Function GetPatientFromExpression(Betreff As String, Text As String, ByRef Extractettext As String, ByRef ExtractedObjectName As String, CaseNumberWordsValue As String, ObjectNameAliasesValue As String) As Long
        SyncLock _stateLock
            If Not String.IsNullOrWhiteSpace(CaseNumberWordsValue) Then
                'CaseNumberWords wird als durch ";", "|" oder "," getrennte Liste übergeben.
                Me.CaseNumberWords = SplitConfigurationValues(CaseNumberWordsValue, True)
            End If

            If Not String.IsNullOrWhiteSpace(ObjectNameAliasesValue) Then
                'ObjectNameAliases wird als durch ";" oder "|" getrennte Liste von Alias=Name übergeben.
                'Es ergänzt die eingebauten Dokumentationsarten um neue Wortarten.
                Dim aliases As IDictionary(Of String, String) = CreateDefaultObjectNameAliases()
                For Each [alias] As KeyValuePair(Of String, String) In ParseObjectNameAliases(ObjectNameAliasesValue)
                    aliases([alias].Key) = [alias].Value
                Next
                Me.ObjectNameAliases = aliases
            End If

            ' Still holding the lock here makes the settings change and the resolve one
            ' indivisible step.
            Return GetPatientFromExpression(Betreff, Text, Extractettext, ExtractedObjectName)
        End SyncLock
    End Function

    ''' <summary>
    ''' Document type and body are checked before the database is touched, so those failures need no
    ''' database access. Problems with path, file or provider throw instead of returning
    ''' PatientNotFound.
    ''' </summary>
    Public Function GetPatientFromExpression(Betreff As String, Text As String, ByRef Extractettext As String, ByRef ExtractedObjectName As String) As Long
        SyncLock _stateLock
            ' Clears outputs and result fields first, so a failing call never leaves data from an
            ' earlier call behind.
            ResetResult(Extractettext, ExtractedObjectName)

            If String.IsNullOrWhiteSpace(Betreff) Then
                _lastFailureReason = "Der Betreff ist leer."
                Return PatientNotFound
            End If

            Dim subject As String = NormalizeWords(Betreff)
            ' Exactly one canonical type is required; several aliases of the same type count as
            ' one.
            Dim objectNames As List(Of String) = FindObjectNames(subject)
            If objectNames.Count <> 1 Then
                _lastFailureReason = If(objectNames.Count = 0, "Die Dokumentart konnte nicht erkannt werden.", "Der Betreff enthält mehrere unterschiedliche Dokumentarten.")
                Return PatientNotFound
            End If

            Dim body As String = ExtractBody(Text, objectNames(0))
            If String.IsNullOrWhiteSpace(body) Then
                _lastFailureReason = "Der zu extrahierende Dokumenttext ist leer."
                Return PatientNotFound
            End If

            ' The whole table is read on every call; nothing is cached between calls.
            Dim patients As List(Of PatientRecord) = ReadPatients()
            ' Database case numbers are normalized like the subject numbers; this set only decides
            ' how many digit tokens ExtractCaseNumberValues joins.
            Dim caseNumbers As List(Of String) = ExtractCaseNumberValues(subject, New HashSet(Of String)(patients.[Select](Function(patient) NormalizeIdentifier(patient.CaseNumber))))
            _patientFallNrWasInSubject = caseNumbers.Count > 0
            Dim hasPatientWord As Boolean = ContainsAnyPhrase(subject, Me.PatientWords)
            Dim nameMatches As New List(Of PatientRecord)()

            ' When a patient word is required but absent, nameMatches stays empty and only case
            ' numbers can identify the patient.
            If Not Me.RequirePatientWordForName OrElse hasPatientWord Then
                nameMatches = FindPatientNameMatches(subject, patients)
            End If

            If nameMatches.Count = 0 AndAlso caseNumbers.Count = 0 Then
                _lastFailureReason = "Im Betreff wurde weder eine bekannte Fallnummer noch ein vollständiger Patientenname erkannt."
                Return PatientNotFound
            End If

            ' Starts from every patient; without a name match only the case-number filters narrow
            ' it.
            Dim candidates As IEnumerable(Of PatientRecord) = patients
            If nameMatches.Count > 0 Then
                'If the complete name matches but the case number found in the subject belongs to another patient,
                'no patient is returned. This avoids wrong patient data if there are ambiguous names.
                Dim nameMatchIds As HashSet(Of Long) = New HashSet(Of Long)(nameMatches.[Select](Function(patient) patient.PatientId))
                ' Where is deferred; none of these filters runs until the GroupBy...ToList below.
                candidates = candidates.Where(Function(patient) nameMatchIds.Contains(patient.PatientId))
            End If

            ' Every case number in the subject must exist and all filters intersect: "fall nr 4711
            ' nr 4712" with numbers of two different patients leaves no candidate and ends with
            ' the name/number mismatch message.
            For Each caseNumber As String In caseNumbers
                Dim caseNumberMatches As List(Of PatientRecord) = patients.Where(Function(patient) NormalizeIdentifier(patient.CaseNumber) = caseNumber).ToList()

                ' Whatever token follows a case word counts, so "fall nr meier" yields "meier" and
                ' ends here unless that is a stored case number.
                If caseNumberMatches.Count = 0 Then
                    _lastFailureReason = "Die im Betreff genannte Fallnummer wurde nicht gefunden."
                    Return PatientNotFound
                End If

                ' Declared inside the loop, so each deferred lambda captures its own set rather
                ' than the last one.
                Dim caseMatchIds As HashSet(Of Long) = New HashSet(Of Long)(caseNumberMatches.[Select](Function(patient) patient.PatientId))
                candidates = candidates.Where(Function(patient) caseMatchIds.Contains(patient.PatientId))
            Next

            ' Rows sharing a PatientID collapse to the first, so duplicate rows alone never
            ' produce MultiplePatientsFound.
            Dim resolvedPatients As List(Of PatientRecord) = candidates.GroupBy(Function(patient) patient.PatientId).[Select](Function(group) group.First()).ToList()
            If resolvedPatients.Count = 0 Then
                _lastFailureReason = "Name und Fallnummer gehören nicht zum selben Patienten."
                Return PatientNotFound
            End If

            ' For example, two patients both stored as Meier Anna and no case number in the
            ' subject.
            If resolvedPatients.Count > 1 Then
                _lastFailureReason = "Der Betreff passt zu mehreren Patienten."
                Return MultiplePatientsFound
            End If

            Dim resolvedPatient As PatientRecord = resolvedPatients(0)
            ' The ByRef outputs are written only here, on success.
            Extractettext = body
            ExtractedObjectName = objectNames(0)
            _extractedPatientFallNr = resolvedPatient.CaseNumber
            _matchedPatientName = resolvedPatient.LastName
            _matchedPatientFirstName = resolvedPatient.FirstName
            _lastFailureReason = String.Empty
            Return resolvedPatient.PatientId
        End SyncLock
    End Function

    Private Sub ResetResult(ByRef extractedText As String, ByRef extractedObjectName As String)
        extractedText = String.Empty
        extractedObjectName = String.Empty
        Me._extractedPatientFallNr = String.Empty
        Me._patientFallNrWasInSubject = False
        Me._matchedPatientName = String.Empty
        Me._matchedPatientFirstName = String.Empty
        Me._lastFailureReason = String.Empty
    End Sub

    ''' <summary>
    ''' Returns the distinct canonical names whose alias occurs as whole words: "verlaufsbericht
    ''' meier" yields "Verlaufsdokumentation", while "verlaufsdokumentationen" matches no alias.
    ''' Entries with a blank key or value are skipped.
    ''' </summary>
    Private Function FindObjectNames(normalizedSubject As String) As List(Of String)
        Dim result As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        If Me.ObjectNameAliases Is Nothing Then Return result.ToList()

        For Each [alias] As KeyValuePair(Of String, String) In Me.ObjectNameAliases
            If String.IsNullOrWhiteSpace([alias].Key) OrElse String.IsNullOrWhiteSpace([alias].Value) Then Continue For
            If ContainsPhrase(normalizedSubject, NormalizeWords([alias].Key)) Then
                result.Add([alias].Value.Trim())
            End If
        Next

        Return result.ToList()
    End Function

    ''' <summary>
    ''' Removes one leading alias of the detected type when a colon, dash or line break follows:
    ''' "Verlauf: stabil" becomes "stabil", "Verlauf stabil" stays unchanged. It works on the raw
    ''' text, so case is ignored and inner whitespace is flexible, but diacritics are not folded.
    ''' </summary>
    Private Function ExtractBody(value As String, canonicalObjectName As String) As String
        If String.IsNullOrWhiteSpace(value) Then Return String.Empty

        Dim normalized As String = value.Trim()
        If Not RemoveLeadingObjectNameFromText OrElse Me.ObjectNameAliases Is Nothing Then Return normalized

        ' Aliases of the detected type only, tried longest first; the first one that changes the
        ' text ends the search, so at most one prefix is removed.
        Dim prefixes As IEnumerable(Of String) = Me.ObjectNameAliases.
            Where(Function(pair) String.Equals(pair.Value, canonicalObjectName, StringComparison.OrdinalIgnoreCase)).
            [Select](Function(pair) pair.Key).
            Where(Function(aliasValue) Not String.IsNullOrWhiteSpace(aliasValue)).
            OrderByDescending(Function(aliasValue) aliasValue.Length)

        For Each aliasValue As String In prefixes
            Dim pattern As String = "^\s*" & FlexibleLiteralPattern(aliasValue) & "\s*(?:[:\-–—]\s*|\r?\n\s*)"
            Dim updated As String = Regex.Replace(normalized, pattern, String.Empty, RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant)
            ' The pattern is anchored at the start, so a changed length means exactly that one
            ' prefix was removed.
            If updated.Length <> normalized.Length Then Return updated.Trim()
        Next

        Return normalized
    End Function

    ''' <summary>
    ''' Collects normalized case numbers written after any case word; repeats, such as the same
    ''' number found via "patient nr" and via "nr", collapse in the set.
    ''' </summary>
    Private Function ExtractCaseNumberValues(normalizedSubject As String, knownCaseNumbers As HashSet(Of String)) As List(Of String)
        Dim values As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        If Me.CaseNumberWords Is Nothing Then Return values.ToList()

        Dim words As List(Of String) = Me.CaseNumberWords.
            Where(Function(word) Not String.IsNullOrWhiteSpace(word)).
            [Select](Function(word) NormalizeWords(word)).
            Where(Function(word) word.Length > 0).
            Distinct(StringComparer.OrdinalIgnoreCase).
            OrderByDescending(Function(word) word.Length).
            ToList()

        For Each word As String In words
            ' Example: the word "patient nr" becomes "patient\s+nr". The subject "verlauf
            ' patient nr 4711 meier anna" then yields "4711". Whatever token follows the word
            ' is taken, letters included. A number written with hyphens, slashes or spaces
            ' arrives as several tokens ("fall nr 2024 0815"); the following tokens that start
            ' with a digit are joined to it as far as they give a known case number.
            Dim pattern As String = "(?:^| )" & Regex.Escape(word).Replace("\ ", "\s+") & "\s+(?<number>[\p{L}\p{N}][\p{L}\p{N}]*(?: \p{N}[\p{L}\p{N}]*)*)(?=$| )"
            For Each match As Match In Regex.Matches(normalizedSubject, pattern, RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant)
                Dim tokens As String() = match.Groups("number").Value.Split(" "c)
                Dim tokenCount As Integer = tokens.Length
                ' Drops trailing tokens until the joined string is a stored number: "2024 0815 12"
                ' tries "2024081512", then "20240815", then falls back to "2024" alone even if
                ' that is unknown.
                Do While tokenCount > 1 AndAlso Not knownCaseNumbers.Contains(String.Concat(tokens.Take(tokenCount)))
                    tokenCount -= 1
                Loop
                Dim normalizedNumber As String = NormalizeIdentifier(String.Concat(tokens.Take(tokenCount)))
                If normalizedNumber.Length > 0 Then
                    values.Add(normalizedNumber)
                End If
            Next
        Next

        Return values.ToList()
    End Function

    ''' <summary>
    ''' One exact match for any patient suppresses the tolerant check for all patients.
    ''' </summary>
    Private Function FindPatientNameMatches(normalizedSubject As String, patients As IEnumerable(Of PatientRecord)) As List(Of PatientRecord)
        'First an exact token-sequence match is used. If no patient matches exactly,
        'a letter-difference check between the subject and the database values is performed.
        Dim exactMatches As List(Of PatientRecord) = patients.Where(Function(patient) PatientNameOccursExactly(normalizedSubject, patient)).ToList()
        If exactMatches.Count > 0 Then Return exactMatches

        Return patients.Where(Function(patient) PatientNameOccursTolerantly(normalizedSubject, patient)).ToList()
    End Function

    ''' <summary>
    ''' Last and first name must appear as a whole-word phrase in either order, e.g. "meier anna" or
    ''' "anna meier"; a first name "Anna-Lena" becomes "anna lena". Patients missing either name
    ''' never match by name.
    ''' </summary>
    Private Function PatientNameOccursExactly(normalizedSubject As String, patient As PatientRecord) As Boolean
        Dim normalizedLastName As String = NormalizeWords(patient.LastName)
        Dim normalizedFirstName As String = NormalizeWords(patient.FirstName)
        If normalizedLastName.Length = 0 OrElse normalizedFirstName.Length = 0 Then Return False

        Return ContainsPhrase(normalizedSubject, normalizedLastName & " " & normalizedFirstName) OrElse
            ContainsPhrase(normalizedSubject, normalizedFirstName & " " & normalizedLastName)
    End Function

    ''' <summary>
    ''' Compares token by token so multi-word names can each carry a small typo.
    ''' </summary>
    Private Function PatientNameOccursTolerantly(normalizedSubject As String, patient As PatientRecord) As Boolean
        Dim subjectTokens As String() = SplitWords(normalizedSubject)
        Dim lastNameTokens As String() = SplitWords(NormalizeWords(patient.LastName))
        Dim firstNameTokens As String() = SplitWords(NormalizeWords(patient.FirstName))
        If subjectTokens.Length = 0 OrElse lastNameTokens.Length = 0 OrElse firstNameTokens.Length = 0 Then Return False

        Dim lastNameFirstName As String() = lastNameTokens.Concat(firstNameTokens).ToArray()
        Dim firstNameLastName As String() = firstNameTokens.Concat(lastNameTokens).ToArray()
        Return TolerantSequenceOccurs(subjectTokens, lastNameFirstName) OrElse
            TolerantSequenceOccurs(subjectTokens, firstNameLastName)
    End Function

    Private Shared Function SplitWords(value As String) As String()
        If String.IsNullOrWhiteSpace(value) Then Return New String() {}
        Return value.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
    End Function

    ''' <summary>
    ''' Slides a window over the subject; each aligned token pair must pass
    ''' TryGetTolerantTokenDistance, the total may be at most 2, and one token must be exact unless
    ''' all name tokens have five or more letters. "maier anna" vs Meier Anna: 1 + 0, one exact,
    ''' matches. "maier annna": 1 + 1, no exact, "anna" is short, no match.
    ''' </summary>
    Private Shared Function TolerantSequenceOccurs(subjectTokens As String(), nameTokens As String()) As Boolean
        If nameTokens.Length = 0 OrElse subjectTokens.Length < nameTokens.Length Then Return False

        For startIndex As Integer = 0 To subjectTokens.Length - nameTokens.Length
            Dim totalDistance As Integer = 0
            Dim exactTokenCount As Integer = 0
            Dim matches As Boolean = True

            For offset As Integer = 0 To nameTokens.Length - 1
                Dim tokenDistance As Integer = 0
                If Not TryGetTolerantTokenDistance(subjectTokens(startIndex + offset), nameTokens(offset), tokenDistance) Then
                    matches = False
                    Exit For
                End If

                totalDistance += tokenDistance
                If tokenDistance = 0 Then exactTokenCount += 1
            Next

            If matches AndAlso totalDistance <= 2 AndAlso
                (exactTokenCount > 0 OrElse (nameTokens.Length >= 2 AndAlso nameTokens.All(Function(token) token.Length >= 5))) Then
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Tokens under four letters, differing in length by more than two, or with different first
    ''' letters never match tolerantly. "maier" vs "meier": lengths 5, allowed distance 1, distance
    ''' 1, similarity 0.8, accepted.
    ''' </summary>
    Private Shared Function TryGetTolerantTokenDistance(actual As String, expected As String, ByRef distance As Integer) As Boolean
        distance = Integer.MaxValue
        If String.Equals(actual, expected, StringComparison.OrdinalIgnoreCase) Then
            distance = 0
            Return True
        End If

        Dim maxLength As Integer = Math.Max(actual.Length, expected.Length)
        Dim minLength As Integer = Math.Min(actual.Length, expected.Length)
        If minLength < 4 OrElse maxLength - minLength > 2 Then Return False
        If Char.ToLowerInvariant(actual(0)) <> Char.ToLowerInvariant(expected(0)) Then Return False

        ' Words of eight or more letters may differ by two edits, shorter ones by one.
        Dim maximumDistance As Integer = If(maxLength >= 8, 2, 1)
        distance = LevenshteinDistance(actual, expected, maximumDistance)
        If distance > maximumDistance Then Return False

        Dim similarity As Double = 1.0R - CDbl(distance) / CDbl(maxLength)
        Return similarity >= 0.72R
    End Function

    ''' <summary>
    ''' Two-row Levenshtein, stopped early: a row minimum never falls in later rows, so once it
    ''' exceeds the bound maximumDistance + 1 is final. The character comparison is case-sensitive;
    ''' callers pass lowercased tokens.
    ''' </summary>
    Private Shared Function LevenshteinDistance(leftValue As String, rightValue As String, maximumDistance As Integer) As Integer
        If Math.Abs(leftValue.Length - rightValue.Length) > maximumDistance Then Return maximumDistance + 1

        Dim previous(rightValue.Length) As Integer
        Dim current(rightValue.Length) As Integer

        For index As Integer = 0 To rightValue.Length
            previous(index) = index
        Next

        For leftIndex As Integer = 1 To leftValue.Length
            current(0) = leftIndex
            Dim rowMinimum As Integer = current(0)

            For rightIndex As Integer = 1 To rightValue.Length
                Dim substitutionCost As Integer = If(leftValue(leftIndex - 1) = rightValue(rightIndex - 1), 0, 1)
                current(rightIndex) = Math.Min(Math.Min(current(rightIndex - 1) + 1, previous(rightIndex) + 1),
                    previous(rightIndex - 1) + substitutionCost)
                If current(rightIndex) < rowMinimum Then rowMinimum = current(rightIndex)
            Next

            If rowMinimum > maximumDistance Then Return maximumDistance + 1
            Dim swap As Integer() = previous
            previous = current
            current = swap
        Next

        ' After the last swap previous holds the final row; with an empty left value the loop
        ' never runs and the right length is returned.
        Return previous(rightValue.Length)
    End Function

    Private Function ContainsAnyPhrase(normalizedText As String, phrases As IEnumerable(Of String)) As Boolean
        If phrases Is Nothing Then Return False

        For Each phrase As String In phrases
            If Not String.IsNullOrWhiteSpace(phrase) AndAlso ContainsPhrase(normalizedText, NormalizeWords(phrase)) Then
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Padding both sides with spaces matches only whole tokens: "nr" is not found in "nrw 12".
    ''' </summary>
    Private Shared Function ContainsPhrase(normalizedText As String, normalizedPhrase As String) As Boolean
        If normalizedPhrase.Length = 0 Then Return False
        Return (" " & normalizedText & " ").IndexOf(" " & normalizedPhrase & " ", StringComparison.OrdinalIgnoreCase) >= 0
    End Function

    ''' <summary>
    ''' With IgnoreDiacritics, "Müller-Lüdenscheidt, Jörg" becomes "muller ludenscheidt jorg"; with
    ''' False it becomes "müller lüdenscheidt jörg".
    ''' </summary>
    Private Function NormalizeWords(value As String) As String
        If String.IsNullOrWhiteSpace(value) Then Return String.Empty

        ' Repair runs before ToLowerInvariant because the broken sequences contain capital letters
        ' that lowercasing would alter.
        Dim temp As String = RepairCommonEncodingArtifacts(value).Trim().ToLowerInvariant()
        ' ß is replaced first because it has no decomposed form; FormD splits letters like ä into
        ' base letter plus a combining mark, which the loop drops.
        If Me.IgnoreDiacritics Then temp = temp.Replace("ß", "ss").Normalize(NormalizationForm.FormD)

        Dim builder As New StringBuilder(temp.Length)
        Dim previousWasSeparator As Boolean = True

        For Each character As Char In temp
            Dim category As UnicodeCategory = CharUnicodeInfo.GetUnicodeCategory(character)
            If Me.IgnoreDiacritics AndAlso category = UnicodeCategory.NonSpacingMark Then Continue For

            ' This character is dropped without becoming a separator, so the letters around it
            ' stay one word.
            If character = ChrW(65533) Then Continue For
            ' Any run of non-alphanumerics becomes one space; starting with previousWasSeparator
            ' True avoids a leading space.
            If Char.IsLetterOrDigit(character) Then
                builder.Append(character)
                previousWasSeparator = False
            ElseIf Not previousWasSeparator Then
                builder.Append(" "c)
                previousWasSeparator = True
            End If
        Next

        Return builder.ToString().Trim()
    End Function

    Private Shared Function RepairCommonEncodingArtifacts(value As String) As String
        If String.IsNullOrEmpty(value) Then Return String.Empty

        'Typical UTF-8 text nachträglich falsch als cp1252/latin-1 dekodiert:
        Return value.Replace("ÃŸ", "ß").
            Replace("Ã¤", "ä").Replace("Ã¶", "ö").Replace("Ã¼", "ü").
            Replace("Ã„", "Ä").Replace("Ã–", "Ö").Replace("Ãœ", "Ü").
            Replace("Ã" & ChrW(159), "ß")
    End Function

    ''' <summary>
    ''' Spaces are removed so numbers compare regardless of punctuation: "2024-0815" and "2024 0815"
    ''' both become "20240815".
    ''' </summary>
    Private Function NormalizeIdentifier(value As String) As String
        If String.IsNullOrWhiteSpace(value) Then Return String.Empty
        Return NormalizeWords(value).Replace(" ", String.Empty)
    End Function

    ''' <summary>
    ''' "Verlaufs bericht" becomes "Verlaufs\s+bericht", each word regex-escaped.
    ''' </summary>
    Private Shared Function FlexibleLiteralPattern(value As String) As String
        Dim parts As String() = Regex.Split(value.Trim(), "\s+")
        Return String.Join("\s+", parts.[Select](Function(part) Regex.Escape(part)))
    End Function

    ''' <summary>
    ''' Pieces are trimmed and empty ones dropped: ";;a| b" gives "a" and "b".
    ''' </summary>
    Private Shared Function SplitConfigurationValues(value As String, allowComma As Boolean) As IList(Of String)
        Dim separators As Char()
        separators = If(allowComma, New Char() {";"c, "|"c, ","c}, New Char() {";"c, "|"c})

        Return value.Split(separators, StringSplitOptions.RemoveEmptyEntries).
            [Select](Function(item) item.Trim()).
            Where(Function(item) item.Length > 0).
            ToList()
    End Function

    ''' <summary>
    ''' Splits only at the first "="; an alias without a canonical name maps to itself, and a later
    ''' duplicate alias overrides an earlier one case-insensitively.
    ''' </summary>
    Private Shared Function ParseObjectNameAliases(value As String) As IDictionary(Of String, String)
        Dim result As Dictionary(Of String, String) = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each item As String In SplitConfigurationValues(value, False)
            Dim parts As String() = item.Split(New Char() {"="c}, 2)
            Dim [alias] As String = parts(0).Trim()
            If [alias].Length = 0 Then Continue For
            Dim canonicalName As String = If(parts.Length = 2 AndAlso parts(1).Trim().Length > 0, parts(1).Trim(), [alias])
            result([alias]) = canonicalName
        Next
        Return result
    End Function

    ''' <summary>
    ''' A new dictionary on every call, so changes through the ObjectNameAliases property never
    ''' alter the defaults used by the six-argument overload.
    ''' </summary>
    Private Shared Function CreateDefaultObjectNameAliases() As IDictionary(Of String, String)
        Dim result As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        result.Add("Verlaufsdokumentation", "Verlaufsdokumentation")
        result.Add("Verlaufsdokument", "Verlaufsdokumentation")
        result.Add("Verlaufsdoku", "Verlaufsdokumentation")
        result.Add("Verlaufsbericht", "Verlaufsdokumentation")
        result.Add("Verlauf", "Verlaufsdokumentation")
        Return result
    End Function

    ''' <summary>
    ''' Rows with a NULL PatientID are skipped; other NULLs become empty strings, so such a patient
    ''' cannot match by name or by case number. A non-numeric ID makes Convert.ToInt64 throw.
    ''' </summary>
    Private Function ReadPatients() As List(Of PatientRecord)
        If String.IsNullOrWhiteSpace(Me.DatabasePath) Then
            Throw New InvalidOperationException("DatabasePath ist nicht gesetzt.")
        End If

        ' GetFullPath resolves a relative DatabasePath against the current directory.
        Dim fullPath As String = Path.GetFullPath(Me.DatabasePath)
        If Not File.Exists(fullPath) Then
            Throw New FileNotFoundException("Die Patientendatenbank wurde nicht gefunden.", fullPath)
        End If

        Dim sql As String = "SELECT " & QuoteIdentifier(Me.PatientIdColumn) & ", " &
            QuoteIdentifier(Me.LastNameColumn) & ", " &
            QuoteIdentifier(Me.FirstNameColumn) & ", " &
            QuoteIdentifier(Me.CaseNumberColumn) &
            " FROM " & QuoteIdentifier(Me.TableName)

        Using connection = OpenConnection(fullPath)
            Using command = New OleDbCommand(sql, connection)
                Using reader = command.ExecuteReader()
                    Dim result As New List(Of PatientRecord)()
                    Do While reader IsNot Nothing AndAlso reader.Read()
                        If reader.IsDBNull(0) Then Continue Do
                        result.Add(New PatientRecord() With {
                            .PatientId = Convert.ToInt64(reader.GetValue(0), CultureInfo.InvariantCulture),
                            .LastName = DbString(reader, 1),
                            .FirstName = DbString(reader, 2),
                            .CaseNumber = DbString(reader, 3)
                        })
                    Loop
                    Return result
                End Using
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Returns the first connection that opens, and the caller owns and disposes it; failed ones
    ''' are disposed here, and the final exception carries the last failure as inner exception.
    ''' </summary>
    Private Function OpenConnection(fullPath As String) As OleDbConnection
        Dim providers As IEnumerable(Of String)
        If String.IsNullOrWhiteSpace(Me.OleDbProvider) Then
            providers = {"Microsoft.Jet.OLEDB.4.0", "Microsoft.ACE.OLEDB.16.0", "Microsoft.ACE.OLEDB.12.0"}
        Else
            providers = {Me.OleDbProvider.Trim()}
        End If

        Dim failures As New List(Of Exception)()
        For Each provider As String In providers
            Dim connection = New OleDbConnection("Provider=" & provider & ";Data Source=" & fullPath & ";Persist Security Info=False;")
            Try
                connection.Open()
                Return connection
            Catch ex As Exception
                failures.Add(ex)
                connection.Dispose()
            End Try
        Next

        Throw New InvalidOperationException("Die Access-Datenbank konnte nicht geöffnet werden. Es wurde weder Microsoft.Jet.OLEDB.4.0 noch ein passender Microsoft.ACE.OLEDB-Provider gefunden beziehungsweise die Datenbank konnte mit diesen Providern nicht geöffnet werden.", failures.LastOrDefault())
    End Function

    Private Shared Function DbString(reader As OleDbDataReader, ordinal As Integer) As String
        If reader.IsDBNull(ordinal) Then Return String.Empty
        ' Values are trimmed so padding in the table does not break name or number comparison.
        Return Convert.ToString(reader.GetValue(ordinal), CultureInfo.InvariantCulture).Trim()
    End Function

    ''' <summary>
    ''' Brackets are doubled inside the name: "Fall]Nr" becomes "[Fall]]Nr]".
    ''' </summary>
    Private Shared Function QuoteIdentifier(value As String) As String
        If String.IsNullOrWhiteSpace(value) Then
            Throw New InvalidOperationException("Ein Datenbankbezeichner ist leer.")
        End If

        Return "[" & value.Replace("]", "]]") & "]"
    End Function

    ''' <summary>
    ''' Holds one table row; names and case number are already trimmed by DbString.
    ''' </summary>
    Private NotInheritable Class PatientRecord
        Public Property PatientId As Long
        Public Property LastName As String
        Public Property FirstName As String
        Public Property CaseNumber As String
    End Class
End Class
