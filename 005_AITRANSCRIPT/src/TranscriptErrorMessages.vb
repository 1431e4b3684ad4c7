''' <summary>
''' Formatiert Fehlertexte der Transkriptionspipeline fuer Popup- und Log-Ausgabe.
''' Dadurch enthalten alle Ausgaben dieselben Bezeichnungen und Modellanzeigen.
''' </summary>
Friend NotInheritable Class TranscriptErrorMessages
    ''' <summary>
    ''' The private constructor prevents instances; only the shared Format is used.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Erzeugt eine einheitliche Fehlermeldung fuer Popup und Debug-Log.
    ''' </summary>
    Public Shared Function Format(stage As TranscriptProcessingStage, failure As Exception, transcriptionModel As String, textModel As String) As String
        Dim title As String
        Dim model As String = Nothing
        ' Only AudioTranscription attaches the transcription model. TextTranslation and
        ' PromptRequest attach the text model, and every other stage gets a title without a model.
        Select Case stage
            Case TranscriptProcessingStage.Preparation
                title = "Fehler bei der Vorbereitung"
            Case TranscriptProcessingStage.AudioTranscription
                title = "Fehler bei der Transkription"
                model = transcriptionModel
            Case TranscriptProcessingStage.CommandRecognition
                title = "Fehler bei der Sprachbefehl-Erkennung"
            Case TranscriptProcessingStage.ScriptExecution
                title = "Fehler bei der Script-Ausführung"
            Case TranscriptProcessingStage.KeySequence
                title = "Fehler beim Senden der Tastenfolge"
            Case TranscriptProcessingStage.ProgramStart
                title = "Fehler beim Programmstart"
            Case TranscriptProcessingStage.TextCorrection
                title = "Fehler bei der Textkorrektur"
            Case TranscriptProcessingStage.TextTranslation
                title = "Fehler bei der Übersetzung"
                model = textModel
            Case TranscriptProcessingStage.PromptRequest
                title = "Fehler bei der Textmodell-Anfrage"
                model = textModel
            Case TranscriptProcessingStage.TextInsertion
                title = "Fehler beim Einfügen des Ergebnisses"
            Case TranscriptProcessingStage.ConfirmationSound
                title = "Fehler beim Abspielen des Quittungstons"
            Case TranscriptProcessingStage.Completion
                title = "Fehler beim Abschluss der Verarbeitung"
            Case Else
                ' Stage values without their own case fall back to this generic title.
                title = "Fehler bei der Verarbeitung"
        End Select

        ' A blank or Nothing model adds no suffix. Otherwise it is trimmed, so a text model " m1 "
        ' becomes "(Modell: m1)".
        If Not String.IsNullOrWhiteSpace(model) Then
            title &= " (Modell: " & model.Trim() & ")"
        End If

        ' A Nothing failure, or one with a blank message, gives "Unbekannter Fehler." so the
        ' second line is never empty.
        Dim details = If(failure Is Nothing, String.Empty, failure.Message)
        If String.IsNullOrWhiteSpace(details) Then details = "Unbekannter Fehler."

        ' The result is always two lines: the title with a colon, then the details.
        Return title & ":" & Environment.NewLine & details
    End Function
End Class
