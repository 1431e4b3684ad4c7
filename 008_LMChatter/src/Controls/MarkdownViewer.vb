' Renders assistant text as a vertical stack of native WPF controls, and rebuilds that stack each
' time the Markdown dependency property changes. Each render first tries to read the text as HTML:
' the text is normalized into well-formed XML, parsed with LINQ to XML, and walked so that block
' elements become separate controls while runs of inline nodes are gathered into one paragraph.
' Text that is not accepted as HTML goes through a line-based Markdown scanner, which buffers
' paragraph lines and fenced code lines until a boundary line flushes them. Both paths build text
' in SelectableTextBlock and send code to CreateCodeContainer, which adds regex-based colouring
' plus copy and save buttons. Links become clickable only for absolute http or https URIs, which
' open through the shell.
Imports System.Text.RegularExpressions
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Media
Imports System.Windows.Navigation
Imports System.Xml
Imports System.Xml.Linq
Imports Microsoft.Win32
Imports LMChatter.Services

Namespace Controls
''' <summary>
''' Einfacher lokaler Markdown-Renderer fuer Assistant-Antworten. Er erzeugt nur
''' native WPF-Controls und ruft keine externe URL auf.
''' </summary>
Public NotInheritable Class MarkdownViewer
    Inherits StackPanel

    ''' <summary>
    ''' Registered with an empty-string default and MarkdownChanged as its change callback. WPF
    ''' calls the callback only when the effective value changes, so the visible controls are
    ''' rebuilt only when the text differs from the previous value.
    ''' </summary>
    Public Shared ReadOnly MarkdownProperty As DependencyProperty =
        DependencyProperty.Register("Markdown",
                                    GetType(String),
                                    GetType(MarkdownViewer),
                                    New PropertyMetadata(String.Empty, AddressOf MarkdownChanged))

    Private Shared ReadOnly InlinePattern As New Regex("(\*\*[^*\r\n]+\*\*|`[^`\r\n]+`|\[[^\]\r\n]+\]\([^)\r\n]+\)|\*[^*\r\n]+\*)",
                                                       RegexOptions.Compiled)
    ''' <summary>
    ''' Gate for the HTML path: the first non-whitespace text must be an opening tag from this list.
    ''' "&lt;div&gt;x&lt;/div&gt;" qualifies, while "Hello &lt;b&gt;x&lt;/b&gt;" stays Markdown
    ''' because it does not start with a tag. The \b after each name stops "&lt;p" from matching a
    ''' longer name such as "&lt;pa".
    ''' </summary>
    Private Shared ReadOnly HtmlStartPattern As New Regex("^\s*<(?:!doctype\s+html\b|html\b|body\b|main\b|article\b|section\b|header\b|footer\b|div\b|p\b|h[1-6]\b|ul\b|ol\b|blockquote\b|pre\b|table\b|dl\b|hr\b|span\b|strong\b|b\b|em\b|i\b|u\b|s\b|del\b|code\b|a\b)",
                                                          RegexOptions.IgnoreCase Or RegexOptions.Compiled)
    ''' <summary>
    ''' Finds void tags that are not already self-closed and rewrites them so the XML parser accepts
    ''' them. "&lt;br&gt;" becomes "&lt;br /&gt;" and "&lt;img src='a'&gt;" becomes "&lt;img src='a'
    ''' /&gt;". The (?&lt;!/) lookbehind leaves "&lt;br/&gt;" and "&lt;br /&gt;" untouched.
    ''' </summary>
    Private Shared ReadOnly HtmlVoidTagPattern As New Regex("<(?<name>br|hr|img|meta|link|input|source|area|base|col|embed|param|track|wbr)(?<attributes>\s[^<>]*?)?(?<!/)>",
                                                            RegexOptions.IgnoreCase Or RegexOptions.Compiled)
    ''' <summary>
    ''' Matches named references whose name has at least two characters. Numeric references such as
    ''' "&amp;#160;" are not matched here, because XML already accepts them.
    ''' </summary>
    Private Shared ReadOnly HtmlEntityPattern As New Regex("&(?<name>[A-Za-z][A-Za-z0-9]+);",
                                                           RegexOptions.Compiled)
    ''' <summary>
    ''' Compared without regard to case. Elements with these names are dropped, together with
    ''' everything inside them, by RenderHtmlBlock and AddHtmlInlineNodes, and HasVisibleHtmlContent
    ''' ignores them. Some names, such as "input" or "meta", are also void tags, so they are first
    ''' self-closed so they can be parsed, and then dropped.
    ''' </summary>
    Private Shared ReadOnly UnsafeHtmlTags As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "script",
        "style",
        "iframe",
        "object",
        "embed",
        "applet",
        "frame",
        "frameset",
        "form",
        "input",
        "button",
        "textarea",
        "select",
        "option",
        "link",
        "meta",
        "base",
        "head",
        "title"
    }

    ''' <summary>
    ''' Enthält Initialisiert eine Instanz von MarkdownViewer.
    ''' </summary>
    Public Sub New()
        ' Each rendered block is a direct child of this panel, so a vertical orientation stacks
        ' the blocks in source order.
        Orientation = Orientation.Vertical
    End Sub

    ''' <summary>
    ''' Markdown- oder HTML-Text, der dargestellt wird.
    ''' </summary>
    Public Property Markdown As String
        Get
            Return DirectCast(GetValue(MarkdownProperty), String)
        End Get
        Set(value As String)
            SetValue(MarkdownProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Markdowns geändert.
    ''' </summary>
    Private Shared Sub MarkdownChanged(ByVal dependencyObject As DependencyObject,
                                       ByVal e As DependencyPropertyChangedEventArgs)
        Dim viewer = DirectCast(dependencyObject, MarkdownViewer)
        ' A null new value is rendered as the empty string. Empty text fails the HTML gate and
        ' produces a single blank Markdown line, so the viewer ends up with no children.
        viewer.RenderMarkdown(If(TryCast(e.NewValue, String), String.Empty))
    End Sub

    ''' <summary>
    ''' Markdown darstellen.
    ''' </summary>
    Private Sub RenderMarkdown(ByVal value As String)
        ' Every render starts from an empty panel, so the result depends only on the current text
        ' and never on what was shown before.
        Children.Clear()

        Dim htmlRoot As XElement = Nothing
        ' When the text parses as HTML, only the HTML path runs and the Markdown scanner is
        ' skipped entirely.
        If TryParseHtml(value, htmlRoot) Then
            RenderHtmlFlow(htmlRoot, Me, 0.0R)
            Return
        End If

        ' CRLF has to be replaced before a lone CR. If the order were reversed, each CRLF would
        ' become two line feeds, and the extra blank line would split paragraphs. For example,
        ' "a\r\nb\rc" becomes the three lines "a", "b" and "c".
        Dim lines = value.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Split(ControlChars.Lf)
        Dim inCodeBlock As Boolean = False
        Dim currentCodeLanguage As String = String.Empty
        Dim codeLines As List(Of String) = New List(Of String)()
        Dim paragraphLines As List(Of String) = New List(Of String)()
        ' Consecutive plain lines are joined into one block, with a visible LineBreak between
        ' them, so single line breaks in the source stay visible. An empty buffer adds nothing,
        ' which lets every boundary call this without checking first.
        Dim flushParagraph = Sub()
                                 If paragraphLines.Count = 0 Then Return
                                 Dim paragraph = CreateTextBlock(15, FontWeights.Normal)
                                 For index = 0 To paragraphLines.Count - 1
                                     If index > 0 Then paragraph.Inlines.Add(New LineBreak())
                                     AddInlineContent(paragraph, paragraphLines(index))
                                 Next
                                 paragraph.Margin = New Thickness(0, 2, 0, 7)
                                 Children.Add(paragraph)
                                 paragraphLines.Clear()
                             End Sub
        ' Always adds a container, even when no code lines were collected, so an empty fence pair
        ' still shows an empty code box. It reads currentCodeLanguage, so it has to run before the
        ' language is reset.
        Dim flushCode = Sub()
                            Dim codeText = String.Join(Environment.NewLine, codeLines)
                            Children.Add(CreateCodeContainer(codeText, currentCodeLanguage, 0))
                            codeLines.Clear()
                        End Sub

        For Each line In lines
            ' Leading whitespace is ignored, so indented fences also count. Any fence line closes
            ' an open block, including one that has text after the backticks such as "```python".
            If line.TrimStart().StartsWith("```", StringComparison.Ordinal) Then
                If inCodeBlock Then
                    flushCode()
                    inCodeBlock = False
                    currentCodeLanguage = String.Empty
                Else
                    flushParagraph()
                    inCodeBlock = True
                    ' The whole line is trimmed before the first three characters are cut off, so
                    ' "   ```vb  " yields the language "vb", and a bare fence yields an empty
                    ' language.
                    currentCodeLanguage = line.Trim().Substring(3).Trim()
                End If

                Continue For
            End If

            ' Inside a fence, lines are kept exactly as written, including blank and indented
            ' lines, and no Markdown rules are applied to them.
            If inCodeBlock Then
                codeLines.Add(line)
                Continue For
            End If

            ' A blank line ends the current paragraph, and consecutive blank lines add no extra
            ' space.
            If String.IsNullOrWhiteSpace(line) Then
                flushParagraph()
                Continue For
            End If

            ' Only one to four hashes followed by whitespace count as a heading, so "#####" or
            ' "#tag" become paragraph text. Sizes are 23 for level 1, 19 for level 2, and 16 for
            ' levels 3 and 4.
            Dim headingMatch = Regex.Match(line, "^(#{1,4})\s+(.+)$")
            If headingMatch.Success Then
                flushParagraph()
                Dim level = headingMatch.Groups(1).Value.Length
                Dim size As Integer
                Select Case level
                    Case 1
                        size = 23
                    Case 2
                        size = 19
                    Case Else
                        size = 16
                End Select
                Dim heading = CreateTextBlock(size, FontWeights.SemiBold)
                ' The first child gets no top margin, so a leading heading sits flush with the top
                ' of the viewer.
                heading.Margin = New Thickness(0, If(Children.Count = 0, 0, 8), 0, 5)
                AddInlineContent(heading, headingMatch.Groups(2).Value)
                Children.Add(heading)
                Continue For
            End If

            ' Tested before the rule check. A line such as "* * *" becomes a bullet with the text
            ' "* *", while "---" has no space after its first character and reaches the rule
            ' check. Indentation is ignored, so nested lists are shown flat.
            Dim bulletMatch = Regex.Match(line, "^\s*[-*+]\s+(.+)$")
            If bulletMatch.Success Then
                flushParagraph()
                AddListLine("•", bulletMatch.Groups(1).Value)
                Continue For
            End If

            ' The number is shown as written and always followed by a dot, so "3) item" shows as
            ' "3." with the text "item".
            Dim numberMatch = Regex.Match(line, "^\s*(\d+)[.)]\s+(.+)$")
            If numberMatch.Success Then
                flushParagraph()
                AddListLine(numberMatch.Groups(1).Value & ".", numberMatch.Groups(2).Value)
                Continue For
            End If

            ' Each quoted line becomes its own italic block. Consecutive "> " lines are not
            ' merged, and the space after ">" is optional.
            Dim quoteMatch = Regex.Match(line, "^\s*>\s?(.*)$")
            If quoteMatch.Success Then
                flushParagraph()
                Dim quote = CreateTextBlock(14, FontWeights.Normal)
                quote.FontStyle = FontStyles.Italic
                quote.Foreground = New SolidColorBrush(Color.FromRgb(194, 201, 214))
                quote.Margin = New Thickness(10, 3, 0, 7)
                AddInlineContent(quote, quoteMatch.Groups(1).Value)
                Children.Add(quote)
                Continue For
            End If

            ' The backreference requires three or more of the same character after trimming. "***"
            ' and "___" become a rule, while "-_-" does not match and is kept as text.
            If Regex.IsMatch(line.Trim(), "^([-*_])\1\1+$") Then
                flushParagraph()
                Children.Add(New Border() With {
                    .Height = 1,
                    .Background = New SolidColorBrush(Color.FromRgb(66, 77, 103)),
                    .Margin = New Thickness(0, 7, 0, 10)
                })
                Continue For
            End If

            ' Any line that matched none of the block rules is buffered until the next boundary
            ' line or the end of the text.
            paragraphLines.Add(line)
        Next

        ' An unclosed fence at the end still becomes a code block. The paragraph buffer is already
        ' empty at that point, because opening the fence flushed it.
        If inCodeBlock Then
            flushCode()
        Else
            flushParagraph()
        End If
    End Sub

    ''' <summary>
    ''' HTML parsen.
    ''' </summary>
    Private Shared Function TryParseHtml(ByVal value As String,
                                         ByRef root As XElement) As Boolean
        ' Reset first so that the caller sees Nothing on every False return, including after an
        ' exception.
        root = Nothing
        If String.IsNullOrWhiteSpace(value) OrElse Not HtmlStartPattern.IsMatch(value) Then
            Return False
        End If

        Try
            ' An XML declaration or a DOCTYPE is not allowed inside an element, and the text is
            ' later wrapped in a root element. Both are therefore removed before parsing.
            Dim normalized = Regex.Replace(value,
                                           "<\?xml.*?\?>",
                                           String.Empty,
                                           RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            normalized = Regex.Replace(normalized,
                                       "<!doctype.*?>",
                                       String.Empty,
                                       RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            normalized = HtmlVoidTagPattern.Replace(
                normalized,
                Function(match) "<" & match.Groups("name").Value & match.Groups("attributes").Value & " />")
            ' XML only knows the five predefined entities. Named HTML entities are replaced here
            ' with their decoded character, such as "&nbsp;" becoming a non-breaking space, before
            ' the text is parsed.
            normalized = HtmlEntityPattern.Replace(normalized, AddressOf NormalizeHtmlEntity)
            ' This must run after the entity step, because that step emits "&amp;", "&lt;" and
            ' "&gt;" itself. Any "&" that still does not start a valid reference is escaped, so "a
            ' & b" becomes "a &amp; b" instead of causing an XmlException.
            normalized = Regex.Replace(normalized,
                                       "&(?!#\d+;|#x[0-9a-f]+;|amp;|lt;|gt;|quot;|apos;)",
                                       "&amp;",
                                       RegexOptions.IgnoreCase)

            ' The wrapper root lets several top-level elements and loose text parse as one
            ' document. PreserveWhitespace keeps whitespace-only text nodes, so spaces between
            ' inline elements reach AddHtmlInlineNodes, which collapses them there.
            Dim document = XDocument.Parse("<lm-html-root>" & normalized & "</lm-html-root>",
                                           LoadOptions.PreserveWhitespace)
            ' Well-formed XML is not enough: at least one descendant must carry a recognized HTML
            ' name, and otherwise the text is rendered as Markdown.
            If document.Root Is Nothing OrElse
                    Not document.Root.Descendants().Any(Function(element) IsRecognizedHtmlElement(element.Name.LocalName)) Then
                Return False
            End If

            root = document.Root
            Return True
        Catch ex As XmlException
            Return False
        End Try
    End Function

    ''' <summary>
    ''' HTML-Entity-Referenz normalisieren.
    ''' </summary>
    Private Shared Function NormalizeHtmlEntity(ByVal match As Match) As String
        Dim name = match.Groups("name").Value.ToLowerInvariant()
        ' These five names are valid XML already, so they are kept as they are. The name is
        ' lowercased on the way, so "&AMP;" comes out as "&amp;".
        If name = "amp" OrElse name = "lt" OrElse name = "gt" OrElse name = "quot" OrElse name = "apos" Then
            Return "&" & name & ";"
        End If

        ' For a known name such as "&copy;", HtmlDecode returns the single decoded character.
        Dim decoded = Net.WebUtility.HtmlDecode(match.Value)
        ' HtmlDecode returns the input unchanged when it does not know the name. The "&" is then
        ' escaped, so the reference shows up literally, e.g. "&foo;" becomes "&amp;foo;".
        If String.Equals(decoded, match.Value, StringComparison.Ordinal) Then
            Return "&amp;" & match.Value.Substring(1)
        End If

        ' Any markup characters in the decoded text are escaped again, so the result stays
        ' character data for the XML parser.
        Return decoded.Replace("&", "&amp;").
                       Replace("<", "&lt;").
                       Replace(">", "&gt;")
    End Function

    ''' <summary>
    ''' HTML-Element erkennen.
    ''' </summary>
    Private Shared Function IsRecognizedHtmlElement(ByVal tagName As String) As Boolean
        ' Used only by TryParseHtml to decide whether a parsed tree really is HTML. Inline names
        ' are included, so a fragment such as "<b>x</b>" counts as well.
        Select Case tagName.ToLowerInvariant()
            Case "html", "body", "main", "article", "section", "header", "footer", "div",
                 "p",
                 "h1", "h2", "h3", "h4", "h5", "h6",
                 "ul", "ol", "li", "blockquote", "pre", "code",
                 "strong", "b", "em", "i", "u", "s", "del",
                 "span", "small", "sub", "sup", "mark", "br", "hr", "a",
                 "table", "thead", "tbody", "tfoot", "tr", "th", "td", "caption",
                 "dl", "dt", "dd", "figure", "figcaption", "img", "kbd", "samp", "var"
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' HTML-Blockelement erkennen.
    ''' </summary>
    Private Shared Function IsHtmlBlockElement(ByVal tagName As String) As Boolean
        ' Decides where RenderHtmlFlow and RenderHtmlListItemContent split inline runs. The
        ' excluded names, such as script, style and form, are listed here so that they break a run
        ' and reach RenderHtmlBlock, where the excluded-tag check drops them. Unknown names and
        ' inline names stay inline.
        Select Case tagName.ToLowerInvariant()
            Case "html", "body", "main", "article", "section", "header", "footer", "div",
                 "figure", "figcaption", "p",
                 "h1", "h2", "h3", "h4", "h5", "h6",
                 "ul", "ol", "li", "blockquote", "pre", "table", "dl", "dt", "dd", "hr",
                 "head", "script", "style", "iframe", "object", "embed", "form"
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' HTML als Block- und Textfluss rendern.
    ''' </summary>
    Private Sub RenderHtmlFlow(ByVal container As XContainer,
                               ByVal target As Panel,
                               ByVal leftMargin As Double)
        ' Holds adjacent text nodes and inline elements until a block element or the end of the
        ' container. For "Hi <b>x</b><p>y</p>z" this yields the paragraphs "Hi x", "y" and "z", in
        ' that order.
        Dim inlineNodes As New List(Of XNode)()
        For Each node In container.Nodes()
            Dim childElement = TryCast(node, XElement)
            If childElement IsNot Nothing AndAlso IsHtmlBlockElement(childElement.Name.LocalName) Then
                FlushHtmlInlineNodes(inlineNodes, target, leftMargin)
                RenderHtmlBlock(childElement, target, leftMargin)
            Else
                inlineNodes.Add(node)
            End If
        Next

        FlushHtmlInlineNodes(inlineNodes, target, leftMargin)
    End Sub

    ''' <summary>
    ''' Zusammenhängende HTML-Inline-Inhalte rendern.
    ''' </summary>
    Private Sub FlushHtmlInlineNodes(ByVal nodes As List(Of XNode),
                                     ByVal target As Panel,
                                     ByVal leftMargin As Double)
        ' Whitespace-only runs between blocks, which exist because whitespace is preserved during
        ' parsing, produce no control. The list is cleared on both paths because RenderHtmlFlow
        ' reuses it for the next run.
        If Not HasVisibleHtmlContent(nodes) Then
            nodes.Clear()
            Return
        End If

        Dim paragraph = CreateTextBlock(15, FontWeights.Normal)
        paragraph.Margin = New Thickness(leftMargin, 2, 0, 7)
        AddHtmlInlineNodes(paragraph.Inlines, nodes, New HtmlInlineStyle())
        ' The visibility test and the runs that are actually built can differ, so the paragraph is
        ' added only when it received at least one inline.
        If paragraph.Inlines.Count > 0 Then target.Children.Add(paragraph)
        nodes.Clear()
    End Sub

    ''' <summary>
    ''' Sichtbaren HTML-Inhalt prüfen.
    ''' </summary>
    Private Shared Function HasVisibleHtmlContent(ByVal nodes As IEnumerable(Of XNode)) As Boolean
        ' Recursive. Text that is not whitespace counts as visible, and so do br, hr and img even
        ' when empty. Comments and other non-element nodes count as nothing. An excluded element
        ' hides its whole subtree, so "<script>x</script>" alone is invisible.
        For Each node In nodes
            If TypeOf node Is XText AndAlso Not String.IsNullOrWhiteSpace(DirectCast(node, XText).Value) Then Return True
            Dim element = TryCast(node, XElement)
            If element Is Nothing OrElse UnsafeHtmlTags.Contains(element.Name.LocalName) Then Continue For
            Select Case element.Name.LocalName.ToLowerInvariant()
                Case "br", "hr", "img"
                    Return True
                Case Else
                    If HasVisibleHtmlContent(element.Nodes()) Then Return True
            End Select
        Next
        Return False
    End Function

    ''' <summary>
    ''' HTML-Blockelement rendern.
    ''' </summary>
    Private Sub RenderHtmlBlock(ByVal element As XElement,
                                ByVal target As Panel,
                                ByVal leftMargin As Double)
        Dim tagName = element.Name.LocalName.ToLowerInvariant()
        ' An excluded element is dropped together with its content, before any of its children are
        ' looked at.
        If UnsafeHtmlTags.Contains(tagName) Then Return

        Select Case tagName
            ' Pure containers add no control of their own. Their children are rendered into the
            ' same target at the same indentation.
            Case "html", "body", "main", "article", "section", "header", "footer", "div", "figure"
                RenderHtmlFlow(element, target, leftMargin)
            Case "p", "figcaption"
                AddHtmlParagraph(element, target, leftMargin, 15, FontWeights.Normal)
            Case "h1", "h2", "h3", "h4", "h5", "h6"
                Dim level As Integer
                ' The level comes from the tag name, so "h4" gives 4. Sizes are 23, 19 and 16 for
                ' levels 1 to 3, and 15 for levels 4 to 6, which is a smaller size for h4 than a
                ' Markdown "####" heading gets.
                Integer.TryParse(tagName.Substring(1), level)
                Dim size As Double
                Select Case level
                    Case 1
                        size = 23
                    Case 2
                        size = 19
                    Case 3
                        size = 16
                    Case Else
                        size = 15
                End Select
                Dim heading = CreateTextBlock(size, FontWeights.SemiBold)
                heading.Margin = New Thickness(leftMargin, If(target.Children.Count = 0, 0, 8), 0, 5)
                Dim style As New HtmlInlineStyle()
                ' CSS on the heading itself becomes the base style for its content, so a colour
                ' set on the h2 element applies to all of its text.
                ApplyInlineCssStyle(element, style)
                AddHtmlInlineNodes(heading.Inlines, element.Nodes(), style)
                If heading.Inlines.Count > 0 Then target.Children.Add(heading)
            Case "ul", "ol"
                RenderHtmlList(element, target, leftMargin)
            Case "li"
                RenderStandaloneHtmlListItem(element, target, leftMargin)
            Case "blockquote"
                RenderHtmlQuote(element, target, leftMargin)
            Case "pre"
                RenderHtmlCodeBlock(element, target, leftMargin)
            Case "table"
                RenderHtmlTable(element, target, leftMargin)
            Case "dl"
                RenderHtmlDefinitionList(element, target, leftMargin)
            Case "dt"
                AddHtmlParagraph(element, target, leftMargin, 15, FontWeights.SemiBold)
            Case "dd"
                AddHtmlParagraph(element, target, leftMargin + 18, 15, FontWeights.Normal)
            Case "hr"
                target.Children.Add(New Border() With {
                    .Height = 1,
                    .Background = New SolidColorBrush(Color.FromRgb(66, 77, 103)),
                    .Margin = New Thickness(leftMargin, 7, 0, 10)
                })
            Case Else
                RenderHtmlFlow(element, target, leftMargin)
        End Select
    End Sub

    ''' <summary>
    ''' HTML-Absatz rendern.
    ''' </summary>
    Private Sub AddHtmlParagraph(ByVal element As XElement,
                                 ByVal target As Panel,
                                 ByVal leftMargin As Double,
                                 ByVal fontSize As Double,
                                 ByVal fontWeight As FontWeight)
        ' Block children inside the element are not split out here. AddHtmlInlineNodes flattens
        ' them into the same text.
        If Not HasVisibleHtmlContent(element.Nodes()) Then Return
        Dim paragraph = CreateTextBlock(fontSize, fontWeight)
        paragraph.Margin = New Thickness(leftMargin, 2, 0, 7)
        Dim style As New HtmlInlineStyle()
        ApplyInlineCssStyle(element, style)
        AddHtmlInlineNodes(paragraph.Inlines, element.Nodes(), style)
        If paragraph.Inlines.Count > 0 Then target.Children.Add(paragraph)
    End Sub

    ''' <summary>
    ''' HTML-Blockquote rendern.
    ''' </summary>
    Private Sub RenderHtmlQuote(ByVal element As XElement,
                                ByVal target As Panel,
                                ByVal leftMargin As Double)
        Dim content As New StackPanel()
        ' The content is rendered into a separate panel with no indentation, so that the outer
        ' Border can draw the left bar around all of it. A quote that produces no controls is
        ' dropped.
        RenderHtmlFlow(element, content, 0)
        If content.Children.Count = 0 Then Return
        ' Only paragraphs that are direct children of the quote panel are restyled. Text inside
        ' list rows, tables or code boxes keeps its own colours.
        For Each paragraph In content.Children.OfType(Of SelectableTextBlock)()
            paragraph.FontStyle = FontStyles.Italic
            paragraph.Foreground = New SolidColorBrush(Color.FromRgb(194, 201, 214))
        Next
        target.Children.Add(New Border() With {
            .BorderBrush = New SolidColorBrush(Color.FromRgb(123, 108, 214)),
            .BorderThickness = New Thickness(4, 0, 0, 0),
            .Padding = New Thickness(12, 1, 0, 1),
            .Margin = New Thickness(leftMargin + 2, 3, 0, 7),
            .Child = content
        })
    End Sub

    ''' <summary>
    ''' HTML-Codeblock rendern.
    ''' </summary>
    Private Sub RenderHtmlCodeBlock(ByVal element As XElement,
                                    ByVal target As Panel,
                                    ByVal leftMargin As Double)
        ' The first code element anywhere inside pre supplies the text. Value joins all descendant
        ' text, so markup inside, such as highlighting spans, becomes plain text.
        Dim codeElement = element.Descendants().FirstOrDefault(
            Function(candidate) candidate.Name.LocalName.Equals("code", StringComparison.OrdinalIgnoreCase))
        ' Only leading and trailing CR and LF characters are removed, so indentation on the first
        ' line is kept.
        Dim codeText = If(codeElement Is Nothing, element.Value, codeElement.Value).Trim(ChrW(13), ChrW(10))
        Dim language = String.Empty
        If codeElement IsNot Nothing Then
            Dim classAttribute = codeElement.Attribute("class")
            If classAttribute IsNot Nothing Then
                ' Reads the common "language-" class convention. For class="hljs language-python"
                ' the language is "python", and without such a class it stays empty.
                Dim languageMatch = Regex.Match(classAttribute.Value, "(?:^|\s)language-([^\s]+)", RegexOptions.IgnoreCase)
                If languageMatch.Success Then language = languageMatch.Groups(1).Value
            End If
        End If
        target.Children.Add(CreateCodeContainer(codeText, language, leftMargin))
    End Sub

    ''' <summary>
    ''' Codeblock mit deklarativem Syntax-Highlighting erzeugen.
    ''' </summary>
    Private Function CreateCodeContainer(ByVal codeText As String,
                                         ByVal language As String,
                                         ByVal leftMargin As Double) As Border
        Dim codeBlock As New SelectableTextBlock() With {
            .FontFamily = New FontFamily("Consolas"),
            .FontSize = 13,
            .Foreground = New SolidColorBrush(Color.FromRgb(232, 235, 244))
        }
        ' Colours are applied once when the box is built. The copy and save buttons use codeText,
        ' not these runs.
        AddSyntaxHighlightedCode(codeBlock.Inlines, codeText, language)

        ' The raw code text travels in Tag, and CopyCodeButton_Click reads it back from there.
        Dim copyButton As New Button() With {
            .Content = "⧉  Kopieren",
            .Tag = codeText,
            .ToolTip = "Diesen Codeblock in die Zwischenablage kopieren",
            .Padding = New Thickness(8, 3, 8, 3),
            .Margin = New Thickness(8, 0, 0, 0),
            .MinWidth = 82,
            .HorizontalAlignment = HorizontalAlignment.Right,
            .Background = New SolidColorBrush(Color.FromRgb(32, 42, 66)),
            .BorderBrush = New SolidColorBrush(Color.FromRgb(76, 94, 130)),
            .BorderThickness = New Thickness(1),
            .Foreground = New SolidColorBrush(Color.FromRgb(216, 222, 240)),
            .Cursor = System.Windows.Input.Cursors.Hand,
            .Focusable = False
        }
        AddHandler copyButton.Click, AddressOf CopyCodeButton_Click

        ' Tag holds the result of ContentSaveService.DetectCode, and SaveCodeButton_Click expects
        ' that value to be a DetectedSaveContent.
        Dim saveButton As New Button() With {
            .Content = "💾",
            .Tag = ContentSaveService.DetectCode(codeText, language),
            .ToolTip = "Diesen Codeblock mit passendem Dateityp speichern",
            .Width = 30,
            .Height = 24,
            .Padding = New Thickness(0),
            .Margin = New Thickness(6, 0, 0, 0),
            .HorizontalAlignment = HorizontalAlignment.Right,
            .FontFamily = New FontFamily("Segoe UI Emoji"),
            .FontSize = 12,
            .Background = New SolidColorBrush(Color.FromRgb(32, 42, 66)),
            .BorderBrush = New SolidColorBrush(Color.FromRgb(76, 94, 130)),
            .BorderThickness = New Thickness(1),
            .Foreground = New SolidColorBrush(Color.FromRgb(216, 222, 240)),
            .Cursor = System.Windows.Input.Cursors.Hand,
            .Focusable = False
        }
        AddHandler saveButton.Click, AddressOf SaveCodeButton_Click

        Dim header As New DockPanel() With {
            .Margin = New Thickness(0, 0, 0, 7),
            .LastChildFill = True
        }
        ' Controls docked to the right are placed from the right edge inward in the order they are
        ' added. The copy button therefore ends up rightmost, the save button sits to its left,
        ' and the language label fills the remaining width because LastChildFill is set.
        DockPanel.SetDock(copyButton, Dock.Right)
        header.Children.Add(copyButton)
        DockPanel.SetDock(saveButton, Dock.Right)
        header.Children.Add(saveButton)
        ' Shows "CODE" when no language was given, and otherwise the language in upper case, so
        ' "vb" shows as "VB".
        header.Children.Add(New TextBlock() With {
            .Text = If(String.IsNullOrWhiteSpace(language),
                       "CODE",
                       language.Trim().ToUpperInvariant()),
            .FontFamily = New FontFamily("Consolas"),
            .FontSize = 10,
            .FontWeight = FontWeights.SemiBold,
            .Foreground = New SolidColorBrush(Color.FromRgb(157, 171, 197)),
            .VerticalAlignment = VerticalAlignment.Center
        })

        Dim codeContainer As New StackPanel()
        codeContainer.Children.Add(header)
        codeContainer.Children.Add(codeBlock)

        Dim codeBorder As New Border() With {
            .Background = New SolidColorBrush(Color.FromRgb(11, 16, 32)),
            .BorderBrush = New SolidColorBrush(Color.FromRgb(54, 67, 96)),
            .BorderThickness = New Thickness(1),
            .CornerRadius = New CornerRadius(6),
            .Padding = New Thickness(12, 10, 12, 10),
            .Margin = New Thickness(leftMargin, 4, 0, 9),
            .Child = codeContainer
        }
        If language.Length > 0 Then codeBorder.ToolTip = language

        Return codeBorder
    End Function

    ''' <summary>
    ''' Syntax-Tokens deterministisch in die WPF-Inlines eintragen.
    ''' </summary>
    Private Shared Sub AddSyntaxHighlightedCode(ByVal target As InlineCollection,
                                                ByVal codeText As String,
                                                ByVal language As String)
        ' Clears the target first, so that the target holds only the runs for this code text.
        target.Clear()
        Dim source = If(codeText, String.Empty)
        Dim normalizedLanguage = NormalizeCodeLanguage(language, source)
        If normalizedLanguage = "html" Then
            AddHtmlSyntax(target, source)
        Else
            AddGeneralCodeSyntax(target, source, normalizedLanguage)
        End If

        ' AddCodeRun skips empty text, so empty code would leave the paragraph with no inlines at
        ' all. A single empty Run is added in that case.
        If target.Count = 0 Then target.Add(New Run(String.Empty))
    End Sub

    ''' <summary>
    ''' Sprachaliasse auf eine stabile Highlighting-Sprache abbilden.
    ''' </summary>
    Private Shared Function NormalizeCodeLanguage(ByVal language As String,
                                                  ByVal codeText As String) As String
        ' Known aliases map to one highlighter name, compared without regard to case, so "C#" and
        ' "csharp" both give "csharp". An explicit alias always wins over sniffing the content.
        Select Case (If(language, String.Empty)).Trim().ToLowerInvariant()
            Case "html", "htm", "xml", "xhtml", "xaml", "svg"
                Return "html"
            Case "vb", "vbnet", "visualbasic", "visual-basic"
                Return "vb"
            Case "cs", "c#", "csharp", "dotnet"
                Return "csharp"
            Case "js", "javascript", "jsx", "node"
                Return "javascript"
            Case "ts", "typescript", "tsx"
                Return "typescript"
            Case "ps", "ps1", "powershell", "pwsh"
                Return "powershell"
            Case "py", "python"
                Return "python"
            Case "json", "jsonc"
                Return "json"
            Case "css", "scss", "sass", "less"
                Return "css"
            Case "sql", "tsql", "mysql", "pgsql"
                Return "sql"
            Case "c", "cpp", "c++", "h", "hpp"
                Return "cpp"
            Case Else
                ' Only reached for an unknown or empty language. Code that starts with a tag is
                ' treated as HTML and code that starts with "[" or "{" as JSON. Anything else
                ' keeps its own lowercased name, which AddGeneralCodeSyntax handles with its
                ' default rules. For example, a bare fence holding {"a":1} is coloured as JSON.
                If Regex.IsMatch(codeText, "^\s*<(?:!doctype\b|\?xml\b|/?[A-Za-z][^>]*>)", RegexOptions.IgnoreCase) Then
                    Return "html"
                ElseIf Regex.IsMatch(codeText, "^\s*[\[{]") Then
                    Return "json"
                End If
                Return (If(language, String.Empty)).Trim().ToLowerInvariant()
        End Select
    End Function

    ''' <summary>
    ''' HTML-/XML-Tags, Attribute und Kommentare rein deklarativ hervorheben.
    ''' </summary>
    Private Shared Sub AddHtmlSyntax(ByVal target As InlineCollection,
                                     ByVal source As String)
        ' The comment alternative comes first, so "<!-- a > b -->" is matched as one comment
        ' rather than as a tag that ends at the first ">". Text between matches is coloured with
        ' the default colour.
        Dim tagPattern As New Regex("(?<comment><!--[\s\S]*?-->)|(?<tag><[^>]+>)",
                                    RegexOptions.Compiled)
        Dim position As Integer = 0
        For Each tagMatch As Match In tagPattern.Matches(source)
            If tagMatch.Index > position Then
                AddCodeRun(target, source.Substring(position, tagMatch.Index - position), CodeDefaultColor())
            End If

            If tagMatch.Groups("comment").Success Then
                AddCodeRun(target, tagMatch.Value, CodeCommentColor())
            Else
                AddHtmlTagSyntax(target, tagMatch.Value)
            End If
            position = tagMatch.Index + tagMatch.Length
        Next

        If position < source.Length Then
            AddCodeRun(target, source.Substring(position), CodeDefaultColor())
        End If
    End Sub

    ''' <summary>
    ''' Einzelnes HTML-/XML-Tag markieren, inklusive Strings, Werten und Style-Attributen.
    ''' </summary>
    Private Shared Sub AddHtmlTagSyntax(ByVal target As InlineCollection,
                                        ByVal tagText As String)
        ' Splits a tag into quoted strings, names and runs of punctuation, and whitespace falls
        ' into the gaps. The first name is the tag name and later names are attributes. An
        ' attribute name is remembered so that the string right after it can be recognized as a
        ' style value. For <div style="color:red">, "div" gets the tag colour, "style" the
        ' property colour, and the quoted value goes to the CSS highlighter.
        Dim partPattern As New Regex("(?<string>""[^""]*""|'[^']*')|(?<name>[A-Za-z_:][A-Za-z0-9_.:-]*)|(?<punct>[^A-Za-z0-9_:\s""']+)",
                                     RegexOptions.Compiled)
        Dim position As Integer = 0
        Dim pastTagName As Boolean = False
        Dim currentAttribute As String = String.Empty
        For Each partMatch As Match In partPattern.Matches(tagText)
            If partMatch.Index > position Then
                AddCodeRun(target, tagText.Substring(position, partMatch.Index - position), CodeDefaultColor())
            End If

            If partMatch.Groups("string").Success Then
                If currentAttribute.Equals("style", StringComparison.OrdinalIgnoreCase) Then
                    AddInlineCssAttributeSyntax(target, partMatch.Value)
                Else
                    AddCodeRun(target, partMatch.Value, CodeStringColor())
                End If
                ' Cleared after every string, so only the value that directly follows a style name
                ' is treated as CSS.
                currentAttribute = String.Empty
            ElseIf partMatch.Groups("name").Success Then
                ' DOCTYPE gets the keyword colour, and pastTagName is still set, so any names
                ' after it are coloured as attributes.
                Dim isDeclaration = partMatch.Value.Equals("DOCTYPE", StringComparison.OrdinalIgnoreCase)
                If Not pastTagName OrElse isDeclaration Then
                    AddCodeRun(target, partMatch.Value,
                               If(isDeclaration, CodeKeywordColor(), CodeTagColor()))
                    pastTagName = True
                Else
                    AddCodeRun(target, partMatch.Value, CodePropertyColor())
                    currentAttribute = partMatch.Value
                End If
            Else
                AddCodeRun(target, partMatch.Value, CodeTagColor())
            End If
            position = partMatch.Index + partMatch.Length
        Next

        If position < tagText.Length Then
            AddCodeRun(target, tagText.Substring(position), CodeDefaultColor())
        End If
    End Sub

    ''' <summary>
    ''' Inline-CSS in HTML-style-Attributen vernünftig einfärben.
    ''' </summary>
    Private Shared Sub AddInlineCssAttributeSyntax(ByVal target As InlineCollection,
                                                   ByVal quotedValue As String)
        ' A value shorter than two characters has no inner part, so it is coloured whole as a
        ' string.
        If String.IsNullOrEmpty(quotedValue) OrElse quotedValue.Length < 2 Then
            AddCodeRun(target, quotedValue, CodeStringColor())
            Return
        End If

        ' The quote characters keep the string colour, while the text between them is coloured as
        ' CSS. For "color:red", the name "color" is followed by a colon and so gets the property
        ' colour.
        AddCodeRun(target, quotedValue.Substring(0, 1), CodeStringColor())
        AddGeneralCodeSyntax(target, quotedValue.Substring(1, quotedValue.Length - 2), "css")
        AddCodeRun(target, quotedValue.Substring(quotedValue.Length - 1), CodeStringColor())
    End Sub

    ''' <summary>
    ''' Einfaches deklaratives Highlighting fuer die verbreitetsten Assistant-Sprachen.
    ''' </summary>
    Private Shared Sub AddGeneralCodeSyntax(ByVal target As InlineCollection,
                                            ByVal source As String,
                                            ByVal language As String)
        Dim lineComment As String
        Select Case language
            Case "vb"
                lineComment = "'[^\r\n]*"
            Case "powershell", "python"
                lineComment = "#[^\r\n]*"
            Case "sql"
                lineComment = "--[^\r\n]*|/\*[\s\S]*?\*/"
            Case "css"
                lineComment = "/\*[\s\S]*?\*/"
            Case Else
                lineComment = "//[^\r\n]*|/\*[\s\S]*?\*/"
        End Select

        ' Only CSS gets the hex-colour branch. It is placed first, so "#1a2b3c" becomes one token
        ' and its letters are never read as an identifier.
        Dim hexColor As String = If(language = "css",
                                    "(?<hexcolor>#[0-9A-Fa-f]{3,8}\b)|",
                                    String.Empty)
        ' Alternation order sets priority: comments before strings, so quotes inside a comment
        ' stay comment-coloured, and strings before identifiers. Numbers must stand on word
        ' boundaries, so "0x1F" and "3.14" match but the digits in "x1" do not. "$name" is
        ' coloured as a variable in every language.
        Dim pattern = hexColor &
                      "(?<comment>" & lineComment & ")|" &
                      "(?<string>""(?:\\.|[^""\\])*""|'(?:\\.|[^'\\])*')|" &
                      "(?<variable>\$[A-Za-z_][A-Za-z0-9_:]*)|" &
                      "(?<number>\b(?:0x[0-9A-Fa-f]+|\d+(?:\.\d+)?)\b)|" &
                      "(?<identifier>[A-Za-z_][A-Za-z0-9_]*)"
        Dim tokens As New Regex(pattern, RegexOptions.Multiline Or RegexOptions.Compiled)
        Dim keywords = GetCodeKeywords(language)
        Dim typeNames = GetCodeTypeNames()
        Dim position As Integer = 0
        For Each tokenMatch As Match In tokens.Matches(source)
            If tokenMatch.Index > position Then
                AddCodeRun(target, source.Substring(position, tokenMatch.Index - position), CodeDefaultColor())
            End If

            Dim tokenColor = CodeDefaultColor()
            If tokenMatch.Groups("comment").Success Then
                tokenColor = CodeCommentColor()
            ElseIf tokenMatch.Groups("hexcolor").Success Then
                tokenColor = CodeStringColor()
            ElseIf tokenMatch.Groups("string").Success Then
                ' In JSON and CSS, a string followed by a colon is a key. In {"id": 1}, "id" gets
                ' the property colour and 1 the number colour.
                If (language = "json" OrElse language = "css") AndAlso NextNonWhitespaceIsColon(source, tokenMatch.Index + tokenMatch.Length) Then
                    tokenColor = CodePropertyColor()
                Else
                    tokenColor = CodeStringColor()
                End If
            ElseIf tokenMatch.Groups("variable").Success Then
                tokenColor = CodeVariableColor()
            ElseIf tokenMatch.Groups("number").Success Then
                tokenColor = CodeNumberColor()
            ElseIf tokenMatch.Groups("identifier").Success Then
                ' Both word sets ignore case, and keywords are checked first. In C#, "String"
                ' therefore matches the keyword "string" and never reaches the type list, while
                ' "Integer" in VB is not a keyword and gets the type colour.
                If keywords.Contains(tokenMatch.Value) Then
                    tokenColor = CodeKeywordColor()
                ElseIf typeNames.Contains(tokenMatch.Value) Then
                    tokenColor = CodeTypeColor()
                ElseIf (language = "json" OrElse language = "css") AndAlso NextNonWhitespaceIsColon(source, tokenMatch.Index + tokenMatch.Length) Then
                    tokenColor = CodePropertyColor()
                End If
            End If

            AddCodeRun(target, tokenMatch.Value, tokenColor)
            position = tokenMatch.Index + tokenMatch.Length
        Next

        If position < source.Length Then
            AddCodeRun(target, source.Substring(position), CodeDefaultColor())
        End If
    End Sub

    ''' <summary>
    ''' Prüft, ob nach einer Identifier-/String-Position als Nächstes ein Doppelpunkt folgt.
    ''' </summary>
    Private Shared Function NextNonWhitespaceIsColon(ByVal source As String,
                                                     ByVal startIndex As Integer) As Boolean
        ' Skips all whitespace, including line breaks, so a colon on the next line still counts.
        ' Reaching the end of the text returns False.
        For index = startIndex To source.Length - 1
            If Not Char.IsWhiteSpace(source(index)) Then Return source(index) = ":"c
        Next

        Return False
    End Function

    ''' <summary>
    ''' Liefert die kompakte, deterministische Keyword-Menge je Zielsprache.
    ''' </summary>
    Private Shared Function GetCodeKeywords(ByVal language As String) As HashSet(Of String)
        ' The default branch is shared by csharp, cpp and any unrecognized language name. A new
        ' set is built on every call.
        Dim keywordText As String
        Select Case language
            Case "vb"
                keywordText = "AddHandler And AndAlso As Async Await ByRef ByVal Call Case Catch Class Const Continue Default Delegate Dim DirectCast Do Each Else ElseIf End Enum Event Exit False Finally For Friend From Function Get GetType Handles If Implements Imports In Inherits Interface Is IsNot Let Loop Me Module MustInherit MustOverride MyBase MyClass Namespace New Next Not Nothing Of On Operator Option Optional Or OrElse Overloads Overrides Private Property Protected Public RaiseEvent ReadOnly RemoveHandler Return Select Set Shared Static Step Stop Structure Sub SyncLock Then Throw To True Try TryCast Using When While With WriteOnly Xor"
            Case "sql"
                keywordText = "ADD ALL ALTER AND ANY AS ASC BACKUP BETWEEN BY CASE CHECK COLUMN CONSTRAINT CREATE DATABASE DEFAULT DELETE DESC DISTINCT DROP ELSE END EXISTS FOREIGN FROM FULL GROUP HAVING IN INDEX INNER INSERT INTO IS JOIN KEY LEFT LIKE LIMIT NOT NULL OR ORDER OUTER PRIMARY PROCEDURE RIGHT ROW ROWNUM SELECT SET TABLE TOP TRUNCATE UNION UNIQUE UPDATE VALUES VIEW WHEN WHERE"
            Case "powershell"
                keywordText = "begin break catch class continue data do dynamicparam else elseif end enum exit filter finally for foreach from function hidden if in param process return switch throw trap try until using var while workflow"
            Case "python"
                keywordText = "and as assert async await break class continue def del elif else except finally for from global if import in is lambda nonlocal not or pass raise return try while with yield True False None"
            Case "javascript", "typescript"
                keywordText = "async await break case catch class const continue debugger default delete do else enum export extends false finally for from function get if implements import in instanceof interface let new null of package private protected public return set static super switch this throw true try typeof undefined var void while with yield"
            Case "json"
                keywordText = "true false null"
            Case "css"
                keywordText = "important inherit initial unset revert none auto transparent currentColor"
            Case Else
                keywordText = "abstract as async await base bool break byte case catch char class const continue decimal default delegate do double else enum event explicit extern false finally fixed float for foreach from function get goto if implicit implements import in inherits int interface internal is let lock long module namespace new not nothing null object operator out override package params private protected public readonly ref return sbyte sealed set shared short sizeof stackalloc static string struct sub switch this throw true try typeof uint ulong unchecked unsafe ushort using var virtual void volatile while with yield"
        End Select
        ' Words in the lists are separated by single spaces, and
        ' StringSplitOptions.RemoveEmptyEntries drops empty entries. The set ignores case, so SQL
        ' "select" written in lower case is still found.
        Return New HashSet(Of String)(keywordText.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries),
                                      StringComparer.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Gemeinsame primitive Typnamen für die nicht-HTML-Syntaxfarbe.
    ''' </summary>
    Private Shared Function GetCodeTypeNames() As HashSet(Of String)
        ' One list serves every language apart from HTML, and it ignores case, so "list" in Python
        ' code is coloured as a type name.
        Return New HashSet(Of String)(New String() {
            "Boolean", "Byte", "Char", "Date", "DateTime", "Decimal", "Dictionary", "Double",
            "Integer", "Int16", "Int32", "Int64", "List", "Long", "Object", "SByte", "Short",
            "Single", "String", "Task", "UInteger", "UInt16", "UInt32", "UInt64", "ULong", "UShort"
        }, StringComparer.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Fügt einen Code-Run mit explizitem Token-Vordergrund hinzu.
    ''' </summary>
    Private Shared Sub AddCodeRun(ByVal target As InlineCollection,
                                  ByVal text As String,
                                  ByVal color As Color)
        ' Empty text produces no run, so callers can pass empty slices without checking them
        ' first.
        If String.IsNullOrEmpty(text) Then Return
        target.Add(New Run(text) With {
            .Foreground = New SolidColorBrush(color)
        })
    End Sub

    ''' <summary>
    ''' Standard-Textfarbe fuer sichtbaren Codeblock-Text.
    ''' </summary>
    Private Shared Function CodeDefaultColor() As Color
        Return Color.FromRgb(232, 235, 244)
    End Function

    ''' <summary>
    ''' Farbe für Kommentare im Codeblock.
    ''' </summary>
    Private Shared Function CodeCommentColor() As Color
        Return Color.FromRgb(106, 153, 85)
    End Function

    ''' <summary>
    ''' Farbe für Zeichenfolgen im Codeblock.
    ''' </summary>
    Private Shared Function CodeStringColor() As Color
        Return Color.FromRgb(206, 145, 120)
    End Function

    ''' <summary>
    ''' Farbe für Zahlen im Codeblock.
    ''' </summary>
    Private Shared Function CodeNumberColor() As Color
        Return Color.FromRgb(181, 206, 168)
    End Function

    ''' <summary>
    ''' Farbe für Codeblock-Schlüsselwörter.
    ''' </summary>
    Private Shared Function CodeKeywordColor() As Color
        Return Color.FromRgb(86, 156, 214)
    End Function

    ''' <summary>
    ''' Farbe für HTML-Tags im Codeblock.
    ''' </summary>
    Private Shared Function CodeTagColor() As Color
        ' Shares its value with CodeKeywordColor, so tag names and keywords look the same.
        Return Color.FromRgb(86, 156, 214)
    End Function

    ''' <summary>
    ''' Farbe für HTML-Attribute im Codeblock.
    ''' </summary>
    Private Shared Function CodePropertyColor() As Color
        Return Color.FromRgb(156, 220, 254)
    End Function

    ''' <summary>
    ''' Farbe für Variablen im Codeblock.
    ''' </summary>
    Private Shared Function CodeVariableColor() As Color
        ' Shares its value with CodePropertyColor, so variables and attribute or property names
        ' look the same.
        Return Color.FromRgb(156, 220, 254)
    End Function

    ''' <summary>
    ''' Farbe für Typnamen im Codeblock.
    ''' </summary>
    Private Shared Function CodeTypeColor() As Color
        Return Color.FromRgb(78, 201, 176)
    End Function

    ''' <summary>
    ''' Speichert den zur Codeblockendung am besten passenden Inhalt optional in eine Datei.
    ''' </summary>
    Private Sub SaveCodeButton_Click(ByVal sender As Object,
                                     ByVal e As RoutedEventArgs)
        Dim codeButton = TryCast(sender, Button)
        ' When Tag does not hold a DetectedSaveContent, the click does nothing.
        Dim contentInfo = TryCast(If(codeButton Is Nothing, Nothing, codeButton.Tag), DetectedSaveContent)
        If contentInfo Is Nothing Then Return

        ' The suggested name, extension and filter all come from the detection result.
        ' AddExtension appends DefaultExt when the user types a name without an extension.
        Dim dialog As New SaveFileDialog() With {
            .Title = "Codeblock speichern",
            .FileName = contentInfo.SuggestedFileName,
            .DefaultExt = contentInfo.Extension,
            .Filter = contentInfo.Filter,
            .AddExtension = True,
            .OverwritePrompt = True
        }

        ' The dialog is owned by the hosting window when there is one, and is shown without an
        ' owner otherwise.
        Dim owner As Window = Window.GetWindow(Me)
        ' Anything other than a confirmed save, such as Cancel, ends the handler without writing a
        ' file.
        If Not If(owner Is Nothing, dialog.ShowDialog(), dialog.ShowDialog(owner)) Then
            Return
        End If

        Try
            ' Writes the detected Content, which is not necessarily identical to the text shown on
            ' screen. The encoding is UTF-8 without a byte order mark. Only I/O and access errors
            ' are shown to the user, and other exceptions are not caught here.
            IO.File.WriteAllText(dialog.FileName, contentInfo.Content, New System.Text.UTF8Encoding(False))
        Catch ex As IO.IOException
            MessageBox.Show(owner, ex.Message, "Codeblock konnte nicht gespeichert werden", MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As UnauthorizedAccessException
            MessageBox.Show(owner, ex.Message, "Codeblock konnte nicht gespeichert werden", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Kopiert Codeblock-Inhalt per Button in die Zwischenablage.
    ''' </summary>
    Private Async Sub CopyCodeButton_Click(ByVal sender As Object,
                                           ByVal e As RoutedEventArgs)
        Dim codeButton = TryCast(sender, Button)
        ' The code text is read back from the Tag set in CreateCodeContainer. A missing or
        ' non-string Tag ends the click.
        Dim codeText = TryCast(If(codeButton Is Nothing, Nothing, codeButton.Tag), String)
        If codeText Is Nothing Then Return

        Try
            ' Clipboard access can fail, for example while another process holds the clipboard.
            ' The catch then shows an error label, which stays on the button.
            Clipboard.SetText(codeText)
            codeButton.Content = "✓  Kopiert"
            codeButton.ToolTip = "Code wurde in die Zwischenablage kopiert"
            ' Async Sub lets the confirmation label show for one second on the UI thread before it
            ' is reset, without blocking the UI.
            Await Task.Delay(1000)
            codeButton.Content = "⧉  Kopieren"
            codeButton.ToolTip = "Diesen Codeblock in die Zwischenablage kopieren"
        Catch ex As Exception
            codeButton.Content = "!  Fehler"
            codeButton.ToolTip = "Kopieren fehlgeschlagen: " & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Rendert eine HTML-Liste in WPF-Controls.
    ''' </summary>
    Private Sub RenderHtmlList(ByVal element As XElement,
                               ByVal target As Panel,
                               ByVal leftMargin As Double)
        ' Only direct li children become rows. Other children of the list, such as loose text, are
        ' not rendered. Numbering always starts at 1, and start or value attributes are ignored.
        Dim ordered = element.Name.LocalName.Equals("ol", StringComparison.OrdinalIgnoreCase)
        Dim items = element.Elements().Where(
            Function(candidate) candidate.Name.LocalName.Equals("li", StringComparison.OrdinalIgnoreCase)).ToList()
        Dim counter As Integer = 1

        For Each item In items
            Dim row As New Grid() With {
                .Margin = New Thickness(leftMargin + 4, 1, 0, 4)
            }
            ' The marker column is sized to its content and the text column takes the rest, so
            ' wrapped lines stay aligned with the first line of the item text.
            row.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = GridLength.Auto})
            row.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(1.0, GridUnitType.Star)})

            Dim marker = CreateTextBlock(14, FontWeights.SemiBold)
            marker.Text = If(ordered, counter.ToString() & ".", "•")
            marker.Foreground = New SolidColorBrush(Color.FromRgb(174, 157, 255))
            marker.Margin = New Thickness(0, 0, 9, 0)
            row.Children.Add(marker)

            Dim content As New StackPanel()
            Grid.SetColumn(content, 1)
            row.Children.Add(content)
            ' The item content goes into its own panel in the second column, so nested blocks and
            ' nested lists are indented under the text, not under the marker.
            RenderHtmlListItemContent(item, content)

            target.Children.Add(row)
            counter += 1
        Next
    End Sub

    ''' <summary>
    ''' Rendert ein einzelnes li-Element ohne Liste als eigenstaendige Liste.
    ''' </summary>
    Private Sub RenderStandaloneHtmlListItem(ByVal element As XElement,
                                             ByVal target As Panel,
                                             ByVal leftMargin As Double)
        ' A loose li is wrapped in a ul, so it renders like a one-item bullet list. The XElement
        ' constructor takes a copy, so the parsed tree is not changed.
        Dim wrapper As New XElement("ul", New XElement(element))
        RenderHtmlList(wrapper, target, leftMargin)
    End Sub

    ''' <summary>
    ''' Rendert verschachteltes HTML innerhalb eines Listeneintrags.
    ''' </summary>
    Private Sub RenderHtmlListItemContent(ByVal item As XElement,
                                          ByVal target As StackPanel)
        ' Splits the item into inline runs and blocks, like RenderHtmlFlow. For
        ' "<li>Text<ul><li>Sub</li></ul>more</li>" this yields the paragraph "Text", a nested list
        ' indented by 8, and the paragraph "more".
        Dim inlineNodes As New List(Of XNode)()
        For Each child In item.Nodes()
            Dim childElement = TryCast(child, XElement)
            Dim tagName = If(childElement Is Nothing, String.Empty, childElement.Name.LocalName.ToLowerInvariant())

            If childElement IsNot Nothing AndAlso (tagName = "ul" OrElse tagName = "ol") Then
                FlushHtmlListItemNodes(inlineNodes, target)
                RenderHtmlList(childElement, target, 8)
            ElseIf childElement IsNot Nothing AndAlso IsHtmlBlockElement(tagName) Then
                FlushHtmlListItemNodes(inlineNodes, target)
                ' Other block elements get no extra indentation, because the content column
                ' already provides it.
                RenderHtmlBlock(childElement, target, 0)
            Else
                inlineNodes.Add(child)
            End If
        Next

        FlushHtmlListItemNodes(inlineNodes, target)
    End Sub

    ''' <summary>
    ''' Rendert inline Kinder eines Listeneintrags als eigenen Text.
    ''' </summary>
    Private Sub FlushHtmlListItemNodes(ByVal nodes As List(Of XNode),
                                       ByVal target As StackPanel)
        If Not HasVisibleHtmlContent(nodes) Then
            nodes.Clear()
            Return
        End If

        Dim paragraph = CreateTextBlock(15, FontWeights.Normal)
        ' Zero margin keeps the item text level with its marker. FlushHtmlInlineNodes would add
        ' paragraph spacing here.
        paragraph.Margin = New Thickness(0)
        AddHtmlInlineNodes(paragraph.Inlines, nodes, New HtmlInlineStyle())
        If paragraph.Inlines.Count > 0 Then target.Children.Add(paragraph)
        nodes.Clear()
    End Sub

    ''' <summary>
    ''' Rendert HTML-Tabellen als Grid.
    ''' </summary>
    Private Sub RenderHtmlTable(ByVal element As XElement,
                                ByVal target As Panel,
                                ByVal leftMargin As Double)
        ' A caption is only looked for among direct children and becomes a bold paragraph above
        ' the grid.
        Dim caption = element.Elements().FirstOrDefault(
            Function(candidate) candidate.Name.LocalName.Equals("caption", StringComparison.OrdinalIgnoreCase))
        If caption IsNot Nothing Then AddHtmlParagraph(caption, target, leftMargin, 14, FontWeights.SemiBold)

        ' Rows are collected from all descendants, so rows inside thead, tbody and tfoot are taken
        ' in document order. Rows of a nested table are collected too.
        Dim rows = element.Descendants().Where(
            Function(candidate) candidate.Name.LocalName.Equals("tr", StringComparison.OrdinalIgnoreCase)).ToList()
        If rows.Count = 0 Then Return

        ' The column count is the largest number of th and td cells in any row. For rows with 2
        ' and 3 cells there are 3 columns, the third cell of the first row stays empty, and
        ' colspan and rowspan are ignored.
        Dim columns = rows.Max(
            Function(row) row.Elements().Count(
                Function(cell)
                    Dim cellName = cell.Name.LocalName
                    Return cellName.Equals("th", StringComparison.OrdinalIgnoreCase) OrElse
                        cellName.Equals("td", StringComparison.OrdinalIgnoreCase)
                End Function))
        ' Rows that contain no cells at all produce no grid.
        If columns = 0 Then Return

        Dim tableGrid As New Grid() With {
            .Margin = New Thickness(leftMargin, 4, 0, 10)
        }
        For column = 0 To columns - 1
            ' Every column gets an equal star share of the width, whatever the content.
            tableGrid.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(1.0, GridUnitType.Star)})
        Next

        For rowIndex = 0 To rows.Count - 1
            tableGrid.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
            Dim rowCells = rows(rowIndex).Elements().Where(
                Function(candidate)
                    Dim rowCellName = candidate.Name.LocalName
                    Return rowCellName.Equals("th", StringComparison.OrdinalIgnoreCase) OrElse
                        rowCellName.Equals("td", StringComparison.OrdinalIgnoreCase)
                End Function).ToList()
            For columnIndex = 0 To rowCells.Count - 1
                Dim cell = rowCells(columnIndex)
                Dim isHeader = cell.Name.LocalName.Equals("th", StringComparison.OrdinalIgnoreCase)
                Dim cellText = CreateTextBlock(13.0R, If(isHeader, FontWeights.SemiBold, FontWeights.Normal))
                cellText.LineHeight = 19
                ' Cells use only inline rendering, so any block content in a cell is flattened
                ' into one text.
                AddHtmlInlineNodes(cellText.Inlines, cell.Nodes(), New HtmlInlineStyle())

                Dim cellBorder As New Border() With {
                    .Background = New SolidColorBrush(If(isHeader, Color.FromRgb(47, 42, 80), Color.FromRgb(23, 29, 45))),
                    .BorderBrush = New SolidColorBrush(Color.FromRgb(66, 77, 103)),
                    .BorderThickness = New Thickness(0.5),
                    .Padding = New Thickness(8, 6, 8, 6),
                    .Child = cellText
                }
                Grid.SetRow(cellBorder, rowIndex)
                Grid.SetColumn(cellBorder, columnIndex)
                tableGrid.Children.Add(cellBorder)
            Next
        Next

        target.Children.Add(tableGrid)
    End Sub

    ''' <summary>
    ''' Rendert Definitionslisten als einfache Absätze.
    ''' </summary>
    Private Sub RenderHtmlDefinitionList(ByVal element As XElement,
                                         ByVal target As Panel,
                                         ByVal leftMargin As Double)
        ' Only direct dt and dd children are rendered, with dd indented 18 beyond dt, and any
        ' other child is skipped.
        For Each child In element.Elements()
            Select Case child.Name.LocalName.ToLowerInvariant()
                Case "dt"
                    AddHtmlParagraph(child, target, leftMargin, 15, FontWeights.SemiBold)
                Case "dd"
                    AddHtmlParagraph(child, target, leftMargin + 18, 15, FontWeights.Normal)
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Fuegt rekursiv kompatible HTML-Inline-Elemente hinzu.
    ''' </summary>
    Private Sub AddHtmlInlineNodes(ByVal target As InlineCollection,
                                   ByVal nodes As IEnumerable(Of XNode),
                                   ByVal style As HtmlInlineStyle)
        For Each node In nodes
            Dim textNode = TryCast(node, XText)
            If textNode IsNot Nothing Then
                ' Each whitespace sequence becomes one space. "a \n  b" becomes "a b", and a
                ' whitespace-only node becomes a single space, which keeps the gap between
                ' adjacent inline elements.
                Dim normalized = Regex.Replace(textNode.Value, "\s+", " ")
                If normalized.Length > 0 Then target.Add(CreateHtmlRun(normalized, style))
                Continue For
            End If

            Dim element = TryCast(node, XElement)
            If element Is Nothing Then Continue For

            Dim tagName = element.Name.LocalName.ToLowerInvariant()
            ' An excluded element is skipped together with all of its content.
            If UnsafeHtmlTags.Contains(tagName) Then Continue For
            If tagName = "br" Then
                target.Add(New LineBreak())
                Continue For
            End If
            ' Images are never loaded. They show as text instead, "[Bild: alt]" when alt text
            ' exists and a fixed placeholder otherwise.
            If tagName = "img" Then
                Dim alt = element.Attribute("alt")
                Dim fallback = If(alt Is Nothing OrElse String.IsNullOrWhiteSpace(alt.Value),
                                  "[Bild nicht geladen]",
                                  "[Bild: " & alt.Value.Trim() & "]")
                target.Add(CreateHtmlRun(fallback, style))
                Continue For
            End If

            ' Each element works on its own copy of the style, so its formatting reaches its
            ' descendants but not its later siblings.
            Dim childStyle = style.CloneStyle()
            Select Case tagName
                Case "strong", "b"
                    childStyle.Bold = True
                Case "em", "i", "var"
                    childStyle.Italic = True
                Case "u"
                    childStyle.Underlined = True
                Case "s", "del"
                    childStyle.StrikeThrough = True
                Case "code", "kbd", "samp"
                    childStyle.Code = True
                Case "mark"
                    childStyle.Marked = True
                Case "sub"
                    childStyle.Baseline = BaselineAlignment.Subscript
                Case "sup"
                    childStyle.Baseline = BaselineAlignment.Superscript
            End Select
            ' CSS is applied after the tag formatting, so it can override it: <b
            ' style="font-weight:normal"> ends up not bold.
            ApplyInlineCssStyle(element, childStyle)

            If tagName = "a" Then
                AddHtmlLink(target, element, childStyle)
            Else
                ' Tags without a case above, such as span, small or nested block tags, pass the
                ' style on unchanged and render their children in place.
                AddHtmlInlineNodes(target, element.Nodes(), childStyle)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Fuegt einen externen HTTP(S)-Link hinzu;
    ''' Keine automatischen Anfragen.
    ''' </summary>
    Private Sub AddHtmlLink(ByVal target As InlineCollection,
                            ByVal element As XElement,
                            ByVal style As HtmlInlineStyle)
        Dim hrefAttribute = element.Attribute("href")
        Dim linkUri As Uri = Nothing
        ' A missing href, a relative href, or an absolute URI with another scheme, such as
        ' "mailto:", produces no link. Only the link text is rendered.
        If hrefAttribute Is Nothing OrElse
                Not Uri.TryCreate(hrefAttribute.Value, UriKind.Absolute, linkUri) OrElse
                (linkUri.Scheme <> Uri.UriSchemeHttp AndAlso linkUri.Scheme <> Uri.UriSchemeHttps) Then
            AddHtmlInlineNodes(target, element.Nodes(), style)
            Return
        End If

        Dim hyperlink As New Hyperlink() With {
            .NavigateUri = linkUri,
            .Foreground = New SolidColorBrush(Color.FromRgb(174, 157, 255))
        }
        Dim titleAttribute = element.Attribute("title")
        If titleAttribute IsNot Nothing Then hyperlink.ToolTip = titleAttribute.Value
        AddHandler hyperlink.RequestNavigate, AddressOf OpenLink
        AddHtmlInlineNodes(hyperlink.Inlines, element.Nodes(), style)
        ' A link with no visible text shows its absolute URI, so that it can still be clicked.
        If hyperlink.Inlines.Count = 0 Then hyperlink.Inlines.Add(New Run(linkUri.AbsoluteUri))
        target.Add(hyperlink)
    End Sub

    ''' <summary>
    ''' Erzeugt ein WPF-Run mit den unterstuetzten Inline-Attributen.
    ''' </summary>
    Private Shared Function CreateHtmlRun(ByVal text As String,
                                          ByVal style As HtmlInlineStyle) As Run
        Dim textRun As New Run(text)
        ' Later settings override earlier ones. Code styling sets a colour and a background, mark
        ' replaces the background, and CSS colours from the style attribute replace both.
        If style.Bold Then textRun.FontWeight = FontWeights.Bold
        If style.Italic Then textRun.FontStyle = FontStyles.Italic
        If style.Code Then
            textRun.FontFamily = New FontFamily("Consolas")
            textRun.Foreground = New SolidColorBrush(Color.FromRgb(200, 188, 255))
            textRun.Background = New SolidColorBrush(Color.FromRgb(41, 50, 75))
        End If
        If style.Marked Then textRun.Background = New SolidColorBrush(Color.FromRgb(104, 91, 32))
        If style.Foreground.HasValue Then textRun.Foreground = New SolidColorBrush(style.Foreground.Value)
        If style.Background.HasValue Then textRun.Background = New SolidColorBrush(style.Background.Value)
        ' A run with sub or sup gets the font size 11, whatever the paragraph size.
        If style.Baseline.HasValue Then
            textRun.BaselineAlignment = style.Baseline.Value
            textRun.FontSize = 11
        End If
        If style.Underlined OrElse style.StrikeThrough Then
            Dim decorations As New TextDecorationCollection()
            If style.Underlined Then decorations.Add(TextDecorations.Underline(0))
            If style.StrikeThrough Then decorations.Add(TextDecorations.Strikethrough(0))
            textRun.TextDecorations = decorations
        End If
        Return textRun
    End Function

    ''' <summary>
    ''' Uebernimmt defensive, inline CSS-Formatierungen fuer WPF-Inlines.
    ''' </summary>
    Private Shared Sub ApplyInlineCssStyle(ByVal element As XElement,
                                           ByVal style As HtmlInlineStyle)
        If element Is Nothing OrElse style Is Nothing Then Return
        ' The style attribute name is matched without regard to case. Declarations are read as
        ' "name: value" up to the next semicolon, and unknown properties are ignored.
        Dim styleAttribute = element.Attributes().FirstOrDefault(
            Function(attribute) attribute.Name.LocalName.Equals("style", StringComparison.OrdinalIgnoreCase))
        If styleAttribute Is Nothing OrElse String.IsNullOrWhiteSpace(styleAttribute.Value) Then Return

        For Each declaration As Match In Regex.Matches(styleAttribute.Value,
                                                        "(?<name>[-A-Za-z]+)\s*:\s*(?<value>[^;]+)")
            Dim propertyName = declaration.Groups("name").Value.Trim().ToLowerInvariant()
            Dim value = declaration.Groups("value").Value.Trim()
            Select Case propertyName
                Case "color"
                    Dim foregroundColor As Color
                    If TryParseCssColor(value, foregroundColor) Then style.Foreground = foregroundColor
                Case "background", "background-color"
                    Dim backgroundColor As Color
                    If TryParseCssColor(value, backgroundColor) Then style.Background = backgroundColor
                Case "font-weight"
                    Dim weight As Integer
                    ' Assigned on every font-weight declaration, so a weight can also turn bold
                    ' off. "700" and "bolder" give bold, while "400" or "normal" clear it.
                    style.Bold = value.Equals("bold", StringComparison.OrdinalIgnoreCase) OrElse
                                 value.Equals("bolder", StringComparison.OrdinalIgnoreCase) OrElse
                                 (Integer.TryParse(value, weight) AndAlso weight >= 600)
                Case "font-style"
                    style.Italic = value.Equals("italic", StringComparison.OrdinalIgnoreCase) OrElse
                                   value.Equals("oblique", StringComparison.OrdinalIgnoreCase)
                Case "text-decoration", "text-decoration-line"
                    ' Both flags are set from the same value: "underline line-through" turns both
                    ' on, and "none" turns both off.
                    style.Underlined = value.IndexOf("underline", StringComparison.OrdinalIgnoreCase) >= 0
                    style.StrikeThrough = value.IndexOf("line-through", StringComparison.OrdinalIgnoreCase) >= 0
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Parst Hex-, benannte System- und rgb/rgba-Farben lokal.
    ''' </summary>
    Private Shared Function TryParseCssColor(ByVal value As String,
                                             ByRef color As Color) As Boolean
        Dim cssValue = If(value, String.Empty).Trim()
        ' Values containing "url(" are rejected before any parsing is done.
        If cssValue.Length = 0 OrElse cssValue.IndexOf("url(", StringComparison.OrdinalIgnoreCase) >= 0 Then Return False

        Dim rgbMatch = Regex.Match(cssValue,
                                   "^rgba?\(\s*(?<r>\d{1,3})\s*,\s*(?<g>\d{1,3})\s*,\s*(?<b>\d{1,3})(?:\s*,\s*(?<a>0(?:\.\d+)?|1(?:\.0+)?))?\s*\)$",
                                   RegexOptions.IgnoreCase)
        If rgbMatch.Success Then
            ' Each component is capped at 255, so rgb(300,0,0) gives full red. An alpha of 0.5
            ' gives 127.5, which CByte rounds to 128.
            Dim red = Math.Min(255, Integer.Parse(rgbMatch.Groups("r").Value))
            Dim green = Math.Min(255, Integer.Parse(rgbMatch.Groups("g").Value))
            Dim blue = Math.Min(255, Integer.Parse(rgbMatch.Groups("b").Value))
            Dim alpha As Byte = 255
            Dim opacity As Double
            If rgbMatch.Groups("a").Success AndAlso
                   Double.TryParse(rgbMatch.Groups("a").Value, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, opacity) Then
                alpha = CByte(Math.Max(0.0R, Math.Min(1.0R, opacity)) * 255.0R)
            End If
            color = Color.FromArgb(alpha, CByte(red), CByte(green), CByte(blue))
            Return True
        End If

        ' Three-digit hex is expanded for the converter, so "#abc" becomes "#aabbcc".
        If Regex.IsMatch(cssValue, "^#[0-9A-Fa-f]{3}$") Then
            cssValue = "#" & New String(cssValue(1), 2) & New String(cssValue(2), 2) & New String(cssValue(3), 2)
        ElseIf Regex.IsMatch(cssValue, "^#[0-9A-Fa-f]{4}$") Then
            ' CSS puts alpha last, the converter expects it first: "#abcd" becomes "#ddaabbcc".
            cssValue = "#" & New String(cssValue(4), 2) & New String(cssValue(1), 2) & New String(cssValue(2), 2) & New String(cssValue(3), 2)
        ElseIf Regex.IsMatch(cssValue, "^#[0-9A-Fa-f]{8}$") Then
            ' "#rrggbbaa" is reordered to "#aarrggbb".
            cssValue = "#" & cssValue.Substring(7, 2) & cssValue.Substring(1, 6)
        End If

        Try
            ' Hex forms and named colours such as "red" are left to the WPF ColorConverter.
            Dim converted = ColorConverter.ConvertFromString(cssValue)
            If converted Is Nothing Then Return False
            color = DirectCast(converted, Color)
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Enthält Erzeugt Textblock.
    ''' </summary>
    Private Function CreateTextBlock(ByVal size As Double,
                                     ByVal weight As FontWeight) As SelectableTextBlock
        ' The line height scales with the font size, so 15 gives 22.2 and 23 gives about 34.
        Return New SelectableTextBlock() With {
            .FontSize = size,
            .FontWeight = weight,
            .Foreground = New SolidColorBrush(Color.FromRgb(243, 245, 250)),
            .LineHeight = size * 1.48
        }
    End Function

    ''' <summary>
    ''' Enthält Fuegt Zeile hinzu.
    ''' </summary>
    Private Sub AddListLine(ByVal prefix As String,
                            ByVal content As String)
        ' Markdown list row with the same two-column layout as RenderHtmlList: a marker column
        ' sized to its content and a star-width text column.
        Dim row As New Grid() With {
            .Margin = New Thickness(4, 1, 0, 4)
        }
        row.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = GridLength.Auto})
        row.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(1.0, GridUnitType.Star)})

        Dim marker = CreateTextBlock(14, FontWeights.SemiBold)
        marker.Text = prefix
        marker.Foreground = New SolidColorBrush(Color.FromRgb(174, 157, 255))
        marker.Margin = New Thickness(0, 0, 9, 0)
        row.Children.Add(marker)

        Dim text = CreateTextBlock(15, FontWeights.Normal)
        AddInlineContent(text, content)
        Grid.SetColumn(text, 1)
        row.Children.Add(text)
        Children.Add(row)
    End Sub

    ''' <summary>
    ''' Enthält Fuegt eingebetteten Inhalt hinzu.
    ''' </summary>
    Private Shared Sub AddInlineContent(ByVal target As SelectableTextBlock,
                                        ByVal content As String)
        ' index marks the end of the last match. Text between matches, and after the last one, is
        ' added as plain Runs.
        Dim index As Integer = 0
        For Each inlineMatch As Match In InlinePattern.Matches(content)
            If inlineMatch.Index > index Then
                target.Inlines.Add(New Run(content.Substring(index, inlineMatch.Index - index)))
            End If

            Dim value = inlineMatch.Value
            If value.StartsWith("**", StringComparison.Ordinal) Then
                ' Cuts off the two characters at each end, so "**hi**" becomes "hi".
                target.Inlines.Add(New Run(value.Substring(2, value.Length - 4)) With {.FontWeight = FontWeights.Bold})
            ElseIf value.StartsWith("`", StringComparison.Ordinal) Then
                target.Inlines.Add(New Run(value.Substring(1, value.Length - 2)) With {
                    .FontFamily = New FontFamily("Consolas"),
                    .Foreground = New SolidColorBrush(Color.FromRgb(200, 188, 255)),
                    .Background = New SolidColorBrush(Color.FromRgb(41, 50, 75))
                })
            ElseIf value.StartsWith("[", StringComparison.Ordinal) Then
                Dim labelEnd = value.IndexOf("](", StringComparison.Ordinal)
                Dim label = value.Substring(1, labelEnd - 1)
                Dim href = value.Substring(labelEnd + 2, value.Length - labelEnd - 3)
                Dim linkUri As Uri = Nothing
                If Uri.TryCreate(href, UriKind.Absolute, linkUri) AndAlso
                       (linkUri.Scheme = Uri.UriSchemeHttp OrElse linkUri.Scheme = Uri.UriSchemeHttps) Then
                    Dim link As New Hyperlink(New Run(label)) With {
                        .NavigateUri = linkUri,
                        .Foreground = New SolidColorBrush(Color.FromRgb(174, 157, 255))
                    }
                    AddHandler link.RequestNavigate, AddressOf OpenLink
                    target.Inlines.Add(link)
                Else
                    ' A link that is not absolute http or https is shown as its raw source text,
                    ' brackets included.
                    target.Inlines.Add(New Run(value))
                End If
            ElseIf value.StartsWith("*", StringComparison.Ordinal) Then
                target.Inlines.Add(New Run(value.Substring(1, value.Length - 2)) With {.FontStyle = FontStyles.Italic})
            End If

            index = inlineMatch.Index + inlineMatch.Length
        Next

        If index < content.Length Then target.Inlines.Add(New Run(content.Substring(index)))
    End Sub

    ''' <summary>
    ''' Enthält Offene Links.
    ''' </summary>
    Private Shared Sub OpenLink(ByVal sender As Object,
                                ByVal e As RequestNavigateEventArgs)
        Try
            ' The URI is opened through the shell, so the system's default handler opens it. Any
            ' failure is ignored.
            Process.Start(New ProcessStartInfo(e.Uri.AbsoluteUri) With {.UseShellExecute = True})
        Catch ex As Exception
        End Try

        ' Marked as handled in every case, so the Hyperlink's own navigation does not continue.
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Auswählbarer Textblock auf Basis einer schreibgeschützten RichTextBox.
    ''' </summary>
    Private NotInheritable Class SelectableTextBlock
        Inherits RichTextBox

        ''' <summary>
        ''' The single paragraph of the document. Inlines, Text and LineHeight all work on it.
        ''' </summary>
        Private ReadOnly _paragraph As Paragraph

        ''' <summary>
        ''' Enthält Initialisiert eine Instanz von SelectableTextBlock.
        ''' </summary>
        Public Sub New()
            ' A read-only RichTextBox allows text to be selected and copied, which a TextBlock
            ' does not. IsDocumentEnabled lets Hyperlinks inside the document respond to clicks.
            IsReadOnly = True
            IsReadOnlyCaretVisible = True
            IsUndoEnabled = False
            IsDocumentEnabled = True
            BorderThickness = New Thickness(0)
            Padding = New Thickness(0)
            Background = Brushes.Transparent
            ' With both scrollbars disabled, the box grows to fit its content inside the parent
            ' panel instead of scrolling.
            VerticalScrollBarVisibility = ScrollBarVisibility.Disabled
            HorizontalScrollBarVisibility = ScrollBarVisibility.Disabled
            FocusVisualStyle = Nothing
            SelectionBrush = New SolidColorBrush(Color.FromRgb(103, 87, 208))
            SelectionOpacity = 0.72#

            Dim flowDocument As New FlowDocument() With {
                .PagePadding = New Thickness(0),
                .ColumnGap = 0,
                .Background = Brushes.Transparent
            }
            _paragraph = New Paragraph() With {.Margin = New Thickness(0)}
            flowDocument.Blocks.Add(_paragraph)
            Me.Document = flowDocument
        End Sub

        ''' <summary>
        ''' Enthält Inlines.
        ''' </summary>
        Public ReadOnly Property Inlines As InlineCollection
            Get
                Return _paragraph.Inlines
            End Get
        End Property

        ''' <summary>
        ''' Enthält Text.
        ''' </summary>
        Public Property Text As String
            Get
                ' The text range ends with the paragraph's own line break, which is trimmed off.
                Return New TextRange(_paragraph.ContentStart, _paragraph.ContentEnd).Text.TrimEnd(ChrW(13), ChrW(10))
            End Get
            Set(value As String)
                ' Setting Text replaces all existing inlines, including any formatting, with one
                ' plain Run.
                _paragraph.Inlines.Clear()
                _paragraph.Inlines.Add(New Run(If(value, String.Empty)))
            End Set
        End Property

        ''' <summary>
        ''' Enthält Zeilenhöhe.
        ''' </summary>
        Public Property LineHeight As Double
            Get
                Return _paragraph.LineHeight
            End Get
            Set(value As Double)
                _paragraph.LineHeight = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Enthält den Formatierungszustand für HTML-Inline-Elemente.
    ''' </summary>
    Private NotInheritable Class HtmlInlineStyle

        ''' <summary>
        ''' Enthält Erzeugt einen unabhängigen Zustand für rekursive Inline-Elemente.
        ''' </summary>
        Public Function CloneStyle() As HtmlInlineStyle
            ' Copies all nine properties, so changes to the copy never reach the parent element's
            ' style.
            Return New HtmlInlineStyle() With {
                .Bold = Bold,
                .Italic = Italic,
                .Underlined = Underlined,
                .StrikeThrough = StrikeThrough,
                .Code = Code,
                .Marked = Marked,
                .Baseline = Baseline,
                .Foreground = Foreground,
                .Background = Background
            }
        End Function

        Public Property Bold As Boolean

        Public Property Italic As Boolean

        Public Property Underlined As Boolean

        Public Property StrikeThrough As Boolean

        Public Property Code As Boolean

        Public Property Marked As Boolean

        ''' <summary>
        ''' Nothing means a normal baseline, and normal font size, for the run.
        ''' </summary>
        Public Property Baseline As BaselineAlignment?

        ''' <summary>
        ''' Nothing means no CSS colour, so the paragraph colour or the code colour stays in effect.
        ''' </summary>
        Public Property Foreground As Color?

        Public Property Background As Color?
    End Class
End Class
End Namespace
