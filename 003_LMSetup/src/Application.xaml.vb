Imports System.Windows
Imports LMSetup.Services

''' <summary>
''' Start of LMSetup: LMSetup.exe "&lt;LMASPI.INI&gt;" [--initialize]. Without a path the common
''' model file is used. --initialize creates a missing file from the catalog and ends with exit
''' code 0 (1 on failure); otherwise the settings window opens on the file.
''' </summary>
Class App

    Private Sub App_Startup(sender As Object, e As StartupEventArgs) Handles Me.Startup
        Dim initializeOnly = e.Args.Any(Function(argument) If(argument, String.Empty).Trim().Equals("--initialize", StringComparison.OrdinalIgnoreCase))
        Try
            Dim configurationPath = ModelConfigurationPathResolver.ReadConfigurationArgument(e.Args)
            Dim configurationService = If(configurationPath.Length = 0, New ConfigurationService(), New ConfigurationService(configurationPath))

            If initializeOnly Then
                ' The caller asked for the file, so creation needs no further confirmation.
                Shutdown(If(configurationService.PrepareForStartup(Function(path) True), 0, 1))
                Return
            End If

            If Not configurationService.PrepareForStartup(AddressOf ConfirmCreation) Then
                Shutdown(1)
                Return
            End If

            Dim window As New SettingsWindow(Nothing, configurationService)
            MainWindow = window
            window.Show()
        Catch ex As Exception
            MessageBox.Show(ex.Message, "LMSetup", MessageBoxButton.OK, MessageBoxImage.Error)
            Shutdown(1)
        End Try
    End Sub

    Private Shared Function ConfirmCreation(configurationPath As String) As Boolean
        Return MessageBox.Show("Die Modelldatei existiert noch nicht:" & Environment.NewLine & configurationPath & Environment.NewLine & Environment.NewLine &
            "Soll sie aus der Standard-Modellliste angelegt werden? Alle Profile bleiben bis zu einer erfolgreichen Modellprüfung deaktiviert.",
            "LMSetup", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes
    End Function

End Class
