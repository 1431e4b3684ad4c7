' Computes German public-holiday dates and uses them to count the chargeable days between two
' dates. Ostersonntag supplies Easter Sunday, and Feiertagsdatum derives every moveable feast from
' it by a fixed day offset. IstFeiertagIn decides whether a holiday applies nationwide or in a
' given state by masking Bundeslaender values. getDauer walks the date range day by day and calls
' those helpers for each day. It uses getBundeslandname to turn the caller's state abbreviation
' into the enum, and the remaining name and number lookups are plain two-way tables.
Partial Public Class FRAMEWORK


    ' Feiertagsberechnung/Datumsberechnung Start ===================================================================

    ''' <summary>Gibt das Datum des Ostersonntags eines Jahres zurück</summary>
    Private Function Ostersonntag(Optional Jahr As Long = 0) As Date
        Dim a, b, c, d, e, D1 As Long

        ' A year of 0, which is also the default, means the current year, so callers can omit it.
        If Jahr = 0 Then Jahr = Year(Now)

        ' a is the year's position in the 19-year lunar cycle, b is the century, and c and d are
        ' the lunar and solar century corrections. For 2024: a = 10, b = 20, c = 173 \ 25 - 2 = 4,
        ' d = 20 - 5 - 2 = 13.
        a = Jahr Mod 19
        b = Jahr \ 100
        c = (8 * b + 13) \ 25 - 2
        d = b - Jahr \ 400 - 2
        ' e is the number of days from March 22 to the paschal full moon. For 2024: (190 + 24) Mod
        ' 30 = 4.
        e = (19 * (Jahr Mod 19) + (15 - c + d) Mod 30) Mod 30
        ' These two exceptions pull the extreme values of e down by one day, so that with D1 at
        ' most 6 the day index e + D1 + 22 never exceeds 56, which is April 25.
        If (e = 28) Then
            If (a > 10) Then e = 27
        ElseIf (e = 29) Then
            e = 28
        End If
        ' D1 is the number of days from the full moon to the following Sunday. For 2024: (13 + 24
        ' + 0 + 4 + 6) Mod 7 = 47 Mod 7 = 5.
        D1 = (d + 6 * e + 2 * (Jahr Mod 4) + 4 * (Jahr Mod 7) + 6) Mod 7
        ' The day is counted from March, and DateSerial rolls an overflow into April. For 2024 the
        ' day is 4 + 5 + 22 = 31, giving March 31, while a day of 35 would give April 4.
        Ostersonntag = DateSerial(Jahr, 3, e + D1 + 22)
    End Function

    ''' <summary>Gibt das Datum des angegebenen Gesetzlichen deutschen Feiertages zurück (inkl. Berücksichtigung der Schaltjahre)</summary>
    Private Function Feiertagsdatum(Feiertag As feiertage, Optional Jahr As Long = 0) As Date
        ' As in Ostersonntag, a year of 0 means the current year.
        If Jahr = 0 Then Jahr = Year(Now)

        ' Fixed holidays come straight from DateSerial, and moveable ones are offsets from Easter
        ' Sunday. A value with no matching case leaves the function without a Return, so it yields
        ' the default Date.
        Select Case Feiertag
            Case feiertage.NewYearsDay
                Return DateSerial(Jahr, 1, 1)
            Case feiertage.ftErscheinungsfest
                Return DateSerial(Jahr, 1, 6)
            Case feiertage.ftKarfreitag
                Return DateAdd(DateInterval.Day, -2, Ostersonntag(Jahr))
            Case feiertage.ftOstersonntag
                Return Ostersonntag(Jahr)
            Case feiertage.ftOstermontag
                Return DateAdd(DateInterval.Day, +1, Ostersonntag(Jahr))
            Case feiertage.ftMaifeiertag
                Return DateSerial(Jahr, 5, 1)
            Case feiertage.ftChristiHimmelfahrt
                ' The offsets are +39 for Ascension, +50 for Whit Monday and +60 for Corpus
                ' Christi. The Easter calculation runs again on every call.
                Return DateAdd(DateInterval.Day, +39, Ostersonntag(Jahr))
            Case feiertage.ftPfingstmontag
                Return DateAdd(DateInterval.Day, +50, Ostersonntag(Jahr))
            Case feiertage.ftFronleichnam
                Return DateAdd(DateInterval.Day, +60, Ostersonntag(Jahr))
            Case feiertage.ftMariaeHimmelfahrt
                Return DateSerial(Jahr, 8, 15)
            Case feiertage.ftTagDerEinheit
                Return DateSerial(Jahr, 10, 3)
            Case feiertage.ftReformationstag
                Return DateSerial(Jahr, 10, 31)
            Case feiertage.ftAllerheiligen
                Return DateSerial(Jahr, 11, 1)
            Case feiertage.ftBussUndBettag 'Buß- und Bettag = Mittwoch vor dem 23. November
                ' Weekday with vbMonday gives 1 for Monday through 7 for Sunday. The day
                ' expression is -7 - w, and DateSerial counts back from November 30, so the result
                ' is November 23 - w. For 2024, December 25 is a Wednesday (w = 3), giving
                ' November 20, which is a Wednesday.
                Return DateSerial(Jahr, 12, 25 - Weekday(DateSerial(Jahr, 12, 25), vbMonday) - 28 - 4)
            Case feiertage.ftWeihnachtsfeiertag1
                Return DateSerial(Jahr, 12, 25)
            Case feiertage.ftWeihnachtsfeiertag2
                Return DateSerial(Jahr, 12, 26)
        End Select

    End Function

    ''' <summary>Gibt der Wert einer Konstante des Aufzählungstyps Bundesländer als Text zurück (z.B. Bundeslandname(Bundeslaender.blBadenWuerttemberg) = "Baden-Württemberg")</summary>
    Private Function Bundeslandname(Bundesland As Bundeslaender) As String
        ' Any value not listed returns Nothing.
        Select Case Bundesland
            Case Bundeslaender.blBadenWuerttemberg
                Return "Baden-Württemberg"
            Case Bundeslaender.blBayern
                Return "Bayern"
            Case Bundeslaender.blBerlin
                Return "Berlin"
            Case Bundeslaender.blBrandenburg
                Return "Brandenburg"
            Case Bundeslaender.blBremen
                Return "Bremen"
            Case Bundeslaender.blHamburg
                Return "Hamburg"
            Case Bundeslaender.blHessen
                Return "Hessen"
            Case Bundeslaender.blMecklenburgVorpommern
                Return "Mecklenburg-Vorpommern"
            Case Bundeslaender.blNiedersachsen
                Return "Niedersachsen"
            Case Bundeslaender.blNordrheinWestfalen
                Return "Nordrhein-Westfalen"
            Case Bundeslaender.blRheinlandPfalz
                Return "Rheinland-Pfalz"
            Case Bundeslaender.blSaarland
                Return "Saarland"
            Case Bundeslaender.blSachsen
                Return "Sachsen"
            Case Bundeslaender.blSachsenAnhalt
                Return "Sachsen-Anhalt"
            Case Bundeslaender.blSchleswigHolstein
                Return "Schleswig-Holstein"
            Case Bundeslaender.blThueringen
                Return "Thüringen"
        End Select
    End Function

    ''' <summary>Gibt den Wert der als Text angegebenen Bundeslandbezeichnung als Konstante des Aufzählungstyps Bundesländer zurück (z.B. getBundeslandname("rp") = Bundeslaender.blRheinlandPfalz)</summary>
    Private Function getBundeslandname(Bundesland As String) As Bundeslaender
        ' The match is case-insensitive because of LCase. An unknown abbreviation returns the
        ' enum's default value, which IstFeiertagIn treats as "no state".
        Select Case LCase(Bundesland)
            Case "bw"
                Return Bundeslaender.blBadenWuerttemberg
            Case "by"
                Return Bundeslaender.blBayern
            Case "be"
                Return Bundeslaender.blBerlin
            Case "bb"
                Return Bundeslaender.blBrandenburg
            Case "hb"
                Return Bundeslaender.blBremen
            Case "hh"
                Return Bundeslaender.blHamburg
            Case "he"
                Return Bundeslaender.blHessen
            Case "mv"
                Return Bundeslaender.blMecklenburgVorpommern
            Case "ni"
                Return Bundeslaender.blNiedersachsen
            Case "nw"
                Return Bundeslaender.blNordrheinWestfalen
            Case "rp"
                Return Bundeslaender.blRheinlandPfalz
            Case "sl"
                Return Bundeslaender.blSaarland
            Case "sn"
                Return Bundeslaender.blSachsen
            Case "st"
                Return Bundeslaender.blSachsenAnhalt
            Case "sh"
                Return Bundeslaender.blSchleswigHolstein
            Case "th"
                Return Bundeslaender.blThueringen
        End Select
    End Function

    ''' <summary>Gibt das Kürzel des angegebenen Bundeslands zurück (z.B. Bundeslandkuerzel(Bundeslaender.blNordrheinWestfalen) = "NW")</summary>
    Private Function Bundeslandkuerzel(Bundesland As Bundeslaender) As String
        ' This table is the reverse of getBundeslandname and returns the abbreviations in upper
        ' case.
        Select Case Bundesland
            Case Bundeslaender.blBadenWuerttemberg
                Return "BW"
            Case Bundeslaender.blBayern
                Return "BY"
            Case Bundeslaender.blBerlin
                Return "BE"
            Case Bundeslaender.blBrandenburg
                Return "BB"
            Case Bundeslaender.blBremen
                Return "HB"
            Case Bundeslaender.blHamburg
                Return "HH"
            Case Bundeslaender.blHessen
                Return "HE"
            Case Bundeslaender.blMecklenburgVorpommern
                Return "MV"
            Case Bundeslaender.blNiedersachsen
                Return "NI"
            Case Bundeslaender.blNordrheinWestfalen
                Return "NW"
            Case Bundeslaender.blRheinlandPfalz
                Return "RP"
            Case Bundeslaender.blSaarland
                Return "SL"
            Case Bundeslaender.blSachsen
                Return "SN"
            Case Bundeslaender.blSachsenAnhalt
                Return "ST"
            Case Bundeslaender.blSchleswigHolstein
                Return "SH"
            Case Bundeslaender.blThueringen
                Return "TH"
        End Select
    End Function

    ''' <summary>Gibt die Bezeichnung des als Zahl angegebenen Feiertag zurück (z.B. FeiertagText("12") = "Reformationstag")</summary>
    Private Function FeiertagText(Feiertag As String) As String
        ' Only the exact strings "1" to "16" match, in the same order as FeiertagTyp. Anything
        ' else returns Nothing.
        Select Case Feiertag
            Case "1"
                Return "Neujahr"
            Case "2"
                Return "Heilige Drei Könige"
            Case "3"
                Return "Karfreitag"
            Case "4"
                Return "Ostersonntag"
            Case "5"
                Return "Ostermontag"
            Case "6"
                Return "Tag der Arbeit"
            Case "7"
                Return "Christi Himmelfahrt"
            Case "8"
                Return "Pfingstmontag"
            Case "9"
                Return "Fronleichnam"
            Case "10"
                Return "Mariä Himmelfahrt"
            Case "11"
                Return "Tag der Deutschen Einheit"
            Case "12"
                Return "Reformationstag"
            Case "13"
                Return "Allerheiligen"
            Case "14"
                Return "Buß- und Bettag"
            Case "15"
                Return "1. Weihnachtsfeiertag"
            Case "16"
                Return "2. Weihnachtsfeiertag"
        End Select
    End Function

    ''' <summary>Gibt den Namen der Konstante des Aufzählungstyps Feiertage zur angegebenen Nummer des Feiertags zurück (z.B. FeiertagTyp("12 ") = "ftReformationstag")</summary>
    Private Function FeiertagTyp(Feiertag As String) As String
        ' Every key carries a trailing space, so the input must include it, as in "12 ". Without
        ' it the function returns Nothing.
        Select Case Feiertag
            Case "1 "
                Return "NewYearsDay"
            Case "2 "
                Return "ftErscheinungsfest"
            Case "3 "
                Return "ftKarfreitag"
            Case "4 "
                Return "ftOstersonntag"
            Case "5 "
                Return "ftOstermontag"
            Case "6 "
                Return "ftMaifeiertag"
            Case "7 "
                Return "ftChristiHimmelfahrt"
            Case "8 "
                Return "ftPfingstmontag"
            Case "9 "
                Return "ftFronleichnam"
            Case "10 "
                Return "ftMariaeHimmelfahrt"
            Case "11 "
                Return "ftTagDerEinheit"
            Case "12 "
                Return "ftReformationstag"
            Case "13 "
                Return "ftAllerheiligen"
            Case "14 "
                Return "ftBussUndBettag"
            Case "15 "
                Return "ftWeihnachtsfeiertag1"
            Case "16 "
                Return "ftWeihnachtsfeiertag2"
        End Select
    End Function

    ''' <summary>Gibt True zurück, wenn der angegebene Feiertag im angegebenen Bundesland ein Feiertag ist</summary>
    Private Function IstFeiertagIn(Feiertag As feiertage, Optional Bundesland As Bundeslaender = Nothing) As Boolean
        ' Holidays in this list return True for any state, including none.
        Select Case Feiertag
            Case feiertage.NewYearsDay, feiertage.ftKarfreitag, feiertage.ftOstersonntag,
                 feiertage.ftOstermontag, feiertage.ftMaifeiertag, feiertage.ftChristiHimmelfahrt,
                 feiertage.ftPfingstmontag, feiertage.ftTagDerEinheit, feiertage.ftWeihnachtsfeiertag1,
                 feiertage.ftWeihnachtsfeiertag2
                Return True
        End Select

        ' Without a state, a regional holiday counts as not observed and the function returns
        ' False.
        If Bundesland = Nothing Then Exit Function
        Select Case Feiertag
            Case feiertage.ftErscheinungsfest ' Heilige Drei Könige      (BW, BY, ST)
                ' The sums act as bit masks when each Bundeslaender member is a distinct power of
                ' two. The test is true only if every bit set in Bundesland lies inside the mask,
                ' so a combination of several states passes only when all of them observe the day.
                Return (Bundesland And (Bundeslaender.blBadenWuerttemberg + Bundeslaender.blBayern + Bundeslaender.blSachsenAnhalt)) = Bundesland
            Case feiertage.ftFronleichnam
                Return (Bundesland And (Bundeslaender.blBadenWuerttemberg + Bundeslaender.blBayern + Bundeslaender.blHessen + Bundeslaender.blNordrheinWestfalen + Bundeslaender.blRheinlandPfalz + Bundeslaender.blSaarland)) = Bundesland
            Case feiertage.ftMariaeHimmelfahrt 'Mariä Himmelfahrt       (BY, SL)
                Return (Bundesland And (Bundeslaender.blBayern + Bundeslaender.blSaarland)) = Bundesland
            Case feiertage.ftReformationstag
                Return (Bundesland And (Bundeslaender.blBrandenburg + Bundeslaender.blBremen + Bundeslaender.blHamburg + Bundeslaender.blMecklenburgVorpommern + Bundeslaender.blNiedersachsen + Bundeslaender.blSachsen + Bundeslaender.blSachsenAnhalt + Bundeslaender.blSchleswigHolstein + Bundeslaender.blThueringen)) = Bundesland
            Case feiertage.ftAllerheiligen
                Return (Bundesland And (Bundeslaender.blBadenWuerttemberg + Bundeslaender.blBayern + Bundeslaender.blNordrheinWestfalen + Bundeslaender.blRheinlandPfalz + Bundeslaender.blSaarland)) = Bundesland
            Case feiertage.ftBussUndBettag 'Buß- und Bettag
                ' Only Sachsen observes this day, and a combination containing any other state
                ' fails.
                Return (Bundesland And Bundeslaender.blSachsen) = Bundesland
        End Select
    End Function

    ''' <summary>
    ''' The result is the number of days from aufDatum to entDatum, minus holidays, Saturdays and
    ''' Sundays as selected, and minus interruption days. For example, Mon 2024-12-23 to Fri
    ''' 2024-12-27 with inklLetzterTag gives 5 days, and ohneFeiertage removes December 25 and 26 to
    ''' leave 3.
    ''' </summary>
    Public Function getDauer(PatientID As String, aufDatum As Date, entDatum As Date, ohneFeiertage As Boolean, ohneSamstage As Boolean, ohneSonntage As Boolean, inklLetzterTag As Boolean, bundesLand As String, Optional mitUnterbrechungen As Boolean = False, Optional ID As Long = 0, Optional fldName As String = "", Optional dbName As String = "", Optional dbTabelle As String = "") As Integer

        Try
            Dim i As Integer
            ' If entDatum lies before aufDatum, Tage is negative and the loop below does not run.
            Dim Tage As Integer = DateDiff("d", aufDatum, entDatum)

            ' With the last day included, a same-day range counts as 1 rather than 0.
            If inklLetzterTag = True Then Tage += 1
            Dim j As Integer
            Dim aktDatum As Date
            Dim aktJahr As String = ""
            Dim Mst As Integer = 0
            Dim FlgFeiertag As Boolean = False
            Dim anzahlUnterbrechungen As Integer

            ' i starts at the full count, and each excluded day decrements it once.
            i = Tage
            For j = 1 To Tage
                If j = 1 Then Mst = 0 Else Mst += 1

                ' The date is rebuilt from aufDatum on every pass, so the AddDays calls below
                ' never carry over into the next day.
                aktDatum = DateAdd("d", Mst, aufDatum)

                ' The year is held as a string and converted back to a number when passed to
                ' Feiertagsdatum.
                aktJahr = aktDatum.Year

                '--- Feiertagsberechnung
                If ohneFeiertage = True Then
                    ' This loop steps through every integer from the first member to the last, so
                    ' it covers only holidays whose values lie in that range.
                    For ih As feiertage = feiertage.NewYearsDay To feiertage.ftWeihnachtsfeiertag2
                        If aktDatum = Feiertagsdatum(ih, aktJahr).ToShortDateString Then
                            ' Nationwide holidays are tested first. Regional ones depend on the
                            ' caller's abbreviation, and an unknown abbreviation makes them never
                            ' match.
                            If IstFeiertagIn(ih, 0) = True Then
                                FlgFeiertag = True
                                aktDatum = aktDatum.Date.AddDays(1)
                                Exit For
                            Else
                                If IstFeiertagIn(ih, getBundeslandname(bundesLand)) = True Then
                                    FlgFeiertag = True
                                    aktDatum = aktDatum.Date.AddDays(1)
                                    Exit For
                                End If
                            End If
                        End If
                    Next
                End If
                'Wochentag ermitteln: Mit Parameter Sonntag = 1 , Montag = 2, Samstag = 7
                If (ohneSamstage = True And FlgFeiertag = False) Then
                    ' This check is skipped once the day is already flagged, so a holiday that
                    ' falls on a Saturday is subtracted only once.
                    Select Case Weekday(aktDatum, FirstDayOfWeek.Sunday) ' Wochentagberechnung Sonntag als Tag indem Woche beginnt
                        Case eWeekDay.Saturday  'Samstag
                            FlgFeiertag = True
                            aktDatum = aktDatum.Date.AddDays(1)
                    End Select
                End If
                ' The Sunday check is likewise skipped for days already flagged as holidays or
                ' Saturdays.
                If (ohneSonntage = True And FlgFeiertag = False) Then
                    Select Case Weekday(aktDatum, FirstDayOfWeek.Sunday) ' Wochentagberechnung Sonntag als Tag indem Woche beginnt
                        Case eWeekDay.Sunday 'Sonntag
                            FlgFeiertag = True
                            aktDatum = aktDatum.Date.AddDays(1)
                    End Select
                End If
                ' The flag is reset here so that each calendar day is judged on its own.
                If FlgFeiertag = True Then
                    FlgFeiertag = False
                    i -= 1
                    ' Writes the running count to the console after each excluded day.
                    Console.WriteLine(i.ToString)
                End If
            Next
            ' anzahlUnterbrechungen stays 0 unless interruptions are requested. The count comes
            ' from getBreakDayCount for the given database and patient, not for the date range.
            If mitUnterbrechungen = True Then
                anzahlUnterbrechungen = getBreakDayCount(dbName, PatientID)
            End If

            i -= anzahlUnterbrechungen
            Return i
        Catch ex As Exception
            ' On any exception the message is shown, and the function then returns 0, the default
            ' Integer.
            MsgBox(ex.Message)
        End Try

    End Function


End Class
