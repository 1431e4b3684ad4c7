Namespace Models
' ══════════════════════════════════════════════════════════════════════════════
'  Laufzeit-Datenmodelle für den MODELL-Tab
'
'  (1) Anbieter-agnostische Nachrichten-Typen (Runde, Anhang, erzeugte Datei).
'  (2) UI-Modell für die Anzeige eines einzelnen Chat-Eintrags.
' ══════════════════════════════════════════════════════════════════════════════


' ── (1) Provider-agnostisches Nachrichtenmodell ─────────────────────────────

''' <summary>
'''   Read-only-Anhang einer Nachricht – anbieter-agnostisch.
''' </summary>
Public NotInheritable Class ChatAttachment
    Public ReadOnly Property FileName As String
    Public ReadOnly Property MimeType As String
    Public ReadOnly Property Data As Byte()
    Public Sub New(fileName As String, mimeType As String, data As Byte())
        ' Null inputs are normalised, so FileName, MimeType and Data are never Nothing: an empty
        ' name, the generic binary MIME type, and an empty byte array.
        Me.FileName = If(fileName, String.Empty)
        Me.MimeType = If(mimeType, "application/octet-stream")
        Me.Data = If(data, Array.Empty(Of Byte)())
    End Sub
End Class

''' <summary>
'''   Eine einzige Konversations-Runde: (Rolle, Inhalt, Anhänge).
'''   Das Inhalt-Feld ist immer der Text-Anteil; Medien kommen als
'''   eigene ChatAttachment-Einträge.
''' </summary>
Public NotInheritable Class ChatTurn
    Public ReadOnly Property Role As ChatRole
    Public ReadOnly Property Content As String
    Public ReadOnly Property Attachments As IReadOnlyList(Of ChatAttachment)
        Get
            Return _attachments
        End Get
    End Property
    ' Backing list; the public shape stays read-only.
    Private ReadOnly _attachments As List(Of ChatAttachment)

    Public Sub New(role As ChatRole, content As String,
                   Optional attachments As IEnumerable(Of ChatAttachment) = Nothing)
        Me.Role = role
        Me.Content = If(content, String.Empty)
        ' The caller's sequence is copied into a list owned by this turn, so later changes to that
        ' sequence do not show here; the attachment objects themselves are shared, not copied.
        _attachments = New List(Of ChatAttachment)
        ' No attachments gives an empty list, never Nothing.
        If attachments IsNot Nothing Then _attachments.AddRange(attachments)
    End Sub

End Class

''' <summary>
'''   Datei, die vom Modell zurückgegeben wird (Bild, Dokument, Audio).
''' </summary>
Public NotInheritable Class ModelGeneratedFile
    Public Property FileName As String = String.Empty
    Public Property MimeType As String = "application/octet-stream"
    Public Property Data As Byte() = Array.Empty(Of Byte)()
    Public Property SourceUrl As String = String.Empty
End Class

' ── (2) UI-Modell für einen einzelnen Chat-Eintrag ──────────────────────────

''' <summary>
'''   Anzeige-Zeile im Chat-View. Als INotifyPropertyChanged-Klasse
'''   umgesetzt, damit die Anzeige aktualisiert wird, wenn der Text wächst.
'''
'''   - Das Timestamp-Attribut wird im Konstruktor festgelegt.
'''   - Content kann live geändert werden, wenn Text-Chunks eintreffen.
'''   - DisplayRole ist für die Anzeige der Rolle formatiert.
''' </summary>
Public NotInheritable Class ChatMessageViewModel
    Implements System.ComponentModel.INotifyPropertyChanged

    Public ReadOnly Property Role As ChatRole
    Public ReadOnly Property Timestamp As Date
    Public Sub New(role As ChatRole, content As String, Optional timestamp As Date? = Nothing)
        Me.Role = role
        ' Goes through the property setter, so only the constructor maps Nothing to an empty
        ' string; a later assignment can still store Nothing.
        Me.Content = If(content, String.Empty)
        ' Without an explicit timestamp, the local time at construction is used.
        Me.Timestamp = If(timestamp, Date.Now)
    End Sub

    Private _content As String
    Public Property Content As String
        Get
            Return Me._content
        End Get
        Set(value As String)
            ' Ordinal comparison raises PropertyChanged only on a real change, so setting the same
            ' text again does not trigger a redraw.
            If Not String.Equals(Me._content, value, StringComparison.Ordinal) Then
                Me._content = value
                OnPropertyChanged()
            End If
        End Set
    End Property

    Public ReadOnly Property DisplayRole As String
        Get
            ' Role is read-only, so DisplayRole never changes and raises no notification. Any role
            ' not listed here is shown as SYSTEM.
            Select Case Role
                Case ChatRole.User : Return "DU"
                Case ChatRole.Assistant : Return "MODELL"
                Case ChatRole.Error : Return "FEHLER"
                Case Else : Return "SYSTEM"
            End Select
        End Get
    End Property

    Public ReadOnly Property TimeText As String
        Get
            ' 24-hour clock, for example 14:05. The colon is replaced by the current culture's
            ' time separator.
            Return Timestamp.ToString("HH:mm")
        End Get
    End Property

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' CallerMemberName supplies the caller's name, so a call from the Content setter raises
    ''' "Content".
    ''' </summary>
    Private Sub OnPropertyChanged(<System.Runtime.CompilerServices.CallerMemberName> Optional propertyName As String = Nothing)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
    End Sub
End Class

End Namespace
