' Turns transcript rules into HTML and puts it in place of a single marker comment in the help
' template. Render checks the marker and chooses between a notice and a table. It numbers each
' shown rule, and AppendCommand writes one table row per rule. IsCommandAction decides which rule
' actions appear at all. All rule text passes through Encode before it goes into the markup.
Option Strict Off
Option Explicit On

Imports System
Imports System.Text
Imports System.Net
Imports System.Globalization
Imports System.Collections.Generic
Imports System.IO
Imports BeltaNor

''' <summary>
''' Converts transcript rules into the escaped display rows used by the help template.
''' </summary>
Friend NotInheritable Class TranscriptCommandsHelpRenderer

    ''' <summary>
    ''' The template must contain this text exactly once; it is replaced by the generated command
    ''' block.
    ''' </summary>
    Private Const CommandsMarker As String = "<!-- CONFIGURED_COMMANDS -->"

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Inserts the current command table into the help file template.
    ''' </summary>
    Public Shared Function Render(template As String, rules As IEnumerable(Of TranscriptRule), rulesFilePath As String) As String
        ' A null template gets the same kind of error as a template without a marker.
        If template Is Nothing Then Throw New InvalidDataException("Die Hilfevorlage enthält keinen Befehlsmarker.")

        Dim markerIndex As Integer = template.IndexOf(CommandsMarker, StringComparison.Ordinal)
        ' The second search starts just after the first match, so a marker appearing twice is
        ' rejected as well as a missing one.
        If markerIndex < 0 OrElse template.IndexOf(CommandsMarker, markerIndex + CommandsMarker.Length, StringComparison.Ordinal) >= 0 Then
            Throw New InvalidDataException("Die Hilfevorlage muss genau einen Befehlsmarker <!-- CONFIGURED_COMMANDS --> enthalten.")
        End If

        Dim commandHtml As New StringBuilder()
        commandHtml.AppendLine("<div class=""configured-commands"">")

        ' Without a rules file, the block holds only this notice; any rules passed in are ignored
        ' below.
        If String.IsNullOrWhiteSpace(rulesFilePath) Then
            commandHtml.AppendLine("<p class=""notice"">Keine Regeldatei zugeordnet. Keine Befehlsliste verfügbar.</p>")
        End If

        Dim commandRows As New StringBuilder()
        Dim visibleCount As Integer = 0

        ' Jede angezeigte Befehlsregel bekommt eine fortlaufende ID für ihre Tabellenzeile.
        If Not String.IsNullOrWhiteSpace(rulesFilePath) AndAlso rules IsNot Nothing Then
            For Each rule In rules
                ' Null rules and rules with other actions are skipped without using a number, so
                ' row IDs stay consecutive: with rules [program, other, script] the rows are
                ' command-1 and command-2.
                If rule IsNot Nothing AndAlso IsCommandAction(rule.Action) Then
                    visibleCount += 1
                    AppendCommand(commandRows, rule, visibleCount)
                End If
            Next
        End If
        ' The "no commands" notice appears only when a rules file exists; without one, the earlier
        ' notice already explains the empty list.
        If visibleCount = 0 Then
            If Not String.IsNullOrWhiteSpace(rulesFilePath) Then
                commandHtml.AppendLine("<p class=""notice"">Keine eingerichteten Sprachbefehle vorhanden.</p>")
            End If
        Else
            commandHtml.AppendLine("<table class=""command-list""><thead><tr><th scope=""col"">Sprachbefehl</th><th scope=""col"">Erläuterung</th></tr></thead><tbody>")
            commandHtml.Append(commandRows).AppendLine("</tbody></table>")
        End If

        commandHtml.AppendLine("</div>")
        ' Replace is safe to use here because the marker was checked to occur exactly once.
        Return template.Replace(CommandsMarker, commandHtml.ToString())
    End Function

    ''' <summary>
    ''' Blendet Regeln aus, die beim Audio-Transkript nicht als einfaches Sprachkommando angezeigt werden sollen.
    ''' </summary>
    Private Shared Function IsCommandAction(action As TranscriptRuleAction) As Boolean
        ' Only these four actions are listed; every other action value, including ones added
        ' later, is hidden.
        Select Case action
            Case TranscriptRuleAction.StartProgram,
                 TranscriptRuleAction.SendKeySequence,
                 TranscriptRuleAction.RunTextBlockScript,
                 TranscriptRuleAction.RunScript
                Return True
            Case Else
                Return False
        End Select
    End Function

    Private Shared Sub AppendCommand(html As StringBuilder, rule As TranscriptRule, number As Integer)
        Dim rowId As String = "command-" & number.ToString(CultureInfo.InvariantCulture)
        ' Disabled rules are still listed and only get the "disabled" class and an inactive status
        ' badge.
        html.Append("<tr id=""").Append(rowId).Append(""" class=""command ").Append(If(rule.Enabled, "enabled", "disabled")).AppendLine(""">")

        html.AppendLine("<td class=""command-name"" data-label=""Sprachbefehl"">")
        ' Variants are split on semicolons and line breaks; "hallo; start" + CR LF + "los" gives
        ' "hallo", " start" and "los", and each is trimmed before output.
        Dim patterns = If(rule.Patterns, String.Empty).Split({";"c, ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
        Dim visibleVariantCount As Integer = 0
        Dim variants As New StringBuilder()
        For Each pattern In patterns
            ' Entries made only of spaces are skipped and not counted, so a pattern such as " ; "
            ' shows the placeholder.
            If String.IsNullOrWhiteSpace(pattern) Then Continue For
            visibleVariantCount += 1
            variants.Append("<li><span class=""spoken"">").Append(Encode(pattern.Trim())).Append("</span>")
            ' For text-block scripts, each spoken variant is followed by a hint that a block name
            ' is said after it.
            If rule.Action = TranscriptRuleAction.RunTextBlockScript Then
                variants.Append(" <span class=""muted"">+ Bausteinname</span>")
            End If
            variants.AppendLine("</li>")
        Next
        If visibleVariantCount = 0 Then
            html.AppendLine("<p class=""muted"">Keine Sprachvariante eingetragen.</p>")
        Else
            html.AppendLine("<ul class=""variants"">").Append(variants).AppendLine("</ul>")
        End If
        ' The status badge sits in the same cell as the variants, after the list or placeholder.
        html.Append("<span class=""status ").Append(If(rule.Enabled, "active", "inactive")).Append(""">").Append(If(rule.Enabled, "Aktiv", "Deaktiviert")).AppendLine("</span></td>")

        html.AppendLine("<td data-label=""Erläuterung"">")
        ' A blank description shows a placeholder; otherwise the text is encoded and kept as it
        ' is, without trimming.
        If String.IsNullOrWhiteSpace(rule.Description) Then
            html.AppendLine("<div class=""description muted"">Noch keine Erläuterung hinterlegt.</div>")
        Else
            html.Append("<div class=""description"">").Append(Encode(rule.Description)).AppendLine("</div>")
        End If
        html.AppendLine("</td></tr>")
    End Sub

    ''' <summary>
    ''' Null becomes empty, and characters such as &lt; and &amp; are escaped, so rule text cannot
    ''' break the table markup.
    ''' </summary>
    Private Shared Function Encode(value As String) As String
        Return WebUtility.HtmlEncode(If(value, String.Empty))
    End Function

End Class
