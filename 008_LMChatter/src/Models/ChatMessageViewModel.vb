' Bindable state for one chat message: role, timestamp and attachments are fixed at construction,
' while content, reasoning, the streaming flag and the context flag can change and raise
' PropertyChanged. Setters also announce the computed properties that read them, so bound views
' refresh HasReasoning and ShowLiveReasoning even though those are never set directly.
' ShowLiveReasoning combines three inputs, so each of Content, Reasoning and IsStreaming announces
' it.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices

Namespace Models

    Public NotInheritable Class ChatMessageViewModel
        Implements INotifyPropertyChanged

        Private _content As String
        Private _reasoning As String
        Private _isInContext As Boolean
        Private _isStreaming As Boolean
        ''' <summary>
        ''' Filled only in the constructor, which copies the items from the caller's sequences into
        ''' these private lists; later changes to those sequences do not reach the message, and
        ''' HasAttachments and HasFiles never need change notifications.
        ''' </summary>
        Private ReadOnly _attachments As List(Of ChatAttachment)
        Private ReadOnly _files As List(Of ModelGeneratedFile)

        Public Sub New(role As ChatRole, content As String, Optional timestamp As DateTime? = Nothing, Optional attachments As IEnumerable(Of ChatAttachment) = Nothing, Optional files As IEnumerable(Of ModelGeneratedFile) = Nothing, Optional reasoning As String = Nothing, Optional isInContext As Boolean = False)
            Me.Role = role
            Me.Content = If(content, String.Empty)
            Me.Reasoning = If(reasoning, String.Empty)
            Me.IsInContext = isInContext
            ' A missing timestamp falls back to the local current time, not UTC.
            Me.Timestamp = If(timestamp IsNot Nothing, timestamp.Value, DateTime.Now)
            _attachments = New List(Of ChatAttachment)()
            _files = New List(Of ModelGeneratedFile)()
            If attachments IsNot Nothing Then
                _attachments.AddRange(attachments)
            End If
            If files IsNot Nothing Then
                _files.AddRange(files)
            End If
        End Sub

        Public ReadOnly Property Role As ChatRole
        Public ReadOnly Property Timestamp As DateTime
        Public ReadOnly Property Attachments As IReadOnlyList(Of ChatAttachment)
            Get
                Return _attachments
            End Get
        End Property
        Public ReadOnly Property Files As IReadOnlyList(Of ModelGeneratedFile)
            Get
                Return _files
            End Get
        End Property
        Public ReadOnly Property HasAttachments As Boolean
            Get
                Return _attachments.Count > 0
            End Get
        End Property
        Public ReadOnly Property HasFiles As Boolean
            Get
                Return _files.Count > 0
            End Get
        End Property
        Public ReadOnly Property HasReasoning As Boolean
            Get
                Return Not String.IsNullOrWhiteSpace(Reasoning)
            End Get
        End Property
        ''' <summary>
        ''' True only while streaming, while reasoning has non-whitespace text and before any answer
        ''' content has arrived; the first content chunk turns it off.
        ''' </summary>
        Public ReadOnly Property ShowLiveReasoning As Boolean
            Get
                Return IsStreaming AndAlso HasReasoning AndAlso String.IsNullOrEmpty(Content)
            End Get
        End Property

        Public Property Content As String
            Get
                Return _content
            End Get
            Set(value As String)
                ' The ordinal comparison suppresses notifications when the same text is assigned
                ' again; unlike Reasoning, null is stored as given here, and only the constructor
                ' replaces it with an empty string.
                If Not String.Equals(_content, value, StringComparison.Ordinal) Then
                    _content = value
                    OnPropertyChanged()
                    OnPropertyChanged(NameOf(ShowLiveReasoning))
                End If
            End Set
        End Property

        Public Property Reasoning As String
            Get
                Return _reasoning
            End Get
            Set(value As String)
                ' Null becomes an empty string, so Reasoning is never null after construction: the
                ' constructor's assignment always differs from the initial null field and stores
                ' the normalized value.
                Dim normalizedValue = If(value, String.Empty)
                If Not String.Equals(_reasoning, normalizedValue, StringComparison.Ordinal) Then
                    _reasoning = normalizedValue
                    OnPropertyChanged()
                    OnPropertyChanged(NameOf(HasReasoning))
                    OnPropertyChanged(NameOf(ShowLiveReasoning))
                End If
            End Set
        End Property

        Public Property IsStreaming As Boolean
            Get
                Return _isStreaming
            End Get
            Set(value As Boolean)
                If _isStreaming <> value Then
                    _isStreaming = value
                    OnPropertyChanged()
                    OnPropertyChanged(NameOf(ShowLiveReasoning))
                End If
            End Set
        End Property

        Public Property IsInContext As Boolean
            Get
                Return _isInContext
            End Get
            Set(value As Boolean)
                If _isInContext <> value Then
                    _isInContext = value
                    OnPropertyChanged()
                End If
            End Set
        End Property

        ''' <summary>
        ''' Any role other than User, Assistant and Error shows the SYSTEM label.
        ''' </summary>
        Public ReadOnly Property DisplayRole As String
            Get
                Select Case Role
                    Case ChatRole.User
                        Return "DU"
                    Case ChatRole.Assistant
                        Return "MODELL"
                    Case ChatRole.Error
                        Return "FEHLER"
                    Case Else
                        Return "SYSTEM"
                End Select
            End Get
        End Property

        Public ReadOnly Property TimeText As String
            Get
                ' Gives the 24-hour hour and minute of the stored timestamp, for example 14:05,
                ' formatted with the current culture.
                Return Timestamp.ToString("HH:mm")
            End Get
        End Property

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' CallerMemberName fills in the calling property's name, so setters call this without
        ''' arguments; computed properties are passed explicitly with NameOf.
        ''' </summary>
        Private Sub OnPropertyChanged(<CallerMemberName> Optional propertyName As String = Nothing)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub

    End Class
End Namespace
