Option Strict On
Option Explicit On

Imports System.Diagnostics
Imports System.Globalization
Imports System.Text
Imports System.Windows.Forms
Imports BeltaNor

''' <summary>
''' Provides a safe way to restart the application and propagate configuration changes to the parent LM process.
''' </summary>
Public Module RestartHelper

    ''' <summary>
    ''' Custom Windows message identifier used to force an LM settings reload after we update our configuration files.
    ''' </summary>
    Public Const SettingsChangedMessageCode As Integer = 4000

    ''' <summary>
    ''' Restarts AI-BAR. If a parent LM process is known, it is asked to reload its settings. Only if no parent is known
    ''' or the message cannot be posted, a new instance is started and the current one exits.
    ''' </summary>
    Public Sub RestartApplication(INIFilename As String, Optional parentProcessId As Integer = 0, Optional rulesFilePath As String = "", Optional promptConfigurationFile As String = "")
        ' When the post to the parent succeeds, the method returns here without restarting, and
        ' this process keeps running.
        If parentProcessId > 0 Then
            Dim messenger As New SendMessageToApp()
            If messenger.PostCustomMessageToProcess(parentProcessId, SettingsChangedMessageCode) Then
                Return
            End If
        End If

        ' The full restart is reached only when no parent is known or the post fails.
        Dim sArguments As String = BuildRestartArgumentsWithPrompts(INIFilename, parentProcessId, rulesFilePath, promptConfigurationFile)
        Dim restartInfo As New ProcessStartInfo() With {
            .FileName = Application.ExecutablePath,
            .WorkingDirectory = Application.StartupPath,
            .UseShellExecute = False,
            .Arguments = sArguments
        }

        ' The new instance is started before Exit is requested, so for a short time both processes
        ' run.
        Process.Start(restartInfo)

        Application.Exit()

    End Sub

    ''' <summary>
    ''' Baut Argumentstring aus mehreren Bausteinen zusammen.
    ''' </summary>
    Private Function BuildRestartArguments(iniFilename As String, parentProcessId As Integer, rulesFilePath As String) As String
        ' The INI file name is the first, positional argument, and the switches follow it.
        Dim builder As String = QuoteWindowsArgument(iniFilename)

        If parentProcessId > 0 Then
            builder &= " /PARENT=" & parentProcessId.ToString(CultureInfo.InvariantCulture)
        End If

        If Not String.IsNullOrWhiteSpace(rulesFilePath) Then
            builder &= " /RULES=" & QuoteWindowsArgument(rulesFilePath)
        End If

        Return builder
    End Function

    ''' <summary>
    ''' Adds the saved prompt configuration file to the restart arguments.
    ''' </summary>
    Friend Function BuildRestartArgumentsWithPrompts(iniFilename As String, parentProcessId As Integer, rulesFilePath As String, promptConfigurationFile As String) As String
        Dim arguments As String = BuildRestartArguments(iniFilename, parentProcessId, rulesFilePath)
        If Not String.IsNullOrWhiteSpace(promptConfigurationFile) Then
            arguments &= " /PROMPTS=" & QuoteWindowsArgument(promptConfigurationFile)
        End If
        Return arguments
    End Function

    ''' <summary>
    ''' Quotes an argument using Windows command-line rules (not the CreateProcess lpApplicationName rules).
    ''' </summary>
    Friend Function QuoteWindowsArgument(value As String) As String
        ' Null or empty becomes "" so that the positional argument is not dropped.
        If value Is Nothing OrElse value.Length = 0 Then Return """"""

        ' Values without whitespace or quotes pass unchanged, e.g. C:\cfg\a.ini.
        If value.Any(Function(ch) Char.IsWhiteSpace(ch) OrElse ch = """"c) Then
            Dim builder As New StringBuilder()
            builder.Append(""""c)

            Dim backslashes As Integer = 0
            For Each ch As Char In value
                If ch = "\"c Then
                    backslashes += 1
                ElseIf ch = """"c Then
                    ' Backslashes before a quote are doubled, plus one more to escape the quote.
                    ' So a\"b becomes a\\\"b inside the quotes.
                    builder.Append("\"c, backslashes * 2 + 1)
                    builder.Append(""""c)
                    backslashes = 0
                Else
                    If backslashes > 0 Then
                        ' Backslashes not followed by a quote are literal and are copied as they
                        ' are.
                        builder.Append("\"c, backslashes)
                        backslashes = 0
                    End If
                    builder.Append(ch)
                End If
            Next

            ' Trailing backslashes are doubled so that the closing quote stays unescaped: C:\My
            ' Dir\ becomes "C:\My Dir\\".
            If backslashes > 0 Then builder.Append("\"c, backslashes * 2)

            builder.Append(""""c)
            Return builder.ToString()
        End If

        Return value
    End Function
End Module
