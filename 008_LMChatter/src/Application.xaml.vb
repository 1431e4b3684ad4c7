Imports System.Windows
Imports LMChatter.Services

''' <summary>
''' Start of LMChatter: reads the optional LMASPI.INI path from the arguments
''' (/LMASPI=..., --config ..., or an .ini as first argument; /USER=... is ignored here)
''' and opens the main window, which reads the path from RequestedModelConfigurationPath.
''' </summary>
Class App

    ''' <summary>
    ''' Full path given on the command line, or empty when the path is resolved from the
    ''' registry or the local suite folder.
    ''' </summary>
    Public Shared Property RequestedModelConfigurationPath As String = String.Empty

    Private Sub App_Startup(sender As Object, e As StartupEventArgs) Handles Me.Startup
        Try
            RequestedModelConfigurationPath = ModelConfigurationPathResolver.ReadConfigurationArgument(e.Args)
        Catch ex As ArgumentException
            MessageBox.Show(ex.Message, "LMChatter: ungültige Argumente", MessageBoxButton.OK, MessageBoxImage.Error)
            Shutdown(1)
            Return
        End Try

        Dim window As New MainWindow()
        window.Show()
    End Sub

End Class
