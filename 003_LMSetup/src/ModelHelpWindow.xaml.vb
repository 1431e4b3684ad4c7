Imports System.Windows

''' <summary>
''' Help on the profile fields, opened as a dialog by the help button of the settings window.
''' </summary>
Public Class ModelHelpWindow
    Inherits Window

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub CloseButton_Click(sender As Object, e As RoutedEventArgs)
        Close()
    End Sub

End Class
