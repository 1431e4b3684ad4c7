' Keeps the main window's size, its maximized state and the last chosen model section in a
' per-user registry key, so they survive restarts. Restore applies stored values to a window, and
' Save writes them back. The model-section methods read and write one string value. Numbers are
' stored as invariant-culture strings. Every registry failure is caught and ignored, so missing or
' damaged settings only mean defaults.
Imports System.Windows
Imports Microsoft.Win32

Namespace Services
    Public NotInheritable Class WindowSettingsService

        Private Const RegistryPath As String = "Software\WELDENOR Software"
        Private Const WidthValueName As String = "LMChatterWindowWidth"
        Private Const HeightValueName As String = "LMChatterWindowHeight"
        Private Const StateValueName As String = "LMChatterWindowState"
        Private Const LastModelValueName As String = "LMChatterLastModelProfile"

        Private Sub New()
        End Sub

        ''' <summary>
        ''' A missing key leaves the window untouched. A stored size is first limited to the work
        ''' area and then raised to the window minimum, so the minimum wins: a stored width of 2500
        ''' on a 1920-wide work area with MinWidth 800 gives 1920. A missing state value converts to
        ''' an empty string and so restores Normal.
        ''' </summary>
        Public Shared Sub Restore(window As Windows.Window)
            If window Is Nothing Then
                Throw New ArgumentNullException(NameOf(window))
            End If

            Try
                Using key = Registry.CurrentUser.OpenSubKey(RegistryPath, writable:=False)
                    If key Is Nothing Then
                        Return
                    End If

                    Dim width = ReadDouble(key.GetValue(WidthValueName))
                    Dim height = ReadDouble(key.GetValue(HeightValueName))
                    Dim bounds = SystemParameters.WorkArea

                    If width.HasValue Then
                        window.Width = Math.Max(window.MinWidth, Math.Min(width.Value, bounds.Width))
                    End If

                    If height.HasValue Then
                        window.Height = Math.Max(window.MinHeight, Math.Min(height.Value, bounds.Height))
                    End If

                    Dim stateText = Convert.ToString(key.GetValue(StateValueName), Globalization.CultureInfo.InvariantCulture)
                    window.WindowState = If(stateText.Equals("Maximized", StringComparison.OrdinalIgnoreCase), WindowState.Maximized, WindowState.Normal)
                End Using
            Catch ex As Exception
                Return
            End Try
        End Sub

        ''' <summary>
        ''' In Normal state the rendered size is saved, falling back to Width and Height while
        ''' ActualWidth is not usable. Otherwise RestoreBounds is used, so a maximized session keeps
        ''' its normal size. If either value is invalid, such as with empty RestoreBounds, the size
        ''' is skipped but the state is still written. Minimized is saved as Normal.
        ''' </summary>
        Public Shared Sub Save(window As Windows.Window)
            If window Is Nothing Then
                Throw New ArgumentNullException(NameOf(window))
            End If

            Try
                Dim width As Double
                Dim height As Double

                If window.WindowState = WindowState.Normal Then
                    width = If(IsValidSize(window.ActualWidth), window.ActualWidth, window.Width)
                    height = If(IsValidSize(window.ActualHeight), window.ActualHeight, window.Height)
                Else
                    width = window.RestoreBounds.Width
                    height = window.RestoreBounds.Height
                End If

                Using key = Registry.CurrentUser.CreateSubKey(RegistryPath, writable:=True)
                    If key Is Nothing Then
                        Return
                    End If

                    If IsValidSize(width) AndAlso IsValidSize(height) Then
                        ' The round-trip format preserves the exact double, so the next Restore
                        ' reads back the same value.
                        key.SetValue(WidthValueName, width.ToString("R", Globalization.CultureInfo.InvariantCulture), RegistryValueKind.String)
                        key.SetValue(HeightValueName, height.ToString("R", Globalization.CultureInfo.InvariantCulture), RegistryValueKind.String)
                    End If

                    Dim windowStateText = If(window.WindowState = WindowState.Maximized, "Maximized", "Normal")
                    key.SetValue(StateValueName, windowStateText, RegistryValueKind.String)
                End Using
            Catch ex As Exception
                Return
            End Try
        End Sub

        ''' <summary>
        ''' Returns the trimmed stored name, or an empty string when the key, the value or the
        ''' registry itself is unavailable.
        ''' </summary>
        Public Shared Function LoadLastModelSection() As String
            Try
                Using key = Registry.CurrentUser.OpenSubKey(RegistryPath, writable:=False)
                    If key Is Nothing Then
                        Return String.Empty
                    End If

                    Return Convert.ToString(key.GetValue(LastModelValueName), Globalization.CultureInfo.InvariantCulture).Trim()
                End Using
            Catch ex As Exception
                Return String.Empty
            End Try
        End Function

        ''' <summary>
        ''' Blank names are ignored, so an earlier stored section is kept.
        ''' </summary>
        Public Shared Sub SaveLastModelSection(sectionName As String)
            Dim normalized = (If(sectionName, String.Empty)).Trim()
            If normalized.Length = 0 Then
                Return
            End If

            Try
                Using key = Registry.CurrentUser.CreateSubKey(RegistryPath, writable:=True)
                    If key Is Nothing Then
                        Return
                    End If

                    key.SetValue(LastModelValueName, normalized, RegistryValueKind.String)
                End Using
            Catch ex As Exception
                Return
            End Try
        End Sub

        ''' <summary>
        ''' Accepts only values that parse as invariant-culture numbers greater than zero; anything
        ''' else counts as no stored value.
        ''' </summary>
        Private Shared Function ReadDouble(raw As Object) As Double?
            If raw Is Nothing Then
                Return Nothing
            End If

            Dim parsed As Double
            If Double.TryParse(Convert.ToString(raw, Globalization.CultureInfo.InvariantCulture),
                               Globalization.NumberStyles.Float,
                               Globalization.CultureInfo.InvariantCulture,
                               parsed) AndAlso
               parsed > 0 Then
                Return parsed
            End If

            Return Nothing
        End Function

        ''' <summary>
        ''' Rejects zero, negative, NaN and infinite sizes, such as an unset WPF Width or the size
        ''' of empty bounds.
        ''' </summary>
        Private Shared Function IsValidSize(value As Double) As Boolean
            Return value > 0 AndAlso Not Double.IsNaN(value) AndAlso Not Double.IsInfinity(value)
        End Function

    End Class
End Namespace
