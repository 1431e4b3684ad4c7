' Shows a ContextAssessment's token figures for the named model as a dialog, switching title,
' explanation and colors between an exceeded and a near-limit state. The caller gets the user's
' choice from DialogResult, which the two button handlers set.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports LMChatter.Services

Public Class ContextWarningWindow
    Inherits Window

    Public Sub New(ByVal assessment As ContextAssessment, ByVal modelName As String)
        InitializeComponent()
        ' Only the assessment is checked; modelName goes into the subtitle unchecked.
        If assessment Is Nothing Then
            Throw New ArgumentNullException(NameOf(assessment))
        End If

        SubtitleText.Text = modelName
        ' N0 adds culture-specific group separators, e.g. 12345 becomes 12,345 in en-US.
        PromptTokensText.Text = $"≈ {assessment.PromptTokens:N0} Tokens"
        OutputTokensText.Text = $"{assessment.OutputTokens:N0} Tokens"
        TotalTokensText.Text = $"≈ {assessment.TotalTokens:N0} Tokens"
        LimitTokensText.Text = $"{assessment.ContextWindow:N0} Tokens"

        If assessment.IsExceeded Then
            TitleText.Text = "Kontextgröße überschritten"
            ExplanationText.Text = "Der vollständige Chatverlauf zusammen mit der reservierten Antwort passt voraussichtlich nicht mehr in das konfigurierte Kontextfenster. Der Server kann die Anfrage ablehnen oder selbst kürzen."
            ExceededText.Text = $"Überschreitung: ≈ {assessment.ExceededBy:N0} Tokens"
            IconBorder.Background = New SolidColorBrush(Color.FromRgb(98, 37, 49))
            IconText.Foreground = New SolidColorBrush(Color.FromRgb(255, 139, 157))
        Else
            TitleText.Text = "Kontextgrenze fast erreicht"
            ExplanationText.Text = "Der vollständige Chatverlauf nähert sich dem konfigurierten Kontextfenster. Prüfe besonders das reservierte Antwortlimit, bevor du fortfährst."
            ' Remaining space is ContextWindow minus TotalTokens, e.g. 8192 - 7500 = 692.
            ExceededText.Text = $"Noch verfügbar: ≈ {assessment.ContextWindow - assessment.TotalTokens:N0} Tokens"
            ExceededText.Foreground = New SolidColorBrush(Color.FromRgb(255, 209, 120))
        End If
    End Sub

    Private Sub Continue_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' In WPF, setting DialogResult closes the window and returns the value from ShowDialog; it
        ' throws if the window was opened with Show.
        Me.DialogResult = True
    End Sub

    Private Sub Cancel_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Me.DialogResult = False
    End Sub
End Class
