' Chooses the name of the output-token limit field for a request body and tidies the limit fields
' in that body. ResolveChatParameter combines IsReasoningModel with the endpoint to decide on a
' rename. AddLimit writes a positive limit. FinalizeBody sees only keys already present; it strips
' every limit field for a non-positive maximum or drops superseded names from chat bodies.
Imports System.Text.RegularExpressions

Namespace Services

    Public NotInheritable Class OutputTokenPolicy

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Matches, ignoring case and surrounding spaces, ids that start with gpt-5 or gpt-6
        ''' followed by a dot, a hyphen or the end, or with o1, o3 or o4 followed by a hyphen or the
        ''' end: gpt-5.1 and o3-mini match, gpt-50 and gpt-4o do not.
        ''' </summary>
        Public Shared Function IsReasoningModel(modelId As String) As Boolean
            Dim normalized = (If(modelId, String.Empty)).Trim()
            Return Regex.IsMatch(normalized, "^(gpt-(5|6)([.\-]|$)|o[134](-|$))", RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant)
        End Function

        ''' <summary>
        ''' Blank configuration means max_tokens. The rename to max_completion_tokens needs a
        ''' matching model, the one host compared here and a path that is empty, /v1 or
        ''' /v1/chat/completions once trailing slashes are cut. Only the three known names are
        ''' renamed; model o3 at .../v1/ with nothing configured yields max_completion_tokens, and
        ''' any other name passes through unchanged.
        ''' </summary>
        Public Shared Function ResolveChatParameter(endpoint As String, modelId As String, configured As String) As String
            Dim parameterName = (If(configured, String.Empty)).Trim()
            If parameterName.Length = 0 Then parameterName = "max_tokens"

            Dim uri As Uri = Nothing
            If IsReasoningModel(modelId) AndAlso Uri.TryCreate(endpoint, UriKind.Absolute, uri) AndAlso uri.Host.Equals("api.openai.com", StringComparison.OrdinalIgnoreCase) Then
                Dim path = uri.AbsolutePath.TrimEnd("/"c)
                If path.Equals("/v1", StringComparison.OrdinalIgnoreCase) OrElse path.Equals("/v1/chat/completions", StringComparison.OrdinalIgnoreCase) OrElse path.Length = 0 Then
                    If parameterName.Equals("max_tokens", StringComparison.OrdinalIgnoreCase) OrElse
                       parameterName.Equals("max_output_tokens", StringComparison.OrdinalIgnoreCase) OrElse
                       parameterName.Equals("max_completion_tokens", StringComparison.OrdinalIgnoreCase) Then
                        Return "max_completion_tokens"
                    End If
                End If
            End If

            Return parameterName
        End Function

        Public Shared Sub AddLimit(body As IDictionary(Of String, Object), name As String, maximum As Integer)
            If maximum > 0 Then body(name) = maximum
        End Sub

        Public Shared Sub FinalizeBody(body As IDictionary(Of String, Object), maximum As Integer, endpoint As String, modelId As String, configured As String)
            If maximum <= 0 Then
                ' Each name is removed both as a top-level key and as a dotted path, so a nested
                ' configured name is cleared too.
                For Each candidate In {"max_tokens", "max_completion_tokens", "max_output_tokens", "maxOutputTokens", configured}
                    If Not String.IsNullOrWhiteSpace(candidate) Then
                        body.Remove(candidate.Trim())
                        RemovePath(body, candidate.Trim())
                    End If
                Next
                RemovePath(body, "generationConfig.maxOutputTokens")
                Return
            End If

            ' Only bodies with messages lose max_tokens and max_output_tokens here, so those names
            ' do not sit beside max_completion_tokens.
            If body.ContainsKey("messages") AndAlso ResolveChatParameter(endpoint, modelId, configured).Equals("max_completion_tokens", StringComparison.OrdinalIgnoreCase) Then
                body.Remove("max_tokens")
                body.Remove("max_output_tokens")
            End If
        End Sub

        ''' <summary>
        ''' Walks the dot-separated segments through nested non-generic dictionaries and stops
        ''' silently at the first missing or non-dictionary level; a path without dots removes a
        ''' top-level key.
        ''' </summary>
        Private Shared Sub RemovePath(body As Object, path As String)
            Dim parts = path.Split("."c)
            Dim current = TryCast(body, IDictionary)
            If current Is Nothing Then Return

            For index = 0 To parts.Length - 2
                If Not current.Contains(parts(index)) Then Return
                Dim child = TryCast(current(parts(index)), IDictionary)
                If child Is Nothing Then Return
                current = child
            Next

            current.Remove(parts(parts.Length - 1))
        End Sub

    End Class
End Namespace
