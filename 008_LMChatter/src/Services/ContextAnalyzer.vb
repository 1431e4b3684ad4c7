' Estimates how many tokens a chat request will occupy and compares that with the model's context
' window. Analyze adds a heuristic estimate of the system prompt and the conversation to the
' configured output budget. It returns a ContextAssessment, whose read-only properties derive the
' overflow, the warning state and the usage ratio from those figures.
Imports LMChatter.Models

Namespace Services
    Public NotInheritable Class ContextAssessment
        Public Property PromptTokens As Integer
        Public Property OutputTokens As Integer
        Public Property TotalTokens As Integer
        Public Property ContextWindow As Integer
        Public Property WarningThreshold As Integer

        Public ReadOnly Property ExceededBy As Integer
            Get
                Return Math.Max(0, TotalTokens - ContextWindow)
            End Get
        End Property

        Public ReadOnly Property IsExceeded As Boolean
            Get
                Return TotalTokens > ContextWindow
            End Get
        End Property

        ''' <summary>
        ''' This is exclusive with IsExceeded: a total past the window counts only as exceeded,
        ''' never as near the limit.
        ''' </summary>
        Public ReadOnly Property IsNearLimit As Boolean
            Get
                Return Not IsExceeded AndAlso TotalTokens >= WarningThreshold
            End Get
        End Property

        ''' <summary>
        ''' The ratio is capped at 2.0 and is 0 for a window of zero or less; for example, 9000
        ''' tokens in a window of 8000 gives 1.125.
        ''' </summary>
        Public ReadOnly Property PercentUsed As Double
            Get
                If ContextWindow <= 0 Then Return 0R
                Return Math.Min(2.0R, TotalTokens / CDbl(ContextWindow))
            End Get
        End Property
    End Class


    Public NotInheritable Class ContextAnalyzer
        ''' <summary>
        ''' The whole output budget is reserved up front. The threshold is floored, so a window of
        ''' 8192 with a factor of 0.8 gives 6553.
        ''' </summary>
        Public Function Analyze(configuration As ModelConfiguration, turns As IEnumerable(Of ChatTurn)) As ContextAssessment
            Dim promptTokens = EstimateConversationTokens(configuration.SystemPrompt, turns)
            Return New ContextAssessment With {
                .PromptTokens = promptTokens,
                .OutputTokens = configuration.MaxOutputTokens,
                .TotalTokens = promptTokens + configuration.MaxOutputTokens,
                .ContextWindow = configuration.ContextWindow,
                .WarningThreshold = CInt(Math.Floor(configuration.ContextWindow * configuration.ContextWarningPercent))
            }
        End Function

        ''' <summary>
        ''' Starts from a base of 3 and adds 4 per counted message on top of its text estimate. Only
        ''' User and Assistant turns count, and a null turn list adds nothing. Example: the system
        ''' prompt "Hello world" alone gives 3 + 4 + 4 = 11.
        ''' </summary>
        Public Function EstimateConversationTokens(systemPrompt As String, turns As IEnumerable(Of ChatTurn)) As Integer
            Dim tokens = 3

            If Not String.IsNullOrWhiteSpace(systemPrompt) Then
                tokens += EstimateTextTokens(systemPrompt) + 4
            End If

            If turns IsNot Nothing Then
                For Each item In turns.Where(Function(turn) turn.Role = Models.ChatRole.User OrElse turn.Role = Models.ChatRole.Assistant)
                    tokens += EstimateTextTokens(item.Content) + 4
                Next
            End If

            Return Math.Max(1, tokens)
        End Function

        ''' <summary>
        ''' Takes the larger of characters / 3.6 and words × 1.35, each rounded up. "Hello world"
        ''' gives 4 from 11 characters against 3 from 2 words, so 4. Null or empty text returns 0.
        ''' </summary>
        Public Function EstimateTextTokens(text As String) As Integer
            If String.IsNullOrEmpty(text) Then Return 0

            Dim charBased = CInt(Math.Ceiling(text.Length / 3.6))
            Dim wordBased = CInt(Math.Ceiling(text.Split(New Char() {" "c, ControlChars.Tab, ControlChars.Cr, ControlChars.Lf},
                                                         StringSplitOptions.RemoveEmptyEntries).Length * 1.35))
            Return Math.Max(1, Math.Max(charBased, wordBased))
        End Function
    End Class
End Namespace
