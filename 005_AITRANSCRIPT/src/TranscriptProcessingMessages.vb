''' <summary>
''' Haelt die Rueckmeldungen waehrend eines Transkriptionslaufs zusammen.
''' Ein erfolgreiches oder abbrechendes Script unterdrueckt alle Meldungen.
''' </summary>
Friend NotInheritable Class TranscriptProcessingMessages
    ''' <summary>
    ''' Once set, this flag is never reset. One accepted script result silences the rest of the run.
    ''' </summary>
    Private _suppressMessages As Boolean
    Private _cacheWarning As String = String.Empty
    Private _errorMessage As String = String.Empty

    ''' <summary>
    ''' Merkt sich Erfolg und Abbruch von Skriptausgaben.
    ''' </summary>
    Public Sub AcceptScriptResult(result As BeltaNor.IxdelixScriptResult)
        If result Is Nothing Then Return

        ' Both a successful script and an aborting script suppress messages. A failed script that
        ' does not abort does not.
        If result.ShouldAbort OrElse result.Success Then
            _suppressMessages = True
        End If
    End Sub

    ''' <summary>
    ''' Uebernimmt eine spaetere Cache-Meldung.
    ''' </summary>
    Public Sub RecordCacheWarning(message As String)
        ' Null is stored as empty, so GetMessage never returns Nothing.
        _cacheWarning = If(message, String.Empty)
    End Sub

    ''' <summary>
    ''' Merkt sich den letzten Fehlertext des Transkriptionslaufs.
    ''' </summary>
    Public Sub RecordError(message As String)
        _errorMessage = If(message, String.Empty)
    End Sub

    ''' <summary>
    ''' Liefert den Fehlertext oder ersatzweise die Cache-Meldung, sofern Meldungen nicht unterdrueckt sind.
    ''' </summary>
    Public Function GetMessage() As String
        If _suppressMessages Then Return String.Empty

        ' A recorded error always wins. The cache warning appears only when no error text exists.
        Return If(String.IsNullOrEmpty(_errorMessage), _cacheWarning, _errorMessage)
    End Function
End Class
